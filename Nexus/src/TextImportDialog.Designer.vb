Namespace Nexus
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TextImportDialog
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
        txtSource = New TextBox()
        pnlTop = New Panel()
        pnlBottom = New Panel()
        btnCancel = New Button()
        btnOK = New Button()
        btnOpen = New Button()
        pnlTop.SuspendLayout()
        pnlBottom.SuspendLayout()
        SuspendLayout()
        ' 
        ' txtSource
        ' 
        txtSource.Dock = DockStyle.Fill
        txtSource.Font = New Font("Consolas", 9F, FontStyle.Regular, GraphicsUnit.Point)
        txtSource.Location = New Point(0, 0)
        txtSource.Multiline = True
        txtSource.Name = "txtSource"
        txtSource.ScrollBars = ScrollBars.Vertical
        txtSource.Size = New Size(464, 441)
        txtSource.TabIndex = 0
        ' 
        ' pnlTop
        ' 
        pnlTop.Controls.Add(txtSource)
        pnlTop.Dock = DockStyle.Fill
        pnlTop.Location = New Point(0, 0)
        pnlTop.Name = "pnlTop"
        pnlTop.Size = New Size(464, 441)
        pnlTop.TabIndex = 1
        ' 
        ' pnlBottom
        ' 
        pnlBottom.Controls.Add(btnCancel)
        pnlBottom.Controls.Add(btnOK)
        pnlBottom.Controls.Add(btnOpen)
        pnlBottom.Dock = DockStyle.Bottom
        pnlBottom.Location = New Point(0, 401)
        pnlBottom.Name = "pnlBottom"
        pnlBottom.Size = New Size(464, 40)
        pnlBottom.TabIndex = 2
        ' 
        ' btnCancel
        ' 
        btnCancel.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        btnCancel.DialogResult = DialogResult.Cancel
        btnCancel.Location = New Point(377, 5)
        btnCancel.Name = "btnCancel"
        btnCancel.Size = New Size(75, 23)
        btnCancel.TabIndex = 2
        btnCancel.Text = "Cancel"
        btnCancel.UseVisualStyleBackColor = True
        ' 
        ' btnOK
        ' 
        btnOK.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        btnOK.Location = New Point(296, 5)
        btnOK.Name = "btnOK"
        btnOK.Size = New Size(75, 23)
        btnOK.TabIndex = 1
        btnOK.Text = "OK"
        btnOK.UseVisualStyleBackColor = True
        ' 
        ' btnOpen
        ' 
        btnOpen.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        btnOpen.Location = New Point(184, 5)
        btnOpen.Name = "btnOpen"
        btnOpen.Size = New Size(75, 23)
        btnOpen.TabIndex = 0
        btnOpen.Text = "Open"
        btnOpen.UseVisualStyleBackColor = True
        ' 
        ' TextImportDialog
        ' 
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(464, 441)
        Controls.Add(pnlBottom)
        Controls.Add(pnlTop)
        FormBorderStyle = FormBorderStyle.SizableToolWindow
        MinimumSize = New Size(480, 480)
        Name = "TextImportDialog"
        Text = "Import Participant List"
        pnlTop.ResumeLayout(False)
        pnlTop.PerformLayout()
        pnlBottom.ResumeLayout(False)
        ResumeLayout(False)
    End Sub

    Friend WithEvents txtSource As TextBox
    Friend WithEvents pnlTop As Panel
    Friend WithEvents pnlBottom As Panel
    Friend WithEvents btnCancel As Button
    Friend WithEvents btnOK As Button
    Friend WithEvents btnOpen As Button
End Class
End Namespace
