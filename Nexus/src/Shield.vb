Namespace Nexus
''' <summary>
''' Borderless, nearly transparent overlay laid over the main window while the Waiting spinner
''' shows, so that clicks reach neither the window nor its controls.
''' </summary>
Public Class Shield
    Inherits System.Windows.Forms.Form

    Sub New()
        FormBorderStyle = FormBorderStyle.None
        ShowInTaskbar = False
        ShowIcon = False
        StartPosition = FormStartPosition.Manual
        BackColor = Color.Black
        Opacity = 0.01
        TopMost = True
        Text = "Shield"
    End Sub
End Class
End Namespace
