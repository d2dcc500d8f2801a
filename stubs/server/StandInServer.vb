' Stand-in for the Nexus web API server that the Nexus client talks to: an HttpListener on
' 127.0.0.1 that serves the client's routes from data kept in memory (seeded from seed.json),
' the update installer, and, through AiStandIn, the AI routes.
Imports System.Net.Sockets
Imports System.Threading

Public Class StandInServer
    Public Shared ReadOnly ApiRoots As String() = {"login", "refreshToken", "users", "projects", "recycleBinContents", "restoreFile", "recycleBin", "vars"}
    Public Shared ReadOnly Roles As String() = {"Admin", "Manager", "User"}
    Public Shared ReadOnly Statuses As String() = {"Probationary", "Active", "Suspended", "Inactive"}
    Public Shared ReadOnly Visibilities As String() = {"Active", "Restricted", "Archived", "Hidden"}

    Private ReadOnly _seedPath As String
    Private ReadOnly _gate As New Object()
    Private _listener As HttpListener
    Private _loop As Thread
    Private _data As NexusData
    Private _installerBytes As Byte()
    Private ReadOnly _ai As New AiStandIn()

    Public ReadOnly Property Port As Integer
    ''' <summary>Routes are served under this prefix, or under any prefix ending in the route.</summary>
    Public Property ApiPath As String = "/NexusAPI/v0.1.0"
    ''' <summary>The installer stand-in served at /installer/NexusSetup.exe; default: beside this assembly.</summary>
    Public Property InstallerPath As String
    Public ReadOnly Property Tokens As New TokenIssuer()

    ''' <summary>
    ''' port 0 picks a free port. seedPath Nothing uses seed.json beside this assembly.
    ''' </summary>
    Public Sub New(port As Integer, seedPath As String)
        If port = 0 Then
            Dim probe As New TcpListener(IPAddress.Loopback, 0)
            probe.Start()
            port = CType(probe.LocalEndpoint, IPEndPoint).Port
            probe.Stop()
        End If
        Me.Port = port
        Dim baseDir As String = Path.GetDirectoryName(GetType(StandInServer).Assembly.Location)
        _seedPath = If(String.IsNullOrEmpty(seedPath), Path.Combine(baseDir, "seed.json"), seedPath)
        InstallerPath = Path.Combine(baseDir, "NexusSetup.exe")
    End Sub

    ''' <summary>http://127.0.0.1:port/ (the AI routes answer under it too: BaseUrl &amp; "v1/responses").</summary>
    Public ReadOnly Property BaseUrl As String
        Get
            Return $"http://127.0.0.1:{Port}/"
        End Get
    End Property

    ''' <summary>BaseUrl without the closing slash, for the client's SiteURL (SiteURL &amp; ApiPath).</summary>
    Public ReadOnly Property SiteUrl As String
        Get
            Return BaseUrl.TrimEnd("/"c)
        End Get
    End Property

    Public ReadOnly Property InstallerUrl As String
        Get
            Return BaseUrl & "installer/NexusSetup.exe"
        End Get
    End Property

    Public Sub Start()
        _data = NexusData.Load(_seedPath)
        If File.Exists(InstallerPath) Then
            _installerBytes = File.ReadAllBytes(InstallerPath)
        Else
            Console.Error.WriteLine($"NexusServer: installer not found at {InstallerPath}; updates_v2 gets no hash.")
        End If
        PointUpdatesAtInstaller()

        _listener = New HttpListener()
        _listener.Prefixes.Add(BaseUrl)
        _listener.Prefixes.Add($"http://localhost:{Port}/")
        _listener.Start()
        _loop = New Thread(AddressOf AcceptLoop) With {.IsBackground = True, .Name = "NexusServer"}
        _loop.Start()
    End Sub

    Public Sub [Stop]()
        If _listener Is Nothing Then Return
        Try
            _listener.Stop()
            _listener.Close()
        Catch
        End Try
        _listener = Nothing
    End Sub

    ''' <summary>
    ''' Every updates_v2 entry gets this server's installer address and the SHA-256 of the bytes
    ''' served there.
    ''' </summary>
    Private Sub PointUpdatesAtInstaller()
        Dim rec As VarRecord = Nothing
        If Not _data.Vars.TryGetValue("updates_v2", rec) Then Return
        Dim entries = JArray.Parse(rec.value_json)
        Dim hash As String = If(_installerBytes Is Nothing, "", NexusData.Sha256Hex(_installerBytes))
        For Each entry As JObject In entries
            entry("InstallerUrl") = InstallerUrl
            entry("Sha256Hash") = hash
        Next
        rec.value_json = entries.ToString(Formatting.None)
    End Sub

    Private Sub AcceptLoop()
        Dim listener = _listener
        While listener IsNot Nothing AndAlso listener.IsListening
            Dim ctx As HttpListenerContext
            Try
                ctx = listener.GetContext()
            Catch
                Exit While
            End Try
            ThreadPool.QueueUserWorkItem(Sub() Handle(ctx))
        End While
    End Sub

    Private Sub Handle(ctx As HttpListenerContext)
        Dim reply As Reply
        Try
            Dim body As Byte()
            Using ms As New MemoryStream()
                ctx.Request.InputStream.CopyTo(ms)
                body = ms.ToArray()
            End Using
            Dim rawPath As String = ctx.Request.RawUrl.Split("?"c)(0)
            Dim segments = rawPath.Split({"/"c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(s) Uri.UnescapeDataString(s)).ToList()
            reply = Route(ctx.Request, segments, body)
        Catch ex As Exception When TypeOf ex Is ArgumentException OrElse TypeOf ex Is JsonException
            reply = Reply.Json(400, New JObject From {{"error", ex.Message}})
        Catch ex As Exception
            reply = Reply.Json(500, New JObject From {{"error", ex.Message}})
        End Try
        Try
            ctx.Response.StatusCode = reply.Status
            ctx.Response.ContentType = reply.ContentType
            ctx.Response.ContentLength64 = reply.Body.Length
            ctx.Response.OutputStream.Write(reply.Body, 0, reply.Body.Length)
            ctx.Response.OutputStream.Close()
        Catch
            ' The caller went away.
        End Try
    End Sub

    Private Function Route(request As HttpListenerRequest, segments As List(Of String), body As Byte()) As Reply
        Dim method As String = request.HttpMethod.ToUpperInvariant()

        ' AI routes: .../v1/audio/transcriptions, .../v1/responses, .../v1/chat/completions
        Dim v1 As Integer = segments.LastIndexOf("v1")
        If v1 >= 0 AndAlso method = "POST" Then
            Dim tail As String = String.Join("/", segments.Skip(v1 + 1))
            Select Case tail
                Case "audio/transcriptions"
                    Return Reply.Json(200, _ai.Transcribe(Multipart.Parse(request.ContentType, body)))
                Case "responses"
                    Return Reply.Json(200, _ai.Respond(JObject.Parse(Encoding.UTF8.GetString(body))))
                Case "chat/completions"
                    Return Reply.Json(200, _ai.ChatComplete(JObject.Parse(Encoding.UTF8.GetString(body))))
            End Select
        End If

        ' The updater downloads the installer without a token.
        If segments.Count >= 2 AndAlso segments(segments.Count - 2) = "installer" AndAlso method = "GET" Then
            If _installerBytes Is Nothing Then Return Reply.Json(404, New JObject From {{"error", "no installer"}})
            Return New Reply With {.Status = 200, .ContentType = "application/octet-stream", .Body = _installerBytes}
        End If

        Dim r As List(Of String) = ApiRoute(segments)
        If r Is Nothing Then Return NotFound()

        If r(0) = "login" AndAlso method = "POST" AndAlso r.Count = 1 Then
            SyncLock _gate
                Return Login(ReadJson(body))
            End SyncLock
        End If

        ' Everything else needs a valid bearer token of a user that still exists.
        Dim auth As String = If(request.Headers("Authorization"), "")
        Dim token As String = If(auth.StartsWith("Bearer ", StringComparison.OrdinalIgnoreCase), auth.Substring(7).Trim(), "")
        Dim claims = Tokens.Validate(token)
        SyncLock _gate
            Dim caller As UserRecord = If(claims Is Nothing, Nothing, _data.Users.FirstOrDefault(Function(u) u.userId = CInt(claims("userId"))))
            If caller Is Nothing Then Return Reply.Json(401, New JObject From {{"error", "missing, invalid or expired token"}})
            Return Dispatch(method, r, body, request.ContentType, caller)
        End SyncLock
    End Function

    ''' <summary>
    ''' The route's own segments: what follows ApiPath, or else what starts at the first known
    ''' route word. Nothing when neither is found.
    ''' </summary>
    Private Function ApiRoute(segments As List(Of String)) As List(Of String)
        Dim prefix = ApiPath.Split({"/"c}, StringSplitOptions.RemoveEmptyEntries)
        If segments.Count > prefix.Length AndAlso prefix.SequenceEqual(segments.Take(prefix.Length)) Then
            Return segments.Skip(prefix.Length).ToList()
        End If
        Dim i As Integer = segments.FindIndex(Function(s) ApiRoots.Contains(s))
        Return If(i < 0, Nothing, segments.Skip(i).ToList())
    End Function

    Private Function Dispatch(method As String, r As List(Of String), body As Byte(), contentType As String, caller As UserRecord) As Reply
        Dim n As Integer = r.Count
        Dim id As Integer
        Select Case r(0)
            Case "refreshToken"
                If method = "POST" AndAlso n = 1 Then Return RefreshToken(caller)
            Case "users"
                If n = 1 AndAlso method = "GET" Then Return Reply.Json(200, New JArray(_data.Users.Select(AddressOf UserJson)))
                If n = 1 AndAlso method = "POST" Then Return CreateUser(ReadJson(body), caller)
                If n = 2 AndAlso Integer.TryParse(r(1), id) Then
                    If method = "PUT" Then Return UpdateUser(id, ReadJson(body), caller)
                    If method = "DELETE" Then Return DeleteUser(id, caller)
                End If
            Case "projects"
                If n = 1 AndAlso method = "GET" Then Return Reply.Json(200, New JArray(VisibleProjects(caller).Select(AddressOf ProjectJson)))
                If n = 1 AndAlso method = "POST" Then Return CreateProject(ReadJson(body))
                If n >= 2 AndAlso Integer.TryParse(r(1), id) Then
                    Dim project = _data.Projects.FirstOrDefault(Function(p) p.projectId = id)
                    If project Is Nothing Then Return NotFound("no such project")
                    If n = 2 AndAlso method = "GET" Then
                        If Not VisibleProjects(caller).Contains(project) Then Return Reply.Json(403, New JObject From {{"error", "not assigned to this project"}})
                        Return Reply.Json(200, ProjectJson(project))
                    End If
                    If n = 2 AndAlso method = "PUT" Then
                        NexusData.ApplyProject(project, ReadJson(body))
                        Return Reply.Json(200, ProjectJson(project))
                    End If
                    If n = 3 AndAlso r(2) = "visibility" AndAlso method = "PUT" Then Return SetVisibility(project, ReadJson(body))
                    If n = 3 AndAlso r(2) = "files" AndAlso method = "GET" Then
                        Return Reply.Json(200, New JArray(_data.Files.Where(Function(f) f.projectId = id).Select(AddressOf FileJson)))
                    End If
                    If n = 5 AndAlso r(2) = "sections" AndAlso r(4) = "files" AndAlso method = "POST" Then Return UploadFile(project, r(3), contentType, body, caller)
                    If n >= 4 AndAlso r(2) = "files" Then
                        Dim file = _data.Files.FirstOrDefault(Function(f) f.projectId = id AndAlso f.fileId = r(3))
                        If file Is Nothing Then Return NotFound("no such file")
                        If n = 4 AndAlso method = "GET" Then Return New Reply With {.Status = 200, .ContentType = "application/octet-stream", .Body = file.bytes}
                        If n = 4 AndAlso method = "DELETE" Then Return RecycleFile(file, caller)
                        If n = 5 AndAlso r(4) = "update" AndAlso method = "PUT" Then Return UpdateFile(file, ReadJson(body), caller)
                    End If
                End If
            Case "recycleBinContents"
                If n = 1 AndAlso method = "GET" Then Return Reply.Json(200, New JArray(_data.RecycleBin.Select(AddressOf RecycledJson)))
            Case "restoreFile"
                If n = 2 AndAlso method = "PUT" Then Return RestoreFile(r(1))
            Case "recycleBin"
                If n = 3 AndAlso r(2) = "permanent" AndAlso method = "DELETE" Then Return PurgeFile(r(1))
            Case "vars"
                If n = 2 AndAlso method = "GET" Then
                    Dim v As VarRecord = Nothing
                    If Not _data.Vars.TryGetValue(r(1), v) Then Return NotFound("no such variable")
                    Return Reply.Json(200, VarJson(v))
                End If
                If n = 2 AndAlso method = "PUT" Then Return PutVar(r(1), ReadJson(body))
        End Select
        Return NotFound()
    End Function

#Region "Sign-in"
    Private Function Login(body As JObject) As Reply
        Dim username As String = CStr(body("username"))
        Dim user = _data.Users.FirstOrDefault(Function(u) String.Equals(u.username, username, StringComparison.OrdinalIgnoreCase))
        If user Is Nothing Then Return Refused("BADUSER")
        If NexusData.Sha256Hex(If(CStr(body("password")), "")) <> user.passwordSha256 Then Return Refused("BADPASS")
        Dim refusal = StatusRefusal(user)
        If refusal IsNot Nothing Then Return refusal
        Return Reply.Json(200, New JObject From {{"token", Tokens.Issue(user)}})
    End Function

    Private Function RefreshToken(caller As UserRecord) As Reply
        Dim refusal = StatusRefusal(caller)
        If refusal IsNot Nothing Then Return refusal
        Return Reply.Json(200, New JObject From {{"newToken", Tokens.Issue(caller)}})
    End Function

    Private Shared Function StatusRefusal(user As UserRecord) As Reply
        If user.status = "Suspended" Then Return Refused("SUSP")
        If user.status = "Inactive" Then Return Refused("DEAD")
        Return Nothing
    End Function

    Private Shared Function Refused(code As String) As Reply
        Return Reply.Json(403, New JObject From {{"code", code}})
    End Function
#End Region

#Region "Users"
    Private Function UserJson(u As UserRecord) As JObject
        Return New JObject From {
            {"userId", u.userId}, {"username", u.username}, {"email", u.email}, {"DisplayName", u.DisplayName},
            {"role", u.role}, {"status", u.status}, {"forcePasswordChange", u.forcePasswordChange},
            {"Projects", New JArray(_data.Projects.Where(Function(p) p.Users.Contains(u.userId)).Select(Function(p) p.projectId))},
            {"Metadata", u.metadata.ToString(Formatting.None)}
        }
    End Function

    Private Function CreateUser(body As JObject, caller As UserRecord) As Reply
        If caller.role <> "Admin" AndAlso caller.role <> "Manager" Then Return Forbidden("only Admin or Manager can add users")
        Dim user As New UserRecord With {.userId = _data.Users.Select(Function(u) u.userId).DefaultIfEmpty(0).Max() + 1}
        If String.IsNullOrWhiteSpace(CStr(body("username"))) Then Return BadRequest("username is required")
        If String.IsNullOrEmpty(CStr(body("password"))) Then Return BadRequest("password is required")
        Dim problem = ApplyUser(user, body, caller)
        If problem IsNot Nothing Then Return problem
        If user.role Is Nothing Then user.role = "User"
        If user.status Is Nothing Then user.status = "Probationary"
        _data.Users.Add(user)
        Return Reply.Json(201, UserJson(user))
    End Function

    Private Function UpdateUser(id As Integer, body As JObject, caller As UserRecord) As Reply
        Dim user = _data.Users.FirstOrDefault(Function(u) u.userId = id)
        If user Is Nothing Then Return NotFound("no such user")
        ' Users change only themselves (the forced password change); Managers also edit Users.
        Dim allowed = caller.role = "Admin" OrElse caller.userId = id OrElse (caller.role = "Manager" AndAlso user.role = "User")
        If Not allowed Then Return Forbidden("not allowed to edit this user")
        Dim problem = ApplyUser(user, body, caller)
        If problem IsNot Nothing Then Return problem
        Return Reply.Json(200, UserJson(user))
    End Function

    ''' <summary>
    ''' Copies the given fields of a UserCreation body. Null or empty fields keep their value (the
    ''' forced password change sends only id, name, email and password); a password is stored as
    ''' its SHA-256; metadata keys are merged in.
    ''' </summary>
    Private Function ApplyUser(user As UserRecord, body As JObject, caller As UserRecord) As Reply
        Dim text = Function(name As String) CStr(body(name))
        Dim username = text("username")
        If Not String.IsNullOrWhiteSpace(username) Then
            username = username.Trim().ToLowerInvariant()
            If _data.Users.Any(Function(u) u IsNot user AndAlso String.Equals(u.username, username, StringComparison.OrdinalIgnoreCase)) Then
                Return Reply.Json(409, New JObject From {{"error", "username already exists"}})
            End If
            user.username = username
        End If
        If Not String.IsNullOrEmpty(text("role")) Then
            If Not Roles.Contains(text("role")) Then Return BadRequest("unknown role")
            If caller.role = "Manager" AndAlso text("role") <> "User" AndAlso text("role") <> user.role Then Return Forbidden("Managers may only assign the User role")
            user.role = text("role")
        End If
        If Not String.IsNullOrEmpty(text("status")) Then
            If Not Statuses.Contains(text("status")) Then Return BadRequest("unknown status")
            user.status = text("status")
        End If
        If Not String.IsNullOrEmpty(text("email")) Then user.email = text("email")
        If Not String.IsNullOrEmpty(text("DisplayName")) Then user.DisplayName = text("DisplayName")
        If Not String.IsNullOrEmpty(text("password")) Then user.passwordSha256 = NexusData.Sha256Hex(text("password"))
        If body("forcePasswordChange") IsNot Nothing AndAlso body("forcePasswordChange").Type = JTokenType.Boolean Then
            user.forcePasswordChange = CBool(body("forcePasswordChange"))
        End If
        Dim meta = If(TryCast(body("metadata"), JObject), TryCast(body("MetadataDictionary"), JObject))
        If meta IsNot Nothing Then
            For Each prop In meta.Properties()
                user.metadata(prop.Name) = prop.Value
            Next
        End If
        Return Nothing
    End Function

    Private Function DeleteUser(id As Integer, caller As UserRecord) As Reply
        If caller.role <> "Admin" Then Return Forbidden("only Admin can delete users")
        Dim user = _data.Users.FirstOrDefault(Function(u) u.userId = id)
        If user Is Nothing Then Return NotFound("no such user")
        _data.Users.Remove(user)
        For Each p In _data.Projects
            p.Users.Remove(id)
        Next
        Return Reply.Json(200, New JObject From {{"deleted", id}})
    End Function
#End Region

#Region "Projects"
    ''' <summary>
    ''' Admins and Managers see every project ("All Jobs"); a User sees the projects assigned to
    ''' them that are not Hidden ("My Jobs").
    ''' </summary>
    Private Function VisibleProjects(caller As UserRecord) As List(Of ProjectRecord)
        If caller.role = "Admin" OrElse caller.role = "Manager" Then Return _data.Projects.ToList()
        Return _data.Projects.Where(Function(p) p.Users.Contains(caller.userId) AndAlso p.visibility <> "Hidden").ToList()
    End Function

    Private Function ProjectJson(p As ProjectRecord) As JObject
        Return New JObject From {
            {"projectId", p.projectId}, {"projectName", p.projectName}, {"Description", p.Description},
            {"Client", p.Client}, {"DueDate", p.DueDate}, {"Status", p.Status}, {"Duration", p.Duration},
            {"language", p.language}, {"Layout", p.Layout}, {"rootFolder", p.rootFolder},
            {"Users", New JArray(p.Users.Select(Function(u) New JObject From {{"UserId", u}}))},
            {"metadata", p.metadata}, {"visibility", p.visibility}
        }
    End Function

    Private Function CreateProject(body As JObject) As Reply
        If String.IsNullOrWhiteSpace(CStr(body("projectName"))) Then Return BadRequest("projectName is required")
        Dim project As New ProjectRecord With {.projectId = _data.Projects.Select(Function(p) p.projectId).DefaultIfEmpty(0).Max() + 1, .visibility = "Active"}
        project.rootFolder = $"/projects/{project.projectId}"
        NexusData.ApplyProject(project, body)
        If Not Visibilities.Contains(project.visibility) Then Return BadRequest("unknown visibility")
        _data.Projects.Add(project)
        Return Reply.Json(201, ProjectJson(project))
    End Function

    Private Function SetVisibility(project As ProjectRecord, body As JObject) As Reply
        Dim visibility As String = CStr(body("visibility"))
        If Not Visibilities.Contains(visibility) Then Return BadRequest("visibility must be Active, Restricted, Archived or Hidden")
        project.visibility = visibility
        Return Reply.Json(200, ProjectJson(project))
    End Function
#End Region

#Region "Files"
    Private Function FileJson(f As FileRecord) As JObject
        Return New JObject From {
            {"fileId", f.fileId}, {"projectId", f.projectId}, {"metadata", f.metadata.ToString(Formatting.None)},
            {"physical_file_name", f.physical_file_name}, {"logical_file_name", f.logical_file_name},
            {"created_by", f.created_by}, {"modified_by", f.modified_by},
            {"created_at", f.created_at}, {"updated_at", f.updated_at}
        }
    End Function

    ''' <summary>
    ''' Stores the "file" part; the section from the path goes into the file's metadata as
    ''' SectionName, which is how the client places files in the layout.
    ''' </summary>
    Private Function UploadFile(project As ProjectRecord, section As String, contentType As String, body As Byte(), caller As UserRecord) As Reply
        Dim part = Multipart.Parse(contentType, body).FirstOrDefault(Function(p) p.Name = "file")
        If part Is Nothing OrElse String.IsNullOrEmpty(part.FileName) Then Return BadRequest("multipart part ""file"" with a file name is required")
        Dim now = DateTime.UtcNow
        Dim rec As New FileRecord With {
            .fileId = Guid.NewGuid().ToString(), .projectId = project.projectId,
            .physical_file_name = Path.GetFileName(part.FileName), .bytes = part.Data,
            .created_by = caller.userId, .modified_by = caller.userId, .created_at = now, .updated_at = now}
        rec.logical_file_name = rec.fileId & Path.GetExtension(rec.physical_file_name)
        rec.metadata("SectionName") = section
        _data.Files.Add(rec)
        Return Reply.Json(201, FileJson(rec))
    End Function

    ''' <summary>
    ''' Replaces the file's metadata with the SendFile body's "metadata" object; names and the
    ''' modifier are updated too.
    ''' </summary>
    Private Function UpdateFile(file As FileRecord, body As JObject, caller As UserRecord) As Reply
        Dim meta = If(TryCast(body("metadata"), JObject), TryCast(body("MetadataDictionary"), JObject))
        If meta Is Nothing AndAlso body("metadata")?.Type = JTokenType.String Then meta = JObject.Parse(CStr(body("metadata")))
        If meta Is Nothing Then Return BadRequest("metadata object is required")
        file.metadata = meta
        If Not String.IsNullOrWhiteSpace(CStr(body("physical_file_name"))) Then file.physical_file_name = CStr(body("physical_file_name"))
        file.modified_by = caller.userId
        file.updated_at = DateTime.UtcNow
        Return Reply.Json(200, FileJson(file))
    End Function

    Private Function RecycleFile(file As FileRecord, caller As UserRecord) As Reply
        _data.Files.Remove(file)
        Dim item As New RecycledFile With {.recycle_id = _data.NextRecycleId, .file = file, .deleted_by = caller.userId, .deleted_at = DateTime.UtcNow}
        _data.NextRecycleId += 1
        _data.RecycleBin.Add(item)
        Return Reply.Json(200, RecycledJson(item))
    End Function

    Private Function RecycledJson(item As RecycledFile) As JObject
        Dim f = item.file
        Return New JObject From {
            {"recycle_id", item.recycle_id}, {"fileId", f.fileId}, {"projectId", f.projectId},
            {"metadata", f.metadata.ToString(Formatting.None)},
            {"physical_file_name", f.physical_file_name}, {"logical_file_name", f.logical_file_name},
            {"created_by", f.created_by}, {"deleted_by", item.deleted_by},
            {"created_at", f.created_at}, {"deleted_at", item.deleted_at},
            {"projectName", _data.Projects.FirstOrDefault(Function(p) p.projectId = f.projectId)?.projectName},
            {"deletedByUsername", _data.Users.FirstOrDefault(Function(u) u.userId = item.deleted_by)?.username}
        }
    End Function

    Private Function RestoreFile(fileId As String) As Reply
        Dim item = _data.RecycleBin.FirstOrDefault(Function(b) b.file.fileId = fileId)
        If item Is Nothing Then Return NotFound("file is not in the recycle bin")
        If Not _data.Projects.Any(Function(p) p.projectId = item.file.projectId) Then Return Reply.Json(409, New JObject From {{"error", "the file's project no longer exists"}})
        _data.RecycleBin.Remove(item)
        _data.Files.Add(item.file)
        Return Reply.Json(200, FileJson(item.file))
    End Function

    Private Function PurgeFile(fileId As String) As Reply
        Dim item = _data.RecycleBin.FirstOrDefault(Function(b) b.file.fileId = fileId)
        If item Is Nothing Then Return NotFound("file is not in the recycle bin")
        _data.RecycleBin.Remove(item)
        Return Reply.Json(200, New JObject From {{"deleted", fileId}})
    End Function
#End Region

#Region "Global variables"
    Private Function VarJson(v As VarRecord) As JObject
        Return New JObject From {
            {"key_name", v.key_name}, {"value_json", v.value_json}, {"description", v.description},
            {"created_at", v.created_at}, {"updated_at", v.updated_at}
        }
    End Function

    ''' <summary>
    ''' Creates or replaces a variable from a GlobalVariable body. value_json may be JSON text or
    ''' JSON itself; the "$type"/"$values" wrappers the client writes with TypeNameHandling.Auto are
    ''' dropped so the stored value is plain JSON.
    ''' </summary>
    Private Function PutVar(key As String, body As JObject) As Reply
        Dim value = body("value_json")
        If value Is Nothing OrElse value.Type = JTokenType.Null Then Return BadRequest("value_json is required")
        If value.Type = JTokenType.String Then
            Try
                value = JToken.Parse(CStr(value))
            Catch ex As JsonReaderException
                Return BadRequest("value_json is not JSON")
            End Try
        End If
        Dim now = DateTime.UtcNow
        Dim v As VarRecord = Nothing
        If Not _data.Vars.TryGetValue(key, v) Then
            v = New VarRecord With {.key_name = key, .created_at = now}
            _data.Vars(key) = v
        End If
        v.value_json = StripTypeNames(value).ToString(Formatting.None)
        If body("description") IsNot Nothing AndAlso body("description").Type = JTokenType.String Then v.description = CStr(body("description"))
        v.updated_at = now
        Return Reply.Json(200, VarJson(v))
    End Function

    Private Shared Function StripTypeNames(token As JToken) As JToken
        Dim o = TryCast(token, JObject)
        If o IsNot Nothing Then
            If o("$values") IsNot Nothing Then Return StripTypeNames(o("$values"))
            Dim copy As New JObject()
            For Each prop In o.Properties()
                If prop.Name <> "$type" Then copy(prop.Name) = StripTypeNames(prop.Value)
            Next
            Return copy
        End If
        Dim a = TryCast(token, JArray)
        If a IsNot Nothing Then Return New JArray(a.Select(AddressOf StripTypeNames))
        Return token
    End Function
#End Region

#Region "Replies"
    Private Shared Function ReadJson(body As Byte()) As JObject
        Dim text = Encoding.UTF8.GetString(body)
        Return If(String.IsNullOrWhiteSpace(text), New JObject(), JObject.Parse(text))
    End Function

    Private Shared Function NotFound(Optional message As String = "no such route") As Reply
        Return Reply.Json(404, New JObject From {{"error", message}})
    End Function

    Private Shared Function BadRequest(message As String) As Reply
        Return Reply.Json(400, New JObject From {{"error", message}})
    End Function

    Private Shared Function Forbidden(message As String) As Reply
        Return Reply.Json(403, New JObject From {{"error", message}})
    End Function
#End Region
End Class

Public Class Reply
    Public Status As Integer
    Public ContentType As String
    Public Body As Byte()

    Public Shared Function Json(status As Integer, value As JToken) As Reply
        Return New Reply With {.Status = status, .ContentType = "application/json; charset=utf-8", .Body = Encoding.UTF8.GetBytes(value.ToString(Formatting.None))}
    End Function
End Class
