Namespace Nexus
Partial Class UserDisplayControl
    Inherits UserControl

    Private WithEvents lblName As New Label
    Private WithEvents picBoxRemove As New PictureBox

End Class
End Namespace
