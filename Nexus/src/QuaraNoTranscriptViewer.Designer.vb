Namespace Nexus
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class QuaraNoTranscriptViewer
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(QuaraNoTranscriptViewer))
        Me.lvAuditNotes = New System.Windows.Forms.ListView()
        Me.lvch_Token = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.lvch_Reason = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.lvch_Type = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.lvch_Severity = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ilSeverity = New System.Windows.Forms.ImageList(Me.components)
        Me.rtbTranscript = New System.Windows.Forms.RichTextBox()
        Me.cmsAuditNotes = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuVerifySpelling = New System.Windows.Forms.ToolStripMenuItem()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.btnCopyToClipboard = New System.Windows.Forms.Button()
        Me.cbAllowEditing = New System.Windows.Forms.CheckBox()
        Me.ilToggle = New System.Windows.Forms.ImageList(Me.components)
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.lbl_Stats = New System.Windows.Forms.Label()
        Me.cmsAuditNotes.SuspendLayout()
        Me.Panel1.SuspendLayout()
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.SuspendLayout()
        '
        'lvAuditNotes
        '
        Me.lvAuditNotes.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.lvch_Token, Me.lvch_Reason, Me.lvch_Type, Me.lvch_Severity})
        Me.lvAuditNotes.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lvAuditNotes.FullRowSelect = True
        Me.lvAuditNotes.GridLines = True
        Me.lvAuditNotes.Location = New System.Drawing.Point(0, 0)
        Me.lvAuditNotes.MultiSelect = False
        Me.lvAuditNotes.Name = "lvAuditNotes"
        Me.lvAuditNotes.Size = New System.Drawing.Size(362, 405)
        Me.lvAuditNotes.SmallImageList = Me.ilSeverity
        Me.lvAuditNotes.TabIndex = 3
        Me.lvAuditNotes.UseCompatibleStateImageBehavior = False
        Me.lvAuditNotes.View = System.Windows.Forms.View.Details
        '
        'lvch_Token
        '
        Me.lvch_Token.Text = "Item"
        Me.lvch_Token.Width = 150
        '
        'lvch_Reason
        '
        Me.lvch_Reason.Text = "Reason"
        Me.lvch_Reason.Width = 200
        '
        'lvch_Type
        '
        Me.lvch_Type.Text = "Type"
        Me.lvch_Type.Width = 30
        '
        'lvch_Severity
        '
        Me.lvch_Severity.Text = "Severity"
        Me.lvch_Severity.Width = 30
        '
        'ilSeverity
        '
        Me.ilSeverity.ColorDepth = System.Windows.Forms.ColorDepth.Depth16Bit
        Me.ilSeverity.Images.AddRange({New Bitmap(16, 16), New Bitmap(16, 16), New Bitmap(16, 16), New Bitmap(16, 16)})
        Me.ilSeverity.TransparentColor = System.Drawing.Color.Transparent
        Me.ilSeverity.Images.SetKeyName(0, "Warning-Grey-16px.png")
        Me.ilSeverity.Images.SetKeyName(1, "Warning-Blue-16px.png")
        Me.ilSeverity.Images.SetKeyName(2, "Warning-Orange-16px.png")
        Me.ilSeverity.Images.SetKeyName(3, "Warning-Red-16px.png")
        '
        'rtbTranscript
        '
        Me.rtbTranscript.AcceptsTab = True
        Me.rtbTranscript.Dock = System.Windows.Forms.DockStyle.Fill
        Me.rtbTranscript.Font = New System.Drawing.Font("Courier New", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.rtbTranscript.HideSelection = False
        Me.rtbTranscript.Location = New System.Drawing.Point(0, 0)
        Me.rtbTranscript.Name = "rtbTranscript"
        Me.rtbTranscript.ReadOnly = True
        Me.rtbTranscript.ScrollBars = System.Windows.Forms.RichTextBoxScrollBars.Vertical
        Me.rtbTranscript.Size = New System.Drawing.Size(640, 405)
        Me.rtbTranscript.TabIndex = 4
        Me.rtbTranscript.Text = ""
        '
        'cmsAuditNotes
        '
        Me.cmsAuditNotes.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuVerifySpelling})
        Me.cmsAuditNotes.Name = "cmsAuditNotes"
        Me.cmsAuditNotes.Size = New System.Drawing.Size(149, 26)
        '
        'mnuVerifySpelling
        '
        Me.mnuVerifySpelling.Name = "mnuVerifySpelling"
        Me.mnuVerifySpelling.Size = New System.Drawing.Size(148, 22)
        Me.mnuVerifySpelling.Text = "Verify Spelling"
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.lbl_Stats)
        Me.Panel1.Controls.Add(Me.btnCopyToClipboard)
        Me.Panel1.Controls.Add(Me.cbAllowEditing)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Panel1.Location = New System.Drawing.Point(0, 405)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(1008, 36)
        Me.Panel1.TabIndex = 5
        '
        'btnCopyToClipboard
        '
        Me.btnCopyToClipboard.Location = New System.Drawing.Point(179, 3)
        Me.btnCopyToClipboard.Name = "btnCopyToClipboard"
        Me.btnCopyToClipboard.Size = New System.Drawing.Size(192, 30)
        Me.btnCopyToClipboard.TabIndex = 1
        Me.btnCopyToClipboard.Text = "Copy Transcript to Clipboard"
        Me.btnCopyToClipboard.UseVisualStyleBackColor = True
        '
        'cbAllowEditing
        '
        Me.cbAllowEditing.Appearance = System.Windows.Forms.Appearance.Button
        Me.cbAllowEditing.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cbAllowEditing.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cbAllowEditing.ImageIndex = 0
        Me.cbAllowEditing.ImageList = Me.ilToggle
        Me.cbAllowEditing.Location = New System.Drawing.Point(6, 3)
        Me.cbAllowEditing.Margin = New System.Windows.Forms.Padding(0)
        Me.cbAllowEditing.Name = "cbAllowEditing"
        Me.cbAllowEditing.Size = New System.Drawing.Size(145, 32)
        Me.cbAllowEditing.TabIndex = 0
        Me.cbAllowEditing.Text = "Enable Editing"
        Me.cbAllowEditing.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.cbAllowEditing.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.cbAllowEditing.UseVisualStyleBackColor = True
        '
        'ilToggle
        '
        Me.ilToggle.ColorDepth = System.Windows.Forms.ColorDepth.Depth24Bit
        Me.ilToggle.Images.AddRange({New Bitmap(24, 24), New Bitmap(24, 24)})
        Me.ilToggle.TransparentColor = System.Drawing.Color.Transparent
        Me.ilToggle.Images.SetKeyName(0, "toggle-off-24px.png")
        Me.ilToggle.Images.SetKeyName(1, "toggle-on-24px.png")
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer1.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer1.Name = "SplitContainer1"
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.rtbTranscript)
        Me.SplitContainer1.Panel1MinSize = 360
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.lvAuditNotes)
        Me.SplitContainer1.Panel2MinSize = 360
        Me.SplitContainer1.Size = New System.Drawing.Size(1008, 405)
        Me.SplitContainer1.SplitterDistance = 640
        Me.SplitContainer1.SplitterWidth = 6
        Me.SplitContainer1.TabIndex = 6
        '
        'lbl_Stats
        '
        Me.lbl_Stats.Location = New System.Drawing.Point(401, 3)
        Me.lbl_Stats.Name = "lbl_Stats"
        Me.lbl_Stats.Size = New System.Drawing.Size(239, 30)
        Me.lbl_Stats.TabIndex = 2
        Me.lbl_Stats.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'QuaraNoTranscriptViewer
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1008, 441)
        Me.Controls.Add(Me.SplitContainer1)
        Me.Controls.Add(Me.Panel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow
        Me.MinimumSize = New System.Drawing.Size(840, 480)
        Me.Name = "QuaraNoTranscriptViewer"
        Me.Text = "QuaraNoTranscriptViewer"
        Me.cmsAuditNotes.ResumeLayout(False)
        Me.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents lvAuditNotes As ListView
    Friend WithEvents lvch_Token As ColumnHeader
    Friend WithEvents lvch_Reason As ColumnHeader
    Friend WithEvents lvch_Type As ColumnHeader
    Friend WithEvents lvch_Severity As ColumnHeader
    Friend WithEvents rtbTranscript As RichTextBox
    Friend WithEvents cmsAuditNotes As ContextMenuStrip
    Friend WithEvents mnuVerifySpelling As ToolStripMenuItem
    Friend WithEvents ilSeverity As ImageList
    Friend WithEvents Panel1 As Panel
    Friend WithEvents SplitContainer1 As SplitContainer
    Friend WithEvents cbAllowEditing As CheckBox
    Friend WithEvents ilToggle As ImageList
    Friend WithEvents btnCopyToClipboard As Button
    Friend WithEvents lbl_Stats As Label
End Class
End Namespace
