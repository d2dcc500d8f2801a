' Declares the enumerations and structures nested in Form1, plus a tab control that paints its own
' tabs with an X close glyph. ClosableTabControl expects every page to be a ClosableTabPage:
' drawing and clicking both cast pages to that type and read its Closable flag. The right-click
' menu also reads each page's Tag as a Form1.TagData. A left click in the glyph area removes the
' selected page, and a right click on a tab can offer a Refresh item routed back to the owning
' Form1. The control hides itself whenever it holds no pages.
Namespace Nexus
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region " Private Classes, Enumerations, Structures "

    Public Enum AudioPrepPreset
        Light
        Aggressive
    End Enum

    ''' <summary>
    ''' Pairs the text produced by an audit pass with the notes recorded while producing it.
    ''' </summary>
    Public Structure AuditPassResult
        Dim AuditedText As String
        Dim AuditNotes As List(Of AuditEntry)
    End Structure

    Public Enum AuditReasonSeverity
        Ignore
        Low
        Medium
        High
    End Enum

    Public Enum AuditType
        CanonicalEntity
        CanonicalVariant
        UnrecognizedProperNoun
        AmbiguousReference
        AcronymOrInitialism
        CitationOrAuthority
        PossibleMishearing
        FormattingOrStyleArtifact
        Other
    End Enum

    Public Enum QuaraNoLanguageMode
        UnilingualConfirmed
        UnilingualDominant
        BilingualActive
    End Enum

    Public Enum ChunkingStrategies
        MaxQuality
        Balanced
        MaxCoverage
    End Enum

    Public Enum DateDisplayFormats
        [Short]
        Standard
        [Long]
        Friendly
    End Enum

    Public Enum DocumentTypes
        Template
        PreviousTranscript
        PertinentInfo
        Miscellaneous
        Exhibit
    End Enum

    Public Enum JobListStyles
        Classic
        Compact
    End Enum

    Public Enum LanguageIdCodes
        English
        French
    End Enum

    Public Enum MergeStatuses
        UnMerged
        Merged
        PartialMerge
    End Enum

    Public Structure RecycleBinTagdata
        Dim FileId As String
    End Structure

    Public Structure RenewTokenResult
        Dim Token As String
        Dim StatusCode As System.Net.HttpStatusCode
    End Structure

    Public Enum Roles
        LoggedOut
        User
        Manager
        Admin
    End Enum

    Public Enum Statuses
        Probationary
        Active
        Suspended
        Inactive
    End Enum

    ''' <summary>
    ''' Per-control state kept in a Tag. ClosableTabControl reads only tlp and projectId from it to
    ''' choose which Refresh menu a tab gets.
    ''' </summary>
    Public Structure TagData
        Dim backcolor As System.Drawing.Color
        Dim project As Project
        Dim projectId As Integer
        Dim tlp As System.Windows.Forms.TableLayoutPanel
        Dim ListView As System.Windows.Forms.ListView
        Dim lvSortByPrimary As Integer
        Dim lvSortBySecondary As Integer
        Dim SectionName As String
        Dim SectionClass As String
        Dim SectionSubClass As String
        Dim file As NFile
        Dim users As List(Of User)
        Dim lv_list As Dictionary(Of String, System.Windows.Forms.ListView)
        Dim SectionType As ProjectLayout.SectionType
        Dim CatchAll As Object
        Dim ParticipantInfo As List(Of Participant)
        Dim NextRefresh As Date
    End Structure

#End Region

End Class

''' <summary>
''' Tab page carrying the flag that ClosableTabControl checks before drawing the close glyph and
''' before honouring a click on it.
''' </summary>
Public Class ClosableTabPage
    Inherits TabPage

    Private _closable As Boolean

    ''' <summary>
    ''' Pages start closable, so only pages that must stay open need Closable set to False.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        _closable = True
    End Sub

    Public Property Closable() As Boolean
        Get
            Return _closable
        End Get
        Set(ByVal Value As Boolean)
            _closable = Value
        End Set
    End Property
End Class

Public Class ClosableTabControl
    Inherits TabControl

    Private closeImage As Bitmap
    ''' <summary>
    ''' Only the 9x9 size of this rectangle is used for layout; its position plays no part.
    ''' closeRectOffset is the gap kept between the glyph and the tab's right edge.
    ''' </summary>
    Private closeRect As Rectangle = New Rectangle(0, 2, 9, 9)
    Private closeRectOffset As Integer = 4

    Public Sub New()
        MyBase.New()

        ' OwnerDrawFixed sends all tab painting through OnDrawItem, and the fixed 100x20 size
        ' leaves room for both the text and the glyph.
        DrawMode = Windows.Forms.TabDrawMode.OwnerDrawFixed
        ItemSize = New Size(100, 20)
        Dim pen As Pen = New Pen(Brushes.Black, 2)
        ' Two 2-pixel diagonals across a 9x9 bitmap make an antialiased X that is drawn once here
        ' and reused for every closable tab.
        closeImage = New Bitmap(9, 9)
        Using g As Graphics = Graphics.FromImage(closeImage)
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            g.DrawLine(pen, 0, 0, 8, 8)
            g.DrawLine(pen, 8, 0, 0, 8)
        End Using
        ' These handlers keep Visible in step with the page count as pages come and go.
        AddHandler ControlAdded, AddressOf OnControlAdded
        AddHandler ControlRemoved, AddressOf OnControlRemoved
    End Sub

    Protected Overrides Sub OnDrawItem(ByVal e As DrawItemEventArgs)
        ' The cast throws if any page in the collection is a plain TabPage rather than a
        ' ClosableTabPage.
        Dim tabPage As ClosableTabPage = CType(TabPages(e.Index), ClosableTabPage)

        Dim rect As Rectangle = GetTabRect(e.Index)
        rect.Inflate(-2, -2)
        ' Only a state exactly equal to Selected gets the slate fill; every other state is painted
        ' light gray.
        If e.State = DrawItemState.Selected Then
            e.Graphics.FillRectangle(Brushes.LightSlateGray, e.Bounds)
        Else
            e.Graphics.FillRectangle(Brushes.LightGray, e.Bounds)
        End If
        TextRenderer.DrawText(e.Graphics, tabPage.Text, tabPage.Font, rect, tabPage.ForeColor, TextFormatFlags.NoPrefix)
        If tabPage.Closable Then
            ' Example: after the 2-pixel shrink a 20-high tab leaves a 16-high rect, so the
            ' glyph's top is rect.Top + CInt(3.5) = rect.Top + 4 and its left edge is rect.Right -
            ' 13.
            e.Graphics.DrawImage(closeImage, New Point(rect.Right - closeRect.Width - closeRectOffset, CInt(rect.Top + (rect.Height - closeRect.Height) / 2)))
        End If
    End Sub

    Protected Overrides Sub OnMouseClick(e As MouseEventArgs)
        ' Acts on the selected tab; -1 means there is none, and then only the base handler runs.
        Dim tabIndex As Integer = SelectedIndex
        If tabIndex > -1 Then
            Dim tabPage As ClosableTabPage = CType(TabPages(tabIndex), ClosableTabPage)
            Dim rect As Rectangle = GetTabRect(tabIndex)
            Dim originalRect As Rectangle = rect
            ' The whole tab rectangle is shifted, then grown by 3 on each side. Example: a 100x20
            ' tab at (0,0) moves by (87, CInt(5.5)=6) and becomes (84,3) with size 106x26, and a
            ' left click inside that area closes a closable page.
            rect.Offset(rect.Width - closeRect.Width - closeRectOffset, CInt((rect.Height - closeRect.Height) / 2))
            rect.Inflate(3, 3)
            If e.Button = System.Windows.Forms.MouseButtons.Left Then
                If tabPage.Closable And rect.Contains(e.Location) Then
                    ' Removing the page also raises ControlRemoved, which recomputes Visible, so
                    ' hiding the control here on zero pages agrees with that handler.
                    TabPages.RemoveAt(tabIndex)
                    If TabPages.Count = 0 Then
                        Visible = False
                    End If
                End If
            Else
                If e.Button = System.Windows.Forms.MouseButtons.Right Then
                    If originalRect.Contains(e.Location) Then
                        ' A tab whose tag holds a TableLayoutPanel gets a Refresh item. The
                        ' closure captures that panel and passes it to Form1.RefreshControl on the
                        ' form hosting this control.
                        If Not CType(tabPage.Tag, Form1.TagData).tlp Is Nothing Then
                            Dim contextmenu As New ContextMenuStrip
                            Dim tlp As TableLayoutPanel = CType(tabPage.Tag, Form1.TagData).tlp
                            Dim oMenuItem As ToolStripMenuItem = New ToolStripMenuItem("Refresh")
                            AddHandler oMenuItem.Click, Sub(csender As Object, ce As EventArgs)
                                                            CType(FindForm(), Form1).RefreshControl(tlp)
                                                        End Sub
                            contextmenu.Items.Add(oMenuItem)
                            contextmenu.Show(Me, e.Location)
                        ElseIf CType(tabPage.Tag, Form1.TagData).projectId = -200 Then
                            Dim contextmenu As New ContextMenuStrip
                            Dim tag As Form1.TagData = CType(tabPage.Tag, Form1.TagData)
                            Dim oMenuItem As ToolStripMenuItem = New ToolStripMenuItem("Refresh")
                            AddHandler oMenuItem.Click, Sub(csender As Object, ce As EventArgs)
                                                            Form1.BinRefresher.PerformClick()
                                                        End Sub
                            contextmenu.Items.Add(oMenuItem)
                            contextmenu.Show(Me, e.Location)
                        End If
                    End If
                End If
            End If
        End If
        ' The base call runs for every click, so MouseClick subscribers still receive the event
        ' even after a page was removed.
        MyBase.OnMouseClick(e)
    End Sub

    Private Sub OnControlAdded(sender As Object, e As System.Windows.Forms.ControlEventArgs)
        ' Recomputed on each add or remove, so the control appears with its first page and hides
        ' after its last.
        Visible = TabPages.Count > 0
    End Sub
    Private Sub OnControlRemoved(sender As Object, e As System.Windows.Forms.ControlEventArgs)
        Visible = TabPages.Count > 0
    End Sub
End Class
End Namespace
