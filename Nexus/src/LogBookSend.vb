' Bundles a list of log entries with a file id and two flags into one payload, which ToJson turns
' into indented JSON text.
Imports Newtonsoft.Json

Namespace Nexus
Public Class LogBookSend
    Private _IsMaster As Boolean
    Public Property IsMaster() As Boolean
        Get
            Return _IsMaster
        End Get
        Set(ByVal Value As Boolean)
            _IsMaster = Value
        End Set
    End Property

    Private _FileID As String
    Public Property FileId() As String
        Get
            Return _FileID
        End Get
        Set(ByVal Value As String)
            _FileID = Value
        End Set
    End Property

    Private _Logs As List(Of LogEntryValues)
    Public Property Logs() As List(Of LogEntryValues)
        Get
            Return _Logs
        End Get
        Set(ByVal Value As List(Of LogEntryValues))
            _Logs = Value
        End Set
    End Property

    Private _SpeakerBolding As Boolean
    Public Property SpeakerBolding() As Boolean
        Get
            Return _SpeakerBolding
        End Get
        Set(ByVal Value As Boolean)
            _SpeakerBolding = Value
        End Set
    End Property

    ''' <summary>
    ''' Serializes the whole instance with Newtonsoft's default settings, so each public property is
    ''' written under its own name and every LogEntryValues in Logs is written out in full; a Logs
    ''' of Nothing becomes null.
    ''' </summary>
    Public Function ToJson() As String
        Return JsonConvert.SerializeObject(Me, Formatting.Indented)
    End Function

End Class
End Namespace
