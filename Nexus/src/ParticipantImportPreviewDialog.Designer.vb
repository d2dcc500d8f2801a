Namespace Nexus
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ParticipantImportPreviewDialog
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
        pnlTop = New Panel()
        txtPreview = New TextBox()
        pnlBottom = New Panel()
        btnCancel = New Button()
        btnOK = New Button()
        pnlTop.SuspendLayout()
        pnlBottom.SuspendLayout()
        SuspendLayout()
        ' 
        ' pnlTop
        ' 
        pnlTop.Controls.Add(txtPreview)
        pnlTop.Dock = DockStyle.Fill
        pnlTop.Location = New Point(0, 0)
        pnlTop.Name = "pnlTop"
        pnlTop.Size = New Size(344, 441)
        pnlTop.TabIndex = 0
        ' 
        ' txtPreview
        ' 
        txtPreview.Dock = DockStyle.Fill
        txtPreview.Location = New Point(0, 0)
        txtPreview.Multiline = True
        txtPreview.Name = "txtPreview"
        txtPreview.ReadOnly = True
        txtPreview.ScrollBars = ScrollBars.Vertical
        txtPreview.Size = New Size(344, 441)
        txtPreview.TabIndex = 0
        ' 
        ' pnlBottom
        ' 
        pnlBottom.Controls.Add(btnCancel)
        pnlBottom.Controls.Add(btnOK)
        pnlBottom.Dock = DockStyle.Bottom
        pnlBottom.Location = New Point(0, 401)
        pnlBottom.Name = "pnlBottom"
        pnlBottom.Size = New Size(344, 40)
        pnlBottom.TabIndex = 1
        ' 
        ' btnCancel
        ' 
        btnCancel.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        btnCancel.DialogResult = DialogResult.Cancel
        btnCancel.Location = New Point(257, 5)
        btnCancel.Name = "btnCancel"
        btnCancel.Size = New Size(75, 23)
        btnCancel.TabIndex = 1
        btnCancel.Text = "Cancel"
        btnCancel.UseVisualStyleBackColor = True
        ' 
        ' btnOK
        ' 
        btnOK.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        btnOK.DialogResult = DialogResult.OK
        btnOK.Location = New Point(176, 5)
        btnOK.Name = "btnOK"
        btnOK.Size = New Size(75, 23)
        btnOK.TabIndex = 0
        btnOK.Text = "Import"
        btnOK.UseVisualStyleBackColor = True
        ' 
        ' ParticipantImportPreviewDialog
        ' 
        AcceptButton = btnOK
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        CancelButton = btnCancel
        ClientSize = New Size(344, 441)
        Controls.Add(pnlBottom)
        Controls.Add(pnlTop)
        MinimumSize = New Size(360, 480)
        Name = "ParticipantImportPreviewDialog"
        StartPosition = FormStartPosition.CenterParent
        Text = "Preview Participants"
        pnlTop.ResumeLayout(False)
        pnlTop.PerformLayout()
        pnlBottom.ResumeLayout(False)
        ResumeLayout(False)
    End Sub

    Friend WithEvents pnlTop As Panel
    Friend WithEvents txtPreview As TextBox
    Friend WithEvents pnlBottom As Panel
    Friend WithEvents btnOK As Button
    Friend WithEvents btnCancel As Button
End Class
End Namespace
