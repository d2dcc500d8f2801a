' Carries returned text plus the model name and input, output and total token counts.
Namespace Nexus
Public Class GPTResult
    Public Property Text As String

    Public Property InputTokens As Integer
    Public Property OutputTokens As Integer
    Public Property TotalTokens As Integer

    Public Property Model As String
End Class
End Namespace
