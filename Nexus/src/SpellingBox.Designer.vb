Namespace Nexus
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SpellingBox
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
        Me.txt_Spelling = New System.Windows.Forms.TextBox()
        Me.btn_OK = New System.Windows.Forms.Button()
        Me.btn_Cancel = New System.Windows.Forms.Button()
        Me.chk_Confirmed = New System.Windows.Forms.CheckBox()
        Me.SuspendLayout()
        '
        'txt_Spelling
        '
        Me.txt_Spelling.Location = New System.Drawing.Point(11, 10)
        Me.txt_Spelling.Name = "txt_Spelling"
        Me.txt_Spelling.Size = New System.Drawing.Size(308, 23)
        Me.txt_Spelling.TabIndex = 0
        '
        'btn_OK
        '
        Me.btn_OK.Location = New System.Drawing.Point(163, 38)
        Me.btn_OK.Name = "btn_OK"
        Me.btn_OK.Size = New System.Drawing.Size(75, 23)
        Me.btn_OK.TabIndex = 1
        Me.btn_OK.Text = "OK"
        Me.btn_OK.UseVisualStyleBackColor = True
        '
        'btn_Cancel
        '
        Me.btn_Cancel.Location = New System.Drawing.Point(244, 38)
        Me.btn_Cancel.Name = "btn_Cancel"
        Me.btn_Cancel.Size = New System.Drawing.Size(75, 23)
        Me.btn_Cancel.TabIndex = 2
        Me.btn_Cancel.Text = "Cancel"
        Me.btn_Cancel.UseVisualStyleBackColor = True
        Me.btn_Cancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        '
        'chk_Confirmed
        '
        Me.chk_Confirmed.AutoSize = True
        Me.chk_Confirmed.Location = New System.Drawing.Point(15, 42)
        Me.chk_Confirmed.Name = "chk_Confirmed"
        Me.chk_Confirmed.Size = New System.Drawing.Size(137, 19)
        Me.chk_Confirmed.TabIndex = 3
        Me.chk_Confirmed.Text = "Spelling is confirmed"
        Me.chk_Confirmed.UseVisualStyleBackColor = True
        '
        'SpellingBox
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btn_Cancel
        Me.ClientSize = New System.Drawing.Size(329, 74)
        Me.Controls.Add(Me.chk_Confirmed)
        Me.Controls.Add(Me.btn_Cancel)
        Me.Controls.Add(Me.btn_OK)
        Me.Controls.Add(Me.txt_Spelling)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Name = "SpellingBox"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "SpellingBox"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents txt_Spelling As TextBox
    Friend WithEvents btn_OK As Button
    Friend WithEvents btn_Cancel As Button
    Friend WithEvents chk_Confirmed As CheckBox
End Class
End Namespace
