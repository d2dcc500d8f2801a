Namespace Nexus
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class WorkingDialog
    Inherits Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        lblMessage = New Label()
        pb = New ProgressBar()
        SuspendLayout()
        ' 
        ' lblMessage
        ' 
        lblMessage.Location = New Point(38, 38)
        lblMessage.Name = "lblMessage"
        lblMessage.Size = New Size(194, 25)
        lblMessage.TabIndex = 0
        lblMessage.Text = "Label1"
        lblMessage.TextAlign = ContentAlignment.MiddleCenter
        ' 
        ' pb
        ' 
        pb.Location = New Point(38, 66)
        pb.MarqueeAnimationSpeed = 30
        pb.Name = "pb"
        pb.Size = New Size(194, 23)
        pb.Style = ProgressBarStyle.Marquee
        pb.TabIndex = 1
        ' 
        ' WorkingDialog
        ' 
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(267, 133)
        ControlBox = False
        Controls.Add(pb)
        Controls.Add(lblMessage)
        FormBorderStyle = FormBorderStyle.FixedDialog
        Name = "WorkingDialog"
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        TopMost = True
        ResumeLayout(False)
    End Sub

    Friend WithEvents lblMessage As Label
    Friend WithEvents pb As ProgressBar
End Class
End Namespace
