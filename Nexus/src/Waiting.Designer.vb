Namespace Nexus
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class Waiting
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
        pb_Waiting = New PictureBox()
        CType(pb_Waiting, System.ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' 
        ' pb_Waiting
        ' 
        pb_Waiting.Location = New Point(160, 40)
        pb_Waiting.Name = "pb_Waiting"
        pb_Waiting.Size = New Size(400, 400)
        pb_Waiting.SizeMode = PictureBoxSizeMode.Zoom
        pb_Waiting.TabIndex = 0
        pb_Waiting.TabStop = False
        ' 
        ' Waiting
        ' 
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        BackColor = Color.Lime
        ClientSize = New Size(720, 480)
        Controls.Add(pb_Waiting)
        DoubleBuffered = True
        FormBorderStyle = FormBorderStyle.None
        MinimumSize = New Size(720, 480)
        Name = "Waiting"
        ShowIcon = False
        ShowInTaskbar = False
        SizeGripStyle = SizeGripStyle.Hide
        StartPosition = FormStartPosition.CenterParent
        Text = "Waiting"
        TopMost = True
        TransparencyKey = Color.Lime
        CType(pb_Waiting, System.ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
    End Sub

    Friend WithEvents pb_Waiting As PictureBox
End Class
End Namespace
