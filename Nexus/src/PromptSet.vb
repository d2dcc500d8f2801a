Namespace Nexus
''' <summary>
''' Each property holds one prompt's text, and its PromptMetadata gives a display label and a
''' number; the numbers step by 10 within the transcription group (10–60) and the phase group
''' (100–130).
''' </summary>
Public Class PromptSet

	''' <summary>
	''' IsValidPrompts checks none of the six transcription prompts, so any of them may be Nothing
	''' or blank in a bundle that passes.
	''' </summary>
	<PromptMetadata("EN – Unilingual (Confirmed)", 10)>
	Public Property Transcription_EN_UnilingualConfirmed As String

	<PromptMetadata("EN – Unilingual (Dominant)", 20)>
	Public Property Transcription_EN_UnilingualDominant As String

	<PromptMetadata("EN – Bilingual (Active)", 30)>
	Public Property Transcription_EN_BilingualActive As String

	<PromptMetadata("FR – Unilingual (Confirmed)", 40)>
	Public Property Transcription_FR_UnilingualConfirmed As String

	<PromptMetadata("FR – Unilingual (Dominant)", 50)>
	Public Property Transcription_FR_UnilingualDominant As String

	<PromptMetadata("FR – Bilingual (Active)", 60)>
	Public Property Transcription_FR_BilingualActive As String


	<PromptMetadata("Phase I – Proofing", 100)>
	Public Property PhaseI_Proofing As String

	''' <summary>
	''' 101 and 102 fall numerically between Phase I (100) and Phase II (110); IsValidPrompts does
	''' not check IA or IB either.
	''' </summary>
	<PromptMetadata("Phase IA – ASR Cleanup", 101)>
	Public Property PhaseIA_Cleanup As String

	<PromptMetadata("Phase IB – Entity Verification", 102)>
	Public Property PhaseIB_Entities As String

	<PromptMetadata("Phase II – Auditing", 110)>
	Public Property PhaseII_Auditing As String

	''' <summary>
	''' Markup is one of the four phase prompts IsValidPrompts requires to be non-blank.
	''' </summary>
	<PromptMetadata("Phase III – Markup", 120)>
	Public Property PhaseIII_Markup As String

	''' <summary>
	''' Marked not required, yet it names the placeholder that IsValidPrompts requires in this text.
	''' </summary>
	<PromptMetadata("Phase IV – RTF Formatting", 130, False, "{{SPEAKER_FORMATTING_RULES}}")>
    Public Property PhaseIV_RtfFormatting As String

End Class
End Namespace
