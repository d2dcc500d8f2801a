' Maps a JSON record with snake_case keys onto properties through JsonProperty names; ValueJson is
' typed Object, so any JSON value fits.
Imports Newtonsoft.Json

Namespace Nexus
Public Class GlobalVariable
    <JsonProperty("key_name")>
    Public Property KeyName As String

    <JsonProperty("value_json")>
    Public Property ValueJson As Object

    <JsonProperty("description")>
    Public Property Description As String

    <JsonProperty("created_at")>
    Public Property CreatedAt As Date

    <JsonProperty("updated_at")>
    Public Property UpdatedAt As Date
End Class
End Namespace
