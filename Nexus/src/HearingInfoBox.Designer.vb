Namespace Nexus
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class HearingInfoBox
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
        btn_OK = New Button()
        btn_Cancel = New Button()
        lbl_FileNo = New Label()
        txt_FileNo = New TextBox()
        txt_Description = New TextBox()
        lbl_Description = New Label()
        dgv_Panel = New DataGridView()
        lbl_Panel = New Label()
        lbl_Counsel = New Label()
        dgv_Counsel = New DataGridView()
        lbl_Witnesses = New Label()
        dgv_Witnesses = New DataGridView()
        lbl_Staff = New Label()
        dgv_Staff = New DataGridView()
        CType(dgv_Panel, ComponentModel.ISupportInitialize).BeginInit()
        CType(dgv_Counsel, ComponentModel.ISupportInitialize).BeginInit()
        CType(dgv_Witnesses, ComponentModel.ISupportInitialize).BeginInit()
        CType(dgv_Staff, ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' 
        ' btn_OK
        ' 
        btn_OK.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        btn_OK.Location = New Point(463, 372)
        btn_OK.Name = "btn_OK"
        btn_OK.Size = New Size(75, 21)
        btn_OK.TabIndex = 0
        btn_OK.Text = "OK"
        btn_OK.UseVisualStyleBackColor = True
        ' 
        ' btn_Cancel
        ' 
        btn_Cancel.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        btn_Cancel.Location = New Point(544, 372)
        btn_Cancel.Name = "btn_Cancel"
        btn_Cancel.Size = New Size(75, 21)
        btn_Cancel.TabIndex = 1
        btn_Cancel.Text = "Cancel"
        btn_Cancel.UseVisualStyleBackColor = True
        ' 
        ' lbl_FileNo
        ' 
        lbl_FileNo.AutoSize = True
        lbl_FileNo.Location = New Point(12, 13)
        lbl_FileNo.Name = "lbl_FileNo"
        lbl_FileNo.Size = New Size(51, 14)
        lbl_FileNo.TabIndex = 2
        lbl_FileNo.Text = "File No.:"
        ' 
        ' txt_FileNo
        ' 
        txt_FileNo.Location = New Point(69, 8)
        txt_FileNo.Name = "txt_FileNo"
        txt_FileNo.Size = New Size(144, 22)
        txt_FileNo.TabIndex = 3
        ' 
        ' txt_Description
        ' 
        txt_Description.Location = New Point(319, 8)
        txt_Description.Multiline = True
        txt_Description.Name = "txt_Description"
        txt_Description.Size = New Size(301, 95)
        txt_Description.TabIndex = 5
        ' 
        ' lbl_Description
        ' 
        lbl_Description.AutoSize = True
        lbl_Description.Location = New Point(231, 13)
        lbl_Description.Name = "lbl_Description"
        lbl_Description.Size = New Size(71, 14)
        lbl_Description.TabIndex = 4
        lbl_Description.Text = "Description:"
        ' 
        ' dgv_Panel
        ' 
        dgv_Panel.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
        dgv_Panel.Location = New Point(12, 134)
        dgv_Panel.Name = "dgv_Panel"
        dgv_Panel.RowTemplate.Height = 25
        dgv_Panel.Size = New Size(301, 99)
        dgv_Panel.TabIndex = 6
        ' 
        ' lbl_Panel
        ' 
        lbl_Panel.AutoSize = True
        lbl_Panel.Location = New Point(12, 117)
        lbl_Panel.Name = "lbl_Panel"
        lbl_Panel.Size = New Size(84, 14)
        lbl_Panel.TabIndex = 7
        lbl_Panel.Text = "Hearing Panel"
        ' 
        ' lbl_Counsel
        ' 
        lbl_Counsel.AutoSize = True
        lbl_Counsel.Location = New Point(319, 117)
        lbl_Counsel.Name = "lbl_Counsel"
        lbl_Counsel.Size = New Size(51, 14)
        lbl_Counsel.TabIndex = 9
        lbl_Counsel.Text = "Counsel"
        ' 
        ' dgv_Counsel
        ' 
        dgv_Counsel.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
        dgv_Counsel.Location = New Point(319, 134)
        dgv_Counsel.Name = "dgv_Counsel"
        dgv_Counsel.RowTemplate.Height = 25
        dgv_Counsel.Size = New Size(301, 99)
        dgv_Counsel.TabIndex = 8
        ' 
        ' lbl_Witnesses
        ' 
        lbl_Witnesses.AutoSize = True
        lbl_Witnesses.Location = New Point(319, 241)
        lbl_Witnesses.Name = "lbl_Witnesses"
        lbl_Witnesses.Size = New Size(62, 14)
        lbl_Witnesses.TabIndex = 13
        lbl_Witnesses.Text = "Witnesses"
        ' 
        ' dgv_Witnesses
        ' 
        dgv_Witnesses.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
        dgv_Witnesses.Location = New Point(319, 258)
        dgv_Witnesses.Name = "dgv_Witnesses"
        dgv_Witnesses.RowTemplate.Height = 25
        dgv_Witnesses.Size = New Size(301, 99)
        dgv_Witnesses.TabIndex = 12
        ' 
        ' lbl_Staff
        ' 
        lbl_Staff.AutoSize = True
        lbl_Staff.Location = New Point(12, 241)
        lbl_Staff.Name = "lbl_Staff"
        lbl_Staff.Size = New Size(79, 14)
        lbl_Staff.TabIndex = 11
        lbl_Staff.Text = "Hearing Staff"
        ' 
        ' dgv_Staff
        ' 
        dgv_Staff.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
        dgv_Staff.Location = New Point(12, 258)
        dgv_Staff.Name = "dgv_Staff"
        dgv_Staff.RowTemplate.Height = 25
        dgv_Staff.Size = New Size(301, 99)
        dgv_Staff.TabIndex = 10
        ' 
        ' HearingInfoBox
        ' 
        AutoScaleDimensions = New SizeF(7F, 14F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(631, 405)
        Controls.Add(lbl_Witnesses)
        Controls.Add(dgv_Witnesses)
        Controls.Add(lbl_Staff)
        Controls.Add(dgv_Staff)
        Controls.Add(lbl_Counsel)
        Controls.Add(dgv_Counsel)
        Controls.Add(lbl_Panel)
        Controls.Add(dgv_Panel)
        Controls.Add(txt_Description)
        Controls.Add(lbl_Description)
        Controls.Add(txt_FileNo)
        Controls.Add(lbl_FileNo)
        Controls.Add(btn_Cancel)
        Controls.Add(btn_OK)
        Font = New Font("Roboto", 9F, FontStyle.Regular, GraphicsUnit.Point)
        Name = "HearingInfoBox"
        Text = "HearingInfoBox"
        CType(dgv_Panel, ComponentModel.ISupportInitialize).EndInit()
        CType(dgv_Counsel, ComponentModel.ISupportInitialize).EndInit()
        CType(dgv_Witnesses, ComponentModel.ISupportInitialize).EndInit()
        CType(dgv_Staff, ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
        PerformLayout()
    End Sub

    Friend WithEvents btn_OK As Button
    Friend WithEvents btn_Cancel As Button
    Friend WithEvents lbl_FileNo As Label
    Friend WithEvents txt_FileNo As TextBox
    Friend WithEvents txt_Description As TextBox
    Friend WithEvents lbl_Description As Label
    Friend WithEvents dgv_Panel As DataGridView
    Friend WithEvents lbl_Panel As Label
    Friend WithEvents lbl_Counsel As Label
    Friend WithEvents dgv_Counsel As DataGridView
    Friend WithEvents lbl_Witnesses As Label
    Friend WithEvents dgv_Witnesses As DataGridView
    Friend WithEvents lbl_Staff As Label
    Friend WithEvents dgv_Staff As DataGridView
End Class
End Namespace
