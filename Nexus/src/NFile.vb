' Describes a stored file, keeping its metadata in a dictionary that is read and written as a JSON
' string through Metadata. CastAsSendFile copies every field into a SendFile, which exposes the
' metadata as a dictionary instead.
Imports Newtonsoft.Json

Namespace Nexus
Public Class NFile
    Public Property fileId As String
    Public Function GetFileType() As String
        ' For "report.pdf" this gives "pdf" and GetExtension gives ".pdf"; a name with no
        ' extension gives an empty string from both.
        Return System.IO.Path.GetExtension(physical_file_name).TrimStart("."c)
    End Function
    Public Function GetExtension() As String
        Return System.IO.Path.GetExtension(physical_file_name)
    End Function
    Public Property projectId As Integer

    Private _metadata As Dictionary(Of String, Object)
    Public Property Metadata As String
        Set(value As String)
            _metadata = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(value)
        End Set
        Get
            ' The dictionary is serialized on every read, so if Metadata was never set the getter
            ' returns "null".
            Return JsonConvert.SerializeObject(_metadata)
        End Get
    End Property
    Public ReadOnly Property MetadataDictionary As Dictionary(Of String, Object)
        Get
            Return _metadata
        End Get
    End Property
    Public Property physical_file_name As String
    Public Property logical_file_name As String
    Public Property created_by As Integer
    Public Property modified_by As Integer
    Public Property created_at As Date
    Public Property updated_at As Date

    Public Function CastAsSendFile()
        ' The SendFile receives this object's dictionary instance, so later edits to either one's
        ' metadata show in both.
        Return New SendFile With {
            .fileId = fileId,
            .created_at = created_at,
            .created_by = created_by,
            .logical_file_name = logical_file_name,
            .physical_file_name = physical_file_name,
            .modified_by = modified_by,
            .updated_at = updated_at,
            .projectId = projectId,
            .MetadataDictionary = MetadataDictionary
        }

    End Function
End Class
End Namespace
