Imports System.Reflection
Imports Microsoft.Win32
Imports Nexus
Imports NexusServer

''' <summary>
''' Runs the client as the program does against the stand-in server, and answers its dialogs:
''' every message box is recorded in Messages and closed with the next entry of Answers (else OK);
''' any other modal dialog is passed to OnDialog, which fills it and closes it (a dialog it opens
''' from there must be opened through BeginInvoke, as the watcher does not tick inside itself), or, without
''' OnDialog, recorded and cancelled.
''' </summary>
Friend Module ClientHarness
    Private ReadOnly lazyServer As New Lazy(Of StandInServer)(Function()
                                                                   Dim s As New StandInServer(0, Nothing)
                                                                   s.Start()
                                                                   Return s
                                                               End Function)
    Friend ReadOnly Messages As New List(Of String)
    Friend ReadOnly Answers As New Queue(Of DialogResult)
    Friend OnDialog As Action(Of Form)
    Private ReadOnly seen As New HashSet(Of Form)
    Private watcher As Timer

    Friend ReadOnly Property Server As StandInServer
        Get
            Return lazyServer.Value
        End Get
    End Property

    Friend Function StartClient() As Form1
        ClientStartTests.MarkVersionSeen()
        Messages.Clear()
        Answers.Clear()
        OnDialog = Nothing
        If watcher Is Nothing Then
            watcher = New Timer With {.Interval = 50}
            AddHandler watcher.Tick, AddressOf AnswerDialogs
            watcher.Start()
        End If
        ' The default instance, as the program starts it: the dialogs read the signed-in role through it (Form1.MyRole).
        Dim client = Global.My.MyProject.Forms.Form1
        client.SiteURL = Server.SiteUrl : client.ApiPath = Server.ApiPath
        client.Show()
        Pump(Function() Not String.IsNullOrEmpty(client.AppToken))
        Return client
    End Function

    Friend Sub LogIn(client As Form1, user As String, password As String)
        client.txt_Username.Text = user
        client.txt_Password.Text = password
        client.btn_LogInOut.PerformClick()
        Pump(Function() client.btn_LogInOut.Enabled AndAlso client.Cursor <> Cursors.WaitCursor)
    End Sub

    Friend Sub Pump(done As Func(Of Boolean), Optional seconds As Integer = 15)
        Dim until = DateTime.Now.AddSeconds(seconds)
        While Not done() AndAlso DateTime.Now < until
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        End While
        Application.DoEvents()
    End Sub

    ''' <summary>Every control of type T below root, depth first, that pred accepts.</summary>
    Friend Function FindControls(Of T As Control)(root As Control, Optional pred As Func(Of T, Boolean) = Nothing) As List(Of T)
        Dim found As New List(Of T)
        For Each c As Control In root.Controls
            If TypeOf c Is T AndAlso (pred Is Nothing OrElse pred(DirectCast(c, T))) Then found.Add(DirectCast(c, T))
            found.AddRange(FindControls(c, pred))
        Next
        Return found
    End Function

    Private Sub AnswerDialogs(sender As Object, e As EventArgs)
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
            If TypeOf f Is Form1 OrElse seen.Contains(f) OrElse Not f.Visible Then Continue For
            Dim text = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
            If text IsNot Nothing Then
                seen.Add(f)
                Messages.Add(f.Text & ": " & CStr(text.GetValue(f)))
                f.DialogResult = If(Answers.Count > 0, Answers.Dequeue(), DialogResult.OK)
            ElseIf f.Modal Then
                seen.Add(f)
                If OnDialog IsNot Nothing Then
                    OnDialog(f)
                Else
                    Messages.Add("Dialog " & f.GetType().Name & ": " & f.Text)
                    f.DialogResult = DialogResult.Cancel
                End If
            End If
        Next
    End Sub
End Module
