' Custom WinForms pieces. ProgressBarWithText is a Label that paints its own fill or marquee plus
' two text lines, and a ToolStripControlHost forwards its properties to that bar so it can sit in
' a ToolStrip. The file also has a delete confirmation dialog and a ListView comparer that sorts
' by a primary column and an optional secondary column, parsed as string, date, number or time
' span. Last is a header panel with a title strip above a fill panel. The marquee state is shared:
' the Style setter owns the timer's lifetime, the timer advances the position, and OnPaint reads
' it.
Imports System.ComponentModel

Namespace Nexus

    ''' <summary>
    ''' All drawing happens in OnPaint. Setters that change the picture call Invalidate, so the
    ''' control repaints on the UI thread.
    ''' </summary>
    Public Class ProgressBarWithText
        Inherits Label

        Private _value As Integer = 0
        Private _minimum As Integer = 0
        Private _maximum As Integer = 100
        Private _overlayText As String = ""
        Private _subtitle As String = ""
        Private _barColor As Color = Color.LimeGreen

        Public Sub New()
            AutoSize = False
            Width = 200
            Me.BackColor = Color.SlateGray
            TextAlign = ContentAlignment.MiddleCenter
            ' This goes through the Style setter, which creates no timer for Continuous.
            Style = ProgressBarStyle.Continuous
        End Sub

        Private _Style As ProgressBarStyle

        Public Property Style As ProgressBarStyle
            Get
                Return _Style
            End Get
            Set(ByVal value As ProgressBarStyle)
                _Style = value

                ' Switching to Marquee starts a timer only if none exists, so repeated sets do not
                ' stack Tick handlers. Leaving Marquee stops and disposes the timer, so no ticks
                ' arrive after the style changes.
                If _Style = ProgressBarStyle.Marquee Then
                    If _marqueeTimer Is Nothing Then
                        _marqueeTimer = New Timer()
                        _marqueeTimer.Interval = 100
                        AddHandler _marqueeTimer.Tick, AddressOf MarqueeTimer_Tick
                        _marqueeTimer.Start()
                    End If
                Else
                    If _marqueeTimer IsNot Nothing Then
                        _marqueeTimer.Stop()
                        _marqueeTimer.Dispose()
                        _marqueeTimer = Nothing
                    End If
                End If
            End Set
        End Property

        ''' <summary>
        ''' Every 100 ms the block moves 5 px right, about 50 px per second. Once the position
        ''' passes Width, it restarts at the left edge.
        ''' </summary>
        Private Sub MarqueeTimer_Tick(sender As Object, e As EventArgs)
            _marqueePosition += 5
            If _marqueePosition > Width Then
                _marqueePosition = 0
            End If
            Invalidate()
        End Sub

        Private _marqueePosition As Integer = 0
        Private _marqueeTimer As Timer

        <Category("Behavior")>
        Public Property Value As Integer
            Get
                Return _value
            End Get
            Set(value As Integer)
                ' Each set invalidates, so the bar redraws as progress changes. The value is not
                ' clamped to Minimum and Maximum.
                _value = value
                Invalidate()
            End Set
        End Property

        <Category("Behavior")>
        Public Property Minimum As Integer
            Get
                Return _minimum
            End Get
            Set(value As Integer)
                ' Unlike Value, changing Minimum or Maximum does not invalidate. The new range
                ' shows only at the next repaint, for example after Value is set.
                _minimum = value
            End Set
        End Property

        <Category("Behavior")>
        Public Property Maximum As Integer
            Get
                Return _maximum
            End Get
            Set(value As Integer)
                _maximum = value
            End Set
        End Property

        <Category("Behavior")>
        Public Property OverlayText As String
            Get
                Return _overlayText
            End Get
            Set(value As String)
                _overlayText = value
                Invalidate()
            End Set
        End Property

        <Category("Behavior")>
        Public Property Subtitle As String
            Get
                Return _subtitle
            End Get
            Set(value As String)
                _subtitle = value
                Invalidate()
            End Set
        End Property

        <Category("Behavior")>
        Public Property BarColor As Color
            Get
                Return _barColor
            End Get
            Set(value As Color)
                _barColor = value
                Invalidate()
            End Set
        End Property

        ''' <summary>
        ''' The base Label painting runs first, and everything below is drawn over it. That is
        ''' either the marquee block or the value fill, then OverlayText in the top half and
        ''' Subtitle in the bottom half.
        ''' </summary>
        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)

            If Style = ProgressBarStyle.Marquee Then
                ' Options for marquee animation
                Dim fixedWidth As Integer = Width / 5     ' The fixed width of the marquee (in pixels)
                ' With Width 200 the block is 40 px wide and starts at the current marquee
                ' position. Near the right edge, part of it lies outside the control and is
                ' clipped.
                Dim backgroundColor As Color = BackColor  ' The background color
                Dim borderColor As Color = BarColor       ' The color of the marquee

                ' Draw the marquee animation
                Dim blockRectangle As New Rectangle(_marqueePosition, 0, fixedWidth, Height)
                Using gradientBrush As New Drawing2D.LinearGradientBrush(blockRectangle, backgroundColor, borderColor, Drawing2D.LinearGradientMode.Horizontal)
                    ' Five stops fade from the background colour to BarColor by 40%, hold BarColor
                    ' solid up to 60%, then fade back. The block therefore shows as a soft band
                    ' rather than a hard rectangle.
                    Dim blend As New Drawing2D.ColorBlend(5)
                    blend.Colors = New Color() {backgroundColor, borderColor, borderColor, borderColor, backgroundColor}
                    blend.Positions = New Single() {0.0F, 0.4F, 0.5F, 0.6F, 1.0F}
                    gradientBrush.InterpolationColors = blend
                    e.Graphics.FillRectangle(gradientBrush, blockRectangle)
                End Using
            Else
                ' Draw the progress bar
                Dim progressPercent As Double = (CDbl(Value) - CDbl(Minimum)) / (CDbl(Maximum) - CDbl(Minimum))
                ' The fill width is Width × (Value − Minimum) / (Maximum − Minimum), so Value 30,
                ' Minimum 0, Maximum 100 and Width 200 gives 60 px. Maximum must differ from
                ' Minimum: equal bounds give an infinite or NaN ratio, which CInt cannot convert.
                Dim progressRectangle As New Rectangle(0, 0, CInt(Width * progressPercent), Height)
                ' Because Value is not clamped, the ratio can fall outside 0 to 1, and the fill
                ' width then falls outside 0 to Width.
                Using progressBrush As New SolidBrush(_barColor)
                    e.Graphics.FillRectangle(progressBrush, progressRectangle)
                End Using
            End If

            ' Draw the overlayText in the center
            Using format As StringFormat = New StringFormat() With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center}
                Using textBrush = New SolidBrush(ForeColor)
                    ' OverlayText is centred in the top half of the client area, using the
                    ' control's own Font and ForeColor.
                    Dim overlayRectangle As New RectangleF(CInt(ClientRectangle.X), CInt(ClientRectangle.Y), CInt(ClientRectangle.Width), CSng(ClientRectangle.Height / 2))
                    e.Graphics.DrawString(OverlayText, Font, textBrush, overlayRectangle, format)
                End Using
            End Using

            ' Draw the text in the center
            Using format As StringFormat = New StringFormat() With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center}
                Using textBrush = New SolidBrush(ForeColor)
                    ' The subtitle uses the same font family at 70% of the current size, so a 10
                    ' pt font gives 7 pt. The font is created on every paint and disposed by the
                    ' Using block.
                    Using subtitleFont As Font = New Font(Font.FontFamily, Font.Size * 0.7!)
                        Dim subtitleRectangle As New RectangleF(CInt(ClientRectangle.X), CSng(ClientRectangle.Y + ClientRectangle.Height / 2), CInt(ClientRectangle.Width), CSng(ClientRectangle.Height / 2))
                        e.Graphics.DrawString(Subtitle, subtitleFont, textBrush, subtitleRectangle, format)
                    End Using
                End Using
            End Using
        End Sub
    End Class

    ''' <summary>
    ''' Lets ProgressBarWithText sit in a ToolStrip. Every property below reads and writes the
    ''' hosted control, so the host keeps no state of its own.
    ''' </summary>
    Public Class TextOverlayToolStripProgressBar
        Inherits ToolStripControlHost

        Public Sub New()
            MyBase.New(New ProgressBarWithText())
        End Sub

        ''' <summary>
        ''' Writes the value to both the hosted bar and the host, so the two AutoSize settings stay
        ''' alike.
        ''' </summary>
        Public Shadows Property AutoSize As AutoSizeMode
            Get
                Return ProgressBarControl.AutoSize
            End Get
            Set(ByVal value As AutoSizeMode)
                ProgressBarControl.AutoSize = value
                MyBase.AutoSize = value
            End Set
        End Property

        ''' <summary>
        ''' The Control passed to the base constructor, cast back to its real type. It is the single
        ''' bar that every other property forwards to.
        ''' </summary>
        Public ReadOnly Property ProgressBarControl As ProgressBarWithText
            Get
                Return CType(Control, ProgressBarWithText)
            End Get
        End Property

        <Category("Behavior")>
        Public Property Value As Integer
            Get
                Return ProgressBarControl.Value
            End Get
            Set(value As Integer)
                ProgressBarControl.Value = value
            End Set
        End Property

        <Category("Behavior")>
        Public Property Minimum As Integer
            Get
                Return ProgressBarControl.Minimum
            End Get
            Set(value As Integer)
                ProgressBarControl.Minimum = value
            End Set
        End Property

        <Category("Behavior")>
        Public Property Maximum As Integer
            Get
                Return ProgressBarControl.Maximum
            End Get
            Set(value As Integer)
                ProgressBarControl.Maximum = value
            End Set
        End Property

        ''' <summary>
        ''' Text is mapped to OverlayText, so text set on the ToolStrip item appears in the top half
        ''' of the bar rather than as the Label's own Text.
        ''' </summary>
        <Category("Behavior")>
        Public Overrides Property Text As String
            Get
                Return ProgressBarControl.OverlayText
            End Get
            Set(value As String)
                ProgressBarControl.OverlayText = value
            End Set
        End Property

        <Category("Behavior")>
        Public Property BarColor As Color
            Get
                Return ProgressBarControl.BarColor
            End Get
            Set(value As Color)
                ProgressBarControl.BarColor = value
            End Set
        End Property

        <Category("Behavior")>
        Public Property Style As ProgressBarStyle
            Get
                Return ProgressBarControl.Style
            End Get
            Set(value As ProgressBarStyle)
                ProgressBarControl.Style = value
            End Set
        End Property

        ''' <summary>
        ''' Width and Height shadow the host's members and size the hosted bar directly. Code that
        ''' holds this object as a ToolStripItem reaches the base members instead.
        ''' </summary>
        <Category("Behavior")>
        Public Shadows Property Width As Integer
            Get
                Return ProgressBarControl.Width
            End Get
            Set(value As Integer)
                ProgressBarControl.Width = value
            End Set
        End Property

        <Category("Behavior")>
        Public Shadows Property Height As Integer
            Get
                Return ProgressBarControl.Height
            End Get
            Set(value As Integer)
                ProgressBarControl.Height = value
            End Set
        End Property

        <Category("Behavior")>
        Public Property Subtitle As String
            Get
                Return ProgressBarControl.Subtitle
            End Get
            Set(value As String)
                ProgressBarControl.Subtitle = value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' Modal confirm or cancel prompt. After ShowDialog returns OK, the caller reads
    ''' PermanentlyDelete.Checked to choose how to delete.
    ''' </summary>
    Public Class DeleteConfirmationDialog
        Inherits Form

        Private ReadOnly _confirmButton As Button
        Private ReadOnly _cancelButton As Button

        Private _PermanentlyDelete As CheckBox
        Public ReadOnly Property PermanentlyDelete As CheckBox
            Get
                Return _PermanentlyDelete
            End Get
        End Property

        Public Sub New()
            ' Each button carries a DialogResult, so clicking it closes the modal dialog with that
            ' result without any click handler.
            _confirmButton = New Button() With {.Text = "Confirm", .DialogResult = DialogResult.OK}
            _cancelButton = New Button() With {.Text = "Cancel", .DialogResult = DialogResult.Cancel}

            _PermanentlyDelete = New CheckBox() With {.Text = "Permanently Delete"}

            Text = "Confirm Deletion"

            Dim promptLabel As New Label() With {.Text = "Are you sure you want to delete this file?"}
            Controls.Add(promptLabel)
            ' Controls are stacked by hand: the checkbox goes under the label, both buttons go
            ' under the checkbox, and Cancel sits right of Confirm. These positions rely on the
            ' controls' default sizes.
            PermanentlyDelete.Top = promptLabel.Bottom
            _confirmButton.Top = PermanentlyDelete.Bottom
            _cancelButton.Top = PermanentlyDelete.Bottom
            _cancelButton.Left = _confirmButton.Right
            Controls.Add(PermanentlyDelete)
            Controls.Add(_confirmButton)
            Controls.Add(_cancelButton)

            ' Enter triggers Confirm and Esc triggers Cancel.
            Me.AcceptButton = _confirmButton
            Me.CancelButton = _cancelButton
        End Sub

    End Class

    ''' <summary>
    ''' Sorts ListViewItems by the text of one subitem column, interpreted according to a ValueType.
    ''' An optional second column breaks ties, and a SortOrder flips the sign.
    ''' </summary>
    Public Class ListViewItemComparer
        Implements IComparer

        Public Enum ValueType
            StringValue
            DateValue
            NumericValue
            TimeSpanValue
        End Enum

        Private primaryCol As Integer
        ''' <summary>
        ''' Nullable so that "no secondary column" can be told apart from column 0.
        ''' </summary>
        Private secondaryCol As Integer?
        Private primaryType As ValueType
        Private secondaryType As ValueType?
        Private _order As SortOrder

        Public Property PrimaryColumn As Integer
            Get
                Return primaryCol
            End Get
            Set(ByVal value As Integer)
                primaryCol = value
            End Set
        End Property

        ''' <summary>
        ''' Reads as 0 when no secondary column is set. Setting it always enables tie-breaking on
        ''' that column.
        ''' </summary>
        Public Property SecondaryColumn As Integer
            Get
                Return secondaryCol.GetValueOrDefault()
            End Get
            Set(ByVal value As Integer)
                secondaryCol = value
            End Set
        End Property

        Public Property Order As SortOrder
            Get
                Return _order
            End Get
            Set(ByVal value As SortOrder)
                _order = value
            End Set
        End Property

        Public Sub New(ByVal primaryColumn As Integer, ByVal order As SortOrder, ByVal primaryColumnType As ValueType, Optional ByVal secondaryColumn As Integer? = Nothing, Optional ByVal secondaryColumnType As ValueType? = Nothing)
            primaryCol = primaryColumn
            _order = order
            primaryType = primaryColumnType
            secondaryCol = secondaryColumn
            ' Without an explicit secondary type, the tie-breaker column is parsed the same way as
            ' the primary.
            secondaryType = If(secondaryColumnType Is Nothing, primaryType, secondaryColumnType.GetValueOrDefault())
        End Sub

        ''' <summary>
        ''' Accepts the colon forms m:ss, m:ss.f, h:mm:ss and h:mm:ss.f, or unit forms such as
        ''' 2h15m, case-insensitively and ignoring spaces. For example, 1:05.3 gives 1 min 5.3 s and
        ''' "2H 15m" gives 2 h 15 min. Input matching neither form returns TimeSpan.Zero, so such
        ''' cells sort as equal to a zero duration.
        ''' </summary>
        Private Function ParseCustomTimeSpan(ByVal input As String) As TimeSpan

            ' Remove all whitespace from the input string
            Dim cleanInput = Text.RegularExpressions.Regex.Replace(input.ToLower(), "\s+", "")

            Dim ret As TimeSpan

            ' Does the input string match a mm:ss or mm:ss.f pattern?
            Dim pattern1 = "^((\d+:\d\d)|(\d+:\d\d\.\d)|(\d+:\d\d:\d\d)|(\d+:\d\d:\d\d\.\d))$"
            ' Every part is optional, so an empty string after whitespace removal also matches and
            ' yields zero. Components are not range-checked, so 90m becomes 1 h 30 min.
            Dim pattern2 = "^(?:(\d+)h)?(?:(\d+)m)?(?:(\d+)s)?$"

            ' Group 1 wraps the whole alternation, so groups 2 to 5 each capture one of the four
            ' colon forms. The first non-empty group picks the branch below.
            Dim match = Text.RegularExpressions.Regex.Match(cleanInput, pattern1)

            If (match.Success) Then

                If (Not String.IsNullOrEmpty(match.Groups(2).Value)) Then
                    ' mm:ss
                    Dim pattern3 = "^(\d+):(\d\d)$"
                    ' Each branch re-matches with a narrower pattern only to split out the numeric
                    ' fields of the form the outer pattern already accepted.
                    Dim match2 = Text.RegularExpressions.Regex.Match(cleanInput, pattern3)
                    Dim minutes = If(String.IsNullOrEmpty(match2.Groups(1).Value), 0, Integer.Parse(match2.Groups(1).Value))
                    Dim seconds = If(String.IsNullOrEmpty(match2.Groups(2).Value), 0, Integer.Parse(match2.Groups(2).Value))
                    ret = New TimeSpan(0, 0, minutes, seconds)
                ElseIf (Not String.IsNullOrEmpty(match.Groups(3).Value)) Then
                    ' mm:ss.f
                    Dim pattern3 = "^(\d+):(\d\d)\.(\d)$"
                    Dim match2 = Text.RegularExpressions.Regex.Match(cleanInput, pattern3)
                    Dim minutes = If(String.IsNullOrEmpty(match2.Groups(1).Value), 0, Integer.Parse(match2.Groups(1).Value))
                    Dim seconds = If(String.IsNullOrEmpty(match2.Groups(2).Value), 0, Integer.Parse(match2.Groups(2).Value))
                    Dim milliseconds = If(String.IsNullOrEmpty(match2.Groups(3).Value), 0, Integer.Parse(match2.Groups(3).Value))
                    ret = New TimeSpan(0, 0, minutes, seconds, milliseconds * 100) ' Multiply milliseconds by 100 to correctly interpret as tenths of a second
                ElseIf (Not String.IsNullOrEmpty(match.Groups(4).Value)) Then
                    ' h:mm:ss
                    Dim pattern3 = "^(\d+):(\d\d):(\d\d)$"
                    Dim match2 = Text.RegularExpressions.Regex.Match(cleanInput, pattern3)
                    Dim hours = If(String.IsNullOrEmpty(match2.Groups(1).Value), 0, Integer.Parse(match2.Groups(1).Value))
                    Dim minutes = If(String.IsNullOrEmpty(match2.Groups(2).Value), 0, Integer.Parse(match2.Groups(2).Value))
                    Dim seconds = If(String.IsNullOrEmpty(match2.Groups(3).Value), 0, Integer.Parse(match2.Groups(3).Value))
                    ' Two-digit fields up to 99 pass the pattern, and TimeSpan carries the excess
                    ' over, so 1:75:00 becomes 2 h 15 min.
                    ret = New TimeSpan(0, hours, minutes, seconds)
                ElseIf (Not String.IsNullOrEmpty(match.Groups(5).Value)) Then
                    ' h:mm:ss.f
                    Dim pattern3 = "^(\d+):(\d\d):(\d\d)\.(\d)$"
                    Dim match2 = Text.RegularExpressions.Regex.Match(cleanInput, pattern3)
                    Dim hours = If(String.IsNullOrEmpty(match2.Groups(1).Value), 0, Integer.Parse(match2.Groups(1).Value))
                    Dim minutes = If(String.IsNullOrEmpty(match2.Groups(2).Value), 0, Integer.Parse(match2.Groups(2).Value))
                    Dim seconds = If(String.IsNullOrEmpty(match2.Groups(3).Value), 0, Integer.Parse(match2.Groups(3).Value))
                    Dim milliseconds = If(String.IsNullOrEmpty(match2.Groups(4).Value), 0, Integer.Parse(match2.Groups(4).Value))
                    ret = New TimeSpan(0, hours, minutes, seconds, milliseconds * 100) ' Multiply milliseconds by 100 to correctly interpret as tenths of a second
                End If

            Else

                ' Does the input string match a 9h8m7s pattern?
                match = Text.RegularExpressions.Regex.Match(cleanInput, pattern2)

                If (match.Success) Then
                    ' A digit run too long for an Integer makes Integer.Parse throw an
                    ' OverflowException rather than return zero.
                    Dim hours = If(String.IsNullOrEmpty(match.Groups(1).Value), 0, Integer.Parse(match.Groups(1).Value))
                    Dim minutes = If(String.IsNullOrEmpty(match.Groups(2).Value), 0, Integer.Parse(match.Groups(2).Value))
                    Dim seconds = If(String.IsNullOrEmpty(match.Groups(3).Value), 0, Integer.Parse(match.Groups(3).Value))
                    ret = New TimeSpan(hours, minutes, seconds)
                Else
                    ret = TimeSpan.Zero
                End If

            End If

            Return ret

        End Function

        ' Define a function to compare values of different types based on the provided type
        Private Function CompareValues(ByVal type As ValueType, ByVal xText As String, ByVal yText As String) As Integer
            ' Values are parsed again on every comparison. Date and Numeric text that does not
            ' parse under the current culture throws a FormatException out of the sort. TimeSpan
            ' text that does not parse counts as zero.
            Dim result As Integer
            Select Case type
                Case ValueType.DateValue
                    Dim xDate = DateTime.Parse(xText)
                    Dim yDate = DateTime.Parse(yText)
                    result = DateTime.Compare(xDate, yDate)
                Case ValueType.NumericValue
                    Dim xNum = Double.Parse(xText)
                    Dim yNum = Double.Parse(yText)
                    result = xNum.CompareTo(yNum)
                Case ValueType.TimeSpanValue
                    Dim xTimeSpan = ParseCustomTimeSpan(xText)
                    Dim yTimeSpan = ParseCustomTimeSpan(yText)
                    result = xTimeSpan.CompareTo(yTimeSpan)
                ' String.Compare with two arguments is case-sensitive and uses the current
                ' culture.
                Case Else ' StringValue
                    result = String.Compare(xText, yText)
            End Select
            Return result
        End Function

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            ' Both arguments must be ListViewItems, and each must have a subitem at primaryCol,
            ' since that index is read directly.
            Dim result As Integer
            ' Compare the primary column
            result = CompareValues(primaryType, CType(x, ListViewItem).SubItems(primaryCol).Text, CType(y, ListViewItem).SubItems(primaryCol).Text)
            ' If the primary columns are equal, compare the secondary column
            If result = 0 AndAlso secondaryCol IsNot Nothing AndAlso secondaryCol < CType(x, ListViewItem).SubItems.Count AndAlso secondaryCol < CType(y, ListViewItem).SubItems.Count Then
                ' Reached only when the primary values tie and both items actually have the
                ' secondary column. Otherwise the tie stays 0.
                result = CompareValues(secondaryType, CType(x, ListViewItem).SubItems(secondaryCol.Value).Text, CType(y, ListViewItem).SubItems(secondaryCol.Value).Text)
            End If
            ' Account for descending order
            If _order = SortOrder.Descending Then
                ' Negating after the tie-break reverses both levels together, so a descending sort
                ' is also descending on the secondary column.
                result *= -1
            End If

            Return result
        End Function

    End Class

    ''' <summary>
    ''' A panel with a 26 px header strip holding a title, an alerts icon and an upload icon. Below
    ''' it, ContainerPanel fills the rest and is where callers place content.
    ''' </summary>
    Public Class HeaderPanel
        Inherits Panel

        Private _headerLabel As Label
        Private _tableLayoutPanel As TableLayoutPanel
        Private _uploadButton As Button
        Private _AlertsButton As Button
        Private toolTipUpload As New ToolTip()
        Private cPanel As Panel
        Public Property ContainerPanel As Panel
            Get
                Return cPanel
            End Get
            Set(value As Panel)
                cPanel = value
            End Set
        End Property

        ''' <summary>
        ''' The title uses Form1's font family at 12 pt bold. Each button's visibility comes from
        ''' the matching argument and can be changed later through the Show properties.
        ''' </summary>
        Public Sub New(Optional headerText As String = "", Optional showUploadButton As Boolean = False, Optional showAlertsButton As Boolean = False)
            ' Create and add the header label
            _headerLabel = New Label() With {.AutoSize = True, .Font = New Font(Form1.Font.FontFamily, 12, FontStyle.Bold), .TextAlign = ContentAlignment.MiddleLeft, .Text = headerText, .Dock = DockStyle.Fill}
            ' Column 0 takes all spare width for the title, and columns 1 and 2 size to the 22 px
            ' buttons, which keeps the icons at the right edge.
            _tableLayoutPanel = New TableLayoutPanel() With {.Dock = DockStyle.Top, .Height = 26, .RowCount = 1, .ColumnCount = 3}
            _tableLayoutPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0))
            _tableLayoutPanel.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
            _tableLayoutPanel.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
            _tableLayoutPanel.Controls.Add(_headerLabel, 0, 0)
            ' Add the alerts button
            _AlertsButton = New Button() With {.Image = My.Resources.icons8_alert_24, .ImageAlign = ContentAlignment.MiddleCenter, .FlatStyle = FlatStyle.Flat, .BackColor = Color.Transparent, .Size = New Size(22, 22), .Visible = showAlertsButton}
            toolTipUpload.SetToolTip(_AlertsButton, "Create alert")
            ' The alerts button swaps to an animated image while the pointer is over it and back
            ' when it leaves.
            AddHandler _AlertsButton.MouseEnter, AddressOf btnAnimated_MouseEnter
            AddHandler _AlertsButton.MouseLeave, AddressOf btnAnimated_MouseLeave
            ' Add the upload button
            _uploadButton = New Button() With {.Image = My.Resources.icons8_upload_24, .ImageAlign = ContentAlignment.MiddleCenter, .FlatStyle = FlatStyle.Flat, .BackColor = Color.Transparent, .Size = New Size(22, 22), .Visible = showUploadButton}
            toolTipUpload.SetToolTip(_uploadButton, "Upload file(s)")
            ' The upload click is re-raised as UploadButtonClick with the HeaderPanel as sender,
            ' so subscribers never touch the inner button.
            AddHandler _uploadButton.Click, AddressOf OnUploadButtonClick
            _tableLayoutPanel.Controls.Add(_AlertsButton, 1, 0)
            _tableLayoutPanel.Controls.Add(_uploadButton, 2, 0)
            ' Create container panel and add it
            cPanel = New Panel() With {.AutoSize = False, .Dock = DockStyle.Fill, .Font = New Font(Font.FontFamily, 12, FontStyle.Bold)}
            ' Order matters because docking is laid out from the last-added control back. The Top
            ' strip claims its 26 px first and the Fill panel gets the remainder. Added the other
            ' way round, the container would extend under the strip.
            Me.Controls.Add(cPanel)
            Me.Controls.Add(_tableLayoutPanel)
            Me.BackColor = Color.LightGray
        End Sub

        Public Event UploadButtonClick As EventHandler

        Private Sub OnUploadButtonClick(sender As Object, e As EventArgs)
            RaiseEvent UploadButtonClick(Me, e)
        End Sub

        Private Sub btnAnimated_MouseEnter(sender As Object, e As EventArgs)
            Me._AlertsButton.Image = My.Resources.icons8_alert_24_anim
        End Sub

        Private Sub btnAnimated_MouseLeave(sender As Object, e As EventArgs)
            Me._AlertsButton.Image = My.Resources.icons8_alert_24
        End Sub

        ''' <summary>
        ''' HeaderText and the two Show properties read and write the child controls directly, so
        ''' they always match what is on screen.
        ''' </summary>
        Public Property HeaderText As String
            Get
                Return _headerLabel.Text
            End Get
            Set(value As String)
                _headerLabel.Text = value
            End Set
        End Property

        Public Property ShowUploadButton As Boolean
            Get
                Return _uploadButton.Visible
            End Get
            Set(value As Boolean)
                _uploadButton.Visible = value
            End Set
        End Property

        Public Property ShowAlertsButton As Boolean
            Get
                Return _AlertsButton.Visible
            End Get
            Set(value As Boolean)
                _AlertsButton.Visible = value
            End Set
        End Property

    End Class

End Namespace
