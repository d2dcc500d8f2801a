' Plain data classes that describe a project: its participants and their category layout, a
' glossary, a spelling list, hearing details and a free-form string. Only ParticipantLayout gets
' an instance by default. Every other list or object property starts as Nothing until it is
' assigned.
Namespace Nexus
Public Class ProjectMetadata
    Public Property Participants As List(Of Participant)
    Public Property ParticipantLayout As ParticipantLayout = New ParticipantLayout()
    Public Property Glossary As List(Of GlossaryEntry)
    Public Property SpellingList As List(Of Spellings)
    Public Property HearingInfo As HearingInformation
    ' Generic JSON bucket
    Public Property GenericInfo As String
End Class
''' <summary>
''' One proposed spelling, with whether it is confirmed, who submitted it and when.
''' </summary>
Public Class Spellings
    Public Property Spelling As String
    Public Property Confirmed As Boolean
    Public Property SubmittedBy As Integer   ' store user id
    Public Property SubmittedAt As DateTime
End Class
''' <summary>
''' Hearing details; each list property starts as Nothing.
''' </summary>
Public Class HearingInformation
    Public Property FileNo As String
    Public Property Description As String
    Public Property Panel As List(Of HearingPanel)
    Public Property Staff As List(Of HearingStaff)
    Public Property Counsel As List(Of HearingCounsel)
    Public Property Witnesses As List(Of HearingWitness)
End Class

Public Class HearingPanel
    Public Property Name As String
    Public Property Title As String
End Class

Public Class HearingStaff
    Public Property Name As String
    Public Property Title As String
End Class

Public Class HearingCounsel
    Public Property Name As String
    Public Property Role As String
    Public Property Party As String
End Class
Public Class HearingWitness
    Public Property Name As String
    Public Property Description As String
    Public Property Party As String
End Class

Public Class Participant
    Public Property Id As String
    Public Property Name As String
    Public Property Category As String
    Public Property Party As String
    Public Property Role As String
    Public Property Title As String
    Public Property Firm As String
    Public Property Notes As String
    Public Property Order As Integer
    ''' <summary>
    ''' Both flags default to True for a new participant.
    ''' </summary>
    Public Property IsActive As Boolean = True
    Public Property Appeared As Boolean = True

    ''' <summary>
    ''' Builds "Name — Category (Party)" and leaves out any blank part. For example, Name "Lee",
    ''' Category "Witness" and an empty Party give "Lee — Witness". A Nothing Name starts the string
    ''' empty.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim sb As New System.Text.StringBuilder()
        sb.Append(If(Me.Name, ""))
        If Not String.IsNullOrWhiteSpace(Me.Category) Then
            sb.Append(" — ").Append(Me.Category)
        End If
        If Not String.IsNullOrWhiteSpace(Me.Party) Then
            sb.Append(" (").Append(Me.Party).Append(")")
        End If
        Return sb.ToString()
    End Function
End Class

Public Class ParticipantLayout
    ''' <summary>
    ''' Ordered category names; this may be Nothing.
    ''' </summary>
    Public Property CategoryOrder As List(Of String)
    Public Overrides Function ToString() As String
        ' Nothing and an empty list print the same placeholder. Otherwise the names are joined
        ' with commas, so ["Panel", "Counsel"] gives "ParticipantLayout(CategoryOrder: [Panel,
        ' Counsel])".
        If CategoryOrder Is Nothing OrElse CategoryOrder.Count = 0 Then Return "ParticipantLayout(CategoryOrder: <empty>)"
        Return $"ParticipantLayout(CategoryOrder: [{String.Join(", ", CategoryOrder)}])"
    End Function
End Class
End Namespace
