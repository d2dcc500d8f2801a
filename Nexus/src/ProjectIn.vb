' Holds project fields with Layout and metadata as plain strings instead of Project's typed
' objects, alongside rootFolder and the member list.
Namespace Nexus
Public Class ProjectIn
    Public Property projectId As Integer
    Public Property projectName As String
    Public Property Description As String
    Public Property Client As String
    Public Property DueDate As Date
    Public Property Status As String
    Public Property Duration As String
    Public Property language As String
    Public Property Layout As String
    Public Property rootFolder As String
    Public Property Users As List(Of ProjectUser)
    Public Property metadata As String
    Public Property visibility As String
End Class
End Namespace
