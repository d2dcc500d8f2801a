' Builds and refreshes the ListView rows that show project files, and turns log book entries into
' plain text or RTF. Make_LVI creates a new row and Update_LVI rewrites an existing row in place.
' Both fill one cell per column from the file's MetadataDictionary, build a tooltip of assigned
' users, and style "Document" rows by whether the current user created them and their merge
' status. Both read MyUserID, MyRole and the TagData held in lv.Tag. ConvertNotesToPlainText fills
' the Notes cell, and the two RTF builders share one layout of escaping, superscripts and tab
' stops.
Imports System.Text
Imports Newtonsoft.Json

Namespace Nexus
Partial Public Class Form1
    Inherits Form

#Region "Declarations"

#End Region


#Region "ListView Functions"
    ''' <summary>
    ''' Returns a new row for nf, or Nothing when the current role may not see it. Callers must
    ''' check for Nothing before adding the result to lv.
    ''' </summary>
    Public Function Make_LVI(nf As NFile, ByRef lv As ListView, userList As List(Of User)) As ListViewItem
        Dim AssignedUserIDs As List(Of Integer) = Nothing
        Dim Boldit As Boolean = False
        Dim DoneByMe As Boolean = False
        Dim UserIDCompare As String = ""
        Dim DocMergeStatus As MergeStatuses = MergeStatuses.UnMerged
        Dim DocInsertsRequired As Boolean = False
        Dim DocNeedsMoreProofing As Boolean = False

        ' The assignedTo value is converted to a list of user IDs. Boldit becomes True when the
        ' current user is one of them, and the AudioVideo visibility test below depends on it.
        If nf.MetadataDictionary.ContainsKey("assignedTo") Then
            'this should already be a deserialized list of ints. 
            AssignedUserIDs = nf.MetadataDictionary("assignedTo").ToObject(Of List(Of Integer))()
            For Each un As Integer In AssignedUserIDs
                UserIDCompare &= un.ToString & " "

                If un = MyUserID Then
                    Boldit = True
                End If
            Next
        End If

        ' DoneByMe decides the colour and font of Document rows further down.
        If nf.created_by = MyUserID Then
            DoneByMe = True
        End If

        ' lv.Tag must hold a TagData, because DirectCast throws an InvalidCastException for any
        ' other type.
        Dim CFileSubClass As String = DirectCast(lv.Tag, TagData).SectionSubClass 'shortened variable name to make intent clearer
        ' Admins and Managers see every row, and everyone sees Document rows. A User sees
        ' AudioVideo rows only when assigned to them, and any other sub-class always. For example,
        ' a User who is not assigned gets Nothing for an AudioVideo file.
        If MyRole = Roles.Admin Or MyRole = Roles.Manager Or CFileSubClass = "Document" Or (MyRole = Roles.User AndAlso CFileSubClass = "AudioVideo" AndAlso Boldit) Or (MyRole = Roles.User AndAlso CFileSubClass <> "AudioVideo") Then
            ' The row's tag records the project, list view, file and section name taken from the
            ' list's own tag, so later handlers can find the file behind the row.
            Dim lvi = New ListViewItem(nf.physical_file_name) With {
                    .Tag = New TagData With {
                                .projectID = nf.projectId,
                                .ListView = lv,
                                .File = nf,
                                .SectionName = DirectCast(lv.Tag, TagData).SectionName
                            },
                    .Font = lv.Font
                }
            With lvi
                .ImageIndex = GetIconIndexForExtension(nf.GetExtension)

                Dim tooltipBuilder As New StringBuilder()
                ' Each column adds exactly one cell, except the file name column, which uses the
                ' item text at index 0. Columns FileName, AssignedTo and ModifiedAt therefore give
                ' the item text plus two cells.
                For Each col As ColumnHeader In lv.Columns
                    If col.Name = "AssignedTo" And nf.MetadataDictionary.ContainsKey("assignedTo") Then
                        Dim userNames As New List(Of String)
                        For Each au As Integer In AssignedUserIDs
                            Dim sUser = userList.FirstOrDefault(Function(p) p.userId = au)
                            If sUser IsNot Nothing Then
                                ' With one assignee the full display name is shown. With several,
                                ' only users who have a shortcode are listed. IDs 5 and 7 with
                                ' shortcodes "AB" and "CD" show "AB, CD", and the tooltip gets
                                ' both display names on separate lines.
                                If AssignedUserIDs.Count = 1 Then
                                    userNames.Add(sUser.DisplayName)
                                    tooltipBuilder.AppendLine(sUser.DisplayName)
                                ElseIf AssignedUserIDs.Count > 1 And sUser.MetadataDictionary.ContainsKey("shortcode") Then
                                    userNames.Add(sUser.MetadataDictionary("shortcode").ToString)
                                    tooltipBuilder.AppendLine(sUser.DisplayName)
                                End If
                            End If
                        Next

                        ' Assignees that match no user in userList, or several assignees without
                        ' shortcodes, leave the list empty, so the cell reads "Unassigned".
                        If userNames.Count > 0 Then
                            .SubItems.Add(String.Join(", ", userNames))
                        Else
                            .SubItems.Add("Unassigned")
                            tooltipBuilder.AppendLine("Unassigned")
                        End If
                    ElseIf col.Name = "Notes" And nf.MetadataDictionary.ContainsKey("Notes") Then
                        ' The stored Notes value is parsed as JSON into a LogBookSend and then
                        ' flattened to one line per entry.
                        Dim loggie = JsonConvert.DeserializeObject(Of LogBookSend)(nf.MetadataDictionary("Notes"))
                        .SubItems.Add(ConvertNotesToPlainText(loggie))
                    ElseIf col.Name = "Comments" And nf.MetadataDictionary.ContainsKey("Comments") Then
                        .SubItems.Add(ConvertRtfToPlainText(nf.MetadataDictionary("Comments")))
                    ElseIf col.Name = "Description" And nf.MetadataDictionary.ContainsKey("Description") Then
                        .SubItems.Add(ConvertRtfToPlainText(nf.MetadataDictionary("Description")))
                    ElseIf col.Name = "DocumentType" And nf.MetadataDictionary.ContainsKey("DocumentType") Then
                        ' Values with no matching case, including unknown numbers, are shown as
                        ' "Miscellaneous".
                        Select Case CType(nf.MetadataDictionary("DocumentType"), DocumentTypes)
                            Case DocumentTypes.Exhibit
                                .SubItems.Add("Exhibit")
                            Case DocumentTypes.Template
                                .SubItems.Add("Template")
                            Case DocumentTypes.PreviousTranscript
                                .SubItems.Add("Previous Transcript")
                            Case DocumentTypes.PertinentInfo
                                .SubItems.Add("Pertinent Info")
                            Case Else
                                .SubItems.Add("Miscellaneous")
                        End Select
                    ElseIf nf.MetadataDictionary.ContainsKey(col.Name) Then
                        .SubItems.Add(nf.MetadataDictionary(col.Name).ToString)
                    Else
                        If col.Name = "ModifiedAt" Then
                            ' The time is converted to UTC and then to local time, so the cell
                            ' shows local time.
                            Dim utcDateTime As DateTime = nf.updated_at.ToUniversalTime()
                            Dim localDateTime As DateTime = utcDateTime.ToLocalTime()
                            .SubItems.Add(localDateTime.ToString)
                        ElseIf col.Name = "ModifiedBy" Then
                            Dim sUser = userList.FirstOrDefault(Function(p) p.userId = nf.modified_by)
                            If sUser IsNot Nothing Then
                                .SubItems.Add(sUser.DisplayName)
                            Else
                                .SubItems.Add("N/A")
                            End If
                        ElseIf col.Name.ToLower = "filename" Or col.Name.ToLower = "file name" Then
                            'do nothing. header is link column-always position 0
                        Else
                            ' Columns with no data still get a cell, which keeps later cells under
                            ' the right headers.
                            .SubItems.Add("N/A")
                        End If

                    End If
                Next
                .ToolTipText = tooltipBuilder.ToString

                ' The three flags keep their defaults (UnMerged, False, False) when their keys are
                ' missing.
                If nf.MetadataDictionary.ContainsKey("MergeStatus") Then
                    DocMergeStatus = nf.MetadataDictionary("MergeStatus")
                End If

                If nf.MetadataDictionary.ContainsKey("InsertsRequired") Then
                    DocInsertsRequired = nf.MetadataDictionary("InsertsRequired")
                End If

                If nf.MetadataDictionary.ContainsKey("NeedsMoreProofing") Then
                    DocNeedsMoreProofing = nf.MetadataDictionary("NeedsMoreProofing")
                End If

                'Begin Styling Listviewitems directly
                If CFileSubClass = "Document" Then
                    ' Example: a file created by the current user and Merged is drawn green in
                    ' bold, italic and strikeout. A merge status other than these two values
                    ' leaves the list's font and default colour.
                    If DoneByMe And DocMergeStatus = MergeStatuses.UnMerged Then
                        .ForeColor = Color.Blue
                        .Font = New Font(lv.Font, FontStyle.Bold)
                    ElseIf DoneByMe And DocMergeStatus = MergeStatuses.Merged Then
                        .ForeColor = Color.Green
                        .Font = New Font(lv.Font, CType((FontStyle.Bold Or FontStyle.Italic Or FontStyle.Strikeout), FontStyle))
                    ElseIf Not DoneByMe And DocMergeStatus = MergeStatuses.UnMerged Then
                        .ForeColor = Color.Black
                        .Font = New Font(lv.Font, FontStyle.Regular)
                    ElseIf Not DoneByMe And DocMergeStatus = MergeStatuses.Merged Then
                        .ForeColor = Color.Gray
                        .Font = New Font(lv.Font, CType((FontStyle.Italic Or FontStyle.Strikeout), FontStyle))
                    End If

                    ' The flag colour is stored as "CatchAll" in the tag through EditTagData: red
                    ' for inserts only, yellow for proofing only, orange for both. When neither
                    ' flag is set, no colour is stored.
                    If DocInsertsRequired = True AndAlso DocNeedsMoreProofing = False Then
                        .Tag = EditTagData(.Tag, "CatchAll", Color.Red)
                    ElseIf DocNeedsMoreProofing = True AndAlso DocInsertsRequired = False Then
                        .Tag = EditTagData(.Tag, "CatchAll", Color.Yellow)
                    ElseIf DocInsertsRequired = True AndAlso DocNeedsMoreProofing = True Then
                        .Tag = EditTagData(.Tag, "CatchAll", Color.Orange)
                    End If
                End If

            End With

            Return lvi
        End If
        ' Reached only when the role test above fails.
        Return Nothing

    End Function

    ''' <summary>
    ''' Joins the entries as time, space, speaker and text, with no space between speaker and text.
    ''' For example, "00:01", "Q." and "Hi" give "00:01 Q.Hi" and a line break. Nothing input gives
    ''' "", and null entries are skipped.
    ''' </summary>
    Public Function ConvertNotesToPlainText(Logs As LogBookSend) As String
        Dim strText As String = ""
        If Logs IsNot Nothing Then
            If Logs.Logs IsNot Nothing Then
                For Each log As LogEntryValues In Logs.Logs
                    If log IsNot Nothing Then
                        strText &= log.TimeInText & " " & log.SpeakerIdText & log.LogText & vbCrLf
                    End If
                Next
            End If
        End If

        Return strText
    End Function

    ''' <summary>
    ''' Puts the same RTF that LogBookToRTF builds on the clipboard, so a change to the layout
    ''' should be made in both. Does nothing when the data or its Logs list is Nothing.
    ''' </summary>
    Private Sub CopyToClipboardFromLogBookSend(logBookData As LogBookSend, includeTimecode As Boolean, boldSpeakerId As Boolean)
        If logBookData IsNot Nothing AndAlso logBookData.Logs IsNot Nothing Then
            Dim sb As New StringBuilder()
            ' These five modifier letters are written as real RTF superscripts, so they display
            ' raised even in fonts that lack the glyphs.
            Dim superscriptReplacements As New Dictionary(Of String, String) From {
                {"ᵐ", "\super m\nosupersub "},
                {"ᵉ", "\super e\nosupersub "},
                {"ˣ", "\super x\nosupersub "},
                {"ˡ", "\super l\nosupersub "},
                {"ʳ", "\super r\nosupersub "}
            }

            ' Adjusted RTF header with compatibility information moved directly to \par commands
            sb.AppendLine("{\rtf1\ansi\ansicpg1252\deff0\deflang1033")
            ' One font, Courier New, is declared as font 0, and \deff0 in the header line makes it
            ' the default.
            sb.AppendLine("{\fonttbl{\f0\fmodern Courier New;}}")
            ' \fs24 is 12 point (RTF counts half-points) and \sl480 sets 24-point line spacing.
            ' Left tab stops sit at 2520, 3240 and 3888 twips, which is 1.75, 2.25 and 2.7 inches.
            sb.AppendLine("\pard\fs24\sl480\slmult0\tql\tx2520\tql\tx3240\tql\tx3888")

            For Each log As LogEntryValues In logBookData.Logs
                If log IsNot Nothing Then
                    Dim logText As String = If(log.LogText, "")
                    Dim speakerId As String = If(log.SpeakerIdText, "")
                    Dim timeIn As String = If(log.TimeInText, "")

                    ' Backslashes must be escaped before braces. Otherwise the backslashes added
                    ' in front of the braces would be doubled again.
                    logText = logText.Replace("\", "\\").Replace("{", "\{").Replace("}", "\}")
                    speakerId = speakerId.Replace("\", "\\").Replace("{", "\{").Replace("}", "\}")

                    ' Replace superscript characters
                    For Each kvp In superscriptReplacements
                        ' This runs after escaping so that the backslashes of the inserted control
                        ' words are not escaped themselves.
                        logText = logText.Replace(kvp.Key, kvp.Value)
                        speakerId = speakerId.Replace(kvp.Key, kvp.Value)
                    Next

                    ' Handle the "\par" within logText separately
                    logText = logText.Replace(vbCrLf, "\par \tab ")

                    ' Determine formatting including tab placement
                    If String.IsNullOrEmpty(speakerId) Then
                        ' Without a speaker there is no tab, so the text follows the time code
                        ' after a single space, or starts the line when timecodes are off.
                        If includeTimecode Then
                            sb.AppendFormat("{0} ", timeIn)
                        End If
                    Else
                        ' With a speaker the line is time code, tab, speaker, two spaces, text.
                        ' Without the time code, a leading tab still puts the speaker at the first
                        ' tab stop.
                        If includeTimecode Then
                            sb.AppendFormat("{0}\tab ", timeIn)
                        Else
                            sb.Append("\tab ")
                        End If
                        If boldSpeakerId Then
                            ' \b turns bold on and \b0 turns it off, so only the speaker is bold.
                            sb.AppendFormat("\b {0}\b0  ", speakerId)
                        Else
                            sb.AppendFormat("{0}  ", speakerId)
                        End If
                    End If

                    ' Append the log text followed by an explicit \par command for closer visual spacing
                    sb.AppendFormat("{0}\par ", logText)
                End If
            Next

            ' Closes the group opened by "{\rtf1" in the header. Without it the document is
            ' unbalanced.
            sb.AppendLine("}")

            ' Create a DataObject and set the RTF data.
            Dim dataObj As New DataObject()
            ' Rich-text targets paste the RTF format. The SetDataObject call that follows passes
            ' True so the data stays on the clipboard after the application exits.
            dataObj.SetData(DataFormats.Rtf, sb.ToString())

            ' Place the DataObject on the clipboard
            Clipboard.SetDataObject(dataObj, True)
        End If
    End Sub
    ''' <summary>
    ''' Builds the same RTF as CopyToClipboardFromLogBookSend but returns it as a string instead of
    ''' copying it.
    ''' </summary>
    Private Function LogBookToRTF(logBookData As LogBookSend, includeTimecode As Boolean, boldSpeakerId As Boolean) As String
        ' Missing data gives an empty string rather than a bare RTF header.
        If logBookData Is Nothing OrElse logBookData.Logs Is Nothing Then
            Return String.Empty
        End If

        Dim sb As New StringBuilder()
        Dim superscriptReplacements As New Dictionary(Of String, String) From {
            {"ᵐ", "\super m\nosupersub "},
            {"ᵉ", "\super e\nosupersub "},
            {"ˣ", "\super x\nosupersub "},
            {"ˡ", "\super l\nosupersub "},
            {"ʳ", "\super r\nosupersub "}
        }

        ' Adjusted RTF header with compatibility information moved directly to \par commands
        sb.AppendLine("{\rtf1\ansi\ansicpg1252\deff0\deflang1033")
        sb.AppendLine("{\fonttbl{\f0\fmodern Courier New;}}")
        sb.AppendLine("\pard\fs24\sl480\slmult0\tql\tx2520\tql\tx3240\tql\tx3888")

        For Each log As LogEntryValues In logBookData.Logs
            If log IsNot Nothing Then
                Dim logText As String = If(log.LogText, "")
                Dim speakerId As String = If(log.SpeakerIdText, "")
                Dim timeIn As String = If(log.TimeInText, "")

                ' Same escaping order as the clipboard version: backslashes first, then braces.
                logText = logText.Replace("\", "\\").Replace("{", "\{").Replace("}", "\}")
                speakerId = speakerId.Replace("\", "\\").Replace("{", "\{").Replace("}", "\}")

                ' Replace superscript characters
                For Each kvp In superscriptReplacements
                    logText = logText.Replace(kvp.Key, kvp.Value)
                    speakerId = speakerId.Replace(kvp.Key, kvp.Value)
                Next

                ' Handle the "\par" within logText separately
                logText = logText.Replace(vbCrLf, "\par \tab ")

                ' Determine formatting including tab placement
                If String.IsNullOrEmpty(speakerId) Then
                    If includeTimecode Then
                        sb.AppendFormat("{0} ", timeIn)
                    End If
                Else
                    If includeTimecode Then
                        sb.AppendFormat("{0}\tab ", timeIn)
                    Else
                        sb.Append("\tab ")
                    End If
                    If boldSpeakerId Then
                        sb.AppendFormat("\b {0}\b0  ", speakerId)
                    Else
                        sb.AppendFormat("{0}  ", speakerId)
                    End If
                End If

                ' Append the log text followed by an explicit \par command for closer visual spacing
                sb.AppendFormat("{0}\par ", logText)
            End If
        Next

        sb.AppendLine("}")
        ' Each entry ends with "\par ", so a log with no entries returns just the header and the
        ' closing brace.
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Plain-text form of the RTF layout, with real tab and CRLF characters instead of control
    ''' words and no escaping or superscript conversion.
    ''' </summary>
    Private Function LogBookToText(logBookData As LogBookSend, includeTimecode As Boolean) As String
        If logBookData Is Nothing OrElse logBookData.Logs Is Nothing Then
            Return String.Empty
        End If

        Dim sb As New StringBuilder()

        For Each log As LogEntryValues In logBookData.Logs
            If log IsNot Nothing Then
                Dim logText As String = If(log.LogText, "")
                Dim speakerId As String = If(log.SpeakerIdText, "")
                Dim timeIn As String = If(log.TimeInText, "")

                ' Without a speaker the text follows the time code after one space, or stands
                ' alone when timecodes are off.
                If String.IsNullOrEmpty(speakerId) Then
                    If includeTimecode Then
                        sb.AppendFormat("{0} ", timeIn)
                    End If
                Else
                    If includeTimecode Then
                        ' With a time code the speaker is followed by two spaces and the text. For
                        ' example, "00:01", "Q." and "Hi" give "00:01" + tab + "Q.  Hi".
                        sb.AppendFormat("{0}" & vbTab & "{1}  ", timeIn, speakerId)
                    Else
                        ' With the time code off, the line starts with a tab, then the speaker and
                        ' two spaces.
                        sb.AppendFormat(vbTab & "{0}  ", speakerId)
                    End If
                End If

                ' Multi-line log text keeps its own line breaks and is not indented the way the
                ' RTF version indents it.
                sb.AppendFormat("{0}" & vbCrLf, logText)
            End If
        Next

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Rewrites an existing row from nf, keeping the same ListViewItem object. Unlike Make_LVI it
    ''' does no role check and never hides the row.
    ''' </summary>
    Public Sub Update_LVI(lvi As ListViewItem, nf As NFile, ByRef lv As ListView, userList As List(Of User))
        Dim AssignedUserIDs As List(Of Integer) = Nothing
        Dim Boldit As Boolean = False
        Dim DoneByMe As Boolean = False
        Dim UserIDCompare As String = ""
        Dim DocMergeStatus As MergeStatuses = MergeStatuses.UnMerged
        Dim DocInsertsRequired As Boolean = False
        Dim DocNeedsMoreProofing As Boolean = False

        ' Same assignee parsing as Make_LVI; AssignedUserIDs is needed by the AssignedTo column
        ' below.
        If nf.MetadataDictionary.ContainsKey("assignedTo") Then
            'this should already be a deserialized list of ints. 
            AssignedUserIDs = nf.MetadataDictionary("assignedTo").ToObject(Of List(Of Integer))()
            For Each un As Integer In AssignedUserIDs
                UserIDCompare &= un.ToString & " "

                If un = MyUserID Then
                    Boldit = True
                End If
            Next
        End If

        If nf.created_by = MyUserID Then
            DoneByMe = True
        End If

        Dim CFileSubClass As String = DirectCast(lv.Tag, TagData).SectionSubClass 'shortened variable name to make intent clearer

        ' A fresh TagData replaces the old tag, so a CatchAll colour set earlier is dropped unless
        ' the flags below set it again.
        lvi.Tag = New TagData With {
            .projectID = nf.projectId,
            .ListView = lv,
            .File = nf,
            .SectionName = DirectCast(lv.Tag, TagData).SectionName
        }
        lvi.ImageIndex = GetIconIndexForExtension(nf.GetExtension)
        'So the ListView seems to scroll to the bottom when Making the Lvi for some reason. In order to prevent the bottom column value from seemingly bouncing to the bottom value. This control.Invalidate and .refresh combo kept it working correctly
        lv.Invalidate()
        lv.Refresh()

        Dim tooltipBuilder As New StringBuilder()
        ' Index 0 is the item text, so columns are read from 1. The old subitems are removed
        ' first and one value is added per column up to the old count. lv.Columns must hold at
        ' least as many columns as the item had subitems.
        Dim lastSubItem As Integer = lvi.SubItems.Count - 1
        ' Subitems are removed from the end back to index 1, so each RemoveAt index stays valid
        ' and the item text at index 0 is kept.
        For j As Integer = lastSubItem To 1 Step -1
            lvi.SubItems.RemoveAt(j)
        Next
        For i As Integer = 1 To lastSubItem
            ' Example: an item with text and three cells has four subitems, so cells 3, 2 and 1
            ' are removed and then columns 1 to 3 are refilled.
            Dim col As ColumnHeader = lv.Columns(i)
            If col.Name = "AssignedTo" And nf.MetadataDictionary.ContainsKey("assignedTo") Then
                Dim userNames As New List(Of String)
                For Each au As Integer In AssignedUserIDs
                    Dim sUser = userList.FirstOrDefault(Function(p) p.userId = au)
                    If sUser IsNot Nothing Then
                        If AssignedUserIDs.Count = 1 Then
                            userNames.Add(sUser.DisplayName)
                            tooltipBuilder.AppendLine(sUser.DisplayName)
                        ElseIf AssignedUserIDs.Count > 1 And sUser.MetadataDictionary.ContainsKey("shortcode") Then
                            userNames.Add(sUser.MetadataDictionary("shortcode").ToString)
                            tooltipBuilder.AppendLine(sUser.DisplayName)
                        End If
                    End If
                Next

                If userNames.Count > 0 Then
                    lvi.SubItems.Add(String.Join(", ", userNames))
                Else
                    lvi.SubItems.Add("Unassigned")
                    tooltipBuilder.AppendLine("Unassigned")
                End If
            ElseIf col.Name = "Notes" And nf.MetadataDictionary.ContainsKey("Notes") Then
                Dim loggie = JsonConvert.DeserializeObject(Of LogBookSend)(nf.MetadataDictionary("Notes"))
                lvi.SubItems.Add(ConvertNotesToPlainText(loggie))
            ElseIf col.Name = "Comments" And nf.MetadataDictionary.ContainsKey("Comments") Then
                lvi.SubItems.Add(ConvertRtfToPlainText(nf.MetadataDictionary("Comments")))
            ElseIf col.Name = "Description" And nf.MetadataDictionary.ContainsKey("Description") Then
                lvi.SubItems.Add(ConvertRtfToPlainText(nf.MetadataDictionary("Description")))
            ElseIf col.Name = "DocumentType" And nf.MetadataDictionary.ContainsKey("DocumentType") Then
                Select Case CType(nf.MetadataDictionary("DocumentType"), DocumentTypes)
                    Case DocumentTypes.Exhibit
                        lvi.SubItems.Add("Exhibit")
                    Case DocumentTypes.Template
                        lvi.SubItems.Add("Template")
                    Case DocumentTypes.PreviousTranscript
                        lvi.SubItems.Add("Previous Transcript")
                    Case DocumentTypes.PertinentInfo
                        lvi.SubItems.Add("Pertinent Info")
                    Case Else
                        lvi.SubItems.Add("Miscellaneous")
                End Select
            ElseIf nf.MetadataDictionary.ContainsKey(col.Name) Then
                lvi.SubItems.Add(nf.MetadataDictionary(col.Name).ToString)
            Else
                ' Same local-time display as in Make_LVI.
                If col.Name = "ModifiedAt" Then
                    Dim utcDateTime As DateTime = nf.updated_at.ToUniversalTime()
                    Dim localDateTime As DateTime = utcDateTime.ToLocalTime()
                    lvi.SubItems.Add(localDateTime.ToString)
                ElseIf col.Name = "ModifiedBy" Then
                    Dim sUser = userList.FirstOrDefault(Function(p) p.userId = nf.modified_by)
                    If sUser IsNot Nothing Then
                        lvi.SubItems.Add(sUser.DisplayName)
                    Else
                        lvi.SubItems.Add("N/A")
                    End If
                Else
                    ' Columns start at index 1, so a file name column at index 0 is never reached
                    ' here.
                    lvi.SubItems.Add("N/A")
                End If
            End If
        Next

        lvi.ToolTipText = tooltipBuilder.ToString

        ' The flags default to UnMerged and False when their keys are missing, as in Make_LVI.
        If nf.MetadataDictionary.ContainsKey("MergeStatus") Then
            DocMergeStatus = nf.MetadataDictionary("MergeStatus")
        End If

        If nf.MetadataDictionary.ContainsKey("InsertsRequired") Then
            DocInsertsRequired = nf.MetadataDictionary("InsertsRequired")
        End If

        If nf.MetadataDictionary.ContainsKey("NeedsMoreProofing") Then
            DocNeedsMoreProofing = nf.MetadataDictionary("NeedsMoreProofing")
        End If

        'Begin Styling Listviewitems directly
        If CFileSubClass = "Document" Then
            ' A merge status that matches neither value leaves the row's current colour and font
            ' unchanged.
            If DoneByMe And DocMergeStatus = MergeStatuses.UnMerged Then
                lvi.ForeColor = Color.Blue
                lvi.Font = New Font(lv.Font, FontStyle.Bold)
            ElseIf DoneByMe And DocMergeStatus = MergeStatuses.Merged Then
                lvi.ForeColor = Color.Green
                lvi.Font = New Font(lv.Font, CType((FontStyle.Bold Or FontStyle.Italic Or FontStyle.Strikeout), FontStyle))
            ElseIf Not DoneByMe And DocMergeStatus = MergeStatuses.UnMerged Then
                lvi.ForeColor = Color.Black
                lvi.Font = New Font(lv.Font, FontStyle.Regular)
            ElseIf Not DoneByMe And DocMergeStatus = MergeStatuses.Merged Then
                lvi.ForeColor = Color.Gray
                lvi.Font = New Font(lv.Font, CType((FontStyle.Italic Or FontStyle.Strikeout), FontStyle))
            End If

            ' The colour rules are the same as in Make_LVI: red for inserts only, yellow for
            ' proofing only, orange for both.
            If DocInsertsRequired = True AndAlso DocNeedsMoreProofing = False Then
                lvi.Tag = EditTagData(lvi.Tag, "CatchAll", Color.Red)
            ElseIf DocNeedsMoreProofing = True AndAlso DocInsertsRequired = False Then
                lvi.Tag = EditTagData(lvi.Tag, "CatchAll", Color.Yellow)
            ElseIf DocInsertsRequired = True AndAlso DocNeedsMoreProofing = True Then
                lvi.Tag = EditTagData(lvi.Tag, "CatchAll", Color.Orange)
            End If
        End If
    End Sub

#End Region

End Class
End Namespace
