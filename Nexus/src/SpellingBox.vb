' Dialog that collects a non-blank spelling and, optionally, a confirmation tick; callers read
' Spelling and Confirmed once it closes with OK.
Namespace Nexus
Public Class SpellingBox
    Public Property Spelling As String
    Public Property Confirmed As Boolean
    Private Sub SpellingBox_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    End Sub

    Public Sub New(CurrentSpelling As String, confirmBox As Boolean)
        InitializeComponent()
        txt_Spelling.Text = CurrentSpelling
        chk_Confirmed.Visible = confirmBox
        Me.AcceptButton = btn_OK
    End Sub

    Public Sub New(confirmBox As Boolean)
        InitializeComponent()
        chk_Confirmed.Visible = confirmBox
        Me.AcceptButton = btn_OK
    End Sub

    Private Sub btn_OK_Click(sender As Object, e As EventArgs) Handles btn_OK.Click
        ' Blank or whitespace-only text keeps the dialog open and refocuses the box, so Spelling
        ' is never set to an empty value.
        If String.IsNullOrWhiteSpace(txt_Spelling.Text) = True Then
            txt_Spelling.Focus()
            Exit Sub
        End If
        Me.Spelling = txt_Spelling.Text
        Me.Confirmed = chk_Confirmed.Checked
        ' Both properties are set before this line because it closes the modal dialog.
        Me.DialogResult = DialogResult.OK
    End Sub

    Private Sub btn_Cancel_Click(sender As Object, e As EventArgs) Handles btn_Cancel.Click
        Me.DialogResult = DialogResult.Cancel
    End Sub

End Class
End Namespace
