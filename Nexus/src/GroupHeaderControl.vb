' Builds the header strip shown above one group of a list, labelled with a client name or a due
' date. The constructor reads the group key as a String or a DateTime. It picks the label text
' from the grouping criterion and from Form1's date format setting, then styles a fixed-height
' grey label and adds it to this top-docked control.
Namespace Nexus
Public Class GroupHeaderControl
    Inherits UserControl

    Private lblHeader As Label

    Public Sub New(groupKey As Object, groupByCriterion As CompactView.GroupByCriteria)
        Dim strGroupKey As String = ""
        Dim dateGroupKey As Date = Today
        ' Only exact String or DateTime keys are read, so a key of any other type keeps the empty
        ' text or today's date, and a Nothing key throws here.
        If groupKey.GetType Is GetType(String) Then
            strGroupKey = groupKey
        End If
        If groupKey.GetType Is GetType(DateTime) Then
            dateGroupKey = groupKey
        End If

        ' Dock to top of target container
        Me.Dock = DockStyle.Top

        ' Create header label
        lblHeader = New Label With {.Enabled = False}

		' Set header label text based on value of groupByCriterion
		Select Case groupByCriterion
			Case CompactView.GroupByCriteria.Client
				lblHeader.Text = strGroupKey
			Case CompactView.GroupByCriteria.DueDate
				Dim strDate As String

				Select Case Form1.JobListDateFormat
					Case Form1.DateDisplayFormats.Short
						strDate = dateGroupKey.ToString("MMMM d")
					Case Form1.DateDisplayFormats.Standard
						strDate = dateGroupKey.ToString("MMMM d, yyyy")
					Case Form1.DateDisplayFormats.Long
						strDate = dateGroupKey.ToString("dddd, MMMM d, yyyy")
					Case Form1.DateDisplayFormats.Friendly
						strDate = Form1.FriendlyDate(dateGroupKey)
					Case Else
						strDate = dateGroupKey.ToString
				End Select

				lblHeader.Text = "Due " & strDate
        End Select

        ' Format header label
        lblHeader.BackColor = Color.FromArgb(192, 192, 192)
        lblHeader.ForeColor = Color.Black
        lblHeader.Font = New Font("Roboto Condensed", 10, FontStyle.Bold)
        lblHeader.AutoSize = False
        ' The label keeps a fixed height with AutoSize off, while the control itself auto-sizes
        ' around the label.
        lblHeader.Height = 14
        lblHeader.TextAlign = ContentAlignment.MiddleLeft
        lblHeader.Dock = DockStyle.Top

        ' Add header label to UserControl
        Me.Controls.Add(lblHeader)
        Me.AutoSize = True
        Me.Dock = DockStyle.Top
    End Sub

End Class
End Namespace
