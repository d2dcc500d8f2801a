Namespace Nexus
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Documentation_FileProperties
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
        cmb_DocType = New ComboBox()
        lbl_DocType = New Label()
        lbl_Desc = New Label()
        rtb_Desc = New RichTextBox()
        btn_Cancel = New Button()
        btn_Save = New Button()
        SuspendLayout()
        ' 
        ' txt_Filename
        ' 
        txt_Filename.Location = New Point(99, 12)
        txt_Filename.Name = "txt_Filename"
        txt_Filename.Size = New Size(393, 23)
        txt_Filename.TabIndex = 23
        ' 
        ' lbl_Filename
        ' 
        lbl_Filename.AutoSize = True
        lbl_Filename.Location = New Point(12, 16)
        lbl_Filename.Name = "lbl_Filename"
        lbl_Filename.Size = New Size(58, 15)
        lbl_Filename.TabIndex = 24
        lbl_Filename.Text = "Filename:"
        ' 
        ' cmb_DocType
        ' 
        cmb_DocType.FormattingEnabled = True
        cmb_DocType.Location = New Point(99, 41)
        cmb_DocType.Name = "cmb_DocType"
        cmb_DocType.Size = New Size(158, 23)
        cmb_DocType.TabIndex = 46
        ' 
        ' lbl_DocType
        ' 
        lbl_DocType.AutoSize = True
        lbl_DocType.Location = New Point(12, 45)
        lbl_DocType.Name = "lbl_DocType"
        lbl_DocType.Size = New Size(34, 15)
        lbl_DocType.TabIndex = 45
        lbl_DocType.Text = "Type:"
        ' 
        ' lbl_Desc
        ' 
        lbl_Desc.AutoSize = True
        lbl_Desc.Location = New Point(12, 74)
        lbl_Desc.Name = "lbl_Desc"
        lbl_Desc.Size = New Size(70, 15)
        lbl_Desc.TabIndex = 48
        lbl_Desc.Text = "Description:"
        ' 
        ' rtb_Desc
        ' 
        rtb_Desc.BorderStyle = BorderStyle.FixedSingle
        rtb_Desc.Location = New Point(12, 90)
        rtb_Desc.Name = "rtb_Desc"
        rtb_Desc.Size = New Size(480, 120)
        rtb_Desc.TabIndex = 47
        rtb_Desc.Text = ""
        ' 
        ' btn_Cancel
        ' 
        btn_Cancel.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        btn_Cancel.Location = New Point(418, 227)
        btn_Cancel.Name = "btn_Cancel"
        btn_Cancel.Size = New Size(75, 21)
        btn_Cancel.TabIndex = 50
        btn_Cancel.Text = "Cancel"
        btn_Cancel.UseVisualStyleBackColor = True
        ' 
        ' btn_Save
        ' 
        btn_Save.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        btn_Save.Location = New Point(337, 227)
        btn_Save.Name = "btn_Save"
        btn_Save.Size = New Size(75, 21)
        btn_Save.TabIndex = 49
        btn_Save.Text = "Save"
        btn_Save.UseVisualStyleBackColor = True
        ' 
        ' Documentation_FileProperties
        ' 
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(505, 260)
        Controls.Add(btn_Cancel)
        Controls.Add(btn_Save)
        Controls.Add(lbl_Desc)
        Controls.Add(rtb_Desc)
        Controls.Add(cmb_DocType)
        Controls.Add(lbl_DocType)
        Controls.Add(txt_Filename)
        Controls.Add(lbl_Filename)
        Name = "Documentation_FileProperties"
        Text = "Documentation_FileProperties"
        ResumeLayout(False)
        PerformLayout()
    End Sub

    Friend WithEvents txt_Filename As TextBox
    Friend WithEvents lbl_Filename As Label
    Friend WithEvents cmb_DocType As ComboBox
    Friend WithEvents lbl_DocType As Label
    Friend WithEvents lbl_Desc As Label
    Friend WithEvents rtb_Desc As RichTextBox
    Friend WithEvents btn_Cancel As Button
    Friend WithEvents btn_Save As Button

End Class
End Namespace
