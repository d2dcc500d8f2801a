Imports System.IO

Namespace Nexus
Public Class ChangelogViewer

    Private Sub ChangelogViewer_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Load the changelog text into the RichTextBox control
        LoadChangeLogIntoRichTextBox()
    End Sub

    ''' <summary>
    ''' Application.StartupPath ties the lookup to the program folder, not the current working
    ''' directory.
    ''' </summary>
    Private Sub LoadChangeLogIntoRichTextBox()
        ' Determine the path to the ChangeLog.rtf file in the installation folder
        Dim changeLogPath As String = Path.Combine(Application.StartupPath, "ChangeLog.rtf")

        Try
            If File.Exists(changeLogPath) Then
                ' LoadFile with only a path expects RTF. A plain-text file, or one deleted after
                ' the Exists check, throws, and the Catch shows a message instead.
                rtb_ChangeLog.LoadFile(changeLogPath)
            Else
                ' Handle the case where the ChangeLog.rtf file doesn't exist in the installation folder
                rtb_ChangeLog.Text = "The changelog file could not be found."
            End If
        Catch ex As Exception
            ' Handle any errors that may occur while reading the file
            rtb_ChangeLog.Text = "There was an error loading the changelog."
        End Try
    End Sub

    Private Sub btn_Close_Click(sender As Object, e As EventArgs) Handles btn_Close.Click
        Me.Close()
    End Sub
End Class
End Namespace
