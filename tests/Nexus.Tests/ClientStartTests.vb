Imports Microsoft.Win32
Imports Nexus

Public Class ClientStartTests
    ''' <summary>Marks this version as already seen, so the start shows no update notice.</summary>
    Friend Shared Sub MarkVersionSeen()
        ' Stores the test assembly's version as the one already seen under the current user's key.
        ' The client then shows no update notice at start, which would otherwise be a modal box
        ' holding up the test. CreateSubKey opens an existing key, so repeated calls only
        ' overwrite the value.
        Registry.CurrentUser.CreateSubKey("Software\PelraFen\Nexus\Version").SetValue("ApplicationVersion", GetType(Form1).Assembly.GetName().Version.ToString)
    End Sub

    <Fact>
    Public Sub Form1StartsWithItsLoginPanel()
        MarkVersionSeen()
        Using form As New Form1
            form.SiteURL = "http://127.0.0.1:9"
            form.Show()
            ' Runs the message loop for two seconds so Load and its start-up work finish before
            ' the panel is checked.
            Dim until = DateTime.Now.AddSeconds(2)
            While DateTime.Now < until
                Application.DoEvents()
            End While
            Assert.True(form.txt_Username.Visible)
            Assert.True(form.txt_Password.Visible)
            Assert.Equal("You are not logged in.", form.lbl_LoginStatus.Text)
        End Using
    End Sub
End Class

Public Class ClientRuleTests
    <Fact>
    Public Sub IsNewerThanComparesEachPartInTurn()
        Assert.True(New Version(1, 2, 0).IsNewerThan(New Version(1, 2)))
        Assert.True(New Version(2, 0).IsNewerThan(New Version(1, 9, 9, 9)))
        Assert.False(New Version(1, 2, 3).IsNewerThan(New Version(1, 2, 3)))
        ' Parts compare as numbers: minor 2 is below 10, so 1.2.3 is not newer than 1.10, though
        ' it would sort after it as text.
        Assert.False(New Version(1, 2, 3).IsNewerThan(New Version(1, 10)))
    End Sub

    <Fact>
    Public Sub ColumnComparerSortsByTypeOrderAndSecondaryColumn()
        Dim items = {New ListViewItem({"b", "10"}), New ListViewItem({"a", "9"}), New ListViewItem({"c", "9"})}
        ' Sorts by column 1 as numbers, so 9, 9, 10, and breaks the tie on column 0 as text. That
        ' gives a, c, then b.
        Dim numeric As New ListViewItemComparer(1, SortOrder.Ascending, ListViewItemComparer.ValueType.NumericValue, 0, ListViewItemComparer.ValueType.StringValue)
        Assert.Equal({"a", "c", "b"}, items.OrderBy(Function(i) i, New Adapter(numeric)).Select(Function(i) i.Text))
        Dim descending As New ListViewItemComparer(1, SortOrder.Descending, ListViewItemComparer.ValueType.NumericValue)
        Assert.Equal("b", items.OrderBy(Function(i) i, New Adapter(descending)).First.Text)
        Dim durations = {New ListViewItem("1h 2m"), New ListViewItem("59:00"), New ListViewItem("1:01:30")}
        Dim spans As New ListViewItemComparer(0, SortOrder.Ascending, ListViewItemComparer.ValueType.TimeSpanValue)
        ' This order holds only if 59:00 is read as 59 minutes, 1:01:30 as 61.5 minutes and 1h 2m
        ' as 62 minutes.
        Assert.Equal({"59:00", "1:01:30", "1h 2m"}, durations.OrderBy(Function(i) i, New Adapter(spans)).Select(Function(i) i.Text))
    End Sub

    ''' <summary>
    ''' Wraps the non-generic comparer so LINQ's OrderBy, a stable sort, can use it on
    ''' ListViewItems.
    ''' </summary>
    Private Class Adapter
        Implements IComparer(Of ListViewItem)
        Private ReadOnly inner As IComparer
        Sub New(inner As IComparer)
            Me.inner = inner
        End Sub
        Public Function Compare(x As ListViewItem, y As ListViewItem) As Integer Implements IComparer(Of ListViewItem).Compare
            Return inner.Compare(x, y)
        End Function
    End Class
End Class
