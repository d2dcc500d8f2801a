' Handles the session side of the main form: renewing the bearer token through the server's
' refreshToken endpoint, clearing the logged-in state when access fails, and building the first
' jobs tab. RenewToken never throws to its caller. Instead it returns a token together with a
' status code. LogUserOut clears the identity fields, tabs and saved token and stops the refresh
' timer before it shows any message. SetUpTabs fills the jobs tab with projects before adding it
' and then stamps its next refresh time.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace Nexus

    Partial Public Class Form1
        Inherits System.Windows.Forms.Form

#Region "UI"

        Private Async Function RenewToken(currentToken As String) As Task(Of RenewTokenResult)
            ' Attempt to renew the JWT token
            Dim newToken As New RenewTokenResult
            ' These defaults are returned unchanged whenever an exception occurs, so the caller
            ' then gets an empty token with NoContent.
            newToken.Token = ""
            newToken.StatusCode = Net.HttpStatusCode.NoContent

            Dim client As New Net.Http.HttpClient()
            ' The current token is the only credential sent, because the POST has no body.
            client.DefaultRequestHeaders.Authorization = New Net.Http.Headers.AuthenticationHeaderValue("Bearer", currentToken)

            Try
                Dim response = Await client.PostAsync($"{SiteURL}{ApiPath}/refreshToken", Nothing)

                If response.IsSuccessStatusCode Then
                    Dim json = Await response.Content.ReadAsStringAsync()
                    Dim responseObject = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(json)

                    ' Expects a "newToken" key in the JSON object; if it is missing or the body
                    ' isn't an object, the catch returns the defaults, since StatusCode is not yet
                    ' set.
                    newToken.Token = responseObject("newToken").ToString()
                    newToken.StatusCode = response.StatusCode

                    Return newToken
                Else
                    newToken.StatusCode = response.StatusCode
                    newToken.Token = ""
                    Return newToken
                End If
            Catch ex As Exception
                Return newToken
            Finally
                ' Runs on every path, including the early returns, so the client is always
                ' disposed.
                client.Dispose()
            End Try
        End Function

        Private Async Sub LogUserOut(response As Net.Http.HttpResponseMessage)
            MyUserID = -1
            MyName = ""
            MyRole = Roles.LoggedOut
            MyStatus = Statuses.Inactive

            ' The button stays disabled while tabs are removed and the token is cleared, and is
            ' re-enabled only after the login fields are restored.
            btn_LogInOut.Enabled = False
            KillAllTabs()
            SavedToken = ""

            btn_LogInOut.Text = "Login"
            lbl_LoginStatus.Text = "You are not logged in."
            txt_Username.Visible = True
            txt_Password.Text = ""
            txt_Password.Visible = True
            btn_LogInOut.Enabled = True

            tmr_refresh.Stop()

            ' Only a 403 body is read for a "code" value; any other status gets the generic server
            ' message, and a 403 without a readable code shows no message at all.
            If response.StatusCode = System.Net.HttpStatusCode.Forbidden Then
                Dim content As String = Await response.Content.ReadAsStringAsync()
                Dim data As JToken
                Try
                    data = JObject.Parse(content)("code")
                Catch ex As JsonReaderException
                    data = Nothing
                End Try

                If data IsNot Nothing Then
                    Dim failureCode As String = data.ToString()

                    Select Case failureCode
                        Case "SUSP"
                            MsgBox("Your account has been suspended. Please contact the system administrator.", vbOKOnly + vbCritical, "Account Suspended")
                        Case "BADPASS", "BADUSER"
                            MsgBox("Incorrect Username or Password", vbOKOnly + vbExclamation, "Invalid Credentials")
                        Case "DEAD"
                            MsgBox("Your account has been deactivated.", vbOKOnly + vbInformation, "Account Deactivated")
                        Case Else
                            MsgBox("Unable to validate your account at this time.", vbOKOnly + vbCritical, "Login Error")
                    End Select
                End If
            Else
                MsgBox("Unable to connect to server.  You have been logged out." & vbCrLf & vbCrLf & "Please sign in again.", MsgBoxStyle.ApplicationModal + MsgBoxStyle.OkOnly, "Server Error")

            End If
        End Sub

        Private Async Sub SetUpTabs()
            Dim JobsTab As ClosableTabPage

            JobsTab = New ClosableTabPage()
            JobsTab.Closable = False
            If MyRole = Roles.Admin Or MyRole = Roles.Manager Then
                JobsTab.Text = "  All Jobs  "
            Else
                JobsTab.Text = "  My Jobs  "
            End If
            JobsTab.BackColor = Color.DimGray
            JobsTab.Tag = New TagData With {.projectId = 0}

            ' Projects are loaded before the tab is added, so it appears already populated.
            Await FetchAndPopulateProjects(JobsTab)

            Tabs_Container.TabPages.Add(JobsTab)
            Tabs_Container.Visible = True
            Tabs_Container.SelectedTab = JobsTab
            ' Stamped after loading finishes: with RefreshInterval 60000 and a slow fetch, the
            ' refresh falls due one minute after the tab is shown.
            JobsTab.Tag = EditTagData(JobsTab.Tag, "NextRefresh", Now.AddMilliseconds(RefreshInterval))
        End Sub
#End Region

    End Class

End Namespace
