Namespace Nexus
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class HearingPropertiesBox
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
        lbl_ProjectName = New Label()
        txt_ProjectName = New TextBox()
        txt_Description = New TextBox()
        lbl_Description = New Label()
        lbl_Client = New Label()
        lbl_DueDate = New Label()
        dtp_DueDate = New DateTimePicker()
        lbl_Status = New Label()
        cmb_Client = New ComboBox()
        cmb_Status = New ComboBox()
        cmb_Language = New ComboBox()
        lbl_Language = New Label()
        pnl_Layout = New Panel()
        pb_Layout = New PictureBox()
        cmb_Layout = New ComboBox()
        lbl_Layout = New Label()
        btn_OK = New Button()
        btn_Cancel = New Button()
        lbl_Duration = New Label()
        txt_Duration = New TextBox()
        lbl_AssignedTo = New Label()
        pnl_Layout.SuspendLayout()
        CType(pb_Layout, ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' 
        ' lbl_ProjectName
        ' 
        lbl_ProjectName.AutoSize = True
        lbl_ProjectName.Location = New Point(16, 34)
        lbl_ProjectName.Name = "lbl_ProjectName"
        lbl_ProjectName.Size = New Size(43, 14)
        lbl_ProjectName.TabIndex = 0
        lbl_ProjectName.Text = "Name:"
        ' 
        ' txt_ProjectName
        ' 
        txt_ProjectName.Location = New Point(94, 29)
        txt_ProjectName.Name = "txt_ProjectName"
        txt_ProjectName.Size = New Size(264, 22)
        txt_ProjectName.TabIndex = 1
        ' 
        ' txt_Description
        ' 
        txt_Description.Location = New Point(94, 56)
        txt_Description.Multiline = True
        txt_Description.Name = "txt_Description"
        txt_Description.Size = New Size(264, 92)
        txt_Description.TabIndex = 3
        ' 
        ' lbl_Description
        ' 
        lbl_Description.AutoSize = True
        lbl_Description.Location = New Point(16, 61)
        lbl_Description.Name = "lbl_Description"
        lbl_Description.Size = New Size(71, 14)
        lbl_Description.TabIndex = 2
        lbl_Description.Text = "Description:"
        ' 
        ' lbl_Client
        ' 
        lbl_Client.AutoSize = True
        lbl_Client.Location = New Point(16, 159)
        lbl_Client.Name = "lbl_Client"
        lbl_Client.Size = New Size(41, 14)
        lbl_Client.TabIndex = 4
        lbl_Client.Text = "Client:"
        ' 
        ' lbl_DueDate
        ' 
        lbl_DueDate.AutoSize = True
        lbl_DueDate.Location = New Point(16, 187)
        lbl_DueDate.Name = "lbl_DueDate"
        lbl_DueDate.Size = New Size(59, 14)
        lbl_DueDate.TabIndex = 6
        lbl_DueDate.Text = "Due Date:"
        ' 
        ' dtp_DueDate
        ' 
        dtp_DueDate.Location = New Point(94, 182)
        dtp_DueDate.Name = "dtp_DueDate"
        dtp_DueDate.Size = New Size(158, 22)
        dtp_DueDate.TabIndex = 7
        ' 
        ' lbl_Status
        ' 
        lbl_Status.AutoSize = True
        lbl_Status.Location = New Point(16, 215)
        lbl_Status.Name = "lbl_Status"
        lbl_Status.Size = New Size(45, 14)
        lbl_Status.TabIndex = 8
        lbl_Status.Text = "Status:"
        ' 
        ' cmb_Client
        ' 
        cmb_Client.FormattingEnabled = True
        cmb_Client.Location = New Point(94, 154)
        cmb_Client.Name = "cmb_Client"
        cmb_Client.Size = New Size(264, 22)
        cmb_Client.TabIndex = 10
        ' 
        ' cmb_Status
        ' 
        cmb_Status.FormattingEnabled = True
        cmb_Status.Location = New Point(94, 210)
        cmb_Status.Name = "cmb_Status"
        cmb_Status.Size = New Size(158, 22)
        cmb_Status.TabIndex = 11
        ' 
        ' cmb_Language
        ' 
        cmb_Language.FormattingEnabled = True
        cmb_Language.Location = New Point(94, 238)
        cmb_Language.Name = "cmb_Language"
        cmb_Language.Size = New Size(108, 22)
        cmb_Language.TabIndex = 13
        ' 
        ' lbl_Language
        ' 
        lbl_Language.AutoSize = True
        lbl_Language.Location = New Point(16, 243)
        lbl_Language.Name = "lbl_Language"
        lbl_Language.Size = New Size(64, 14)
        lbl_Language.TabIndex = 12
        lbl_Language.Text = "Language:"
        ' 
        ' pnl_Layout
        ' 
        pnl_Layout.Controls.Add(pb_Layout)
        pnl_Layout.Controls.Add(cmb_Layout)
        pnl_Layout.Controls.Add(lbl_Layout)
        pnl_Layout.Location = New Point(423, 12)
        pnl_Layout.Name = "pnl_Layout"
        pnl_Layout.Size = New Size(246, 248)
        pnl_Layout.TabIndex = 14
        ' 
        ' pb_Layout
        ' 
        pb_Layout.BorderStyle = BorderStyle.FixedSingle
        pb_Layout.Dock = DockStyle.Fill
        pb_Layout.Location = New Point(0, 15)
        pb_Layout.Name = "pb_Layout"
        pb_Layout.Size = New Size(246, 211)
        pb_Layout.SizeMode = PictureBoxSizeMode.CenterImage
        pb_Layout.TabIndex = 2
        pb_Layout.TabStop = False
        ' 
        ' cmb_Layout
        ' 
        cmb_Layout.Dock = DockStyle.Bottom
        cmb_Layout.FormattingEnabled = True
        cmb_Layout.Location = New Point(0, 226)
        cmb_Layout.Name = "cmb_Layout"
        cmb_Layout.Size = New Size(246, 22)
        cmb_Layout.TabIndex = 1
        ' 
        ' lbl_Layout
        ' 
        lbl_Layout.Dock = DockStyle.Top
        lbl_Layout.Location = New Point(0, 0)
        lbl_Layout.Name = "lbl_Layout"
        lbl_Layout.Size = New Size(246, 15)
        lbl_Layout.TabIndex = 0
        lbl_Layout.Text = "Layout"
        ' 
        ' btn_OK
        ' 
        btn_OK.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        btn_OK.Location = New Point(513, 340)
        btn_OK.Name = "btn_OK"
        btn_OK.Size = New Size(75, 23)
        btn_OK.TabIndex = 15
        btn_OK.Text = "OK"
        btn_OK.UseVisualStyleBackColor = True
        ' 
        ' btn_Cancel
        ' 
        btn_Cancel.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        btn_Cancel.Location = New Point(594, 340)
        btn_Cancel.Name = "btn_Cancel"
        btn_Cancel.Size = New Size(75, 23)
        btn_Cancel.TabIndex = 16
        btn_Cancel.Text = "Cancel"
        btn_Cancel.UseVisualStyleBackColor = True
        ' 
        ' lbl_Duration
        ' 
        lbl_Duration.AutoSize = True
        lbl_Duration.Location = New Point(216, 243)
        lbl_Duration.Name = "lbl_Duration"
        lbl_Duration.Size = New Size(57, 14)
        lbl_Duration.TabIndex = 17
        lbl_Duration.Text = "Duration:"
        ' 
        ' txt_Duration
        ' 
        txt_Duration.Location = New Point(279, 240)
        txt_Duration.Name = "txt_Duration"
        txt_Duration.Size = New Size(79, 22)
        txt_Duration.TabIndex = 18
        ' 
        ' lbl_AssignedTo
        ' 
        lbl_AssignedTo.AutoSize = True
        lbl_AssignedTo.Location = New Point(16, 273)
        lbl_AssignedTo.Name = "lbl_AssignedTo"
        lbl_AssignedTo.Size = New Size(74, 14)
        lbl_AssignedTo.TabIndex = 19
        lbl_AssignedTo.Text = "Assigned to:"
        ' 
        ' HearingPropertiesBox
        ' 
        AutoScaleDimensions = New SizeF(7F, 14F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(682, 375)
        Controls.Add(lbl_AssignedTo)
        Controls.Add(txt_Duration)
        Controls.Add(lbl_Duration)
        Controls.Add(btn_Cancel)
        Controls.Add(btn_OK)
        Controls.Add(pnl_Layout)
        Controls.Add(cmb_Language)
        Controls.Add(lbl_Language)
        Controls.Add(cmb_Status)
        Controls.Add(cmb_Client)
        Controls.Add(lbl_Status)
        Controls.Add(dtp_DueDate)
        Controls.Add(lbl_DueDate)
        Controls.Add(lbl_Client)
        Controls.Add(txt_Description)
        Controls.Add(lbl_Description)
        Controls.Add(txt_ProjectName)
        Controls.Add(lbl_ProjectName)
        Font = New Font("Roboto", 9F, FontStyle.Regular, GraphicsUnit.Point)
        Name = "HearingPropertiesBox"
        Text = "HearingPropertiesBox"
        pnl_Layout.ResumeLayout(False)
        CType(pb_Layout, ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
        PerformLayout()
    End Sub

    Friend WithEvents lbl_ProjectName As Label
    Friend WithEvents txt_ProjectName As TextBox
    Friend WithEvents txt_Description As TextBox
    Friend WithEvents lbl_Description As Label
    Friend WithEvents lbl_Client As Label
    Friend WithEvents lbl_DueDate As Label
    Friend WithEvents dtp_DueDate As DateTimePicker
    Friend WithEvents lbl_Status As Label
    Friend WithEvents cmb_Client As ComboBox
    Friend WithEvents cmb_Status As ComboBox
    Friend WithEvents cmb_Language As ComboBox
    Friend WithEvents lbl_Language As Label
    Friend WithEvents pnl_Layout As Panel
    Friend WithEvents lbl_Layout As Label
    Friend WithEvents cmb_Layout As ComboBox
    Friend WithEvents pb_Layout As PictureBox
    Friend WithEvents btn_OK As Button
    Friend WithEvents btn_Cancel As Button
    Friend WithEvents ComboBox1 As ComboBox
    Friend WithEvents lbl_Duration As Label
    Friend WithEvents txt_Duration As TextBox
    Friend WithEvents lbl_AssignedTo As Label
End Class
End Namespace
