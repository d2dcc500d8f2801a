' Stand-in for the Nexus web API server and the AI API: reads the multipart/form-data bodies the
' client uploads (file uploads and audio transcription requests).
Public Class MultipartPart
    Public Name As String
    Public FileName As String
    Public ContentType As String
    Public Data As Byte()

    Public ReadOnly Property Text As String
        Get
            Return Encoding.UTF8.GetString(Data)
        End Get
    End Property
End Class

Public Module Multipart
    ''' <summary>
    ''' Splits a body on the boundary named in the Content-Type header. Returns an empty list when
    ''' the header names no boundary.
    ''' </summary>
    Public Function Parse(contentType As String, body As Byte()) As List(Of MultipartPart)
        Dim parts As New List(Of MultipartPart)
        Dim m = Regex.Match(If(contentType, ""), "boundary=""?([^"";]+)""?", RegexOptions.IgnoreCase)
        If Not m.Success Then Return parts
        Dim delimiter As Byte() = Encoding.ASCII.GetBytes("--" & m.Groups(1).Value)

        Dim pos As Integer = IndexOf(body, delimiter, 0)
        While pos >= 0
            Dim start As Integer = pos + delimiter.Length
            ' "--" after a delimiter closes the body.
            If start + 1 < body.Length AndAlso body(start) = AscW("-"c) AndAlso body(start + 1) = AscW("-"c) Then Exit While
            start += 2 ' CRLF after the delimiter
            Dim nextPos As Integer = IndexOf(body, delimiter, start)
            If nextPos < 0 Then Exit While
            Dim headerEnd As Integer = IndexOf(body, New Byte() {13, 10, 13, 10}, start)
            If headerEnd < 0 OrElse headerEnd > nextPos Then Exit While
            Dim headers As String = Encoding.UTF8.GetString(body, start, headerEnd - start)
            Dim dataStart As Integer = headerEnd + 4
            Dim dataLength As Integer = Math.Max(0, nextPos - 2 - dataStart) ' CRLF before the next delimiter
            Dim part As New MultipartPart With {.Data = New Byte(dataLength - 1) {}}
            Buffer.BlockCopy(body, dataStart, part.Data, 0, dataLength)
            part.Name = HeaderParam(headers, "name")
            part.FileName = HeaderParam(headers, "filename")
            Dim ct = Regex.Match(headers, "^Content-Type:\s*(.+)$", RegexOptions.IgnoreCase Or RegexOptions.Multiline)
            If ct.Success Then part.ContentType = ct.Groups(1).Value.Trim()
            parts.Add(part)
            pos = nextPos
        End While
        Return parts
    End Function

    Private Function HeaderParam(headers As String, name As String) As String
        Dim m = Regex.Match(headers, "[;\s]" & name & "=(""(?<q>[^""]*)""|(?<u>[^;\r\n]*))", RegexOptions.IgnoreCase)
        If Not m.Success Then Return Nothing
        Return If(m.Groups("q").Success, m.Groups("q").Value, m.Groups("u").Value.Trim())
    End Function

    Private Function IndexOf(haystack As Byte(), needle As Byte(), from As Integer) As Integer
        For i As Integer = from To haystack.Length - needle.Length
            Dim found As Boolean = True
            For j As Integer = 0 To needle.Length - 1
                If haystack(i + j) <> needle(j) Then found = False : Exit For
            Next
            If found Then Return i
        Next
        Return -1
    End Function
End Module
