' Shows a loading spinner image that stays centred in the control, moving it again whenever the
' control is resized.
Namespace Nexus
Public Class Waiting
    Sub New()

        ' Required by the Windows Form Designer
        InitializeComponent()
        ' UserMouse makes the control do its own mouse processing instead of leaving it to the
        ' default handling.
        SetStyle(ControlStyles.UserMouse, True)

    End Sub

    Private Sub WaitingSpinner_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Me.MouseDown
        Dim args = New MouseEventArgs(e.Button, e.Clicks, 0, 0, e.Delta)
        e = args
    End Sub

    Private Sub WaitingSpinner_MouseMove(sender As Object, e As MouseEventArgs) Handles Me.MouseMove
        Dim args = New MouseEventArgs(e.Button, e.Clicks, 0, 0, e.Delta)
        e = args
    End Sub

    Private Sub WaitingSpinner_MouseUp(sender As Object, e As MouseEventArgs) Handles Me.MouseUp
        Dim args = New MouseEventArgs(e.Button, e.Clicks, 0, 0, e.Delta)
        e = args
    End Sub

    Private Sub Waiting_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        pb_Waiting.Image = My.Resources.LoadingSpinner
    End Sub

    Private Sub WaitingSpinner_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        ' Centres the spinner on both axes: a 200-wide control with a 50-wide spinner gives x =
        ' 75, and CInt rounds half results such as 75.5 to the nearest even integer.
        pb_Waiting.Location = New Point(CInt((Me.Width - pb_Waiting.Width) / 2), CInt((Me.Height - pb_Waiting.Height) / 2))
    End Sub
End Class
End Namespace
