' Holds a user in the shape shared by front end, back end and database. Its metadata lives in a
' dictionary, but only the JSON string form is serialized. CastAsUserCreation copies it into a
' UserCreation, whose metadata travels as the dictionary.
Imports Newtonsoft.Json

Namespace Nexus
Public Class User
    'Compatible table between front, back and db
    Public Property userId As Integer
    Public Property username As String
    Public Property email As String
    Public Property DisplayName As String
    Public Property role As String
    Public Property status As String
    Public Property password As String
    Public Property forcePasswordChange As Boolean
    Public Property Projects As List(Of Integer)

    Private _metadata As New Dictionary(Of String, Object)
    Public Property Metadata As String
        Get
            ' Serialize the dictionary to JSON for the database
            Return If(_metadata Is Nothing OrElse _metadata.Count = 0, "{}", JsonConvert.SerializeObject(_metadata))
        End Get
        Set(value As String)
            ' Deserialize JSON string from the database into the dictionary
            If String.IsNullOrEmpty(value) OrElse value = "[]" Then
                ' Without this branch "[]" would throw, since a JSON array cannot be read into a
                ' dictionary.
                _metadata = New Dictionary(Of String, Object)()
            Else
                _metadata = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(value)
            End If
        End Set
    End Property
    <JsonIgnore>
    Public Property MetadataDictionary As Dictionary(Of String, Object)
        Get
            Return _metadata
        End Get
        Set(value As Dictionary(Of String, Object))
            _metadata = value
            ' Sync back to the JSON field
            Metadata = JsonConvert.SerializeObject(_metadata)
        End Set
    End Property

    ''' <summary>
    ''' Projects is not carried over, and the UserCreation's MetadataDictionary setter stores its
    ''' own copy of the metadata.
    ''' </summary>
    Public Function CastAsUserCreation() As UserCreation
        Return New UserCreation With {
        .userId = userId,
        .username = username,
        .email = email,
        .DisplayName = DisplayName,
        .password = password,
        .role = role,
        .status = status,
        .forcePasswordChange = forcePasswordChange,
        .MetadataDictionary = MetadataDictionary
        }
    End Function
End Class
End Namespace
