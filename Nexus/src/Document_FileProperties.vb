' Shows a dialog for editing a file record's name and its metadata entries: notes kept as RTF, the
' inserts and proofing flags, and the merge status. The constructor loads the controls from the
' file's MetadataDictionary. Save writes the controls back into that record and closes with OK, so
' the caller reads UpdatedProperties afterwards. Cancel closes without writing anything.
' ToggleButton supplies the on/off buttons used for the two flags, and its background colour shows
' whether each one is on.
Imports System.IO

Namespace Nexus
Public Class Document_FileProperties
    ''' <summary>
    ''' Assigned as the constructor's last step; btn_Save_Click writes the user's edits into it, and
    ''' UpdatedProperties returns it.
    ''' </summary>
    Private retval As NFile
    Private CustomFields As List(Of CustomField) = Nothing

    Public ReadOnly Property UpdatedProperties As NFile
        Get
            Return retval
        End Get
    End Property

    ''' <summary>
    ''' Builds a new dictionary on each read, keyed by each field's Label; two fields with the same
    ''' Label would make Add throw.
    ''' </summary>
    Public ReadOnly Property CustomFieldValues As Dictionary(Of String, Object)
        Get
            Dim retval As New Dictionary(Of String, Object)
            For Each cf In CustomFields
                retval.Add(cf.Label, cf.Value)
            Next
            Return retval
        End Get
    End Property
    Sub New(f As NFile, Optional customs As List(Of CustomField) = Nothing)

        ' This call is required by the designer.
        InitializeComponent()

        If customs IsNot Nothing Then
            CustomFields = customs
        End If

        ' Add any initialization after the InitializeComponent() call.
        txt_Filename.Text = f.physical_file_name

        ' Users get an editable notes box and a visible Save button, Cancel is relabelled Close,
        ' and merge status is hidden. They may rename only files whose created_by matches their
        ' own ID; other roles keep the designer layout.
        If Form1.MyRole = Form1.Roles.User Then
            If f.created_by = Form1.MyUserID Then
                txt_Filename.ReadOnly = False
            Else
                txt_Filename.ReadOnly = True
            End If

            rtb_notes.Width = 478
            rtb_notes.ReadOnly = False
            Me.Width = 520
            btn_Save.Visible = True
            btn_Cancel.Text = "Close"
            btn_Cancel.Left = 414
            lbl_MergeStatus.Visible = False
            cmb_MergeStatus.Visible = False
        End If

        If f.MetadataDictionary.ContainsKey("Comments") Then
            ' Comments are stored as an RTF string and assigned to Rtf, so bold, italic and
            ' underline from earlier edits survive.
            Me.rtb_notes.Rtf = f.MetadataDictionary("Comments")
        End If

        If f.MetadataDictionary.ContainsKey("InsertsRequired") Then
            Me.tgb_Inserts.ToggleState = f.MetadataDictionary("InsertsRequired")
        End If

        If f.MetadataDictionary.ContainsKey("NeedsMoreProofing") Then
            Me.tgb_NeedsProofing.ToggleState = f.MetadataDictionary("NeedsMoreProofing")
        End If

        ' These strings must match the Case labels in btn_Save_Click exactly, since the selection
        ' is mapped back to the enum by its text.
        cmb_MergeStatus.Items.AddRange({"Unmerged", "Merged", "Partially Merged"})

        If f.MetadataDictionary.ContainsKey("MergeStatus") Then

            ' Any stored value other than Merged or PartialMerge, including UnMerged, displays as
            ' "Unmerged".
            Select Case CType(f.MetadataDictionary("MergeStatus"), Form1.MergeStatuses)
                Case Form1.MergeStatuses.Merged
                    cmb_MergeStatus.SelectedItem = "Merged"
                Case Form1.MergeStatuses.PartialMerge
                    cmb_MergeStatus.SelectedItem = "Partially Merged"
                Case Else
                    cmb_MergeStatus.SelectedItem = "Unmerged"
            End Select
        Else
            cmb_MergeStatus.SelectedItem = "Unmerged"
        End If

        Me.retval = f
    End Sub

    Private Sub rtb_Notes_KeyDown(sender As Object, e As KeyEventArgs)
        If e.Control = True Then
            Select Case e.KeyCode
                Case Keys.B
                    If Me.rtb_notes.SelectionFont IsNot Nothing Then
                        Dim currentFont As System.Drawing.Font = Me.rtb_notes.SelectionFont
                        Dim newFontStyle As System.Drawing.FontStyle

                        newFontStyle = currentFont.Style Xor FontStyle.Bold

                        Me.rtb_notes.SelectionFont = New Font(
                           currentFont,
                           newFontStyle)

                        ' Stops the RichTextBox from also handling the key itself.
                        e.SuppressKeyPress = True
                    End If

                Case Keys.I
                    If Me.rtb_notes.SelectionFont IsNot Nothing Then
                        Dim currentFont As System.Drawing.Font = Me.rtb_notes.SelectionFont
                        Dim newFontStyle As System.Drawing.FontStyle

                        newFontStyle = currentFont.Style Xor FontStyle.Italic

                        Me.rtb_notes.SelectionFont = New Font(
                           currentFont,
                           newFontStyle)

                        e.SuppressKeyPress = True
                    End If

                Case Keys.U
                    If Me.rtb_notes.SelectionFont IsNot Nothing Then
                        Dim currentFont As System.Drawing.Font = Me.rtb_notes.SelectionFont
                        Dim newFontStyle As System.Drawing.FontStyle

                        newFontStyle = currentFont.Style Xor FontStyle.Underline

                        Me.rtb_notes.SelectionFont = New Font(
                           currentFont,
                           newFontStyle)

                        e.SuppressKeyPress = True
                    End If
            End Select
        End If
    End Sub
    ''' <summary>
    ''' Writes every field whatever the role. For a user, the merge combo is hidden, so the status
    ''' selected at load is written back unchanged.
    ''' </summary>
    Private Sub btn_Save_Click(sender As Object, e As EventArgs) Handles btn_Save.Click
        retval.physical_file_name = Me.txt_Filename.Text
        retval.MetadataDictionary("Comments") = Me.rtb_notes.Rtf
        retval.MetadataDictionary("InsertsRequired") = Me.tgb_Inserts.ToggleState
        retval.MetadataDictionary("NeedsMoreProofing") = Me.tgb_NeedsProofing.ToggleState
        ' With no matching item selected, the Else branch stores UnMerged.
        Select Case cmb_MergeStatus.SelectedItem
            Case "Merged"
                retval.MetadataDictionary("MergeStatus") = Form1.MergeStatuses.Merged
            Case "Partially Merged"
                retval.MetadataDictionary("MergeStatus") = Form1.MergeStatuses.PartialMerge
            Case Else 'Unmerged
                retval.MetadataDictionary("MergeStatus") = Form1.MergeStatuses.UnMerged
        End Select



        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub btn_Cancel_Click(sender As Object, e As EventArgs) Handles btn_Cancel.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' Focus goes back to the box after the warning, so the user is returned to the name until it
    ''' passes.
    ''' </summary>
    Private Sub txt_Filename_Leave(sender As Object, e As EventArgs) Handles txt_Filename.Leave
        If Not IsValidFilename(txt_Filename.Text) Then
            MessageBox.Show("The filename contains invalid characters. Please enter a valid filename.", "Invalid Filename", MessageBoxButtons.OK, MessageBoxIcon.Error)
            txt_Filename.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Rejects a name that contains any invalid file-name or path character, or that ends in a
    ''' period or space, such as "report." or "a ". A whitespace-only name like "   " is already
    ''' caught by the trailing-space check before the IsNullOrWhiteSpace test.
    ''' </summary>
    Private Function IsValidFilename(filename As String) As Boolean
        ' List of invalid characters in Windows filenames
        Dim invalidChars As String = New String(Path.GetInvalidFileNameChars()) & New String(Path.GetInvalidPathChars())

        ' Check if the filename contains any invalid characters
        If filename.IndexOfAny(invalidChars.ToCharArray()) >= 0 Then
            Return False
        End If

        ' Check if the filename ends with a period or space
        If filename.EndsWith(".") Or filename.EndsWith(" ") Then
            Return False
        End If

        ' Check if the filename is empty or consists only of whitespace
        If String.IsNullOrWhiteSpace(filename) Then
            Return False
        End If

        ' All checks passed, the filename is valid
        Return True
    End Function
End Class
''' <summary>
''' A flat button that keeps an on/off state. It paints SelectedColor when on and the system control
''' colour when off.
''' </summary>
Public Class ToggleButton
    Inherits Button

    Private _SelectedColor As New Color
    Private _isToggled As Boolean = False

    Public Property SelectedColor As Color
        Get
            Return _SelectedColor
        End Get
        Set(value As Color)
            _SelectedColor = value
        End Set
    End Property

    ''' <summary>
    ''' The setter repaints at once, so setting the state in code, as the dialog's constructor does,
    ''' also shows the matching colour.
    ''' </summary>
    Public Property ToggleState As Boolean
        Get
            Return _isToggled
        End Get
        Set(value As Boolean)
            _isToggled = value
            If _isToggled Then
                Me.BackColor = _SelectedColor
            Else
                Me.BackColor = SystemColors.Control
            End If
        End Set
    End Property

    ''' <summary>
    ''' With no colour given, the on state shows lime.
    ''' </summary>
    Public Sub New()
        FlatStyle = FlatStyle.Flat
        _SelectedColor = Color.Lime
    End Sub

    Public Sub New(clr As Color)
        FlatStyle = FlatStyle.Flat
        _SelectedColor = clr
    End Sub

    ''' <summary>
    ''' The state flips after MyBase.OnClick raises Click, so Click handlers still see the value
    ''' from before the click.
    ''' </summary>
    Protected Overrides Sub OnClick(e As EventArgs)
        MyBase.OnClick(e)
        _isToggled = Not _isToggled
        If _isToggled Then
            Me.BackColor = _SelectedColor
        Else
            Me.BackColor = SystemColors.Control
        End If
    End Sub
End Class
End Namespace
