Namespace Nexus
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class PassChange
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
        Me.txt_ConfirmPassword = New System.Windows.Forms.TextBox()
        Me.lbl_ConfirmPassword = New System.Windows.Forms.Label()
        Me.txt_NewPassword = New System.Windows.Forms.TextBox()
        Me.lbl_NewPassword = New System.Windows.Forms.Label()
        Me.txt_CurrentPassword = New System.Windows.Forms.TextBox()
        Me.lbl_CurrentPassword = New System.Windows.Forms.Label()
        Me.btn_OK = New System.Windows.Forms.Button()
        Me.btn_Cancel = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'txt_ConfirmPassword
        '
        Me.txt_ConfirmPassword.Location = New System.Drawing.Point(175, 68)
        Me.txt_ConfirmPassword.Name = "txt_ConfirmPassword"
        Me.txt_ConfirmPassword.Size = New System.Drawing.Size(200, 22)
        Me.txt_ConfirmPassword.TabIndex = 3
        Me.txt_ConfirmPassword.UseSystemPasswordChar = True
        '
        'lbl_ConfirmPassword
        '
        Me.lbl_ConfirmPassword.AutoSize = True
        Me.lbl_ConfirmPassword.Location = New System.Drawing.Point(13, 72)
        Me.lbl_ConfirmPassword.Name = "lbl_ConfirmPassword"
        Me.lbl_ConfirmPassword.Size = New System.Drawing.Size(135, 14)
        Me.lbl_ConfirmPassword.TabIndex = 16
        Me.lbl_ConfirmPassword.Text = "Confirm new password:"
        '
        'txt_NewPassword
        '
        Me.txt_NewPassword.Location = New System.Drawing.Point(175, 42)
        Me.txt_NewPassword.Name = "txt_NewPassword"
        Me.txt_NewPassword.Size = New System.Drawing.Size(200, 22)
        Me.txt_NewPassword.TabIndex = 2
        Me.txt_NewPassword.UseSystemPasswordChar = True
        '
        'lbl_NewPassword
        '
        Me.lbl_NewPassword.AutoSize = True
        Me.lbl_NewPassword.Location = New System.Drawing.Point(13, 46)
        Me.lbl_NewPassword.Name = "lbl_NewPassword"
        Me.lbl_NewPassword.Size = New System.Drawing.Size(91, 14)
        Me.lbl_NewPassword.TabIndex = 14
        Me.lbl_NewPassword.Text = "New Password:"
        '
        'txt_CurrentPassword
        '
        Me.txt_CurrentPassword.Location = New System.Drawing.Point(175, 15)
        Me.txt_CurrentPassword.Name = "txt_CurrentPassword"
        Me.txt_CurrentPassword.Size = New System.Drawing.Size(200, 22)
        Me.txt_CurrentPassword.TabIndex = 1
        Me.txt_CurrentPassword.UseSystemPasswordChar = True
        '
        'lbl_CurrentPassword
        '
        Me.lbl_CurrentPassword.AutoSize = True
        Me.lbl_CurrentPassword.Location = New System.Drawing.Point(13, 19)
        Me.lbl_CurrentPassword.Name = "lbl_CurrentPassword"
        Me.lbl_CurrentPassword.Size = New System.Drawing.Size(107, 14)
        Me.lbl_CurrentPassword.TabIndex = 18
        Me.lbl_CurrentPassword.Text = "Current Password:"
        '
        'btn_OK
        '
        Me.btn_OK.Location = New System.Drawing.Point(219, 96)
        Me.btn_OK.Name = "btn_OK"
        Me.btn_OK.Size = New System.Drawing.Size(75, 23)
        Me.btn_OK.TabIndex = 4
        Me.btn_OK.Text = "OK"
        Me.btn_OK.UseVisualStyleBackColor = True
        '
        'btn_Cancel
        '
        Me.btn_Cancel.Location = New System.Drawing.Point(300, 96)
        Me.btn_Cancel.Name = "btn_Cancel"
        Me.btn_Cancel.Size = New System.Drawing.Size(75, 23)
        Me.btn_Cancel.TabIndex = 5
        Me.btn_Cancel.Text = "Cancel"
        Me.btn_Cancel.UseVisualStyleBackColor = True
        '
        'PassChange
        '
        Me.AcceptButton = Me.btn_OK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 14.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btn_Cancel
        Me.ClientSize = New System.Drawing.Size(392, 134)
        Me.ControlBox = False
        Me.Controls.Add(Me.btn_Cancel)
        Me.Controls.Add(Me.btn_OK)
        Me.Controls.Add(Me.txt_CurrentPassword)
        Me.Controls.Add(Me.lbl_CurrentPassword)
        Me.Controls.Add(Me.txt_ConfirmPassword)
        Me.Controls.Add(Me.lbl_ConfirmPassword)
        Me.Controls.Add(Me.txt_NewPassword)
        Me.Controls.Add(Me.lbl_NewPassword)
        Me.Font = New System.Drawing.Font("Roboto", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "PassChange"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Change Password"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents txt_ConfirmPassword As TextBox
    Friend WithEvents lbl_ConfirmPassword As Label
    Friend WithEvents txt_NewPassword As TextBox
    Friend WithEvents lbl_NewPassword As Label
    Friend WithEvents txt_CurrentPassword As TextBox
    Friend WithEvents lbl_CurrentPassword As Label
    Friend WithEvents btn_OK As Button
    Friend WithEvents btn_Cancel As Button
End Class
End Namespace
