Namespace Nexus
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class GenericHearingInfoBox
    Inherits System.Windows.Forms.Form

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
        btn_OK = New Button()
        btn_Cancel = New Button()
        rtb_Info = New RichTextBox()
        ToolStrip_Format = New ToolStrip()
        SuspendLayout()
        ' 
        ' btn_OK
        ' 
        btn_OK.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        btn_OK.Location = New Point(616, 406)
        btn_OK.Name = "btn_OK"
        btn_OK.Size = New Size(75, 23)
        btn_OK.TabIndex = 0
        btn_OK.Text = "OK"
        btn_OK.UseVisualStyleBackColor = True
        ' 
        ' btn_Cancel
        ' 
        btn_Cancel.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        btn_Cancel.Location = New Point(697, 406)
        btn_Cancel.Name = "btn_Cancel"
        btn_Cancel.Size = New Size(75, 23)
        btn_Cancel.TabIndex = 1
        btn_Cancel.Text = "Cancel"
        btn_Cancel.UseVisualStyleBackColor = True
        ' 
        ' rtb_Info
        ' 
        rtb_Info.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        rtb_Info.Location = New Point(0, 28)
        rtb_Info.Name = "rtb_Info"
        rtb_Info.Size = New Size(784, 372)
        rtb_Info.TabIndex = 2
        rtb_Info.Text = ""
        ' 
        ' ToolStrip_Format
        ' 
        ToolStrip_Format.Location = New Point(0, 0)
        ToolStrip_Format.Name = "ToolStrip_Format"
        ToolStrip_Format.Size = New Size(784, 25)
        ToolStrip_Format.TabIndex = 3
        ToolStrip_Format.Text = "ToolStrip1"
        ' 
        ' GenericHearingInfoBox
        ' 
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(784, 441)
        Controls.Add(ToolStrip_Format)
        Controls.Add(rtb_Info)
        Controls.Add(btn_Cancel)
        Controls.Add(btn_OK)
        Name = "GenericHearingInfoBox"
        StartPosition = FormStartPosition.CenterParent
        Text = "Edit Hearing Info"
        ResumeLayout(False)
        PerformLayout()
    End Sub

    Friend WithEvents btn_OK As Button
    Friend WithEvents btn_Cancel As Button
    Friend WithEvents rtb_Info As RichTextBox
    Friend WithEvents ToolStrip_Format As ToolStrip
End Class
End Namespace
