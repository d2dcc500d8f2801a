' Carries file details with metadata as a dictionary rather than the JSON string that NFile uses,
' and is filled by NFile.CastAsSendFile.
Namespace Nexus
Public Class SendFile
    Public Property fileId As String
    Public Function GetFileType() As String
        Return System.IO.Path.GetExtension(physical_file_name).TrimStart("."c)
    End Function
    Public Function GetExtension() As String
        Return System.IO.Path.GetExtension(physical_file_name)
    End Function
    Public Property projectId As Integer
    ''' <summary>
    ''' Metadata and MetadataDictionary read the same field. Json.NET writes both, as "metadata" and
    ''' "MetadataDictionary", with identical content, and only MetadataDictionary can be assigned.
    ''' </summary>
    <Newtonsoft.Json.JsonPropertyAttribute("metadata")>
    Public ReadOnly Property Metadata As Dictionary(Of String, Object)
        Get
            Return _metadata
        End Get
    End Property
    Public Property MetadataDictionary As Dictionary(Of String, Object)
        Get
            Return _metadata
        End Get
        Set(value As Dictionary(Of String, Object))
            _metadata = value
        End Set
    End Property
    Private _metadata As Dictionary(Of String, Object)

    Public Property physical_file_name As String
    Public Property logical_file_name As String
    Public Property created_by As Integer
    Public Property modified_by As Integer
    Public Property created_at As Date
    Public Property updated_at As Date

End Class
End Namespace
