Imports System.Net
Imports System.Net.Http
Imports System.Text
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Net.Http.Headers

Namespace Nexus
Partial Public Class Form1
    Inherits Form

    Private Async Sub btn_LogInOut_Click(sender As Object, e As EventArgs) Handles btn_LogInOut.Click
        ' The button caption doubles as the signed-in state, so these literals must stay identical
        ' to the ones assigned on sign-in and sign-out below.
        If btn_LogInOut.Text = "Login" Then
            Me.Cursor = Cursors.WaitCursor

            Dim LoggingInBar As New TextOverlayToolStripProgressBar
            LoggingInBar.ForeColor = Color.Black
            LoggingInBar.BackColor = Color.SlateGray
            LoggingInBar.BarColor = Color.LimeGreen
            LoggingInBar.AutoSize = AutoSizeMode.GrowAndShrink
            LoggingInBar.Minimum = 0
            LoggingInBar.Maximum = 100
            LoggingInBar.Width = 200
            LoggingInBar.TextAlign = ContentAlignment.MiddleCenter
            LoggingInBar.Style = ProgressBarStyle.Marquee
            LoggingInBar.Text = "Logging in..."

            Status_Main.Items.Add(LoggingInBar)
            btn_LogInOut.Enabled = False
            ' Create HttpClient instance
            Dim httpClient As New HttpClient()

            ' Define login credentials
            Dim loginData = New With {.username = txt_Username.Text.ToLower, .password = txt_Password.Text}

            ' Serialize login data to JSON
            Dim content As New StringContent(JsonConvert.SerializeObject(loginData), Encoding.UTF8, "application/json")
            btn_LogInOut.Enabled = False
            Try
                ' Send POST request to login endpoint
                Dim response As HttpResponseMessage = Await httpClient.PostAsync($"{SiteURL}{ApiPath}/login", content)

                ' Check if the request was successful (status code 200)
                If response.IsSuccessStatusCode Then
                    ' The hash of the entered password is taken here so it can be handed to the
                    ' forced password-change dialog further down.
                    hashed = ComputeSha256Hash(txt_Password.Text)
                    ' Response was successful, parse the JSON response
                    Dim data As Dictionary(Of String, Object) = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(Await response.Content.ReadAsStringAsync())
                    ' Login successful, get the token from the response data

                    Dim token As String = data("token").ToString()
                    ' The token is kept even if its payload cannot be read, because the sign-in
                    ' below completes for any success status.
                    SavedToken = token
                    ' Split the token by its three periods to separate the header, payload, and signature
                    Dim tokensplitter As String() = token.Split(".")
                    ' Check if the token has the expected format (header, payload, and signature)
                    If tokensplitter.Length = 3 Then
                        Dim payload As String = tokensplitter(1) ' Payload is the second part of the token

                        ' Decode the base64 URL encoded payload
                        payload = payload.Replace("-", "+").Replace("_", "/")
                        ' Base64 needs a length that is a multiple of 4. A 10-character segment
                        ' gets (4 - 2) Mod 4 = 2 "=" added to make 12, and a 12-character one gets
                        ' (4 - 0) Mod 4 = 0.
                        payload = payload.PadRight(payload.Length + (4 - payload.Length Mod 4) Mod 4, "="c)

                        ' Malformed payload text makes this throw, and the outer Catch reports it
                        ' as an error.
                        Dim bytes As Byte() = Convert.FromBase64String(payload)
                        Dim decodedPayload As String = Encoding.UTF8.GetString(bytes)
                        ' Now you have the decoded payload, you can access any claims or data within it
                        ' For example, if the payload contains a user ID claim, you can access it like this:
                        Dim payloadData As Dictionary(Of String, Object) = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(decodedPayload)
                        ' Collects role and status for the second line of the welcome label, e.g.
                        ' "Admin (Active)", or "(Active)" when no role claim is present.
                        Dim rawRoleString As String = ""
                        If payloadData.ContainsKey("exp") Then
                            ' Assuming payloadData is a dictionary containing the token's payload data
                            Dim expiration As Long = Convert.ToInt64(payloadData("exp"))

                            ' Convert seconds to DateTime
                            Dim expirationTime As DateTimeOffset = DateTimeOffset.FromUnixTimeSeconds(expiration)

                            ' Convert expiration time to local time and calculate duration until expiration
                            Dim durationUntilExpiration As TimeSpan = expirationTime.ToLocalTime() - DateTimeOffset.Now

                            ' Trigger event 1 minute before expiration
                            Dim earlyTriggerTimer As New Timer()
                            RenewSessionTimer = earlyTriggerTimer
                            ' The tick fires one minute before expiry. A token expiring in 15
                            ' minutes gives 900000 - 60000 = 840000 ms.
                            earlyTriggerTimer.Interval = CInt(durationUntilExpiration.TotalMilliseconds - 60000)
                            AddHandler earlyTriggerTimer.Tick, AddressOf RenewSessionTimer_Tick
                            earlyTriggerTimer.Start()
                        End If
                        ' When the service flags a required password change, the user must finish
                        ' it before signing in.
                        If payloadData.ContainsKey("forcePasswordChange") AndAlso Convert.ToBoolean(payloadData("forcePasswordChange")) Then
                            Status_Main.Items.Remove(LoggingInBar)
                            MsgBox("You need to change your password.", vbExclamation, "Password Change Required")
                            Dim frmChangePass As New PassChange(True, hashed)
                            ' Cancelling leaves the form in the Login state. Exit Sub skips the
                            ' shared cleanup at the end, so the button and cursor are restored
                            ' here.
                            If frmChangePass.ShowDialog <> DialogResult.OK Then
                                btn_LogInOut.Enabled = True
                                Me.Cursor = Cursors.Default
                                Exit Sub
                            Else
                                ' The new password comes from the dialog. The id, name and email
                                ' come from the token's claims.
                                Dim userdata As New UserCreation With {.userId = Convert.ToInt32(payloadData("userId")), .username = loginData.username, .DisplayName = Convert.ToString(payloadData("DisplayName")), .email = Convert.ToString(payloadData("email")), .password = frmChangePass.NewPassword}
                                ' A failed update is reported but does not stop the sign-in.
                                ' Execution continues to the claim handling below.
                                Try
                                    ' Set authorization header with JWT token
                                    httpClient.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Bearer", token)

                                    ' Serialize updated user data to JSON
                                    Dim ChangePassContent As New StringContent(JsonConvert.SerializeObject(userdata), Encoding.UTF8, "application/json")

                                    ' Send PUT request to update user
                                    Dim ChangePassResponse As HttpResponseMessage = Await httpClient.PutAsync($"{SiteURL}{ApiPath}/users/{userdata.userId}", ChangePassContent)

                                    ' Check if the request was successful (status code 200)
                                    If ChangePassResponse.IsSuccessStatusCode Then
                                        Status_Main.Items.Remove(LoggingInBar)
                                        TimedMessage(Status_Main, "User " & userdata.username & " updated successfully!", 10000)
                                        MsgBox("Your password was changed successfully.", vbInformation, "Success!")
                                        Me.Cursor = Cursors.Default
                                    Else
                                        Status_Main.Items.Remove(LoggingInBar)
                                        TimedMessage(Status_Main, $"Server Error: {ChangePassResponse.ReasonPhrase}", 10000)
                                        Me.Cursor = Cursors.Default
                                    End If
                                Catch ex As Exception
                                    Status_Main.Items.Remove(LoggingInBar)
                                    TimedMessage(Status_Main, $"Error: {ex.Message}", 10000)
                                    Me.Cursor = Cursors.Default
                                End Try
                            End If
                        End If

                        If payloadData.ContainsKey("DisplayName") Then
                            MyName = payloadData("DisplayName").ToString
                            lbl_LoginStatus.Text = $"Welcome, {payloadData("DisplayName").ToString}"
                        End If
                        If payloadData.ContainsKey("role") Then
                            ' An unrecognised role string signs the user in with the LoggedOut
                            ' role.
                            Select Case payloadData("role").ToString
                                Case "Admin"
                                    MyRole = Roles.Admin
                                Case "Manager"
                                    MyRole = Roles.Manager
                                Case "User"
                                    MyRole = Roles.User
                                Case Else
                                    MyRole = Roles.LoggedOut
                            End Select

                            rawRoleString = payloadData("role").ToString
                        End If
                        If payloadData.ContainsKey("status") Then
                            ' An unrecognised status string is treated as Probationary.
                            Select Case payloadData("status").ToString
                                Case "Probationary"
                                    MyStatus = Statuses.Probationary
                                Case "Active"
                                    MyStatus = Statuses.Active
                                Case "Suspended"
                                    MyStatus = Statuses.Suspended
                                Case "Inactive"
                                    MyStatus = Statuses.Inactive
                                Case Else
                                    MyStatus = Statuses.Probationary
                            End Select
                            If rawRoleString <> "" Then
                                rawRoleString = $"{rawRoleString} ({payloadData("status").ToString})"
                            Else
                                rawRoleString = $"({payloadData("status").ToString})"
                            End If
                        End If
                        ' Shown only when at least one of role or status was present.
                        If rawRoleString <> "" Then lbl_LoginStatus.Text &= vbNewLine & rawRoleString

                        If payloadData.ContainsKey("userId") Then
                            MyUserID = Convert.ToInt32(payloadData("userId"))
                        End If


                    End If

                    ' This runs for any success status, even when the token did not split into
                    ' three parts and no claims were read.
                    btn_LogInOut.Text = "Logout"
                    txt_Username.Visible = False : txt_Password.Visible = False
                    SetUpTabs()
                    tmr_refresh.Start()
                    Me.Cursor = Cursors.Default
                Else
                    Status_Main.Items.Remove(LoggingInBar)
                    ' Login failed
                    If response.StatusCode = HttpStatusCode.Forbidden Then
                        ' A 403 body is parsed as JSON. Non-JSON text throws into the outer Catch,
                        ' and a body with no "code" shows no message.
                        Dim responseContent As String = Await response.Content.ReadAsStringAsync()
                        Dim jsonObject As JObject = JObject.Parse(responseContent)
                        Dim code As JToken = jsonObject("code")
                        If code IsNot Nothing Then
                            Select Case code.ToString()
                                Case "SUSP"
                                    MsgBox("Your account has been suspended. Please contact the system administrator.", vbCritical, "Account Suspended")
                                ' Unknown user and wrong password get the same message.
                                Case "BADPASS", "BADUSER"
                                    MsgBox("Incorrect Username or Password", vbExclamation, "Invalid Credentials")
                                Case "DEAD"
                                    MsgBox("Your account has been deactivated.", vbInformation, "Account Deactivated")
                                Case Else
                                    MsgBox("Unable to validate your account at this time.", vbCritical, "Login Error")
                            End Select
                        End If
                    Else
                        ' Any other failure status is only shown briefly in the status strip.
                        TimedMessage(Status_Main, $"Login failed with status code: {response.StatusCode}", 10000)
                    End If
                    Me.Cursor = Cursors.Default
                End If
            Catch ex As Exception
                ' Handle exceptions
                Status_Main.Items.Remove(LoggingInBar)
                TimedMessage(Status_Main, $"An error occurred: {ex.Message}", 10000)
                Me.Cursor = Cursors.Default
            Finally
                httpClient.Dispose()
            End Try
            ' Shared cleanup for every path through the Login branch that does not exit early.
            btn_LogInOut.Enabled = True
            Status_Main.Items.Remove(LoggingInBar)
            Me.Cursor = Cursors.Default
        ElseIf btn_LogInOut.Text = "Logout" Then
            Me.Cursor = Cursors.WaitCursor
            ' Resets identity to the signed-out values used elsewhere: user id -1, empty name,
            ' LoggedOut role, Inactive status.
            MyUserID = -1
            MyName = ""
            MyRole = Roles.LoggedOut
            MyStatus = Statuses.Inactive
            btn_LogInOut.Enabled = False
            KillAllTabs()
            SavedToken = ""
            btn_LogInOut.Text = "Login"
            lbl_LoginStatus.Text = $"You are not logged in."
            txt_Username.Visible = True
            ' Only the password is cleared. The username stays filled for the next sign-in.
            txt_Password.Text = "" : txt_Password.Visible = True
            btn_LogInOut.Enabled = True
            ' Stops the periodic refresh started on sign-in.
            tmr_refresh.Stop()
            Me.Cursor = Cursors.Default
        End If

    End Sub
    ''' <summary>
    ''' Signs in the built-in service account and keeps its token in AppToken, separate from the
    ''' user's SavedToken.
    ''' </summary>
    Private Async Sub AppLogin()
        ' The account's name and password are application settings, set in Nexus.exe.config.
        Dim AppUser As String = My.Settings.AppUser
        Dim AppPass As String = My.Settings.AppPass

        ' Create HttpClient instance
        Using httpClient As New HttpClient()

            ' Define login credentials
            Dim loginData = New With {.username = AppUser, .password = AppPass}

            ' Serialize login data to JSON
            Dim content As New StringContent(JsonConvert.SerializeObject(loginData), Encoding.UTF8, "application/json")
            ' A non-success response leaves AppToken unchanged and shows nothing. Only exceptions
            ' reach the status message.
            Try
                ' Send POST request to login endpoint
                Dim response As HttpResponseMessage = Await httpClient.PostAsync($"{SiteURL}{ApiPath}/login", content)

                ' Check if the request was successful (status code 200)
                If response.IsSuccessStatusCode Then
                    ' Response was successful, parse the JSON response
                    Dim data As Dictionary(Of String, Object) = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(Await response.Content.ReadAsStringAsync())
                    ' Login successful, get the token from the response data:
                    AppToken = data("token").ToString()
                    ' Split the token by its three periods to separate the header, payload, and signature
                    Dim tokensplitter As String() = AppToken.Split(".")
                    ' Check if the token has the expected format (header, payload, and signature)
                    If tokensplitter.Length = 3 Then
                        Dim payload As String = tokensplitter(1) ' Payload is the second part of the token

                        ' Decode the base64 URL encoded payload
                        payload = payload.Replace("-", "+").Replace("_", "/")
                        payload = payload.PadRight(payload.Length + (4 - payload.Length Mod 4) Mod 4, "="c)

                        Dim bytes As Byte() = Convert.FromBase64String(payload)
                        Dim decodedPayload As String = Encoding.UTF8.GetString(bytes)
                        ' Now you have the decoded payload, you can access any claims or data within it
                        ' For example, if the payload contains a user ID claim, you can access it like this:
                        Dim payloadData As Dictionary(Of String, Object) = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(decodedPayload)
                        If payloadData.ContainsKey("exp") Then
                            ' Assuming payloadData is a dictionary containing the token's payload data
                            Dim expiration As Long = Convert.ToInt64(payloadData("exp"))

                            ' Convert seconds to DateTime
                            Dim expirationTime As DateTimeOffset = DateTimeOffset.FromUnixTimeSeconds(expiration)

                            ' Convert expiration time to local time and calculate duration until expiration
                            Dim durationUntilExpiration As TimeSpan = expirationTime.ToLocalTime() - DateTimeOffset.Now

                            ' Trigger event 1 minute before expiration
                            Dim earlyTriggerTimer As New Timer()
                            AppRenewSessionTimer = earlyTriggerTimer
                            earlyTriggerTimer.Interval = CInt(durationUntilExpiration.TotalMilliseconds - 60000)
                            ' The service account's expiry goes to its own handler, not the user's.
                            AddHandler earlyTriggerTimer.Tick, AddressOf AppRenewSessionTimer_Tick
                            earlyTriggerTimer.Start()
                        End If
                    End If

                End If
            Catch ex As Exception
                TimedMessage(Status_Main, $"Application Account couldn't connect.", 10000)
            End Try
        End Using
    End Sub
End Class
End Namespace
