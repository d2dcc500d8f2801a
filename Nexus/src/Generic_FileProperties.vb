' Shows a dialog for editing one NFile's physical file name and its RTF "Description" note, and
' exposes the same object afterwards through UpdatedProperties. The constructor fills the controls
' from the file's fields. Save writes the controls back into that object, sets DialogResult to OK
' and closes. Cancel closes without writing anything. The filename box is checked for invalid
' characters when it loses focus. Custom fields are only passed through: they are turned into a
' label-to-value dictionary and never edited here.
Imports System.IO

Namespace Nexus
Public Class Generic_FileProperties
    Private retval As NFile

    ''' <summary>
    ''' Stays Nothing only until the constructor runs, which replaces it with an empty list when
    ''' none is given, so CustomFieldValues can always loop over it.
    ''' </summary>
    Private CustomFields As List(Of Nexus.CustomField) = Nothing

    Public ReadOnly Property UpdatedProperties As NFile
        Get
            Return retval
        End Get
    End Property

    Public ReadOnly Property CustomFieldValues As Dictionary(Of String, Object)
        Get
            ' Builds a new dictionary on every read. Two fields with the same Label make Add
            ' throw.
            Dim d As Dictionary(Of String, Object) = New Dictionary(Of String, Object)

            For Each f In CustomFields
                d.Add(f.Label, f.Value)
            Next

            Return d
        End Get
    End Property

    Public Sub New(f As NFile, Optional ByVal customs As List(Of CustomField) = Nothing)
        ' Required by the designer
        InitializeComponent()

        txt_Filename.Text = f.physical_file_name
        ' The note text is stored and loaded as RTF markup, not plain text, so the formatting from
        ' the key shortcuts survives.
        If f.MetadataDictionary.ContainsKey("Description") Then
            rtb_notes.Rtf = CType(f.MetadataDictionary.Item("Description"), String)
        End If

        retval = f
        CustomFields = If(customs, New List(Of Nexus.CustomField))
    End Sub

    Private Sub rtb_Notes_KeyDown(sender As Object, e As KeyEventArgs)
        If e.Control = True Then
            Select Case e.KeyCode
                Case Keys.B
                    ' SelectionFont is Nothing when the selection mixes fonts, so those selections
                    ' are left unchanged and the key press goes through as normal.
                    If rtb_notes.SelectionFont IsNot Nothing Then
                        Dim thisFont As Font = rtb_notes.SelectionFont
                        rtb_notes.SelectionFont = New Font(thisFont, thisFont.Style Xor FontStyle.Bold)
                        e.SuppressKeyPress = True
                    End If
                Case Keys.I
                    If rtb_notes.SelectionFont IsNot Nothing Then
                        Dim thisFont As Font = rtb_notes.SelectionFont
                        rtb_notes.SelectionFont = New Font(thisFont, thisFont.Style Xor FontStyle.Italic)
                        e.SuppressKeyPress = True
                    End If
                Case Keys.U
                    If rtb_notes.SelectionFont IsNot Nothing Then
                        Dim thisFont As Font = rtb_notes.SelectionFont
                        rtb_notes.SelectionFont = New Font(thisFont, thisFont.Style Xor FontStyle.Underline)
                        e.SuppressKeyPress = True
                    End If
            End Select
        End If
    End Sub

    Private Sub btn_Save_Click(sender As Object, e As EventArgs) Handles btn_Save.Click
        retval.physical_file_name = txt_Filename.Text

        ' Updates the Description entry if it exists and adds it otherwise, because assigning
        ' through Item alone would not cover both cases.
        If retval.MetadataDictionary.ContainsKey("Description") Then
            retval.MetadataDictionary.Item("Description") = rtb_notes.Rtf
        Else
            retval.MetadataDictionary.Add("Description", rtb_notes.Rtf)
        End If

        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub btn_Cancel_Click(sender As Object, e As EventArgs) Handles btn_Cancel.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub txt_Filename_Leave(sender As Object, e As EventArgs) Handles txt_Filename.Leave
        If Not IsValidFilename(txt_Filename.Text) Then
            MessageBox.Show("The filename contains invalid characters. Please enter a valid filename.",
                            "Invalid Filename", MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' Returning focus keeps the user in the box until the name is fixed.
            txt_Filename.Focus()
        End If
    End Sub

    Private Function IsValidFilename(filename As String) As Boolean
        ' Merges both invalid-character sets, for example ':' or '<', so one IndexOfAny call
        ' covers them.
        Dim invalidChars As String = New String(Path.GetInvalidFileNameChars) & New String(Path.GetInvalidPathChars)

        If filename.IndexOfAny(invalidChars.ToCharArray) >= 0 Then Return False
        ' Names such as "report." or "report " are rejected even though every character in them is
        ' allowed.
        If filename.EndsWith(".") Or filename.EndsWith(" ") Then Return False
        If String.IsNullOrWhiteSpace(filename) Then Return False

        Return True
    End Function

End Class
End Namespace
