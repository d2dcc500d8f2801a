Namespace Nexus
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ChangelogViewer
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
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
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        btn_Close = New Button()
        rtb_ChangeLog = New RichTextBox()
        SuspendLayout()
        ' 
        ' btn_Close
        ' 
        btn_Close.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        btn_Close.Location = New Point(297, 326)
        btn_Close.Name = "btn_Close"
        btn_Close.Size = New Size(75, 23)
        btn_Close.TabIndex = 0
        btn_Close.Text = "Close"
        btn_Close.UseVisualStyleBackColor = True
        ' 
        ' rtb_ChangeLog
        ' 
        rtb_ChangeLog.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        rtb_ChangeLog.Location = New Point(12, 10)
        rtb_ChangeLog.Name = "rtb_ChangeLog"
        rtb_ChangeLog.Size = New Size(358, 310)
        rtb_ChangeLog.TabIndex = 1
        rtb_ChangeLog.Text = ""
        ' 
        ' ChangelogViewer
        ' 
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(384, 361)
        Controls.Add(rtb_ChangeLog)
        Controls.Add(btn_Close)
        Name = "ChangelogViewer"
        Text = "ChangelogViewer"
        ResumeLayout(False)
    End Sub
    Friend WithEvents btn_Close As Button
    Friend WithEvents rtb_ChangeLog As RichTextBox
End Class
End Namespace
