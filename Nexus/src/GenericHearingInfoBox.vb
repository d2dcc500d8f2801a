Imports System.ComponentModel

Namespace Nexus
''' <summary>
''' This is a modal editor that takes RTF in its constructor and exposes the edited RTF through
''' RichText.
''' </summary>
Public Class GenericHearingInfoBox

    Private Const MaxUndoStackSize As Integer = 100
    Private initialRtf As String = String.Empty

    Private undoStack As New Stack(Of String)()
    ''' <summary>
    ''' The box's state before the latest edit, which TextChanged pushes so Undo can go back to it.
    ''' </summary>
    Private lastRtf As String = String.Empty
    ''' <summary>
    ''' This flag is true only while Undo is writing a restored state into the box.
    ''' </summary>
    Private undoing As Boolean = False

    Public Sub New(ByVal rtfString As String)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.initialRtf = rtfString
    End Sub


    Private Sub GenericHearingInfoBox_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        ' The constructor argument must be valid RTF, because the Rtf setter throws an exception
        ' otherwise.
        rtb_Info.Rtf = Me.initialRtf
        lastRtf = rtb_Info.Rtf

        ' Set up event handling for toolbar button clicks
        Me.SetupToolStripFormatting()
        ' The handler is attached only after the initial RTF is loaded, so loading the notes does
        ' not push an undo entry.
        AddHandler rtb_Info.TextChanged, AddressOf rtb_Info_TextChanged

    End Sub

    ''' <summary>
    ''' Configures the ToolStripFormatting Bar
    ''' </summary>
    Private Sub SetupToolStripFormatting()
        ' Create the font family ToolStripComboBox 
        Dim toolStripFontFamily As New ToolStripComboBox()
        ' SelectionChanged looks this combo box up by this name, so renaming it breaks the lookup.
        toolStripFontFamily.Name = "toolStripFontFamily"
        toolStripFontFamily.Size = New Size(121, 25)
        ' These are the installed family names that SelectionChanged matches against.
        For Each family As FontFamily In FontFamily.Families
            toolStripFontFamily.Items.Add(family.Name)
        Next
        AddHandler toolStripFontFamily.SelectedIndexChanged, AddressOf ChangeFontFamily

        ' Create the font size ToolStripComboBox 
        Dim toolStripFontSize As New ToolStripComboBox()
        ' SelectionChanged looks this combo box up by this name, so renaming it breaks the lookup.
        toolStripFontSize.Name = "toolStripFontSize"
        toolStripFontSize.Size = New Size(75, 25)
        toolStripFontSize.DropDownStyle = ComboBoxStyle.DropDown  ' Allow editing

        For Each fontSize As Integer In {8, 9, 10, 11, 12, 14, 16, 18, 20, 22, 24, 26, 28, 36, 48, 72}
            toolStripFontSize.Items.Add(fontSize.ToString())
        Next

        AddHandler toolStripFontSize.SelectedIndexChanged, AddressOf ChangeFontSize

        ' Add a validating event handler to ensure valid input
        AddHandler toolStripFontSize.Validating, AddressOf toolStripFontSize_Validating

        ' Add a keypress event handler to handle user input
        AddHandler toolStripFontSize.KeyPress, AddressOf toolStripFontSize_KeyPress

        ToolStrip_Format.Items.Add(toolStripFontFamily)
        ToolStrip_Format.Items.Add(toolStripFontSize)

        ' define the controls with predefined icons for toolstrip here. 
        Dim toolStripItemSelectAll As New ToolStripMenuItem("Select All (Ctrl+A)", Nothing, AddressOf SelectAll)
        toolStripItemSelectAll.ShortcutKeys = Keys.Control Or Keys.A

        Dim toolStripItemBold As New ToolStripMenuItem("", My.Resources.icons8_bold_32, AddressOf ToggleBold)
        toolStripItemBold.ShortcutKeys = Keys.B Or Keys.Control

        Dim toolStripItemCopy As New ToolStripMenuItem("", My.Resources.icons8_copy_32, AddressOf Copy)
        toolStripItemCopy.ShortcutKeys = Keys.Control Or Keys.C

        Dim toolStripItemItalic As New ToolStripMenuItem("", My.Resources.icons8_italics_32, AddressOf ToggleItalic)
        toolStripItemItalic.ShortcutKeys = Keys.Control Or Keys.I

        Dim toolStripItemUnderline As New ToolStripMenuItem("", My.Resources.icons8_underline_32, AddressOf ToggleUnderline)
        toolStripItemUnderline.ShortcutKeys = Keys.Control Or Keys.U

        Dim toolStripItemPaste As New ToolStripMenuItem("", My.Resources.icons8_paste_32, AddressOf Paste)
        toolStripItemPaste.ShortcutKeys = Keys.Control Or Keys.V

        Dim toolStripItemUndo As New ToolStripMenuItem("Undo (Ctrl+Z)", Nothing, AddressOf Undo)
        toolStripItemUndo.ShortcutKeys = Keys.Control Or Keys.Z

        Dim toolStripItemBulletedList As New ToolStripMenuItem("Bulleted List", Nothing, AddressOf ToggleBullets)

        ' Add the ToolStripMenuItems to the ToolStrip
        ToolStrip_Format.Items.Add(toolStripItemBold)
        ToolStrip_Format.Items.Add(toolStripItemItalic)
        ToolStrip_Format.Items.Add(toolStripItemUnderline)
        ToolStrip_Format.Items.Add(toolStripItemSelectAll)
        ToolStrip_Format.Items.Add(toolStripItemCopy)
        ToolStrip_Format.Items.Add(toolStripItemPaste)
        ToolStrip_Format.Items.Add(toolStripItemUndo)
        ToolStrip_Format.Items.Add(toolStripItemBulletedList)

    End Sub

    ''' <summary>
    ''' Cancelling keeps focus in the size box until it holds a number from 1 to 1638.
    ''' </summary>
    Private Sub toolStripFontSize_Validating(sender As Object, e As CancelEventArgs)
        ' When the control loses focus, ensure the input is valid
        Dim toolStripFontSize As ToolStripComboBox = CType(sender, ToolStripComboBox)
        Dim newSize As Single

        ' Try to parse the input value as a float
        If Single.TryParse(toolStripFontSize.Text, newSize) AndAlso newSize >= 1 AndAlso newSize <= 1638 Then
            ' If the input is valid, update the font size of the selected text in the RichTextBox
            If rtb_Info.SelectionFont IsNot Nothing Then rtb_Info.SelectionFont = New Font(rtb_Info.SelectionFont.FontFamily, newSize, rtb_Info.SelectionFont.Style)
        Else
            ' If the input is invalid, cancel the change and keep the old font size
            e.Cancel = True
        End If
    End Sub
    ''' <summary>
    ''' Only Enter is acted on, and other keys pass through unchanged. An invalid value on Enter is
    ''' left in the box without changing the font.
    ''' </summary>
    Private Sub toolStripFontSize_KeyPress(sender As Object, e As KeyPressEventArgs)
        ' If the user presses Enter, we'll commit the value.
        If e.KeyChar = Chr(13) Then
            Dim toolStripFontSize As ToolStripComboBox = CType(sender, ToolStripComboBox)
            Dim newSize As Single

            ' Try to parse the input value as a float
            If Single.TryParse(toolStripFontSize.Text, newSize) AndAlso newSize >= 1 AndAlso newSize <= 1638 Then
                ' If the input is valid, update the font size of the selected text in the RichTextBox
                If rtb_Info.SelectionFont IsNot Nothing Then rtb_Info.SelectionFont = New Font(rtb_Info.SelectionFont.FontFamily, newSize, rtb_Info.SelectionFont.Style)
            End If

            ' Prevent the "ding" sound when the Enter key is pressed
            e.Handled = True
        End If
    End Sub

    Private Sub rtb_Info_SelectionChanged(sender As Object, e As EventArgs) Handles rtb_Info.SelectionChanged
        ' Update the font and size in the ToolStripComboBoxes when the selection changes
        Dim currentFont As Font = rtb_Info.SelectionFont
        If currentFont IsNot Nothing Then
            ' SelectionFont is Nothing when the selection mixes fonts, and the combo boxes are
            ' then left as they were.
            CType(ToolStrip_Format.Items("toolStripFontFamily"), ToolStripComboBox).SelectedItem = currentFont.FontFamily.Name
            ' Size.ToString() can only match a list entry for whole-number sizes, such as "12". A
            ' size of 11.25 gives "11.25", which is not in the list.
            CType(ToolStrip_Format.Items("toolStripFontSize"), ToolStripComboBox).SelectedItem = currentFont.Size.ToString()
        End If
    End Sub

    Private Sub ChangeFontFamily(sender As Object, e As EventArgs)
        ' Downcast the sender object to a ToolStripComboBox
        Dim toolStripFontFamily As ToolStripComboBox = CType(sender, ToolStripComboBox)

        ' Change the font family of the selected text in the RichTextBox
        Dim currentFont As Font = rtb_Info.SelectionFont
        If currentFont Is Nothing Then Return
        rtb_Info.SelectionFont = New Font(toolStripFontFamily.SelectedItem.ToString(), currentFont.Size, currentFont.Style)
    End Sub

    Private Sub ChangeFontSize(sender As Object, e As EventArgs)
        ' Downcast the sender object to a ToolStripComboBox
        Dim toolStripFontSize As ToolStripComboBox = CType(sender, ToolStripComboBox)

        ' Change the font size of the selected text in the RichTextBox
        Dim currentFont As Font = rtb_Info.SelectionFont
        If currentFont Is Nothing Then Return
        ' Only list entries reach this handler, so Parse gets whole-number strings. Typed sizes
        ' are handled by Validating and KeyPress instead.
        rtb_Info.SelectionFont = New Font(currentFont.FontFamily, Single.Parse(toolStripFontSize.SelectedItem.ToString()), currentFont.Style)
    End Sub

    Private Sub SelectFont(sender As Object, e As EventArgs)
        ' Open a font dialog to allow the user to select a font
        Using fontDialog As New FontDialog()
            If fontDialog.ShowDialog() = DialogResult.OK Then
                ' Change the font of the selected text in the RichTextBox
                rtb_Info.SelectionFont = fontDialog.Font
            End If
        End Using
    End Sub
    Private Sub SelectAll(sender As Object, e As EventArgs)
        ' Select all text in the RichTextBox
        rtb_Info.SelectAll()
    End Sub
    Private Sub ToggleBold(sender As Object, e As EventArgs)
        ' Toggle the bold property of the selected text in the RichTextBox
        Dim currentFont As Font = rtb_Info.SelectionFont
        ' A selection with mixed fonts has no single SelectionFont, so the toggle does nothing
        ' then.
        If currentFont Is Nothing Then Return
        ' Xor flips only the bold flag and keeps the other style bits. For example, Bold Or Italic
        ' becomes Italic alone.
        Dim newFontStyle As FontStyle = currentFont.Style Xor FontStyle.Bold
        rtb_Info.SelectionFont = New Font(currentFont, newFontStyle)
    End Sub
    Private Sub ToggleItalic(sender As Object, e As EventArgs)
        ' Toggle the italic property of the selected text in the RichTextBox
        Dim currentFont As Font = rtb_Info.SelectionFont
        If currentFont Is Nothing Then Return
        Dim newFontStyle As FontStyle = currentFont.Style Xor FontStyle.Italic
        rtb_Info.SelectionFont = New Font(currentFont, newFontStyle)
    End Sub

    Private Sub ToggleUnderline(sender As Object, e As EventArgs)
        ' Toggle the underline property of the selected text in the RichTextBox
        Dim currentFont As Font = rtb_Info.SelectionFont
        If currentFont Is Nothing Then Return
        Dim newFontStyle As FontStyle = currentFont.Style Xor FontStyle.Underline
        rtb_Info.SelectionFont = New Font(currentFont, newFontStyle)
    End Sub

    Private Sub Copy(sender As Object, e As EventArgs)
        ' Copy the selected text in the RichTextBox
        rtb_Info.Copy()
    End Sub
    Private Sub Paste(sender As Object, e As EventArgs)
        ' Paste clipboard text over the selection in the RichTextBox
        If Clipboard.ContainsText() Then
            ' Assigning SelectedText inserts plain text only, so any formatting on the clipboard
            ' is dropped.
            rtb_Info.SelectedText = Clipboard.GetText()
        End If
    End Sub
    Private Sub ToggleBullets(sender As Object, e As EventArgs)
        ' Toggle bulleted list of the selected text in the RichTextBox
        rtb_Info.SelectionBullet = Not (rtb_Info.SelectionBullet)
    End Sub

    ''' <summary>
    ''' Setting Rtf raises TextChanged, and the undoing flag stops the restored state from being
    ''' pushed straight back onto the stack.
    ''' </summary>
    Private Sub Undo(sender As Object, e As EventArgs)
        ' Check if undo is possible
        If undoStack.Count > 0 Then
            ' Set the undoing flag to prevent the duplication of text during undo
            undoing = True

            ' Pop the previous state from the stack and restore it
            Dim previousRtf As String = undoStack.Pop()
            rtb_Info.Rtf = previousRtf
            lastRtf = rtb_Info.Rtf

            ' Reset the undoing flag
            undoing = False
        End If
    End Sub
    Private Sub rtb_Info_TextChanged(sender As Object, e As EventArgs)
        ' Push the state from before this change onto the stack when text changes
        If Not undoing Then
            ' Each edit pushes the whole document's RTF, so memory use grows with the number of
            ' edits.
            undoStack.Push(lastRtf)
            lastRtf = rtb_Info.Rtf
        End If
    End Sub
    ''' <summary>
    ''' This returns the current RTF whether the user pressed OK or Cancel, so callers should check
    ''' DialogResult first.
    ''' </summary>
    Public ReadOnly Property RichText As String
        Get
            Return Me.rtb_Info.Rtf
        End Get
    End Property
    Private Sub btn_OK_Click(sender As Object, e As EventArgs) Handles btn_OK.Click
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub btn_Cancel_Click(sender As Object, e As EventArgs) Handles btn_Cancel.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub


End Class
End Namespace
