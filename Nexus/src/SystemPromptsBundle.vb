Namespace Nexus
Public Class SystemPromptsBundle
	Public Property Version As String
	Public Property LastUpdatedUtc As DateTime

	Public Property Prompts As PromptSet

	''' <summary>
	''' Checks the bundle passed in, not Me, and returns False at the first failed check, so it
	''' never reports which rule failed.
	''' </summary>
	Private Function IsValidPrompts(bundle As SystemPromptsBundle) As Boolean
		If bundle Is Nothing Then Return False
		' A Version of only whitespace counts as missing, and its format is never parsed;
		' LastUpdatedUtc is not checked at all.
		If String.IsNullOrWhiteSpace(bundle.Version) Then Return False
		If bundle.Prompts Is Nothing Then Return False
		' Only Phases I, II, III and IV are required here.
		If String.IsNullOrWhiteSpace(bundle.Prompts.PhaseI_Proofing) Then Return False
		If String.IsNullOrWhiteSpace(bundle.Prompts.PhaseII_Auditing) Then Return False
		If String.IsNullOrWhiteSpace(bundle.Prompts.PhaseIII_Markup) Then Return False
		If String.IsNullOrWhiteSpace(bundle.Prompts.PhaseIV_RtfFormatting) Then Return False
		' Enforced even though Phase IV's metadata marks it not required; this is an ordinal,
		' case-sensitive match.
		If Not bundle.Prompts.PhaseIV_RtfFormatting.Contains("{{SPEAKER_FORMATTING_RULES}}") Then Return False
		Return True
	End Function

End Class
End Namespace
