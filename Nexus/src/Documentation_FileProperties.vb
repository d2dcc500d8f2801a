' A dialog for viewing and editing one NFile's file name, rich-text description and document type,
' plus a set of custom fields. The constructor fills the controls from the file's
' MetadataDictionary and keeps the NFile in retval. Save writes the control values back into that
' NFile, sets DialogResult to OK and closes. Callers then read UpdatedProperties and
' CustomFieldValues. For the User role the form becomes read-only with no Save button, so only
' Cancel, relabelled Close, can end it.
Namespace Nexus
Public Class Documentation_FileProperties
    Private retval As NFile
    ''' <summary>
    ''' Starts as an empty list and is replaced by the constructor's list only when one is passed.
    ''' </summary>
    Private CustomFields As New List(Of CustomField)

    Public ReadOnly Property UpdatedProperties() As NFile
        Get
            Return retval
        End Get
    End Property

    Public ReadOnly Property CustomFieldValues() As Dictionary(Of String, Object)
        Get
            ' A new dictionary is built on each read; Add throws if two custom fields share the
            ' same Label.
            Dim retval As New Dictionary(Of String, Object)
            For Each cf In CustomFields
                retval.Add(cf.Label, cf.Value)
            Next
            Return retval
        End Get
    End Property

    Public Sub New(f As NFile, Optional ByVal customs As List(Of CustomField) = Nothing)

        ' This call is required by the designer.
        InitializeComponent()
        If customs IsNot Nothing Then
            CustomFields = customs
        End If
        ' Add any initialization after the InitializeComponent() call.
        txt_Filename.Text = f.physical_file_name
        ' The User role locks every edit control, hides Save and moves Cancel into its place, so
        ' the dialog can only be closed with a Cancel result.
        If Form1.MyRole = Form1.Roles.User Then
            rtb_Desc.Width = 478
            txt_Filename.ReadOnly = True
            rtb_Desc.ReadOnly = True
            Me.Width = 520
            btn_Save.Visible = False
            btn_Cancel.Text = "Close"
            btn_Cancel.Left = 414
            cmb_DocType.Enabled = False
        End If
        If f.MetadataDictionary.ContainsKey("Description") Then
            rtb_Desc.Rtf = f.MetadataDictionary("Description")
        End If

        cmb_DocType.Items.AddRange({"Exhibit", "Template", "Previous Transcript", "Pertinent Info", "Miscellaneous"})
        If f.MetadataDictionary.ContainsKey("DocumentType") Then
            ' Any stored value that is not one of the four named types falls to Case Else and
            ' shows as Miscellaneous.
            Dim dt As Form1.DocumentTypes = CType(f.MetadataDictionary("DocumentType"), Form1.DocumentTypes)
            Select Case dt
                Case Form1.DocumentTypes.Exhibit
                    cmb_DocType.SelectedItem = "Exhibit"
                Case Form1.DocumentTypes.Template
                    cmb_DocType.SelectedItem = "Template"
                Case Form1.DocumentTypes.PreviousTranscript
                    cmb_DocType.SelectedItem = "Previous Transcript"
                Case Form1.DocumentTypes.PertinentInfo
                    cmb_DocType.SelectedItem = "Pertinent Info"
                Case Else
                    cmb_DocType.SelectedItem = "Miscellaneous"
            End Select
        Else
            cmb_DocType.SelectedItem = "Miscellaneous"
        End If

        retval = f
    End Sub

    Private Sub rtb_Desc_KeyDown(sender As Object, e As KeyEventArgs) Handles rtb_Desc.KeyDown
        If e.Control Then
            Select Case e.KeyCode
                Case Keys.B
                    ' SelectionFont is Nothing when the selection spans mixed fonts, so the
                    ' shortcut does nothing there. Xor flips only the one style bit; for example
                    ' Bold+Italic Xor Bold leaves Italic. SuppressKeyPress stops the RichTextBox
                    ' from also handling the key combination.
                    If rtb_Desc.SelectionFont IsNot Nothing Then
                        Dim currentFont As System.Drawing.Font = rtb_Desc.SelectionFont
                        Dim newFontStyle As System.Drawing.FontStyle

                        ' Toggle Bold
                        newFontStyle = currentFont.Style Xor FontStyle.Bold

                        rtb_Desc.SelectionFont = New Font(currentFont, newFontStyle)
                        e.SuppressKeyPress = True
                    End If
                Case Keys.I
                    ' Toggle Italic
                    If rtb_Desc.SelectionFont IsNot Nothing Then
                        Dim currentFont As System.Drawing.Font = rtb_Desc.SelectionFont
                        Dim newFontStyle As System.Drawing.FontStyle

                        newFontStyle = currentFont.Style Xor FontStyle.Italic

                        rtb_Desc.SelectionFont = New Font(currentFont, newFontStyle)
                        e.SuppressKeyPress = True
                    End If
                Case Keys.U
                    ' Toggle Underline
                    If rtb_Desc.SelectionFont IsNot Nothing Then
                        Dim currentFont As System.Drawing.Font = rtb_Desc.SelectionFont
                        Dim newFontStyle As System.Drawing.FontStyle

                        newFontStyle = currentFont.Style Xor FontStyle.Underline

                        rtb_Desc.SelectionFont = New Font(currentFont, newFontStyle)
                        e.SuppressKeyPress = True
                    End If
            End Select
        End If
    End Sub

    Private Sub txt_Filename_Leave(sender As Object, e As EventArgs) Handles txt_Filename.Leave
        ' Validation runs when focus leaves the box, and focus is put back in the box while the
        ' name is invalid.
        If Not IsValidFilename(txt_Filename.Text) Then
            MessageBox.Show("The filename contains invalid characters. Please enter a valid filename.", "Invalid Filename", MessageBoxButtons.OK, MessageBoxIcon.Error)
            txt_Filename.Focus()
        End If
    End Sub

    Private Function IsValidFilename(filename As String) As Boolean
        ' Check for invalid characters
        Dim invalidChars As String = New String(System.IO.Path.GetInvalidFileNameChars()) &
                                     New String(System.IO.Path.GetInvalidPathChars())
        ' Both character sets are checked together, so a name such as "a/b" is rejected for the
        ' slash.
        If filename.IndexOfAny(invalidChars.ToCharArray()) >= 0 Then
            Return False
        End If

        ' Check for filenames ending with a period or a space
        If filename.EndsWith(".") Or filename.EndsWith(" ") Then
            Return False
        End If

        ' Check for a filename that is empty or white-space
        If String.IsNullOrWhiteSpace(filename) Then
            ' An empty string passes the two earlier checks and is rejected only here; an
            ' all-space name already fails the trailing-space check.
            Return False
        End If

        Return True
    End Function

    Private Sub btn_Save_Click(sender As Object, e As EventArgs) Handles btn_Save.Click
        retval.physical_file_name = txt_Filename.Text
        retval.MetadataDictionary("Description") = rtb_Desc.Rtf
        ' The cases compare the selected item as a string; with nothing selected no case matches
        ' and DocumentType keeps its earlier value.
        Select Case cmb_DocType.SelectedItem
            Case "Exhibit"
                retval.MetadataDictionary("DocumentType") = Form1.DocumentTypes.Exhibit
            Case "Template"
                retval.MetadataDictionary("DocumentType") = Form1.DocumentTypes.Template
            Case "Previous Transcript"
                retval.MetadataDictionary("DocumentType") = Form1.DocumentTypes.PreviousTranscript
            Case "Pertinent Info"
                retval.MetadataDictionary("DocumentType") = Form1.DocumentTypes.PertinentInfo
            Case "Miscellaneous"
                retval.MetadataDictionary("DocumentType") = Form1.DocumentTypes.Miscellaneous
        End Select
        ' Only this path changes retval. Cancel closes without touching it, so the NFile keeps the
        ' values it had before the dialog opened.
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub btn_Cancel_Click(sender As Object, e As EventArgs) Handles btn_Cancel.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub
End Class
End Namespace
