' Handles the project context-menu actions on the main form. Refresh reloads the project list
' shown in one tab. The other two actions confirm with a Yes/No prompt, then set a project's
' visibility to "Archived" or "Hidden" through UpdateProjectVisibility. After a visibility change
' succeeds, every tab whose TagData has projectId 0 is reloaded through FetchAndPopulateProjects.
#Disable Warning BC42358
#Disable Warning BC42105
#Disable Warning BC42105
Imports Microsoft.Win32

Namespace Nexus
Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' Holds the tab returned by the most recent context-menu refresh.
    ''' </summary>
    Private refreshedProjectTab As ClosableTabPage

    Private Async Sub RefreshProjectToolStripMenuItem_Click(sender As Object, e As EventArgs)
        Dim contextMenu As ContextMenuStrip = CType(CType(sender, ToolStripMenuItem).Owner, ContextMenuStrip)
        Dim projectCur As Control = contextMenu.SourceControl
        ' Requires the menu's source control to be nested somewhere inside a ClosableTabPage.
        While Not TypeOf projectCur Is ClosableTabPage
            projectCur = projectCur.Parent
        End While
        ' Layout stays suspended across the awaited fetch and resumes only after the tab is
        ' repopulated.
        projectCur.SuspendLayout()
        refreshedProjectTab = Await FetchAndPopulateProjects(CType(projectCur, ClosableTabPage))
        projectCur.ResumeLayout()
    End Sub

    Private Function ShowHearingsDialog(diaHearings As HearingPropertiesBox) As DialogResult
        Return diaHearings.ShowDialog()
    End Function

    Private Async Sub SetProjectArchived(projectId As Integer)
        ' Any answer other than Yes leaves the project unchanged.
        If MsgBox("If you archive this project, you will require an Administrator to reactivate it." & vbCrLf & vbCrLf & "Are you sure?", MsgBoxStyle.YesNo, "Warning") = MsgBoxResult.Yes Then
            If Await UpdateProjectVisibility("Archived", projectId) Then
                TimedMessage(Status_Main, "Project status changed to 'Archived'.", 5000)
                For Each projectCur As ClosableTabPage In Tabs_Container.TabPages
                    ' Only tabs tagged with projectId 0 are reloaded, and other tabs keep their
                    ' content.
                    If CType(projectCur.Tag, TagData).projectId = 0 Then
                        projectCur = Await FetchAndPopulateProjects(projectCur)
                    End If
                Next
            End If
        End If
    End Sub

    Private Async Sub SetProjectHidden(projectId As Integer)
        If MsgBox("All project-related files will be permanently deleted!" & vbCrLf & vbCrLf & "Are you sure?", MsgBoxStyle.YesNo, "Warning") = MsgBoxResult.Yes Then
            ' Nothing is reloaded unless the visibility update reports success.
            If Await UpdateProjectVisibility("Hidden", projectId) Then
                TimedMessage(Status_Main, "Project status changed to 'Hidden'.", 5000)
                For Each projectCur As ClosableTabPage In Tabs_Container.TabPages
                    If CType(projectCur.Tag, TagData).projectId = 0 Then
                        projectCur = Await FetchAndPopulateProjects(projectCur)
                    End If
                Next
            End If
        End If
    End Sub
End Class
End Namespace
