Namespace Nexus
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class About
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
        Dim resources As ComponentModel.ComponentResourceManager = New ComponentModel.ComponentResourceManager(GetType(About))
        pb_Logo = New PictureBox()
        lbl_Title = New Label()
        lbl_Version = New Label()
        btn_OK = New Button()
        lbl_Copright = New Label()
        btn_ViewChangelog = New Button()
        CType(pb_Logo, ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' 
        ' pb_Logo
        ' 
        pb_Logo.Image = CType(resources.GetObject("pb_Logo.Image"), Image)
        pb_Logo.Location = New Point(289, 0)
        pb_Logo.Name = "pb_Logo"
        pb_Logo.Size = New Size(256, 256)
        pb_Logo.SizeMode = PictureBoxSizeMode.Zoom
        pb_Logo.TabIndex = 0
        pb_Logo.TabStop = False
        ' 
        ' lbl_Title
        ' 
        lbl_Title.AutoSize = True
        lbl_Title.Font = New Font("Roboto Medium", 48F, FontStyle.Bold, GraphicsUnit.Point)
        lbl_Title.ForeColor = Color.FromArgb(CByte(192), CByte(200), CByte(192))
        lbl_Title.Location = New Point(30, 20)
        lbl_Title.Name = "lbl_Title"
        lbl_Title.Size = New Size(217, 77)
        lbl_Title.TabIndex = 1
        lbl_Title.Text = "Nexus"
        lbl_Title.TextAlign = ContentAlignment.MiddleLeft
        ' 
        ' lbl_Version
        ' 
        lbl_Version.AutoSize = True
        lbl_Version.Font = New Font("Roboto", 15.75F, FontStyle.Regular, GraphicsUnit.Point)
        lbl_Version.ForeColor = Color.FromArgb(CByte(192), CByte(200), CByte(192))
        lbl_Version.Location = New Point(42, 97)
        lbl_Version.Name = "lbl_Version"
        lbl_Version.Size = New Size(78, 25)
        lbl_Version.TabIndex = 2
        lbl_Version.Text = "0.0.0.0"
        ' 
        ' btn_OK
        ' 
        btn_OK.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        btn_OK.FlatStyle = FlatStyle.Flat
        btn_OK.Font = New Font("Roboto", 9F, FontStyle.Regular, GraphicsUnit.Point)
        btn_OK.ForeColor = Color.FromArgb(CByte(192), CByte(200), CByte(192))
        btn_OK.Location = New Point(458, 284)
        btn_OK.Name = "btn_OK"
        btn_OK.Size = New Size(75, 23)
        btn_OK.TabIndex = 3
        btn_OK.Text = "OK"
        btn_OK.UseVisualStyleBackColor = True
        ' 
        ' lbl_Copright
        ' 
        lbl_Copright.Font = New Font("Roboto", 9.75F, FontStyle.Regular, GraphicsUnit.Point)
        lbl_Copright.ForeColor = Color.FromArgb(CByte(192), CByte(200), CByte(192))
        lbl_Copright.Location = New Point(47, 134)
        lbl_Copright.Name = "lbl_Copright"
        lbl_Copright.Size = New Size(236, 122)
        lbl_Copright.TabIndex = 4
        lbl_Copright.Text = "Copyright © 2026" & vbCrLf & "PelraFen Services Inc." & vbCrLf & "All rights reserved."
        ' 
        ' btn_ViewChangelog
        ' 
        btn_ViewChangelog.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        btn_ViewChangelog.FlatStyle = FlatStyle.Flat
        btn_ViewChangelog.Font = New Font("Roboto", 9F, FontStyle.Regular, GraphicsUnit.Point)
        btn_ViewChangelog.ForeColor = Color.FromArgb(CByte(192), CByte(200), CByte(192))
        btn_ViewChangelog.Location = New Point(12, 284)
        btn_ViewChangelog.Name = "btn_ViewChangelog"
        btn_ViewChangelog.Size = New Size(108, 23)
        btn_ViewChangelog.TabIndex = 5
        btn_ViewChangelog.Text = "Change Log"
        btn_ViewChangelog.UseVisualStyleBackColor = True
        ' 
        ' About
        ' 
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        BackColor = Color.Black
        ClientSize = New Size(533, 307)
        ControlBox = False
        Controls.Add(btn_ViewChangelog)
        Controls.Add(lbl_Copright)
        Controls.Add(btn_OK)
        Controls.Add(lbl_Version)
        Controls.Add(lbl_Title)
        Controls.Add(pb_Logo)
        FormBorderStyle = FormBorderStyle.FixedSingle
        MaximizeBox = False
        MinimizeBox = False
        Name = "About"
        ShowIcon = False
        ShowInTaskbar = False
        SizeGripStyle = SizeGripStyle.Hide
        StartPosition = FormStartPosition.CenterParent
        Text = "About"
        CType(pb_Logo, ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
        PerformLayout()
    End Sub

    Friend WithEvents pb_Logo As PictureBox
    Friend WithEvents lbl_Title As Label
    Friend WithEvents lbl_Version As Label
    Friend WithEvents btn_OK As Button
    Friend WithEvents lbl_Copright As Label
    Friend WithEvents btn_ViewChangelog As Button
End Class
End Namespace
