' Holds a project with its layout and metadata as typed objects and its members as a list of user
' ids; ProjectIn carries the same fields with layout and metadata as strings.
Imports Newtonsoft.Json

Namespace Nexus
Public Class Project
    Public Property projectId As Integer
    Public Property projectName As String
    Public Property Description As String
    Public Property Client As String
    Public Property DueDate As Date
    Public Property Status As String
    Public Property language As String
    Public Property Duration As String
    Public Property Layout As CLE_Root
    Public Property rootFolder As String
    Public Property Users As List(Of ProjectUser)
    Public Property metadata As ProjectMetadata
    Public Property visibility As String

End Class
End Namespace
