Namespace Nexus
''' <summary>
''' One deleted file's record. Names mirror the record's fields, with created_by and deleted_by
''' holding user ids.
''' </summary>
Public Class RecycleBinContent
    Public Property recycle_id As Integer
    Public Property fileId As String
    Public Property projectId As Integer
    Public Property metadata As String
    Public Property physical_file_name As String
    Public Property logical_file_name As String
    Public Property created_by As Integer
    Public Property deleted_by As Integer
    Public Property created_at As DateTime
    Public Property deleted_at As DateTime
    ' Project name, displayed instead of the project id
    Public Property projectName As String
    ' Username, displayed instead of the user id
    Public Property deletedByUsername As String
End Class
End Namespace
