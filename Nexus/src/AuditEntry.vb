' Holds one audit finding about a token, displayed as the quoted token followed by its reason.
Namespace Nexus
Public Class AuditEntry
    Public Property Token As String
    Public Property TokenCore As String
    Public Property Reason As String
    Public Property Type As Form1.AuditType
    Public Property Severity As Form1.AuditReasonSeverity

    Public Overrides Function ToString() As String
        ' Token cat with Reason vague yields "cat": vague.
        Return $"""{Token}"": {Reason}"
    End Function

    Public ReadOnly Property DisplayText As String
        Get
            Return ToString()
        End Get
    End Property


End Class
End Namespace
