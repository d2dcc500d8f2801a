Namespace Nexus
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Document_FileProperties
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
        txt_Filename = New TextBox()
        lbl_Filename = New Label()
        lbl_Notes = New Label()
        rtb_notes = New RichTextBox()
        btn_Cancel = New Button()
        btn_Save = New Button()
        tgb_Inserts = New ToggleButton()
        tgb_NeedsProofing = New ToggleButton()
        lbl_MergeStatus = New Label()
        cmb_MergeStatus = New ComboBox()
        SuspendLayout()
        ' 
        ' txt_Filename
        ' 
        txt_Filename.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        txt_Filename.Location = New Point(91, 11)
        txt_Filename.Name = "txt_Filename"
        txt_Filename.Size = New Size(401, 22)
        txt_Filename.TabIndex = 21
        ' 
        ' lbl_Filename
        ' 
        lbl_Filename.AutoSize = True
        lbl_Filename.Location = New Point(12, 15)
        lbl_Filename.Name = "lbl_Filename"
        lbl_Filename.Size = New Size(60, 14)
        lbl_Filename.TabIndex = 22
        lbl_Filename.Text = "Filename:"
        ' 
        ' lbl_Notes
        ' 
        lbl_Notes.AutoSize = True
        lbl_Notes.Location = New Point(12, 40)
        lbl_Notes.Name = "lbl_Notes"
        lbl_Notes.Size = New Size(70, 14)
        lbl_Notes.TabIndex = 37
        lbl_Notes.Text = "Comments:"
        ' 
        ' rtb_notes
        ' 
        rtb_notes.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        rtb_notes.BorderStyle = BorderStyle.FixedSingle
        rtb_notes.Location = New Point(12, 56)
        rtb_notes.Name = "rtb_notes"
        rtb_notes.Size = New Size(480, 120)
        rtb_notes.TabIndex = 36
        rtb_notes.Text = ""
        ' 
        ' btn_Cancel
        ' 
        btn_Cancel.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        btn_Cancel.Location = New Point(417, 322)
        btn_Cancel.Name = "btn_Cancel"
        btn_Cancel.Size = New Size(75, 21)
        btn_Cancel.TabIndex = 39
        btn_Cancel.Text = "Cancel"
        btn_Cancel.UseVisualStyleBackColor = True
        ' 
        ' btn_Save
        ' 
        btn_Save.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        btn_Save.Location = New Point(336, 322)
        btn_Save.Name = "btn_Save"
        btn_Save.Size = New Size(75, 21)
        btn_Save.TabIndex = 38
        btn_Save.Text = "Save"
        btn_Save.UseVisualStyleBackColor = True
        ' 
        ' tgb_Inserts
        ' 
        tgb_Inserts.BackColor = SystemColors.Control
        tgb_Inserts.FlatStyle = FlatStyle.Flat
        tgb_Inserts.Location = New Point(12, 181)
        tgb_Inserts.Name = "tgb_Inserts"
        tgb_Inserts.SelectedColor = Color.Red
        tgb_Inserts.Size = New Size(188, 28)
        tgb_Inserts.TabIndex = 40
        tgb_Inserts.Text = "Inserts Required"
        tgb_Inserts.ToggleState = False
        tgb_Inserts.UseVisualStyleBackColor = True
        ' 
        ' tgb_NeedsProofing
        ' 
        tgb_NeedsProofing.BackColor = SystemColors.Control
        tgb_NeedsProofing.FlatStyle = FlatStyle.Flat
        tgb_NeedsProofing.Location = New Point(206, 181)
        tgb_NeedsProofing.Name = "tgb_NeedsProofing"
        tgb_NeedsProofing.SelectedColor = Color.Gold
        tgb_NeedsProofing.Size = New Size(183, 28)
        tgb_NeedsProofing.TabIndex = 41
        tgb_NeedsProofing.Text = "Requires Further Proofing"
        tgb_NeedsProofing.ToggleState = False
        tgb_NeedsProofing.UseVisualStyleBackColor = True
        ' 
        ' lbl_MergeStatus
        ' 
        lbl_MergeStatus.AutoSize = True
        lbl_MergeStatus.Location = New Point(12, 219)
        lbl_MergeStatus.Name = "lbl_MergeStatus"
        lbl_MergeStatus.Size = New Size(81, 14)
        lbl_MergeStatus.TabIndex = 43
        lbl_MergeStatus.Text = "Merge Status:"
        ' 
        ' cmb_MergeStatus
        ' 
        cmb_MergeStatus.FormattingEnabled = True
        cmb_MergeStatus.Location = New Point(99, 215)
        cmb_MergeStatus.Name = "cmb_MergeStatus"
        cmb_MergeStatus.Size = New Size(158, 22)
        cmb_MergeStatus.TabIndex = 44
        ' 
        ' Document_FileProperties
        ' 
        AutoScaleDimensions = New SizeF(7F, 14F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(504, 355)
        Controls.Add(cmb_MergeStatus)
        Controls.Add(lbl_MergeStatus)
        Controls.Add(tgb_NeedsProofing)
        Controls.Add(tgb_Inserts)
        Controls.Add(btn_Cancel)
        Controls.Add(btn_Save)
        Controls.Add(lbl_Notes)
        Controls.Add(rtb_notes)
        Controls.Add(txt_Filename)
        Controls.Add(lbl_Filename)
        Font = New Font("Roboto", 9F, FontStyle.Regular, GraphicsUnit.Point)
        FormBorderStyle = FormBorderStyle.SizableToolWindow
        Name = "Document_FileProperties"
        StartPosition = FormStartPosition.CenterParent
        Text = "Document Properties"
        ResumeLayout(False)
        PerformLayout()
    End Sub

    Friend WithEvents txt_Filename As TextBox
    Friend WithEvents lbl_Filename As Label
    Friend WithEvents lbl_Notes As Label
    Friend WithEvents rtb_notes As RichTextBox
    Friend WithEvents btn_Cancel As Button
    Friend WithEvents btn_Save As Button
    Friend WithEvents tgb_Inserts As ToggleButton
    Friend WithEvents tgb_NeedsProofing As ToggleButton
    Friend WithEvents lbl_MergeStatus As Label
    Friend WithEvents cmb_MergeStatus As ComboBox
End Class
End Namespace
