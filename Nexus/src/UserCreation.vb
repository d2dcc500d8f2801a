' Holds the fields for creating a user. Metadata is exposed to JSON as a dictionary under
' "metadata", while the string form is JSON-ignored. FromUserCreation turns the object into a
' User.
Imports Newtonsoft.Json

Namespace Nexus
Public Class UserCreation
    Public Property userId As Integer
    Public Property username As String
    Public Property email As String
    Public Property DisplayName As String
    Public Property role As String
    Public Property status As String
    Public Property password As String
    Public Property forcePasswordChange As Boolean

    Private _metadata As New Dictionary(Of String, Object)

    <JsonIgnore>
    Public Property Metadata As String
        Get
            ' Serialize the dictionary to JSON for the database
            Return If(_metadata Is Nothing OrElse _metadata.Count = 0, "{}", JsonConvert.SerializeObject(_metadata))
        End Get
        Set(value As String)
            ' Deserialize JSON string from the database into the dictionary
            If String.IsNullOrEmpty(value) OrElse value = "[]" Then
                _metadata = New Dictionary(Of String, Object)()
            Else
                _metadata = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(value)
            End If
        End Set
    End Property

    <JsonProperty("metadata")>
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
    ''' This is Shared, so it is called as UserCreation.FromUserCreation(x). userId and password are
    ''' not copied, so the User gets 0 and Nothing for them, and User's MetadataDictionary setter
    ''' keeps its own copy of the metadata.
    ''' </summary>
    Public Shared Function FromUserCreation(uc As UserCreation) As User
        Return New User With {
                .username = uc.username,
                .DisplayName = uc.DisplayName,
                .email = uc.email,
                .role = uc.role,
                .status = uc.status,
                .forcePasswordChange = uc.forcePasswordChange,
                .MetadataDictionary = uc.MetadataDictionary
            }
    End Function
End Class
End Namespace
