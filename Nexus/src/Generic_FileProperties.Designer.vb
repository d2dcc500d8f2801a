Namespace Nexus
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class Generic_FileProperties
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
        lbl_Notes = New Label()
        rtb_notes = New RichTextBox()
        txt_Filename = New TextBox()
        lbl_Filename = New Label()
        btn_Cancel = New Button()
        btn_Save = New Button()
        SuspendLayout()
        ' 
        ' lbl_Notes
        ' 
        lbl_Notes.AutoSize = True
        lbl_Notes.Location = New Point(12, 39)
        lbl_Notes.Name = "lbl_Notes"
        lbl_Notes.Size = New Size(70, 15)
        lbl_Notes.TabIndex = 41
        lbl_Notes.Text = "Description:"
        ' 
        ' rtb_notes
        ' 
        rtb_notes.BorderStyle = BorderStyle.FixedSingle
        rtb_notes.Location = New Point(12, 55)
        rtb_notes.Name = "rtb_notes"
        rtb_notes.Size = New Size(480, 120)
        rtb_notes.TabIndex = 40
        rtb_notes.Text = ""
        ' 
        ' txt_Filename
        ' 
        txt_Filename.Location = New Point(91, 10)
        txt_Filename.Name = "txt_Filename"
        txt_Filename.Size = New Size(401, 23)
        txt_Filename.TabIndex = 38
        ' 
        ' lbl_Filename
        ' 
        lbl_Filename.AutoSize = True
        lbl_Filename.Location = New Point(12, 14)
        lbl_Filename.Name = "lbl_Filename"
        lbl_Filename.Size = New Size(58, 15)
        lbl_Filename.TabIndex = 39
        lbl_Filename.Text = "Filename:"
        ' 
        ' btn_Cancel
        ' 
        btn_Cancel.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        btn_Cancel.Location = New Point(416, 185)
        btn_Cancel.Name = "btn_Cancel"
        btn_Cancel.Size = New Size(75, 21)
        btn_Cancel.TabIndex = 43
        btn_Cancel.Text = "Cancel"
        btn_Cancel.UseVisualStyleBackColor = True
        ' 
        ' btn_Save
        ' 
        btn_Save.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        btn_Save.Location = New Point(335, 185)
        btn_Save.Name = "btn_Save"
        btn_Save.Size = New Size(75, 21)
        btn_Save.TabIndex = 42
        btn_Save.Text = "Save"
        btn_Save.UseVisualStyleBackColor = True
        ' 
        ' Generic_FileProperties
        ' 
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(505, 218)
        Controls.Add(btn_Cancel)
        Controls.Add(btn_Save)
        Controls.Add(lbl_Notes)
        Controls.Add(rtb_notes)
        Controls.Add(txt_Filename)
        Controls.Add(lbl_Filename)
        Name = "Generic_FileProperties"
        Text = "File Properties"
        ResumeLayout(False)
        PerformLayout()
    End Sub
    Friend WithEvents lbl_Notes As Label
    Friend WithEvents rtb_notes As RichTextBox
    Friend WithEvents txt_Filename As TextBox
    Friend WithEvents lbl_Filename As Label
    Friend WithEvents btn_Cancel As Button
    Friend WithEvents btn_Save As Button
End Class
End Namespace
