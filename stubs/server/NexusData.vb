' Stand-in for the Nexus web API server: the records it keeps in memory (users, projects, files,
' recycle bin, global variables), loaded from the seed file and changed by the API calls.
Imports System.Security.Cryptography

Public Class UserRecord
    Public userId As Integer
    Public username As String
    Public email As String
    Public DisplayName As String
    Public role As String
    Public status As String
    Public passwordSha256 As String
    Public forcePasswordChange As Boolean
    Public metadata As New JObject()
End Class

Public Class ProjectRecord
    Public projectId As Integer
    Public projectName As String
    Public Description As String
    Public Client As String
    Public DueDate As Date
    Public Status As String
    Public Duration As String
    Public language As String
    ' Layout and metadata are kept as the JSON text the client reads back.
    Public Layout As String
    Public rootFolder As String
    Public Users As New List(Of Integer)
    Public metadata As String
    Public visibility As String
End Class

Public Class FileRecord
    Public fileId As String
    Public projectId As Integer
    Public metadata As New JObject()
    Public physical_file_name As String
    Public logical_file_name As String
    Public created_by As Integer
    Public modified_by As Integer
    Public created_at As Date
    Public updated_at As Date
    Public bytes As Byte()
End Class

Public Class RecycledFile
    Public recycle_id As Integer
    Public file As FileRecord
    Public deleted_by As Integer
    Public deleted_at As Date
End Class

Public Class VarRecord
    Public key_name As String
    Public value_json As String
    Public description As String
    Public created_at As Date
    Public updated_at As Date
End Class

Public Class NexusData
    Public ReadOnly Users As New List(Of UserRecord)
    Public ReadOnly Projects As New List(Of ProjectRecord)
    Public ReadOnly Files As New List(Of FileRecord)
    Public ReadOnly RecycleBin As New List(Of RecycledFile)
    Public ReadOnly Vars As New Dictionary(Of String, VarRecord)(StringComparer.OrdinalIgnoreCase)
    Public NextRecycleId As Integer = 1

    ''' <summary>
    ''' Lower-case hex SHA-256 of the UTF-8 text, the same form as the client's ComputeSha256Hash.
    ''' </summary>
    Public Shared Function Sha256Hex(text As String) As String
        Return Sha256Hex(Encoding.UTF8.GetBytes(text))
    End Function

    Public Shared Function Sha256Hex(bytes As Byte()) As String
        Using sha = SHA256.Create()
            Return String.Concat(sha.ComputeHash(bytes).Select(Function(b) b.ToString("x2")))
        End Using
    End Function

    Public Shared Function Load(seedPath As String) As NexusData
        Dim data As New NexusData()
        Dim seed As JObject = JObject.Parse(File.ReadAllText(seedPath))
        Dim now As Date = DateTime.UtcNow

        For Each u As JObject In If(seed("users"), New JArray())
            data.Users.Add(New UserRecord With {
                .userId = CInt(u("userId")),
                .username = CStr(u("username")),
                .email = CStr(u("email")),
                .DisplayName = CStr(u("DisplayName")),
                .role = CStr(u("role")),
                .status = CStr(u("status")),
                .passwordSha256 = CStr(u("passwordSha256")).ToLowerInvariant(),
                .forcePasswordChange = If(u("forcePasswordChange")?.ToObject(Of Boolean)(), False),
                .metadata = If(TryCast(u("metadata"), JObject), New JObject())})
        Next

        For Each p As JObject In If(seed("projects"), New JArray())
            Dim project As New ProjectRecord()
            project.projectId = CInt(p("projectId"))
            project.rootFolder = $"/projects/{project.projectId}"
            ApplyProject(project, p)
            data.Projects.Add(project)
            For Each f As JObject In If(p("files"), New JArray())
                Dim rec As New FileRecord With {
                    .fileId = If(CStr(f("fileId")), Guid.NewGuid().ToString()),
                    .projectId = project.projectId,
                    .metadata = If(TryCast(f("metadata"), JObject), New JObject()),
                    .physical_file_name = CStr(f("name")),
                    .created_by = CInt(f("created_by")),
                    .modified_by = CInt(f("created_by")),
                    .created_at = now,
                    .updated_at = now}
                rec.logical_file_name = rec.fileId & Path.GetExtension(rec.physical_file_name)
                If f("text") IsNot Nothing Then
                    rec.bytes = Encoding.UTF8.GetBytes(CStr(f("text")))
                ElseIf f("wavSeconds") IsNot Nothing Then
                    rec.bytes = MakeWav(CDbl(f("wavSeconds")))
                Else
                    rec.bytes = New Byte() {}
                End If
                data.Files.Add(rec)
            Next
        Next

        For Each v As JProperty In If(TryCast(seed("vars"), JObject), New JObject()).Properties()
            Dim o As JObject = v.Value
            data.Vars(v.Name) = New VarRecord With {
                .key_name = v.Name,
                .value_json = o("value").ToString(Formatting.None),
                .description = CStr(o("description")),
                .created_at = now,
                .updated_at = now}
        Next
        Return data
    End Function

    ''' <summary>
    ''' Copies the fields present in a project body (seed entry, POST or PUT) onto the record. Layout
    ''' and metadata may come as objects or as JSON text; both are kept as text. Absent or null fields
    ''' leave the record as it was.
    ''' </summary>
    Public Shared Sub ApplyProject(project As ProjectRecord, body As JObject)
        Dim has = Function(name As String) body(name) IsNot Nothing AndAlso body(name).Type <> JTokenType.Null
        If has("projectName") Then project.projectName = CStr(body("projectName"))
        If has("Description") Then project.Description = CStr(body("Description"))
        If has("Client") Then project.Client = CStr(body("Client"))
        If has("DueDate") Then project.DueDate = body("DueDate").ToObject(Of Date)()
        If has("Status") Then project.Status = CStr(body("Status"))
        If has("Duration") Then project.Duration = CStr(body("Duration"))
        If has("language") Then project.language = CStr(body("language"))
        If has("Layout") Then project.Layout = AsJsonText(body("Layout"))
        If has("metadata") Then project.metadata = AsJsonText(body("metadata"))
        If has("visibility") Then project.visibility = CStr(body("visibility"))
        If has("Users") Then
            project.Users = body("Users").Select(Function(u) If(u.Type = JTokenType.Object, CInt(CType(u, JObject).GetValue("UserId", StringComparison.OrdinalIgnoreCase)), CInt(u))).Distinct().ToList()
        End If
    End Sub

    ''' <summary>
    ''' A JSON string is taken as already being JSON text; any other token is written out compactly.
    ''' </summary>
    Public Shared Function AsJsonText(token As JToken) As String
        If token.Type = JTokenType.String Then Return CStr(token)
        Return token.ToString(Formatting.None)
    End Function

    ''' <summary>
    ''' 16-bit mono 16 kHz WAV of the given length: a tone whose pitch steps every second, so the
    ''' audio is real and its length can be read from its header.
    ''' </summary>
    Public Shared Function MakeWav(seconds As Double) As Byte()
        Const rate As Integer = 16000
        Dim samples As Integer = CInt(seconds * rate)
        Using ms As New MemoryStream(), w As New BinaryWriter(ms)
            w.Write(Encoding.ASCII.GetBytes("RIFF")) : w.Write(36 + samples * 2) : w.Write(Encoding.ASCII.GetBytes("WAVE"))
            w.Write(Encoding.ASCII.GetBytes("fmt ")) : w.Write(16) : w.Write(CShort(1)) : w.Write(CShort(1))
            w.Write(rate) : w.Write(rate * 2) : w.Write(CShort(2)) : w.Write(CShort(16))
            w.Write(Encoding.ASCII.GetBytes("data")) : w.Write(samples * 2)
            For i As Integer = 0 To samples - 1
                Dim pitch As Double = 220 + 40 * ((i \ rate) Mod 7)
                w.Write(CShort(Math.Round(6000 * Math.Sin(2 * Math.PI * pitch * i / rate))))
            Next
            w.Flush()
            Return ms.ToArray()
        End Using
    End Function
End Class
