' Identifies a project member by user id only.
Namespace Nexus
Public Class ProjectUser
    Public Property UserId As Integer
End Class
End Namespace
