' Holds one log entry: speaker id, log text, a list of LanguageClip items, timing values and the
' entry's style. Each time is kept twice, as a typed TimeSpan or Date and as text, and the two are
' set independently, so callers must keep them consistent.
Namespace Nexus
<Serializable()> Public Class LogEntryValues
    ''' <summary>
    ''' Reads as Guid.Empty until set, since Guid is a value type.
    ''' </summary>
    Private _SpkUniqueId As Guid
    Public Property SpkUniqueId() As Guid
        Get
            Return _SpkUniqueId
        End Get
        Set(ByVal Value As Guid)
            _SpkUniqueId = Value
        End Set
    End Property

    ''' <summary>
    ''' Starts as an empty list rather than Nothing, so clips can be appended without creating it
    ''' first; the setter can still store Nothing.
    ''' </summary>
    Private _LanguageLog As New List(Of LanguageClip)
    Public Property LanguageLog() As List(Of LanguageClip)
        Get
            Return _LanguageLog
        End Get
        Set(ByVal Value As List(Of LanguageClip))
            _LanguageLog = Value
        End Set
    End Property

    Private _SpeakerIdText As String
    Public Property SpeakerIdText() As String
        Get
            Return _SpeakerIdText
        End Get
        Set(ByVal Value As String)
            _SpeakerIdText = Value
        End Set
    End Property

    Private _LogText As String
    Public Property LogText() As String
        Get
            Return _LogText
        End Get
        Set(ByVal Value As String)
            _LogText = Value
        End Set
    End Property

    ''' <summary>
    ''' Text form kept apart from TimeIn; nothing in this class derives one from the other.
    ''' </summary>
    Private _TimeInText As String
    Public Property TimeInText() As String
        Get
            Return _TimeInText
        End Get
        Set(ByVal Value As String)
            _TimeInText = Value
        End Set
    End Property

    Private _TimeOfDayText As String
    Public Property TimeOfDayText() As String
        Get
            Return _TimeOfDayText
        End Get
        Set(ByVal Value As String)
            _TimeOfDayText = Value
        End Set
    End Property

    Private _TimeIn As TimeSpan
    Public Property TimeIn() As TimeSpan
        Get
            Return _TimeIn
        End Get
        Set(ByVal Value As TimeSpan)
            _TimeIn = Value
        End Set
    End Property

    ''' <summary>
    ''' A second offset beside TimeIn; both are stored independently and neither is computed from
    ''' the other.
    ''' </summary>
    Private _MasterTimeIn As TimeSpan
    Public Property MasterTimeIn() As TimeSpan
        Get
            Return _MasterTimeIn
        End Get
        Set(ByVal Value As TimeSpan)
            _MasterTimeIn = Value
        End Set
    End Property

    Private _TimeOfDay As Date
    Public Property TimeOfDay() As Date
        Get
            Return _TimeOfDay
        End Get
        Set(ByVal Value As Date)
            _TimeOfDay = Value
        End Set
    End Property

    ''' <summary>
    ''' Typed as an enum nested in Form1, which ties this class to that form's type.
    ''' </summary>
    Private _InitialLanguage As Form1.LanguageIdCodes
    Public Property InitialLanguage() As Form1.LanguageIdCodes
        Get
            Return _InitialLanguage
        End Get
        Set(ByVal Value As Form1.LanguageIdCodes)
            _InitialLanguage = Value
        End Set
    End Property

    Private _IsBilingual As Boolean = False
    Public Property IsBilingual() As Boolean
        Get
            Return _IsBilingual
        End Get
        Set(ByVal Value As Boolean)
            _IsBilingual = Value
        End Set
    End Property

    ''' <summary>
    ''' Left unset, this reads as SpeakerLog, the first enum member and so value 0.
    ''' </summary>
    Private _LogStyle As LogStyles
    Public Property LogStyle() As LogStyles
        Get
            Return _LogStyle
        End Get
        Set(ByVal Value As LogStyles)
            _LogStyle = Value
        End Set
    End Property
    ''' <summary>
    ''' With no explicit values, members are numbered 0 to 3 in declared order, so reordering them
    ''' changes the stored number of every style.
    ''' </summary>
    Public Enum LogStyles
        SpeakerLog
        CommentLog
        EventLog
        TakeHeader
    End Enum
End Class
End Namespace
