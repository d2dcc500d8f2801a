' Context-menu handlers that edit a project's metadata (spelling list, hearing info, generic info
' text). Each handler goes from the clicked menu item to its owning ContextMenuStrip, whose Tag
' holds a TagData carrying the ListView or table layout, the project and its ID. The handler shows
' a dialog where one is used, changes the project's metadata, awaits UpdateProject, and redraws
' the control only when that returns True. Otherwise it posts a timed message on Status_Main.
' Spelling entries are located by the triple of Spelling, SubmittedBy and SubmittedAt, not by
' object reference.
Imports System.Security.Cryptography
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.Web.HttpUtility
Imports System.Net.Http
Imports System.Net.Http.Json
Imports System.Net.Http.Headers
Imports System.Diagnostics.Eventing
Imports System.Web
Imports Microsoft.Win32
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace Nexus
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Opens SpellingBox with False for a new entry; a cancelled dialog or an empty result ends the
    ''' handler before anything is changed.
    ''' </summary>
    Private Async Sub AddSpellingRequest_Click(sender As Object, e As EventArgs)
        Dim tsmi = DirectCast(sender, ToolStripMenuItem)
        Dim cms = DirectCast(tsmi.Owner, ContextMenuStrip)
        Dim taggedData As TagData = DirectCast(cms.Tag, TagData)
        Dim ListView = DirectCast(taggedData.ListView, ListView)

        Dim InputBox As New SpellingBox(False)
        Dim InputBoxResult = InputBox.ShowDialog

        If Not InputBoxResult = vbOK Then Return
        Dim Username = InputBox.Spelling
        If String.IsNullOrEmpty(Username) Then Return

        ' New entries start unconfirmed and are stamped with the current user and the UTC time;
        ' that stamp later identifies the entry for edit, delete and confirm.
        Dim NewSpelling As New Spellings With {.Spelling = Username, .Confirmed = False, .SubmittedBy = MyUserID, .SubmittedAt = Now.ToUniversalTime}
        ' The project comes from the ListView's own Tag, which is also the tag replaced after a
        ' successful save.
        Dim tag = DirectCast(ListView.Tag, TagData)
        Dim Project = tag.project
        Dim ProjectID = tag.projectId

        ' The entry is added before the save and is removed again if the save fails.
        Project.metadata.SpellingList.Add(NewSpelling)
        taggedData = EditTagData(taggedData, "project", Project)
        Dim UpdateMetadataTask = UpdateProject(Project, ProjectID)
        Dim Updated = Await UpdateMetadataTask

        If Updated Then
            ' The rebuilt TagData is stored back on the ListView only after UpdateProject reports
            ' success.
            ListView.Tag = taggedData
            RefreshControl(ListView)
        Else
            Project.metadata.SpellingList.Remove(NewSpelling)
            TimedMessage(Status_Main, "Spelling List was not updated.", 10000)
        End If
    End Sub

    Private Async Sub EditInfo_Click(sender As Object, e As EventArgs)
        Dim tsmi = DirectCast(sender, ToolStripMenuItem)
        Dim cms = DirectCast(tsmi.Owner, ContextMenuStrip)
        Dim taggedData As TagData = DirectCast(cms.Tag, TagData)
        ' The menu's CatchAll holds the current HearingInformation, which prefills the dialog.
        Dim LRI As HearingInformation = DirectCast(taggedData.CatchAll, HearingInformation)
        Dim NewNewHearingInfoBox = New HearingInfoBox(LRI)
        Dim InfoBoxResult = NewNewHearingInfoBox.ShowDialog

        If Not InfoBoxResult = vbOK Then Return

        Dim NewLRI = NewNewHearingInfoBox.HearingInfo
        ' A dialog that returns OK but yields no HearingInformation leaves the project untouched.
        If NewLRI Is Nothing Then Return

        Dim Project = taggedData.project
        Dim ProjectID = taggedData.projectId
        Project.metadata.HearingInfo = NewLRI
        taggedData = EditTagData(taggedData, "project", Project)
        Dim UpdateMetadataTask = UpdateProject(Project, ProjectID)
        Dim Updated = Await UpdateMetadataTask
        If Updated Then
            Dim tlp = taggedData.tlp
            ' Hearing info is drawn from the table layout, so its Tag, not a ListView's, gets the
            ' updated project before the refresh.
            tlp.Tag = EditTagData(tlp.Tag, "project", Project)
            RefreshControl(tlp)
        Else
            TimedMessage(Status_Main, "Hearing Info was not updated.", 10000)
        End If
    End Sub

    Private Async Sub EditGenericInfo_Click(sender As Object, e As EventArgs)
        Dim tsmi = DirectCast(sender, ToolStripMenuItem)
        Dim cms = DirectCast(tsmi.Owner, ContextMenuStrip)
        Dim taggedData As TagData = DirectCast(cms.Tag, TagData)
        ' Here CatchAll holds the current info as a String; the dialog hands back RichText as the
        ' replacement.
        Dim Info As String = DirectCast(taggedData.CatchAll, String)
        Dim GenerInfoBox = New GenericHearingInfoBox(Info)
        Dim InfoBoxResult = GenerInfoBox.ShowDialog

        If Not InfoBoxResult = vbOK Then Return

        Dim NewInfo = GenerInfoBox.RichText
        If NewInfo Is Nothing Then Return

        Dim Project = taggedData.project
        Dim ProjectID = taggedData.projectId
        Project.metadata.GenericInfo = NewInfo
        taggedData = EditTagData(taggedData, "project", Project)
        Dim UpdateMetadataTask = UpdateProject(Project, ProjectID)
        Dim Updated = Await UpdateMetadataTask
        If Updated Then
            Dim tlp = taggedData.tlp
            ' As in EditInfo_Click, the table layout's Tag gets the updated project before the
            ' redraw.
            tlp.Tag = EditTagData(tlp.Tag, "project", Project)
            RefreshControl(tlp)
        Else
            TimedMessage(Status_Main, "Info was not updated.", 10000)
        End If
    End Sub

    Private Async Sub EditSpelling_Click(sender As Object, e As EventArgs)
        Dim tsmi = DirectCast(sender, ToolStripMenuItem)
        Dim cms = DirectCast(tsmi.Owner, ContextMenuStrip)
        Dim taggedData As TagData = DirectCast(cms.Tag, TagData)
        Dim ListView = DirectCast(taggedData.ListView, ListView)
        ' At least one item must be selected; the first selected item supplies both the text shown
        ' in the dialog and the entry to replace.
        Dim OriginalSpelling = ListView.SelectedItems(0).Text
        Dim OriginalConfirmed = DirectCast(ListView.SelectedItems(0).Tag, Spellings).Confirmed
        Dim OriginalSpellingsEntry As Spellings = DirectCast(ListView.SelectedItems(0).Tag, Spellings)
        ' Passing True opens the dialog in edit mode, which also returns a Confirmed flag.
        Dim InputBox As New SpellingBox(OriginalSpelling, True)
        Dim InputBoxResult = InputBox.ShowDialog

        If Not InputBoxResult = vbOK Then Return
        Dim Username = InputBox.Spelling
        Dim Confirmed = InputBox.Confirmed
        If String.IsNullOrEmpty(Username) Then Return

        ' The replacement gets a fresh submitter and timestamp, so a later edit of the same row
        ' must match on these new values.
        Dim NewSpelling As New Spellings With {.Spelling = Username, .Confirmed = Confirmed, .SubmittedBy = MyUserID, .SubmittedAt = Now.ToUniversalTime}
        Dim tag = DirectCast(ListView.Tag, TagData)
        Dim Project = tag.project
        Dim ProjectID = tag.projectId

        Dim matchingIndex = -1
        ' Finds the first list entry whose triple equals the selected one. For example, two
        ' entries spelled "Smith" by different users differ in SubmittedBy, so only the selected
        ' user's entry is replaced.
        For index = 0 To Project.metadata.SpellingList.Count - 1
            Dim SpellingFromList = Project.metadata.SpellingList(index)
            If SpellingFromList.Spelling = OriginalSpellingsEntry.Spelling AndAlso SpellingFromList.SubmittedBy = OriginalSpellingsEntry.SubmittedBy AndAlso SpellingFromList.SubmittedAt = OriginalSpellingsEntry.SubmittedAt Then
                matchingIndex = index
                Exit For
            End If
        Next
        ' When no entry matches, the list is left as it was, but the project is still saved and
        ' the view refreshed.
        If Not matchingIndex = -1 Then Project.metadata.SpellingList(matchingIndex) = NewSpelling
        taggedData = EditTagData(taggedData, "project", Project)
        Dim UpdateMetadataTask = UpdateProject(Project, ProjectID)
        Dim Updated = Await UpdateMetadataTask

        If Updated Then
            ListView.Tag = taggedData
            RefreshControl(ListView)
        Else
            TimedMessage(Status_Main, "Spelling List was not updated.", 10000)
        End If
    End Sub

    ''' <summary>
    ''' Deletes the selected spellings, or flips Confirmed on the one selected, finding entries as
    ''' EditSpelling_Click does, then saves the project and redraws the list.
    ''' </summary>
    Private Async Sub DeleteSpelling_Click(sender As Object, e As EventArgs)
        ' Walks sender to menu strip to TagData to reach the ListView in one expression.
        Dim ListView = DirectCast(DirectCast(DirectCast(sender, ToolStripMenuItem).Owner, ContextMenuStrip).Tag, TagData).ListView
        Dim tag = DirectCast(ListView.Tag, TagData)
        For Each item As ListViewItem In ListView.SelectedItems
            Dim s = DirectCast(item.Tag, Spellings)
            ' RemoveAll drops every entry sharing the selected item's triple, so duplicates of
            ' that triple all go. With nothing selected, nothing is removed but the save still
            ' runs.
            tag.project.metadata.SpellingList.RemoveAll(Function(x) x.Spelling = s.Spelling AndAlso x.SubmittedBy = s.SubmittedBy AndAlso x.SubmittedAt = s.SubmittedAt)
        Next
        If Await UpdateProject(tag.project, tag.projectId) Then RefreshControl(ListView) Else TimedMessage(Status_Main, "Spelling List was not updated.", 10000)
    End Sub

    Private Async Sub ConfirmSpelling_Click(sender As Object, e As EventArgs)
        Dim ListView = DirectCast(DirectCast(DirectCast(sender, ToolStripMenuItem).Owner, ContextMenuStrip).Tag, TagData).ListView
        Dim tag = DirectCast(ListView.Tag, TagData)
        Dim s = DirectCast(ListView.SelectedItems(0).Tag, Spellings)
        ' The new state is the opposite of the first selected item's current state.
        Dim confirmed = Not s.Confirmed
        ' Every entry matching the triple gets the same new value. Only properties change, so
        ' enumerating the list while setting them is sound.
        For Each x In tag.project.metadata.SpellingList.Where(Function(y) y.Spelling = s.Spelling AndAlso y.SubmittedBy = s.SubmittedBy AndAlso y.SubmittedAt = s.SubmittedAt)
            x.Confirmed = confirmed
        Next
        ' A failed save redraws nothing and only posts the status message.
        If Await UpdateProject(tag.project, tag.projectId) Then RefreshControl(ListView) Else TimedMessage(Status_Main, "Spelling List was not updated.", 10000)
    End Sub
End Class
End Namespace
