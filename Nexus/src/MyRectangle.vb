' Plain mutable copy of a Rectangle's four integers; ToRectangle and FromRectangle convert each
' way, so values round-trip unchanged.
Namespace Nexus
Public Class MyRectangle
    Public Property X As Integer
    Public Property Y As Integer
    Public Property Width As Integer
    Public Property Height As Integer

    Public Function ToRectangle() As Rectangle
        Return New Rectangle(X, Y, Width, Height)
    End Function

    Public Shared Function FromRectangle(ByVal rect As Rectangle) As MyRectangle
        Return New MyRectangle With {
            .X = rect.X,
            .Y = rect.Y,
            .Width = rect.Width,
            .Height = rect.Height
        }
    End Function
End Class
End Namespace
