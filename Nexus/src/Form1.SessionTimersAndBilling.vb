' Keeps the user's session token and a separate application token alive by renewing each one
' shortly before it expires, and lets a project's billing readiness be switched from a menu. Each
' renewal tick stops its timer, awaits RenewToken, stores the new token, decodes its payload and
' re-arms the timer to fire one minute before the new expiry. The user tick also refreshes name,
' role, status and user ID from the payload. A failed user renewal logs out, while the app token
' retries on Unauthorized. The menu handlers change project visibility, then reload the lobby
' tabs.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Net
Imports System.Net.Http
Imports System.Web

Namespace Nexus
Partial Public Class Form1
    Inherits Form

    Private Async Sub RenewSessionTimer_Tick(sender As Object, e As EventArgs)
        ' Stopping first keeps the timer from firing again while the awaited renewal is in
        ' progress; it restarts only once a new expiry is read.
        RenewSessionTimer.Stop()

        Dim renewResult As RenewTokenResult = Await RenewToken(SavedToken)
        If Not String.IsNullOrEmpty(renewResult.Token) Then
            SavedToken = renewResult.Token
            Dim payload As Dictionary(Of String, Object) = DecodePayload(renewResult.Token)
            If payload.ContainsKey("DisplayName") Then
                MyName = payload("DisplayName").ToString
            End If
            If payload.ContainsKey("role") Then
                ' An unrecognised role string sets LoggedOut instead of keeping the previous role.
                Select Case payload("role").ToString
                    Case "Admin"
                        MyRole = Roles.Admin
                    Case "Manager"
                        MyRole = Roles.Manager
                    Case "User"
                        MyRole = Roles.User
                    Case Else
                        MyRole = Roles.LoggedOut
                End Select
            End If
            If payload.ContainsKey("status") Then
                Select Case payload("status").ToString
                    Case "Probationary"
                        MyStatus = Statuses.Probationary
                    Case "Active"
                        MyStatus = Statuses.Active
                    Case "Suspended"
                        MyStatus = Statuses.Suspended
                    Case "Inactive"
                        MyStatus = Statuses.Inactive
                    Case Else
                        ' An unrecognised status falls back to Probationary.
                        MyStatus = Statuses.Probationary
                End Select
            End If
            If payload.ContainsKey("userId") Then
                MyUserID = Convert.ToInt32(payload("userId"))
            End If
            If payload.ContainsKey("exp") Then
                Dim expire As DateTimeOffset = DateTimeOffset.FromUnixTimeSeconds(Convert.ToInt64(payload("exp"))).ToLocalTime
                Dim span As TimeSpan = expire - DateTimeOffset.Now
                ' Example: an expiry 10 minutes away gives 600000 − 60000 = 540000 ms, so renewal
                ' runs a minute early. If the expiry is less than a minute away, Math.Max keeps
                ' the interval at 1 ms, the smallest a Windows Forms timer accepts.
                RenewSessionTimer.Interval = Math.Max(1.0, Math.Round(span.TotalMilliseconds - 60000))
                RenewSessionTimer.Start()
                TimedMessage(Status_Main, $"Session renewed until: {expire}", 5000)
            End If
        Else
            ' LogUserOut takes an HttpResponseMessage, so one is built that carries only the
            ' failed status code.
            Dim response As New HttpResponseMessage With {
                .StatusCode = renewResult.StatusCode
            }
            LogUserOut(response)
        End If
    End Sub

    Private Async Sub AppRenewSessionTimer_Tick(sender As Object, e As EventArgs)

        AppRenewSessionTimer.Stop()

        Dim renewResult As RenewTokenResult = Await RenewToken(AppToken)
        If Not String.IsNullOrEmpty(renewResult.Token) Then
            AppToken = renewResult.Token
            Dim payload As Dictionary(Of String, Object) = DecodePayload(renewResult.Token)
            If payload.ContainsKey("exp") Then
                Dim expire As DateTimeOffset = DateTimeOffset.FromUnixTimeSeconds(Convert.ToInt64(payload("exp"))).ToLocalTime
                Dim expiration As TimeSpan = expire - DateTimeOffset.Now
                AppRenewSessionTimer.Interval = Math.Max(1.0, Math.Round(expiration.TotalMilliseconds - 60000))
                AppRenewSessionTimer.Start()
            End If
        Else
            ' An Unauthorized result starts a 5-second retry timer instead of logging out; the
            ' renewal timer itself stays stopped.
            If renewResult.StatusCode = HttpStatusCode.Unauthorized Then
                AppRenewRetryTimer.Interval = 5000
                AppRenewRetryTimer.Start()
            Else
                Dim response As New HttpResponseMessage With {
                    .StatusCode = renewResult.StatusCode
                }
                LogUserOut(response)
                ' After logout on any other failure, the app renewal timer is disposed, so no
                ' further app renewal is scheduled from here.
                AppRenewSessionTimer.Dispose()
            End If
        End If

    End Sub

    Private Async Sub ProjectIsReadyToBillToolStripMenuItem_Click(sender As Object, e As EventArgs)
        Dim RestrictResult As Boolean = Await UpdateProjectVisibility("Active", ProjectMenuStripProject.projectId)
        If RestrictResult Then
            TimedMessage(Status_Main, "Project status changed to 'Active'.", 5000)

            ' Reload the lobby tabs
            For Each tab As ClosableTabPage In Tabs_Container.TabPages
                ' Tabs whose TagData projectId is 0 are treated as lobby tabs and refetched to
                ' show the new status; tabs for a single project are left as they are.
                If DirectCast(tab.Tag, TagData).projectId = 0 Then
                    Await FetchAndPopulateProjects(tab)
                End If
            Next

        End If
    End Sub
    Private Async Sub ProjectIsNotReadyToBillToolStripMenuItem_Click(sender As Object, e As EventArgs)
        ' Works like the ready handler but sets "Restricted"; the message and reload happen only
        ' when the update reports success.
        Dim RestrictResult As Boolean = Await UpdateProjectVisibility("Restricted", ProjectMenuStripProject.projectId)
        If RestrictResult Then
            TimedMessage(Status_Main, "Project status changed to 'Restricted'.", 5000)

            ' Reload the lobby tabs
            For Each tab As ClosableTabPage In Tabs_Container.TabPages
                If DirectCast(tab.Tag, TagData).projectId = 0 Then
                    Await FetchAndPopulateProjects(tab)
                End If
            Next

        End If
    End Sub


End Class
End Namespace
