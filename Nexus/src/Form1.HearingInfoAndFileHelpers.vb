' Supplies Form1's right-click context menus for hearing-information panels and spelling list
' views, along with the save and upload handlers that the file menus and header panels trigger.
' Menus carry a TagData copied from the clicked control's Tag, so later click handlers read their
' context from the menu's Owner rather than the original control. File saves and uploads are not
' run inline: each file becomes a deferred function on taskQueue or uploadQueue. The remaining
' members are shared helpers: save-path building, file-name sanitising, MIME lookup, RTF-to-text,
' hashing, SizeType parsing and keyed TagData edits.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports Microsoft.Win32

Namespace Nexus
Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' Handles clicks on a hearing panel, its labels or its TreeView by resolving the owning Panel
    ''' first; only a right click builds a menu, and other buttons end after the child scan.
    ''' </summary>
    Private Sub HearingInfo_MouseClick(sender As Object, e As MouseEventArgs)

        Dim Panel As Panel = Nothing
        Dim FileNoLabel As Label = Nothing
        Dim DescriptionLabel As Label = Nothing
        Dim DescriptionTree As TreeView = Nothing

        ' A label or tree counts only when its direct parent's exact type is Panel, because the
        ' GetType comparison excludes subclasses; any other sender leaves Panel as Nothing and the
        ' sub exits.
        Select Case sender.GetType
            Case GetType(Label)
                Dim clickedItem As Label = DirectCast(sender, Label)
                If DirectCast(clickedItem.Parent, Control).GetType = GetType(Panel) Then
                    Panel = CType(clickedItem.Parent, Panel)
                End If
            Case GetType(TreeView)
                Dim clickedItem As TreeView = DirectCast(sender, TreeView)
                If DirectCast(clickedItem.Parent, Control).GetType = GetType(Panel) Then
                    Panel = CType(clickedItem.Parent, Panel)
                End If
            Case GetType(Panel)
                Panel = CType(sender, Panel)
        End Select

        If Panel Is Nothing Then Exit Sub
        ' Only direct children are scanned: labels are matched by name, and if several TreeViews
        ' exist the last one found becomes DescriptionTree.
        For Each ctrl As Control In Panel.Controls
            Select Case ctrl.GetType
                Case GetType(Label)
                    Select Case ctrl.Name
                        Case "lbl_FileNo"
                            FileNoLabel = CType(ctrl, Label)
                        Case "lbl_Desc"
                            DescriptionLabel = CType(ctrl, Label)
                    End Select
                Case GetType(TreeView)
                    DescriptionTree = CType(ctrl, TreeView)
            End Select
        Next

        If e.Button = MouseButtons.Right Then
            Dim contextMenu As New ContextMenuStrip
            Dim thisHearing As Nexus.HearingInformation = Nothing

            ' When the panel's TagData already holds a hearing, it is copied into a fresh TagData
            ' on the menu so EditInfo_Click can read the hearing and its section context from the
            ' menu's Tag.
            If CType(Panel.Tag, TagData).CatchAll IsNot Nothing Then
                thisHearing = CType(CType(Panel.Tag, TagData).CatchAll, HearingInformation)
                contextMenu.Tag = New TagData With {.CatchAll = thisHearing,
                    .tlp = CType(Panel.Tag, TagData).tlp,
                    .project = CType(Panel.Tag, TagData).project,
                    .projectId = CType(Panel.Tag, TagData).projectId,
                    .SectionName = CType(Panel.Tag, TagData).SectionName,
                    .users = CType(Panel.Tag, TagData).users,
                    .SectionClass = CType(Panel.Tag, TagData).SectionClass,
                    .SectionSubClass = CType(Panel.Tag, TagData).SectionSubClass}
            Else
                ' thisHearing is still Nothing here, and EditTagData's CatchAll case assigns only
                ' when TypeOf value Is Object, which is False for Nothing, so CatchAll stays empty
                ' and the menu gets Nothing.
                Panel.Tag = EditTagData(Panel.Tag, "CatchAll", thisHearing)
                contextMenu.Tag = New TagData With {.CatchAll = thisHearing,
                    .tlp = CType(Panel.Tag, TagData).tlp,
                    .project = CType(Panel.Tag, TagData).project,
                    .projectId = CType(Panel.Tag, TagData).projectId,
                    .SectionName = CType(Panel.Tag, TagData).SectionName,
                    .users = CType(Panel.Tag, TagData).users,
                    .SectionClass = CType(Panel.Tag, TagData).SectionClass,
                    .SectionSubClass = CType(Panel.Tag, TagData).SectionSubClass}
            End If

            ' Only Admin and Manager roles see the edit item and its separator; every role gets
            ' the expand, collapse and copy items.
            If MyRole = Roles.Admin OrElse MyRole = Roles.Manager Then
                Dim editInfoItem As New ToolStripMenuItem("Edit Hearing Info")
                AddHandler editInfoItem.Click, AddressOf EditInfo_Click
                contextMenu.Items.Add(editInfoItem)
                contextMenu.Items.Add(New ToolStripSeparator)
            End If

            ' These lambdas capture the DescriptionTree found in the scan above, so they act on
            ' that panel's tree when clicked later.
            Dim expandNodes As New ToolStripMenuItem("Expand All")
            AddHandler expandNodes.Click, Sub()
                                              DescriptionTree.ExpandAll()
                                          End Sub
            contextMenu.Items.Add(expandNodes)
            Dim collapseNodes As New ToolStripMenuItem("Collapse All")
            AddHandler collapseNodes.Click, Sub()
                                                DescriptionTree.CollapseAll()
                                            End Sub
            contextMenu.Items.Add(collapseNodes)
            ' Copies the tree as indented text; an empty tree yields an empty string and the
            ' clipboard is left unchanged.
            Dim CopyToClipboard As New ToolStripMenuItem("Copy to Clipboard")
            AddHandler CopyToClipboard.Click, Sub()
                                                  ' Call the recursive function to get the formatted tree text
                                                  Dim treeText As String = GetFormattedTreeText(DescriptionTree.Nodes)

                                                  ' Set the formatted tree text to the clipboard
                                                  If Not String.IsNullOrEmpty(treeText) Then Clipboard.SetText(treeText)
                                              End Sub
            contextMenu.Items.Add(CopyToClipboard)

            ' The menu opens at the screen cursor position rather than relative to the clicked
            ' control.
            contextMenu.Show(Cursor.Position)

        End If

    End Sub

    ''' <summary>
    ''' Walks the tree depth first, writing each node on its own line, then recursing into its
    ''' children one level deeper at four spaces per level. Example: root "A" with child "B" with
    ''' child "C" gives "A", "    B", "        C".
    ''' </summary>
    Private Function GetFormattedTreeText(nodes As TreeNodeCollection, Optional indentLevel As Integer = 0) As String
        Dim sb As New StringBuilder()

        For Each node As TreeNode In nodes
            sb.AppendLine(String.Format("{0}{1}", New String(" "c, indentLevel * 4), node.Text))
            sb.Append(GetFormattedTreeText(node.Nodes, indentLevel + 1))
        Next

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Builds the spelling list's context menu; the items depend on the role and on how many rows
    ''' are selected.
    ''' </summary>
    Private Sub List_listView_MouseClick(sender As Object, e As System.Windows.Forms.MouseEventArgs)
        Dim clickedItem As System.Windows.Forms.ListView = CType(sender, System.Windows.Forms.ListView)

        If e.Button = Windows.Forms.MouseButtons.Right Then
            Dim contextMenu As New ContextMenuStrip
            ' The menu's TagData holds the ListView plus the section context, so the spelling
            ' handlers can find the list through the menu.
            contextMenu.Tag = New TagData With {.ListView = clickedItem,
                    .projectId = CType(clickedItem.Tag, TagData).projectId,
                    .SectionName = CType(clickedItem.Tag, TagData).SectionName,
                    .users = CType(clickedItem.Tag, TagData).users,
                    .SectionClass = CType(clickedItem.Tag, TagData).SectionClass,
                    .SectionSubClass = CType(clickedItem.Tag, TagData).SectionSubClass}
            Dim AddSpelling As New System.Windows.Forms.ToolStripMenuItem("Add Spelling")
            AddHandler AddSpelling.Click, AddressOf AddSpelling_Click
            contextMenu.Items.Add(AddSpelling)
            Dim AddSpellingRequest As New System.Windows.Forms.ToolStripMenuItem("Add Spelling Request")
            AddHandler AddSpellingRequest.Click, AddressOf AddSpellingRequest_Click
            contextMenu.Items.Add(AddSpellingRequest)
            contextMenu.Items.Add(New System.Windows.Forms.ToolStripSeparator)

            ' With nothing selected, only the two add items and the separator appear; one
            ' selection allows edit and confirm, while several allow only delete.
            If clickedItem.SelectedItems.Count <> 0 Then
                If clickedItem.SelectedItems.Count = 1 Then
                    Dim EditSpelling As New System.Windows.Forms.ToolStripMenuItem("Edit Spelling")
                    AddHandler EditSpelling.Click, AddressOf EditSpelling_Click
                    contextMenu.Items.Add(EditSpelling)
                    If MyRole = Roles.Admin OrElse MyRole = Roles.Manager Then
                        Dim DeleteSpelling As New System.Windows.Forms.ToolStripMenuItem("Delete Spelling")
                        AddHandler DeleteSpelling.Click, AddressOf DeleteSpelling_Click
                        contextMenu.Items.Add(DeleteSpelling)
                    End If
                    ' The caption reflects the selected row's Confirmed state, and both captions
                    ' are wired to ConfirmSpelling_Click.
                    If CType(clickedItem.SelectedItems(0).Tag, Spellings).Confirmed Then
                        Dim UnConfirmSpelling As New System.Windows.Forms.ToolStripMenuItem("Unconfirm Spelling")
                        AddHandler UnConfirmSpelling.Click, AddressOf ConfirmSpelling_Click
                        contextMenu.Items.Add(UnConfirmSpelling)
                    Else
                        Dim UnConfirmSpelling As New System.Windows.Forms.ToolStripMenuItem("Confirm Spelling")
                        AddHandler UnConfirmSpelling.Click, AddressOf ConfirmSpelling_Click
                        contextMenu.Items.Add(UnConfirmSpelling)
                    End If
                ElseIf clickedItem.SelectedItems.Count > 1 Then
                    ' Bulk delete on a multi-selection is also limited to Admin and Manager.
                    If MyRole = Roles.Admin OrElse MyRole = Roles.Manager Then
                        Dim DeleteSpelling As New System.Windows.Forms.ToolStripMenuItem("Delete Spelling")
                        AddHandler DeleteSpelling.Click, AddressOf DeleteSpelling_Click
                        contextMenu.Items.Add(DeleteSpelling)
                    End If
                End If
            End If
            contextMenu.Show(Cursor.Position)
        End If
    End Sub

    ''' <summary>
    ''' Saves every selected file into the project's save folder without prompting. The sender's
    ''' Owner must be a ContextMenuStrip whose Tag is a TagData holding the ListView and projectId.
    ''' </summary>
    Private Sub SaveItem_Click(sender As Object, e As EventArgs)
        Dim clickedItem As System.Windows.Forms.ToolStripMenuItem = CType(sender, System.Windows.Forms.ToolStripMenuItem)

        Dim parentContextMenu As System.Windows.Forms.ContextMenuStrip = CType(clickedItem.Owner, System.Windows.Forms.ContextMenuStrip)
        Dim parentObject As System.Windows.Forms.ListView = CType(parentContextMenu.Tag, TagData).ListView

        Dim projectId As Integer = CType(parentContextMenu.Tag, TagData).projectId

        ' The folder is resolved once on the UI thread, so every file in this batch goes to the
        ' same place and the folder exists before any save runs.
        Dim saveLocation As String = GetSaveLocation(projectId)

        For Each item As ListViewItem In parentObject.SelectedItems
            Dim thisFile As NFile = CType(item.Tag, TagData).file
            ' Each entry is a function that starts Task.Run only when the queue invokes it, so no
            ' save begins here; thisFile is declared inside the loop, so each closure keeps its
            ' own file.
            taskQueue.Enqueue(Function() Task.Run(Sub()
                                                      SaveFileToDisk(thisFile, saveLocation)
                                                  End Sub))
        Next


    End Sub

    ''' <summary>
    ''' Prompts for a destination: one selected file gets a Save As dialog, while any other count
    ''' gets a folder picker.
    ''' </summary>
    Private Sub SaveAsItem_Click(sender As Object, e As EventArgs)
        Dim clickedItem As System.Windows.Forms.ToolStripMenuItem = CType(sender, System.Windows.Forms.ToolStripMenuItem)
        Dim parentContextMenu As System.Windows.Forms.ContextMenuStrip = CType(clickedItem.Owner, System.Windows.Forms.ContextMenuStrip)
        Dim parentObject As System.Windows.Forms.ListView = CType(parentContextMenu.Tag, TagData).ListView

        If parentObject.SelectedItems.Count = 1 Then
            Dim thisItem As ListViewItem = parentObject.SelectedItems(0)
            Dim thisFile As NFile = CType(thisItem.Tag, TagData).file
            Dim SaveFileDialog As New SaveFileDialog
            SaveFileDialog.FileName = thisFile.physical_file_name
            SaveFileDialog.InitialDirectory = LastsaveLocation
            SaveFileDialog.Filter = "All Files (*.*)|*.*"
            ' RestoreDirectory is False, and LastsaveLocation is updated after OK, so the next
            ' dialog opens where the user last saved.
            SaveFileDialog.RestoreDirectory = False

            If SaveFileDialog.ShowDialog() = DialogResult.OK Then
                LastsaveLocation = Path.GetDirectoryName(SaveFileDialog.FileName)
                taskQueue.Enqueue(Function() Task.Run(Sub()
                                                          SaveFileToDisk(thisFile, SaveFileDialog.FileName)
                                                      End Sub))
            End If
        Else
            ' With zero selections the folder picker still appears, but the loop saves nothing.
            Dim FolderBrowserDialog As New FolderBrowserDialog
            FolderBrowserDialog.ShowNewFolderButton = True
            FolderBrowserDialog.SelectedPath = LastsaveLocation

            If FolderBrowserDialog.ShowDialog() = DialogResult.OK Then
                For Each item As ListViewItem In parentObject.SelectedItems
                    LastsaveLocation = FolderBrowserDialog.SelectedPath
                    Dim thisFile As NFile = CType(item.Tag, TagData).file
                    taskQueue.Enqueue(Function() Task.Run(Sub()
                                                              ' Each file keeps its physical_file_name inside the
                                                              ' chosen folder; an existing file of the same name
                                                              ' is handled by SaveFileToDisk.
                                                              SaveFileToDisk(thisFile, FolderBrowserDialog.SelectedPath & "\" & thisFile.physical_file_name)
                                                          End Sub))
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Lets the user pick one or more files and queues one upload per file for the header panel's
    ''' project, section and target ListView, all read from the panel's TagData.
    ''' </summary>
    Private Sub hp_UploadButtonClick(sender As Object, e As EventArgs)
        Dim myHeaderPanel As HeaderPanel = CType(sender, HeaderPanel)
        Dim td1 As TagData = CType(myHeaderPanel.Tag, TagData)
        Dim TargetListView As ListView = td1.ListView
        Dim td As TagData = CType(myHeaderPanel.Tag, TagData)

        Dim OFD As New OpenFileDialog
        OFD.Title = "Upload File"
        OFD.Multiselect = True
        OFD.InitialDirectory = DefaultSaveLocation
        Dim fileList As List(Of FileInfo) = Nothing
        Dim uploadBar As TextOverlayToolStripProgressBar = Nothing
        Dim totalFiles As Integer
        Dim i As Integer

        If OFD.ShowDialog() = DialogResult.OK Then
            Dim Filenames() As String = OFD.FileNames
            fileList = New List(Of FileInfo)
            For Each filename As String In Filenames
                Dim info As New FileInfo(filename)
                fileList.Add(info)
            Next

            ' The upload bar is found by name on Status_Main and created only if missing, so
            ' repeated uploads share one 0-100 bar.
            uploadBar = TryCast(Status_Main.Items("tspb_Upload"), TextOverlayToolStripProgressBar)
            'Does a progress bar exist yet?  If wasn't found (probably didn't exist), so create one
            If uploadBar Is Nothing Then
                uploadBar = New TextOverlayToolStripProgressBar()
                uploadBar.Name = "tspb_Upload"
                uploadBar.ForeColor = Color.Black
                uploadBar.BackColor = Color.SlateGray
                uploadBar.BarColor = Color.LimeGreen
                uploadBar.AutoSize = False
                uploadBar.Minimum = 0
                uploadBar.Maximum = 100
                uploadBar.Width = 200
                uploadBar.TextAlign = ContentAlignment.MiddleCenter
                Status_Main.Items.Add(uploadBar)
            End If

            totalFiles = fileList.Count
            i = 0

            For Each selectedFile As FileInfo In fileList
                Dim totalFileSizeMB As Long = selectedFile.Length
                i += 1
                ' selectedFile is the per-iteration loop variable, so each queued lv_uploadFile
                ' call uploads its own file; nothing starts until uploadQueue invokes the
                ' function.
                uploadQueue.Enqueue(Function() lv_uploadFile(td.projectId, TargetListView, td.SectionName, selectedFile))
            Next
            ' A Static local keeps its value across calls on this form instance, so the
            ' QueueEmptied handler is attached once no matter how many uploads are started.
            Static queueEmptiedHooked As Boolean
            If Not queueEmptiedHooked Then
                AddHandler uploadQueue.QueueEmptied, Sub(sender1, eventArgs)
                                                     End Sub
                queueEmptiedHooked = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds the folder that files are saved into: DefaultSaveLocation, or My Documents when that
    ''' is empty, plus an optional per-project subfolder.
    ''' </summary>
    Public Function GetSaveLocation(Optional projectId As Integer = 0) As String
        'first we work out what the path should be
        'then we check that the path exists
        Dim target As String = If(String.IsNullOrEmpty(DefaultSaveLocation), Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), DefaultSaveLocation)
        Dim projectFolder As String

        ' The subfolder is used only when UseProjectSubfolders is set, projectId is positive and
        ' the project is found; otherwise the base folder is returned unchanged and is not
        ' created.
        If UseProjectSubfolders AndAlso projectId > 0 Then
            ' we can make the assumption that the MasterProjectList has been successfully been loaded, all we have to do is find the project with the correct Id
            Dim myProject As Project = GetProjectById(projectId)

            If myProject IsNot Nothing Then
                ' Example: client "X", project "Y", id 42 gives "(X) Y (ID 42)", then the mapped
                ' characters are replaced so the name is accepted as a folder name.
                projectFolder = SanitizeForFileName($"({myProject.Client}) {myProject.projectName} (ID {projectId})")
                target = Path.Combine(target, projectFolder)
                ' Only the project subfolder is created here, with any missing parents, so the
                ' save handlers can write into it straight away.
                If Not Directory.Exists(target) Then Directory.CreateDirectory(target)
            End If
        End If

        Return target
    End Function

    ''' <summary>
    ''' Returns the first project with a matching id, or Nothing when none matches; GetSaveLocation
    ''' relies on that Nothing.
    ''' </summary>
    Public Function GetProjectById(projectId As Integer) As Project
        Return MasterProjectList.FirstOrDefault(Function(p) p.projectId = projectId)
    End Function

    ''' <summary>
    ''' Replaces each key character of InvalidCharReplacements with its mapped string, one pair at a
    ''' time, in the dictionary's enumeration order.
    ''' </summary>
    Public Function SanitizeForFileName(input As String) As String
        For Each kvp As KeyValuePair(Of Char, String) In InvalidCharReplacements
            input = input.Replace(kvp.Key, kvp.Value)
        Next
        Return input
    End Function

    ''' <summary>
    ''' Ownership means the file's created_by equals the given user id; the item's Tag must be a
    ''' TagData with a file.
    ''' </summary>
    Private Function isFileOwner(ByVal item As ListViewItem, ByVal userID As Integer) As Boolean
        Return CType(item.Tag, TagData).file.created_by = userID
    End Function

    ''' <summary>
    ''' Shows a message on the strip and removes it after duration milliseconds; a new label and
    ''' timer are created for each call, so several messages can show at once.
    ''' </summary>
    Public Sub TimedMessage(Strip As StatusStrip, message As String, duration As Integer)
        Dim dismissLabel As New ToolStripStatusLabel
        dismissLabel.Text = message
        Strip.Items.Add(dismissLabel)

        ' System.Timers.Timer raises Elapsed on a thread-pool thread, so the removal is marshalled
        ' to the strip's UI thread through Invoke.
        Dim dismissTimer As New Timers.Timer(duration)
        AddHandler dismissTimer.Elapsed, Sub()
                                             Strip.Invoke(Sub() Strip.Items.Remove(dismissLabel))
                                             dismissTimer.Stop()
                                         End Sub
        dismissTimer.Start()
    End Sub

    ''' <summary>
    ''' Looks up the MIME type that HKEY_CLASSES_ROOT records for the file's extension and falls
    ''' back to "application/unknown".
    ''' </summary>
    Private Function GetMimeType(filePath As String) As String
        Dim mimeType As String = "application/unknown"
        Dim extension As String = Path.GetExtension(filePath).ToLower()
        ' The extension is lower-cased and keeps its leading dot, such as ".pdf", which matches
        ' the form of the registry key names.
        Dim regKey As RegistryKey = Registry.ClassesRoot.OpenSubKey(extension)

        If regKey IsNot Nothing AndAlso regKey.GetValue("Content Type") IsNot Nothing Then
            mimeType = regKey.GetValue("Content Type").ToString()
        End If
        If regKey IsNot Nothing Then regKey.Close()

        Return mimeType
    End Function

    ''' <summary>
    ''' A temporary RichTextBox parses the RTF and returns only its text; Using disposes the control
    ''' afterwards.
    ''' </summary>
    Public Function ConvertRtfToPlainText(rtf As String) As String
        Using rtfBox As New RichTextBox()
            rtfBox.Rtf = rtf
            Return rtfBox.Text
        End Using
    End Function

    ''' <summary>
    ''' Copies the string character by character into a SecureString; null, empty or whitespace-only
    ''' input returns Nothing rather than an empty SecureString.
    ''' </summary>
    Public Shared Function ToSecureString(source As String) As Security.SecureString
        If String.IsNullOrWhiteSpace(source) Then
            Return Nothing
        Else
            Dim result As New Security.SecureString()
            For Each c As Char In source
                result.AppendChar(c)
            Next
            Return result
        End If
    End Function

    ''' <summary>
    ''' Hashes the UTF-8 bytes of the input with SHA-256 and returns 64 lowercase hex characters.
    ''' </summary>
    Public Function ComputeSha256Hash(ByVal input As String) As String
        ' Create a SHA256 object.
        Using hasher As SHA256 = SHA256.Create()
            ' Compute the hash of the input string.
            Dim bytes As Byte() = hasher.ComputeHash(System.Text.Encoding.UTF8.GetBytes(input))

            Dim builder As New System.Text.StringBuilder()
            For Each b As Byte In bytes
                ' "x2" pads each byte to two digits, so byte 10 becomes "0a" and the result is
                ' always 64 characters long.
                builder.Append(b.ToString("x2"))
            Next

            Return builder.ToString()
        End Using
    End Function

    ''' <summary>
    ''' Maps a stored name to a SizeType by exact, case-sensitive match, so "percent" throws just
    ''' like an unknown name.
    ''' </summary>
    Public Function GetSizeTypeFromString(sizeType As String) As SizeType
        Select Case sizeType
            Case "AutoSize"
                Return System.Windows.Forms.SizeType.AutoSize
            Case "Absolute"
                Return System.Windows.Forms.SizeType.Absolute
            Case "Percent"
                Return System.Windows.Forms.SizeType.Percent
            Case Else
                Throw New ArgumentException($"Unknown size type: {sizeType}")
        End Select
    End Function

    ''' <summary>
    ''' Sets one TagData field chosen by its name and returns td so callers can assign the result
    ''' back, as HearingInfo_MouseClick does with Panel.Tag.
    ''' </summary>
    Public Function EditTagData(td As TagData, key As String, value As Object) As TagData
        Select Case key
            Case "backcolor"
                If TypeOf value Is Color Then
                    td.backcolor = CType(value, Color)
                End If
            Case "projectId"
                If TypeOf value Is Integer Then
                    td.projectId = CInt(value)
                End If
            Case "tlp"
                If TypeOf value Is TableLayoutPanel Then
                    td.tlp = DirectCast(value, TableLayoutPanel)
                End If
            Case "ListView"
                If TypeOf value Is ListView Then
                    td.ListView = DirectCast(value, ListView)
                End If
            Case "lvSortByPrimary"
                If TypeOf value Is Integer Then
                    td.lvSortByPrimary = CInt(value)
                End If
            Case "lvSortBySecondary"
                If TypeOf value Is Integer Then
                    td.lvSortBySecondary = CInt(value)
                End If
            Case "SectionName"
                If TypeOf value Is String Then
                    td.SectionName = CStr(value)
                End If
            Case "SectionClass"
                If TypeOf value Is String Then
                    td.SectionClass = CStr(value)
                End If
            Case "SectionSubClass"
                If TypeOf value Is String Then
                    td.SectionSubClass = CStr(value)
                End If
            Case "file"
                If TypeOf value Is NFile Then
                    td.file = DirectCast(value, NFile)
                End If
            Case "users"
                If TypeOf value Is List(Of User) Then
                    td.users = DirectCast(value, List(Of User))
                End If
            Case "project"
                If TypeOf value Is Project Then
                    td.project = DirectCast(value, Project)
                End If
            Case "NextRefresh"
                If TypeOf value Is Date Then
                    td.NextRefresh = CDate(value)
                End If
            ' TypeOf Nothing Is Object is False, so passing Nothing leaves CatchAll as it was.
            Case "CatchAll"
                If TypeOf value Is Object Then
                    td.CatchAll = value
                End If
            Case "ParticipantInfo"
                If TypeOf value Is List(Of Participant) Then
                    td.ParticipantInfo = DirectCast(value, List(Of Participant))
                End If
            ' A known key with a value of the wrong type is silently ignored, but an unknown or
            ' misspelled key throws, and key matching is case-sensitive.
            Case Else
                Throw New ArgumentException("Invalid key")
        End Select

        ' Every case that is not thrown returns the same td it received, whether or not a field
        ' was changed.
        Return td
    End Function

    ''' <summary>
    '''  For every control in this control its layout engine is suspended
    ''' </summary>
    ''' <param name="TopControl">The topmost Control</param>
    ''' <remarks></remarks>
    Public Sub RecursiveSuspend(ByVal TopControl As Control)

        'Also do this for all child controls
        For Each ctl As Control In TopControl.Controls

            'Suspend current child
            ctl.SuspendLayout()

            'To make sure that all child controls 
            'are suspended recursively
            RecursiveSuspend(ctl)
        Next

    End Sub

    ''' <summary>
    '''  For every control in this control its layout engine is resumed
    ''' </summary>
    ''' <param name="TopControl">The topmost Control</param>
    ''' <remarks></remarks>
    Public Sub RecursiveResume(ByVal TopControl As Control)

        'Also do this for all child controls
        For Each ctl As Control In TopControl.Controls

            'To make sure that all child controls
            'are resumed recursively
            RecursiveResume(ctl)

            'Resume current child
            ctl.ResumeLayout()

        Next

    End Sub

End Class
End Namespace
