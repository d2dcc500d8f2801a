Namespace Nexus
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class QuaraNoProgressForm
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
        Me.components = New System.ComponentModel.Container()
        Me.LabelStatus = New System.Windows.Forms.Label()
        Me.LabelDetail = New System.Windows.Forms.Label()
        Me.TaskListView = New System.Windows.Forms.ListView()
        Me.ColumnHeader1 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader2 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader3 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.TaskImageList = New System.Windows.Forms.ImageList(Me.components)
        Me.SuspendLayout()
        '
        'LabelStatus
        '
        Me.LabelStatus.Location = New System.Drawing.Point(43, 228)
        Me.LabelStatus.Name = "LabelStatus"
        Me.LabelStatus.Size = New System.Drawing.Size(391, 20)
        Me.LabelStatus.TabIndex = 1
        Me.LabelStatus.Text = "Label1"
        '
        'LabelDetail
        '
        Me.LabelDetail.Location = New System.Drawing.Point(43, 248)
        Me.LabelDetail.Name = "LabelDetail"
        Me.LabelDetail.Size = New System.Drawing.Size(391, 51)
        Me.LabelDetail.TabIndex = 2
        Me.LabelDetail.Text = "Label2"
        '
        'TaskListView
        '
        Me.TaskListView.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader1, Me.ColumnHeader2, Me.ColumnHeader3})
        Me.TaskListView.Location = New System.Drawing.Point(12, 12)
        Me.TaskListView.Name = "TaskListView"
        Me.TaskListView.Size = New System.Drawing.Size(460, 213)
        Me.TaskListView.TabIndex = 3
        Me.TaskListView.UseCompatibleStateImageBehavior = False
        '
        'ColumnHeader1
        '
        Me.ColumnHeader1.Text = ""
        Me.ColumnHeader1.Width = 24
        '
        'ColumnHeader2
        '
        Me.ColumnHeader2.Text = "Task"
        Me.ColumnHeader2.Width = 180
        '
        'ColumnHeader3
        '
        Me.ColumnHeader3.Text = "Detail"
        Me.ColumnHeader3.Width = 250
        '
        'TaskImageList
        '
        Me.TaskImageList.ColorDepth = System.Windows.Forms.ColorDepth.Depth24Bit
        Me.TaskImageList.ImageSize = New System.Drawing.Size(16, 16)
        Me.TaskImageList.TransparentColor = System.Drawing.Color.Transparent
        '
        'QuaraNoProgressForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(484, 308)
        Me.Controls.Add(Me.TaskListView)
        Me.Controls.Add(Me.LabelDetail)
        Me.Controls.Add(Me.LabelStatus)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Name = "QuaraNoProgressForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "QUARANO Progress"
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents LabelStatus As Label
    Friend WithEvents LabelDetail As Label
    Friend WithEvents TaskListView As ListView
    Friend WithEvents ColumnHeader1 As ColumnHeader
    Friend WithEvents ColumnHeader2 As ColumnHeader
    Friend WithEvents ColumnHeader3 As ColumnHeader
    Friend WithEvents TaskImageList As ImageList
End Class
End Namespace
