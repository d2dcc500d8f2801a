' Json.NET converter that writes a Rectangle as an object holding only X, Y, Width and Height, and
' reads that same shape back.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace Nexus
Public Class RectangleConverter
    Inherits JsonConverter

    Public Overrides Function CanConvert(objectType As Type) As Boolean
        ' Matches Rectangle exactly; MyRectangle and any other type fall through to default
        ' handling.
        Return objectType = GetType(Rectangle)
    End Function

    Public Overrides Function ReadJson(reader As JsonReader, objectType As Type, existingValue As Object, serializer As JsonSerializer) As Object
        Dim jsonObject As JObject = JObject.Load(reader)
        Dim rect As New Rectangle()
        ' Each key must be present with this exact casing: a missing key yields Nothing from the
        ' indexer and the Value call then throws.
        rect.X = jsonObject("X").Value(Of Integer)()
        rect.Y = jsonObject("Y").Value(Of Integer)()
        rect.Width = jsonObject("Width").Value(Of Integer)()
        rect.Height = jsonObject("Height").Value(Of Integer)()
        Return rect
    End Function

    Public Overrides Sub WriteJson(writer As JsonWriter, value As Object, serializer As JsonSerializer)
        ' The anonymous object emits only these four fields, which is the shape ReadJson expects.
        Dim rect As Rectangle = CType(value, Rectangle)
        serializer.Serialize(writer, New With {
            .X = rect.X,
            .Y = rect.Y,
            .Width = rect.Width,
            .Height = rect.Height
        })
    End Sub
End Class
End Namespace
