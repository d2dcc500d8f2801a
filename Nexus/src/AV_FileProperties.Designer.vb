Namespace Nexus
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AV_FileProperties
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
        Me.txt_Filename = New System.Windows.Forms.TextBox()
        Me.lbl_Filename = New System.Windows.Forms.Label()
        Me.lbl_Language = New System.Windows.Forms.Label()
        Me.txt_Language = New System.Windows.Forms.TextBox()
        Me.txt_Duration = New System.Windows.Forms.TextBox()
        Me.lbl_Duration = New System.Windows.Forms.Label()
        Me.txt_Classification = New System.Windows.Forms.TextBox()
        Me.lbl_Classification = New System.Windows.Forms.Label()
        Me.lbl_AssignedTo = New System.Windows.Forms.Label()
        Me.lb_UsersSelected = New System.Windows.Forms.ListBox()
        Me.lb_UsersAvailable = New System.Windows.Forms.ListBox()
        Me.btn_Select = New System.Windows.Forms.Button()
        Me.btn_Deselect = New System.Windows.Forms.Button()
        Me.lbl_Available = New System.Windows.Forms.Label()
        Me.lbl_Notes = New System.Windows.Forms.Label()
        Me.btn_Save = New System.Windows.Forms.Button()
        Me.btn_Cancel = New System.Windows.Forms.Button()
        Me.dgv_Logbook = New System.Windows.Forms.DataGridView()
        CType(Me.dgv_Logbook, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'txt_Filename
        '
        Me.txt_Filename.Location = New System.Drawing.Point(125, 25)
        Me.txt_Filename.Name = "txt_Filename"
        Me.txt_Filename.Size = New System.Drawing.Size(200, 22)
        Me.txt_Filename.TabIndex = 19
        '
        'lbl_Filename
        '
        Me.lbl_Filename.AutoSize = True
        Me.lbl_Filename.Location = New System.Drawing.Point(10, 29)
        Me.lbl_Filename.Name = "lbl_Filename"
        Me.lbl_Filename.Size = New System.Drawing.Size(60, 14)
        Me.lbl_Filename.TabIndex = 20
        Me.lbl_Filename.Text = "Filename:"
        '
        'lbl_Language
        '
        Me.lbl_Language.AutoSize = True
        Me.lbl_Language.Location = New System.Drawing.Point(10, 56)
        Me.lbl_Language.Name = "lbl_Language"
        Me.lbl_Language.Size = New System.Drawing.Size(64, 14)
        Me.lbl_Language.TabIndex = 22
        Me.lbl_Language.Text = "Language:"
        '
        'txt_Language
        '
        Me.txt_Language.Location = New System.Drawing.Point(125, 52)
        Me.txt_Language.Name = "txt_Language"
        Me.txt_Language.Size = New System.Drawing.Size(150, 22)
        Me.txt_Language.TabIndex = 21
        '
        'txt_Duration
        '
        Me.txt_Duration.Location = New System.Drawing.Point(125, 79)
        Me.txt_Duration.Name = "txt_Duration"
        Me.txt_Duration.Size = New System.Drawing.Size(100, 22)
        Me.txt_Duration.TabIndex = 23
        '
        'lbl_Duration
        '
        Me.lbl_Duration.AutoSize = True
        Me.lbl_Duration.Location = New System.Drawing.Point(10, 83)
        Me.lbl_Duration.Name = "lbl_Duration"
        Me.lbl_Duration.Size = New System.Drawing.Size(57, 14)
        Me.lbl_Duration.TabIndex = 24
        Me.lbl_Duration.Text = "Duration:"
        '
        'txt_Classification
        '
        Me.txt_Classification.Location = New System.Drawing.Point(125, 106)
        Me.txt_Classification.Name = "txt_Classification"
        Me.txt_Classification.Size = New System.Drawing.Size(150, 22)
        Me.txt_Classification.TabIndex = 25
        '
        'lbl_Classification
        '
        Me.lbl_Classification.AutoSize = True
        Me.lbl_Classification.Location = New System.Drawing.Point(10, 110)
        Me.lbl_Classification.Name = "lbl_Classification"
        Me.lbl_Classification.Size = New System.Drawing.Size(84, 14)
        Me.lbl_Classification.TabIndex = 26
        Me.lbl_Classification.Text = "Classification:"
        '
        'lbl_AssignedTo
        '
        Me.lbl_AssignedTo.AutoSize = True
        Me.lbl_AssignedTo.Location = New System.Drawing.Point(341, 8)
        Me.lbl_AssignedTo.Name = "lbl_AssignedTo"
        Me.lbl_AssignedTo.Size = New System.Drawing.Size(74, 14)
        Me.lbl_AssignedTo.TabIndex = 28
        Me.lbl_AssignedTo.Text = "Assigned to:"
        '
        'lb_UsersSelected
        '
        Me.lb_UsersSelected.FormattingEnabled = True
        Me.lb_UsersSelected.ItemHeight = 14
        Me.lb_UsersSelected.Location = New System.Drawing.Point(341, 25)
        Me.lb_UsersSelected.Name = "lb_UsersSelected"
        Me.lb_UsersSelected.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended
        Me.lb_UsersSelected.Size = New System.Drawing.Size(150, 116)
        Me.lb_UsersSelected.TabIndex = 29
        '
        'lb_UsersAvailable
        '
        Me.lb_UsersAvailable.FormattingEnabled = True
        Me.lb_UsersAvailable.ItemHeight = 14
        Me.lb_UsersAvailable.Location = New System.Drawing.Point(527, 23)
        Me.lb_UsersAvailable.Name = "lb_UsersAvailable"
        Me.lb_UsersAvailable.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended
        Me.lb_UsersAvailable.Size = New System.Drawing.Size(150, 116)
        Me.lb_UsersAvailable.TabIndex = 30
        '
        'btn_Select
        '
        Me.btn_Select.Location = New System.Drawing.Point(497, 54)
        Me.btn_Select.Name = "btn_Select"
        Me.btn_Select.Size = New System.Drawing.Size(24, 22)
        Me.btn_Select.TabIndex = 31
        Me.btn_Select.Text = "<"
        Me.btn_Select.UseVisualStyleBackColor = True
        '
        'btn_Deselect
        '
        Me.btn_Deselect.Location = New System.Drawing.Point(497, 82)
        Me.btn_Deselect.Name = "btn_Deselect"
        Me.btn_Deselect.Size = New System.Drawing.Size(24, 22)
        Me.btn_Deselect.TabIndex = 32
        Me.btn_Deselect.Text = ">"
        Me.btn_Deselect.UseVisualStyleBackColor = True
        '
        'lbl_Available
        '
        Me.lbl_Available.AutoSize = True
        Me.lbl_Available.Location = New System.Drawing.Point(527, 8)
        Me.lbl_Available.Name = "lbl_Available"
        Me.lbl_Available.Size = New System.Drawing.Size(92, 14)
        Me.lbl_Available.TabIndex = 33
        Me.lbl_Available.Text = "Available users:"
        '
        'lbl_Notes
        '
        Me.lbl_Notes.AutoSize = True
        Me.lbl_Notes.Location = New System.Drawing.Point(13, 138)
        Me.lbl_Notes.Name = "lbl_Notes"
        Me.lbl_Notes.Size = New System.Drawing.Size(42, 14)
        Me.lbl_Notes.TabIndex = 35
        Me.lbl_Notes.Text = "Notes:"
        '
        'btn_Save
        '
        Me.btn_Save.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btn_Save.Location = New System.Drawing.Point(521, 289)
        Me.btn_Save.Name = "btn_Save"
        Me.btn_Save.Size = New System.Drawing.Size(75, 23)
        Me.btn_Save.TabIndex = 36
        Me.btn_Save.Text = "Save"
        Me.btn_Save.UseVisualStyleBackColor = True
        '
        'btn_Cancel
        '
        Me.btn_Cancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btn_Cancel.Location = New System.Drawing.Point(602, 289)
        Me.btn_Cancel.Name = "btn_Cancel"
        Me.btn_Cancel.Size = New System.Drawing.Size(75, 23)
        Me.btn_Cancel.TabIndex = 37
        Me.btn_Cancel.Text = "Cancel"
        Me.btn_Cancel.UseVisualStyleBackColor = True
        '
        'dgv_Logbook
        '
        Me.dgv_Logbook.BackgroundColor = System.Drawing.SystemColors.Control
        Me.dgv_Logbook.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgv_Logbook.Location = New System.Drawing.Point(13, 155)
        Me.dgv_Logbook.Name = "dgv_Logbook"
        Me.dgv_Logbook.RowTemplate.Height = 25
        Me.dgv_Logbook.Size = New System.Drawing.Size(478, 128)
        Me.dgv_Logbook.TabIndex = 38
        '
        'AV_FileProperties
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 14.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(689, 323)
        Me.Controls.Add(Me.dgv_Logbook)
        Me.Controls.Add(Me.btn_Cancel)
        Me.Controls.Add(Me.btn_Save)
        Me.Controls.Add(Me.lbl_Notes)
        Me.Controls.Add(Me.lbl_Available)
        Me.Controls.Add(Me.btn_Deselect)
        Me.Controls.Add(Me.btn_Select)
        Me.Controls.Add(Me.lb_UsersAvailable)
        Me.Controls.Add(Me.lb_UsersSelected)
        Me.Controls.Add(Me.lbl_AssignedTo)
        Me.Controls.Add(Me.txt_Classification)
        Me.Controls.Add(Me.lbl_Classification)
        Me.Controls.Add(Me.txt_Duration)
        Me.Controls.Add(Me.lbl_Duration)
        Me.Controls.Add(Me.txt_Language)
        Me.Controls.Add(Me.lbl_Language)
        Me.Controls.Add(Me.txt_Filename)
        Me.Controls.Add(Me.lbl_Filename)
        Me.Font = New System.Drawing.Font("Roboto", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "AV_FileProperties"
        Me.Text = "Properties"
        CType(Me.dgv_Logbook, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents txt_Filename As TextBox
    Friend WithEvents lbl_Filename As Label
    Friend WithEvents lbl_Language As Label
    Friend WithEvents txt_Language As TextBox
    Friend WithEvents txt_Duration As TextBox
    Friend WithEvents lbl_Duration As Label
    Friend WithEvents txt_Classification As TextBox
    Friend WithEvents lbl_Classification As Label
    Friend WithEvents lbl_AssignedTo As Label
    Friend WithEvents lb_UsersSelected As ListBox
    Friend WithEvents lb_UsersAvailable As ListBox
    Friend WithEvents btn_Select As Button
    Friend WithEvents btn_Deselect As Button
    Friend WithEvents lbl_Available As Label
    Friend WithEvents lbl_Notes As Label
    Friend WithEvents btn_Save As Button
    Friend WithEvents btn_Cancel As Button
    Friend WithEvents dgv_Logbook As DataGridView
End Class
End Namespace
