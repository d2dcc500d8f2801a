' Transcript row with timecode, speaker and notes; the source log entry stays out of JSON.
Imports Newtonsoft.Json
Namespace Nexus
Public Class TranscriptEntry
    Public Property Timecode As String
    Public Property Speaker As String
    Public Property Notes As String

    <JsonIgnore>
    Public Property SourceLogEntry As LogEntryValues
End Class
End Namespace
