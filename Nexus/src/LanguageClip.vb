Namespace Nexus
''' <summary>
''' One span of speech in a single language, with media time and time of day at both ends.
''' </summary>
Public Class LanguageClip
    Private _TimeIn As TimeSpan
    Public Property TimeIn() As TimeSpan
        Get
            Return _TimeIn
        End Get
        Set(ByVal Value As TimeSpan)
            _TimeIn = Value
        End Set
    End Property

    Private _TimeOut As TimeSpan
    Public Property TimeOut() As TimeSpan
        Get
            Return _TimeOut
        End Get
        Set(ByVal Value As TimeSpan)
            _TimeOut = Value
        End Set
    End Property

    Private _TodIn As DateTime
    ''' <summary>
    ''' Date and DateTime are the same type in Visual Basic, so this property matches its DateTime
    ''' field.
    ''' </summary>
    Public Property TodIn() As Date
        Get
            Return _TodIn
        End Get
        Set(ByVal Value As Date)
            _TodIn = Value
        End Set
    End Property

    Private _TodOut As DateTime
    Public Property TodOut() As DateTime
        Get
            Return _TodOut
        End Get
        Set(ByVal Value As DateTime)
            _TodOut = Value
        End Set
    End Property

    Public ReadOnly Property Length() As TimeSpan
        Get
            Dim timeLength As TimeSpan = Nothing
            If _TodOut <> Nothing And _TodIn <> Nothing Then
                timeLength = _TodOut.Subtract(_TodIn)
            End If
            Return timeLength
        End Get
    End Property

    Private _Language As Form1.LanguageIdCodes
    Public Property Language() As Form1.LanguageIdCodes
        Get
            Return _Language
        End Get
        Set(ByVal Value As Form1.LanguageIdCodes)
            _Language = Value
        End Set
    End Property

    Public Sub New(ByVal TimeIn As TimeSpan, ByVal TimeOut As TimeSpan, ByVal TodIn As DateTime, ByVal TodOut As DateTime)
        Me._TimeIn = TimeIn
        Me._TimeOut = TimeOut
        Me._TodIn = TodIn
        Me._TodOut = TodOut
    End Sub

    Public Sub New(ByVal TimeIn As TimeSpan, ByVal TodIn As DateTime)
        Me._TimeIn = TimeIn
        Me._TodIn = TodIn
        Me._TimeOut = Nothing
        Me._TodOut = Nothing
    End Sub

    ''' <summary>
    ''' Leaves every time at its default, so TimeIn and TimeOut are TimeSpan.Zero and Length is
    ''' zero.
    ''' </summary>
    Public Sub New()
        Me._TimeIn = Nothing
        Me._TodIn = Nothing
        Me._TimeOut = Nothing
        Me._TodOut = Nothing
    End Sub
End Class
End Namespace
