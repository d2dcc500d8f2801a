Imports System.IO
Imports System.Net
Imports System.Net.Http

Namespace Nexus
''' <summary>
''' Upload body that copies its stream in chunks and reports (bytes sent, total bytes) after each
''' chunk. The stream is disposed with the content.
''' </summary>
Public Class ProgressableStreamContent
    Inherits HttpContent

    ''' <summary>
    ''' At 81920 bytes a chunk, a 200,000-byte stream goes out as 81920, 81920 and 38160 bytes, with
    ''' progress reported after each.
    ''' </summary>
    Private Const ChunkSize As Integer = 81920
    Private ReadOnly content As Stream
    Private ReadOnly progress As Action(Of Long, Long)

    Public Sub New(content As Stream, progress As Action(Of Long, Long))
        Me.content = content
        Me.progress = progress
    End Sub

    Protected Overrides Async Function SerializeToStreamAsync(stream As Stream, context As TransportContext) As Task
        Dim buffer(ChunkSize - 1) As Byte
        ' Length is read once, so the stream must support it, and every progress call reports the
        ' same total.
        Dim total = content.Length
        Dim sent As Long = 0
        Dim read = Await content.ReadAsync(buffer, 0, buffer.Length)
        While read > 0
            Await stream.WriteAsync(buffer, 0, read)
            sent += read
            progress?.Invoke(sent, total)
            read = Await content.ReadAsync(buffer, 0, buffer.Length)
        End While
    End Function

    ''' <summary>
    ''' Returning True with the stream's length lets HttpClient send a Content-Length header instead
    ''' of chunked transfer.
    ''' </summary>
    Protected Overrides Function TryComputeLength(ByRef length As Long) As Boolean
        length = content.Length
        Return True
    End Function

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then content.Dispose()
        MyBase.Dispose(disposing)
    End Sub
End Class
End Namespace
