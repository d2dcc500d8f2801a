Namespace Nexus
Public Class About

    ''' <summary>
    ''' The label exists only after InitializeComponent, so the version text is set afterwards.
    ''' </summary>
    Public Sub New(VersionString As String)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.lbl_Version.Text = VersionString

    End Sub

    Private Sub About_Load(sender As Object, e As EventArgs) Handles MyBase.Load
    End Sub

    Private Sub btn_OK_Click(sender As Object, e As EventArgs) Handles btn_OK.Click
        Me.Close()
    End Sub

    Private Sub btn_ViewChangelog_Click(sender As Object, e As EventArgs) Handles btn_ViewChangelog.Click
        ' Shown modally over this window.
        Using changelog As New ChangelogViewer
            changelog.ShowDialog()
        End Using
    End Sub
End Class
End Namespace
