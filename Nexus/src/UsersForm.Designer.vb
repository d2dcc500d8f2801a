Namespace Nexus
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class UsersForm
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
        Me.lbl_Username = New System.Windows.Forms.Label()
        Me.txt_Username = New System.Windows.Forms.TextBox()
        Me.txt_DisplayName = New System.Windows.Forms.TextBox()
        Me.lbl_DisplayName = New System.Windows.Forms.Label()
        Me.txt_Email = New System.Windows.Forms.TextBox()
        Me.lbl_Email = New System.Windows.Forms.Label()
        Me.txt_Shortcode = New System.Windows.Forms.TextBox()
        Me.lbl_Shortcode = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.separator1 = New System.Windows.Forms.Label()
        Me.txt_Password = New System.Windows.Forms.TextBox()
        Me.lbl_Password = New System.Windows.Forms.Label()
        Me.txt_ConfirmPassword = New System.Windows.Forms.TextBox()
        Me.lbl_ConfirmPassword = New System.Windows.Forms.Label()
        Me.lbl_Role = New System.Windows.Forms.Label()
        Me.cmb_Role = New System.Windows.Forms.ComboBox()
        Me.cmb_Status = New System.Windows.Forms.ComboBox()
        Me.lbl_Status = New System.Windows.Forms.Label()
        Me.chk_ForceChange = New System.Windows.Forms.CheckBox()
        Me.btn_Create = New System.Windows.Forms.Button()
        Me.btn_Close = New System.Windows.Forms.Button()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'lbl_Username
        '
        Me.lbl_Username.AutoSize = True
        Me.lbl_Username.Location = New System.Drawing.Point(10, 23)
        Me.lbl_Username.Name = "lbl_Username"
        Me.lbl_Username.Size = New System.Drawing.Size(68, 14)
        Me.lbl_Username.TabIndex = 0
        Me.lbl_Username.Text = "User name:"
        '
        'txt_Username
        '
        Me.txt_Username.Location = New System.Drawing.Point(120, 19)
        Me.txt_Username.Name = "txt_Username"
        Me.txt_Username.Size = New System.Drawing.Size(250, 22)
        Me.txt_Username.TabIndex = 1
        '
        'txt_DisplayName
        '
        Me.txt_DisplayName.Location = New System.Drawing.Point(120, 47)
        Me.txt_DisplayName.Name = "txt_DisplayName"
        Me.txt_DisplayName.Size = New System.Drawing.Size(250, 22)
        Me.txt_DisplayName.TabIndex = 3
        '
        'lbl_DisplayName
        '
        Me.lbl_DisplayName.AutoSize = True
        Me.lbl_DisplayName.Location = New System.Drawing.Point(10, 51)
        Me.lbl_DisplayName.Name = "lbl_DisplayName"
        Me.lbl_DisplayName.Size = New System.Drawing.Size(84, 14)
        Me.lbl_DisplayName.TabIndex = 2
        Me.lbl_DisplayName.Text = "Display name:"
        '
        'txt_Email
        '
        Me.txt_Email.Location = New System.Drawing.Point(120, 75)
        Me.txt_Email.Name = "txt_Email"
        Me.txt_Email.Size = New System.Drawing.Size(250, 22)
        Me.txt_Email.TabIndex = 5
        '
        'lbl_Email
        '
        Me.lbl_Email.AutoSize = True
        Me.lbl_Email.Location = New System.Drawing.Point(10, 79)
        Me.lbl_Email.Name = "lbl_Email"
        Me.lbl_Email.Size = New System.Drawing.Size(87, 14)
        Me.lbl_Email.TabIndex = 4
        Me.lbl_Email.Text = "Email address:"
        '
        'txt_Shortcode
        '
        Me.txt_Shortcode.Location = New System.Drawing.Point(120, 103)
        Me.txt_Shortcode.Name = "txt_Shortcode"
        Me.txt_Shortcode.Size = New System.Drawing.Size(61, 22)
        Me.txt_Shortcode.TabIndex = 7
        '
        'lbl_Shortcode
        '
        Me.lbl_Shortcode.AutoSize = True
        Me.lbl_Shortcode.Location = New System.Drawing.Point(10, 107)
        Me.lbl_Shortcode.Name = "lbl_Shortcode"
        Me.lbl_Shortcode.Size = New System.Drawing.Size(65, 14)
        Me.lbl_Shortcode.TabIndex = 6
        Me.lbl_Shortcode.Text = "Shortcode:"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Roboto", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.Label1.Location = New System.Drawing.Point(189, 103)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(155, 26)
        Me.Label1.TabIndex = 8
        Me.Label1.Text = "This is a unique 2-4 character" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "identifier for this user"
        '
        'separator1
        '
        Me.separator1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.separator1.ForeColor = System.Drawing.SystemColors.ControlDarkDark
        Me.separator1.Location = New System.Drawing.Point(12, 201)
        Me.separator1.Name = "separator1"
        Me.separator1.Size = New System.Drawing.Size(360, 1)
        Me.separator1.TabIndex = 9
        '
        'txt_Password
        '
        Me.txt_Password.Location = New System.Drawing.Point(145, 220)
        Me.txt_Password.Name = "txt_Password"
        Me.txt_Password.Size = New System.Drawing.Size(225, 22)
        Me.txt_Password.TabIndex = 11
        Me.txt_Password.UseSystemPasswordChar = True
        '
        'lbl_Password
        '
        Me.lbl_Password.AutoSize = True
        Me.lbl_Password.Location = New System.Drawing.Point(10, 224)
        Me.lbl_Password.Name = "lbl_Password"
        Me.lbl_Password.Size = New System.Drawing.Size(64, 14)
        Me.lbl_Password.TabIndex = 10
        Me.lbl_Password.Text = "Password:"
        '
        'txt_ConfirmPassword
        '
        Me.txt_ConfirmPassword.Location = New System.Drawing.Point(145, 248)
        Me.txt_ConfirmPassword.Name = "txt_ConfirmPassword"
        Me.txt_ConfirmPassword.Size = New System.Drawing.Size(225, 22)
        Me.txt_ConfirmPassword.TabIndex = 13
        Me.txt_ConfirmPassword.UseSystemPasswordChar = True
        '
        'lbl_ConfirmPassword
        '
        Me.lbl_ConfirmPassword.AutoSize = True
        Me.lbl_ConfirmPassword.Location = New System.Drawing.Point(10, 252)
        Me.lbl_ConfirmPassword.Name = "lbl_ConfirmPassword"
        Me.lbl_ConfirmPassword.Size = New System.Drawing.Size(110, 14)
        Me.lbl_ConfirmPassword.TabIndex = 12
        Me.lbl_ConfirmPassword.Text = "Confirm password:"
        '
        'lbl_Role
        '
        Me.lbl_Role.AutoSize = True
        Me.lbl_Role.Location = New System.Drawing.Point(10, 135)
        Me.lbl_Role.Name = "lbl_Role"
        Me.lbl_Role.Size = New System.Drawing.Size(57, 14)
        Me.lbl_Role.TabIndex = 14
        Me.lbl_Role.Text = "User role:"
        '
        'cmb_Role
        '
        Me.cmb_Role.FormattingEnabled = True
        Me.cmb_Role.Location = New System.Drawing.Point(120, 132)
        Me.cmb_Role.Name = "cmb_Role"
        Me.cmb_Role.Size = New System.Drawing.Size(124, 22)
        Me.cmb_Role.TabIndex = 15
        '
        'cmb_Status
        '
        Me.cmb_Status.FormattingEnabled = True
        Me.cmb_Status.Location = New System.Drawing.Point(120, 160)
        Me.cmb_Status.Name = "cmb_Status"
        Me.cmb_Status.Size = New System.Drawing.Size(124, 22)
        Me.cmb_Status.TabIndex = 17
        '
        'lbl_Status
        '
        Me.lbl_Status.AutoSize = True
        Me.lbl_Status.Location = New System.Drawing.Point(10, 163)
        Me.lbl_Status.Name = "lbl_Status"
        Me.lbl_Status.Size = New System.Drawing.Size(92, 14)
        Me.lbl_Status.TabIndex = 16
        Me.lbl_Status.Text = "Account status:"
        '
        'chk_ForceChange
        '
        Me.chk_ForceChange.AutoSize = True
        Me.chk_ForceChange.Location = New System.Drawing.Point(12, 284)
        Me.chk_ForceChange.Name = "chk_ForceChange"
        Me.chk_ForceChange.Size = New System.Drawing.Size(250, 18)
        Me.chk_ForceChange.TabIndex = 18
        Me.chk_ForceChange.Text = "User must change password at next login"
        Me.chk_ForceChange.UseVisualStyleBackColor = True
        '
        'btn_Create
        '
        Me.btn_Create.Location = New System.Drawing.Point(214, 338)
        Me.btn_Create.Name = "btn_Create"
        Me.btn_Create.Size = New System.Drawing.Size(75, 23)
        Me.btn_Create.TabIndex = 19
        Me.btn_Create.Text = "Create"
        Me.btn_Create.UseVisualStyleBackColor = True
        '
        'btn_Close
        '
        Me.btn_Close.Location = New System.Drawing.Point(295, 338)
        Me.btn_Close.Name = "btn_Close"
        Me.btn_Close.Size = New System.Drawing.Size(75, 23)
        Me.btn_Close.TabIndex = 20
        Me.btn_Close.Text = "Close"
        Me.btn_Close.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Label2.ForeColor = System.Drawing.SystemColors.ControlDarkDark
        Me.Label2.Location = New System.Drawing.Point(10, 317)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(360, 1)
        Me.Label2.TabIndex = 21
        '
        'UsersForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 14.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(384, 376)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.btn_Close)
        Me.Controls.Add(Me.btn_Create)
        Me.Controls.Add(Me.chk_ForceChange)
        Me.Controls.Add(Me.cmb_Status)
        Me.Controls.Add(Me.lbl_Status)
        Me.Controls.Add(Me.cmb_Role)
        Me.Controls.Add(Me.lbl_Role)
        Me.Controls.Add(Me.txt_ConfirmPassword)
        Me.Controls.Add(Me.lbl_ConfirmPassword)
        Me.Controls.Add(Me.txt_Password)
        Me.Controls.Add(Me.lbl_Password)
        Me.Controls.Add(Me.separator1)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.txt_Shortcode)
        Me.Controls.Add(Me.lbl_Shortcode)
        Me.Controls.Add(Me.txt_Email)
        Me.Controls.Add(Me.lbl_Email)
        Me.Controls.Add(Me.txt_DisplayName)
        Me.Controls.Add(Me.lbl_DisplayName)
        Me.Controls.Add(Me.txt_Username)
        Me.Controls.Add(Me.lbl_Username)
        Me.Font = New System.Drawing.Font("Roboto", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Name = "UsersForm"
        Me.Text = "User"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents lbl_Username As Label
    Friend WithEvents txt_Username As TextBox
    Friend WithEvents txt_DisplayName As TextBox
    Friend WithEvents lbl_DisplayName As Label
    Friend WithEvents txt_Email As TextBox
    Friend WithEvents lbl_Email As Label
    Friend WithEvents txt_Shortcode As TextBox
    Friend WithEvents lbl_Shortcode As Label
    Friend WithEvents Label1 As Label
    Friend WithEvents separator1 As Label
    Friend WithEvents txt_Password As TextBox
    Friend WithEvents lbl_Password As Label
    Friend WithEvents txt_ConfirmPassword As TextBox
    Friend WithEvents lbl_ConfirmPassword As Label
    Friend WithEvents lbl_Role As Label
    Friend WithEvents cmb_Role As ComboBox
    Friend WithEvents cmb_Status As ComboBox
    Friend WithEvents lbl_Status As Label
    Friend WithEvents chk_ForceChange As CheckBox
    Friend WithEvents btn_Create As Button
    Friend WithEvents btn_Close As Button
    Friend WithEvents Label2 As Label
End Class
End Namespace
