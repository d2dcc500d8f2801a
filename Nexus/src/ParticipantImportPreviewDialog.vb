' Shows preview text the caller has already built, without changing it.
Namespace Nexus
Public Class ParticipantImportPreviewDialog
	Public Sub New(previewText As String)
		InitializeComponent()
		' This must come after InitializeComponent, which creates txtPreview.
		Me.txtPreview.Text = previewText
	End Sub
End Class
End Namespace
