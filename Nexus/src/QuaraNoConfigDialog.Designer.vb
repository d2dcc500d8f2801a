Namespace Nexus
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class QuaraNoConfigDialog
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
        Me.cmbAudioPrep = New System.Windows.Forms.ComboBox()
        Me.cmbTranscriptionMode = New System.Windows.Forms.ComboBox()
        Me.lblDescAudioPreprocessing = New System.Windows.Forms.Label()
        Me.lblDescChunking = New System.Windows.Forms.Label()
        Me.lblAudio = New System.Windows.Forms.Label()
        Me.lblTranscription = New System.Windows.Forms.Label()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.lblLanguage = New System.Windows.Forms.Label()
        Me.lblDescLanguage = New System.Windows.Forms.Label()
        Me.cmbLanguage = New System.Windows.Forms.ComboBox()
        Me.SuspendLayout()
        '
        'cmbAudioPrep
        '
        Me.cmbAudioPrep.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbAudioPrep.FormattingEnabled = True
        Me.cmbAudioPrep.Items.AddRange(New Object() {"Off", "Light", "Enhanced"})
        Me.cmbAudioPrep.Location = New System.Drawing.Point(12, 109)
        Me.cmbAudioPrep.Name = "cmbAudioPrep"
        Me.cmbAudioPrep.Size = New System.Drawing.Size(244, 23)
        Me.cmbAudioPrep.TabIndex = 0
        '
        'cmbTranscriptionMode
        '
        Me.cmbTranscriptionMode.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbTranscriptionMode.FormattingEnabled = True
        Me.cmbTranscriptionMode.Items.AddRange(New Object() {"Quality First", "Balanced", "Maximum Coverage"})
        Me.cmbTranscriptionMode.Location = New System.Drawing.Point(12, 196)
        Me.cmbTranscriptionMode.Name = "cmbTranscriptionMode"
        Me.cmbTranscriptionMode.Size = New System.Drawing.Size(244, 23)
        Me.cmbTranscriptionMode.TabIndex = 1
        '
        'lblDescAudioPreprocessing
        '
        Me.lblDescAudioPreprocessing.Location = New System.Drawing.Point(12, 135)
        Me.lblDescAudioPreprocessing.Name = "lblDescAudioPreprocessing"
        Me.lblDescAudioPreprocessing.Size = New System.Drawing.Size(244, 32)
        Me.lblDescAudioPreprocessing.TabIndex = 2
        Me.lblDescAudioPreprocessing.Text = "lblDescAudioPreprocessing" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Line 2"
        '
        'lblDescChunking
        '
        Me.lblDescChunking.Location = New System.Drawing.Point(12, 222)
        Me.lblDescChunking.Name = "lblDescChunking"
        Me.lblDescChunking.Size = New System.Drawing.Size(244, 33)
        Me.lblDescChunking.TabIndex = 3
        Me.lblDescChunking.Text = "lblDescChunking" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Line 2"
        '
        'lblAudio
        '
        Me.lblAudio.AutoSize = True
        Me.lblAudio.Location = New System.Drawing.Point(12, 91)
        Me.lblAudio.Name = "lblAudio"
        Me.lblAudio.Size = New System.Drawing.Size(106, 15)
        Me.lblAudio.TabIndex = 4
        Me.lblAudio.Text = "Audio Preparation:"
        '
        'lblTranscription
        '
        Me.lblTranscription.AutoSize = True
        Me.lblTranscription.Location = New System.Drawing.Point(12, 178)
        Me.lblTranscription.Name = "lblTranscription"
        Me.lblTranscription.Size = New System.Drawing.Size(112, 15)
        Me.lblTranscription.TabIndex = 5
        Me.lblTranscription.Text = "Transcription Mode:"
        '
        'btnOK
        '
        Me.btnOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnOK.Location = New System.Drawing.Point(76, 274)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(99, 27)
        Me.btnOK.TabIndex = 6
        Me.btnOK.Text = "Start QUARANO"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCancel.Location = New System.Drawing.Point(193, 274)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(63, 27)
        Me.btnCancel.TabIndex = 7
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'lblLanguage
        '
        Me.lblLanguage.AutoSize = True
        Me.lblLanguage.Location = New System.Drawing.Point(12, 6)
        Me.lblLanguage.Name = "lblLanguage"
        Me.lblLanguage.Size = New System.Drawing.Size(99, 15)
        Me.lblLanguage.TabIndex = 10
        Me.lblLanguage.Text = "Language Profile:"
        '
        'lblDescLanguage
        '
        Me.lblDescLanguage.Location = New System.Drawing.Point(12, 50)
        Me.lblDescLanguage.Name = "lblDescLanguage"
        Me.lblDescLanguage.Size = New System.Drawing.Size(244, 32)
        Me.lblDescLanguage.TabIndex = 9
        Me.lblDescLanguage.Text = "lblDescLanguage" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Line 2"
        '
        'cmbLanguage
        '
        Me.cmbLanguage.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbLanguage.FormattingEnabled = True
        Me.cmbLanguage.Items.AddRange(New Object() {"Off", "Light", "Enhanced"})
        Me.cmbLanguage.Location = New System.Drawing.Point(12, 24)
        Me.cmbLanguage.Name = "cmbLanguage"
        Me.cmbLanguage.Size = New System.Drawing.Size(244, 23)
        Me.cmbLanguage.TabIndex = 8
        '
        'QuaraNoConfigDialog
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(277, 315)
        Me.Controls.Add(Me.lblLanguage)
        Me.Controls.Add(Me.lblDescLanguage)
        Me.Controls.Add(Me.cmbLanguage)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.lblTranscription)
        Me.Controls.Add(Me.lblAudio)
        Me.Controls.Add(Me.lblDescChunking)
        Me.Controls.Add(Me.lblDescAudioPreprocessing)
        Me.Controls.Add(Me.cmbTranscriptionMode)
        Me.Controls.Add(Me.cmbAudioPrep)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Name = "QuaraNoConfigDialog"
        Me.Text = "QUARANO Settings"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents cmbAudioPrep As ComboBox
    Friend WithEvents cmbTranscriptionMode As ComboBox
    Friend WithEvents lblDescAudioPreprocessing As Label
    Friend WithEvents lblDescChunking As Label
    Friend WithEvents lblAudio As Label
    Friend WithEvents lblTranscription As Label
    Friend WithEvents btnOK As Button
    Friend WithEvents btnCancel As Button
    Friend WithEvents lblLanguage As Label
    Friend WithEvents lblDescLanguage As Label
    Friend WithEvents cmbLanguage As ComboBox
End Class
End Namespace
