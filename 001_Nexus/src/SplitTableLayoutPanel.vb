Namespace Nexus
''' <summary>
''' The grid a project tab's layout is built from. Its row borders can be dragged with the left
''' mouse button to resize the row above them.
''' </summary>
Public Class SplitTableLayoutPanel
    Inherits TableLayoutPanel

    Private Const Grip As Integer = 4
    Private dragRow As Integer = -1
    Private dragStart As Point

    Private Function RowBorderAt(y As Integer) As Integer
        Dim heights = GetRowHeights()
        Dim bottom = 0
        For i = 0 To heights.Length - 2
            bottom += heights(i)
            If Math.Abs(y - bottom) <= Grip Then Return i
        Next
        Return -1
    End Function

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        If e.Button = MouseButtons.Left Then
            dragRow = RowBorderAt(e.Y)
            dragStart = e.Location
        End If
    End Sub

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        If dragRow >= 0 AndAlso dragRow < RowStyles.Count Then
            Dim height = GetRowHeights()(dragRow) + e.Y - dragStart.Y
            RowStyles(dragRow).SizeType = SizeType.Absolute
            RowStyles(dragRow).Height = Math.Max(Grip * 2, height)
            dragStart = e.Location
        Else
            Cursor = If(RowBorderAt(e.Y) >= 0, Cursors.HSplit, Cursors.Default)
        End If
    End Sub

    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        dragRow = -1
    End Sub
End Class
End Namespace
