' Holds the fields for creating a project: the same as Project except that there is no rootFolder,
' with layout and metadata as typed objects.
Imports Newtonsoft.Json

Namespace Nexus
Public Class ProjectCreation
    Public Property projectId As Integer
    Public Property projectName As String
    Public Property Description As String
    Public Property Client As String
    Public Property DueDate As Date
    Public Property Status As String
    Public Property Duration As String
    Public Property language As String
    Public Property Layout As CLE_Root
    Public Property Users As List(Of ProjectUser)
    Public Property metadata As ProjectMetadata
    Public Property visibility As String
End Class
End Namespace
