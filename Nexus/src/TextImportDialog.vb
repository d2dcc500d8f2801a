Namespace Nexus
Public Class TextImportDialog

	''' <summary>
	''' Constructor - Set the title text of the dialog
	''' </summary>
	''' <param name="titleText">The title of the dialog.</param>
	Public Sub New(titleText As String)
		InitializeComponent()
		' Replaces the designer's fixed title, so each caller sets its own caption.
		Me.Text = titleText
	End Sub

	''' <summary>
	''' The content of the text-box.
	''' </summary>
	''' <returns>The text content of the import text-box.</returns>
	Public ReadOnly Property SourceText As String
		Get
			Return Me.txtSource.Text
		End Get
	End Property

	''' <summary>
	''' Import the participant text into the text-box.
	''' </summary>
	Private Sub btnOpen_Click(sender As Object, e As EventArgs) Handles btnOpen.Click
		Using dlg As New OpenFileDialog()
			dlg.Filter = "Text Files (*.txt)|*.txt|All Files (*.*)|*.*"
			dlg.Title = "Open Participant Source Text"

			If dlg.ShowDialog() = DialogResult.OK Then
				Try
					' If the read fails, any text already in the box stays unchanged.
					Me.txtSource.Text = IO.File.ReadAllText(dlg.FileName)
				Catch ex As Exception
					MessageBox.Show("The selected file could not be read as plain text." & vbCrLf & vbCrLf & ex.Message, "Read Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
				End Try
			End If
		End Using
	End Sub

	''' <summary>
	''' Accept the text of the text-box. 
	''' </summary>
	Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
		' Whitespace-only text is also rejected, and the dialog stays open for the user to fix it.
		If String.IsNullOrWhiteSpace(Me.txtSource.Text) Then
			MessageBox.Show("Please paste or load participant text before continuing.", "No Source Text", MessageBoxButtons.OK, MessageBoxIcon.Warning)
			Return
		End If

		' The designer gives btnOK no DialogResult, so OK is set here.
		Me.DialogResult = DialogResult.OK
		Me.Close()
	End Sub

	''' <summary>
	''' Cancel import.
	''' </summary>
	Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
		Me.DialogResult = DialogResult.Cancel
		Me.Close()
	End Sub
End Class
End Namespace
