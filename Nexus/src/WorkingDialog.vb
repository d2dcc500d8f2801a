Namespace Nexus
Public Class WorkingDialog

    ''' <summary>
    ''' The message replaces the designer placeholder above the marquee bar.
    ''' </summary>
    Public Sub New(message As String)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.lblMessage.Text = message
    End Sub

End Class
End Namespace
