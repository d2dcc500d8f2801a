' Reads user preferences from the per-user Settings registry key into form-level fields, creating
' the key when it is absent, and builds the lookups that turn file extensions into icon images,
' image-list indexes or image keys. The fonts, save location and job-list options it loads are
' used by rendering code later in the file, so settings are meant to be loaded before lists and
' participant panels are drawn. It also covers side-panel layout, a login retry timer, decoding
' the payload of a three-part dot-separated token, hover and double-click wiring on nested project
' controls, and rendering of glossary and participant lists.
Imports System.IO
Imports System.Drawing.Printing
Imports System.Net.Http
Imports Newtonsoft.Json
Imports System.Text
Imports System.Net.Http.Headers
Imports Microsoft.Win32

Namespace Nexus
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "Global properties and methods"

    ''' <summary>
    ''' Loads each stored value into its field only when it is present and meaningful: missing
    ''' numeric values convert to 0 and fail the greater-than-zero test, and missing string values
    ''' compare equal to "" in VB, so the field keeps its current value. Any exception, such as a
    ''' non-numeric value, is caught and discarded, so values read before the failure stay applied
    ''' and later ones are skipped.
    ''' </summary>
    Public Sub LoadSettings()
        Try
            Using myKey = Registry.CurrentUser.OpenSubKey("Software\PelraFen\Nexus\Settings")
                If myKey IsNot Nothing Then
                    'load custom settings here
                    Dim tryRefresh As Integer = CInt(myKey.GetValue("RefreshInterval"))
                    ' A stored interval of 0 or less is ignored, keeping the existing
                    ' RefreshInterval.
                    If tryRefresh > 0 Then
                        RefreshInterval = CInt(tryRefresh)
                    End If

                    Dim tryServerTimeout As Integer = CInt(myKey.GetValue("ServerTimeout"))
                    If tryServerTimeout > 0 Then
                        ServerTimeout = CInt(tryServerTimeout)
                    End If

                    Dim MyListViewFontName As String = myKey.GetValue("DefaultFont")
                    If MyListViewFontName <> "" Then
                        ' The font family comes from the registry but the size is fixed at 12;
                        ' RenderCategory later reuses only its family at size 9.
                        Dim newlistviewfidilefont As Font = New Font(MyListViewFontName, 12)
                        DefaultListViewFont = newlistviewfidilefont
                    End If

                    Dim mySaveLocation As String = myKey.GetValue("DefaultSaveLocation")
                    If mySaveLocation <> "" Then
                        DefaultSaveLocation = mySaveLocation
                        ' The last-save location is reset to the default as well, so a fresh load
                        ' starts saving in the configured folder.
                        LastsaveLocation = DefaultSaveLocation
                    End If

                    Dim myDCA As String = myKey.GetValue("DoubleClickAction")
                    If myDCA <> "" Then
                        DoubleClickAction = myDCA
                    End If

                    Dim myJLDisplay As String = myKey.GetValue("JobListDateFormat")
                    If myJLDisplay <> "" Then
                        ' Any unrecognised non-empty text falls back to Friendly, the same as when
                        ' the value is absent.
                        Select Case myJLDisplay
                            Case "Short"
                                JobListDateFormat = DateDisplayFormats.Short
                            Case "Standard"
                                JobListDateFormat = DateDisplayFormats.Standard
                            Case "Long"
                                JobListDateFormat = DateDisplayFormats.Long
                            Case Else
                                JobListDateFormat = DateDisplayFormats.Friendly
                        End Select
                    Else
                        JobListDateFormat = DateDisplayFormats.Friendly
                    End If

                    Dim myJLStyle As String = myKey.GetValue("JobListStyle")
                    If myJLStyle <> "" Then
                        ' An unrecognised non-empty style leaves JobListStyle unchanged, while a
                        ' missing one forces Classic.
                        If myJLStyle = "Classic" Then
                            JobListStyle = JobListStyles.Classic
                        ElseIf myJLStyle = "Compact" Then
                            JobListStyle = JobListStyles.Compact
                        End If
                    Else
                        JobListStyle = JobListStyles.Classic
                    End If

                    Dim myJLSortBy As String = myKey.GetValue("JobListSortBy")
                    ' Only "Client" and "DueDate" are recognised; other non-empty text leaves the
                    ' current grouping in place.
                    If myJLSortBy <> "" Then
                        If myJLSortBy = "Client" Then
                            JobListSortBy = CompactView.GroupByCriteria.Client
                        ElseIf myJLSortBy = "DueDate" Then
                            JobListSortBy = CompactView.GroupByCriteria.DueDate
                        End If
                    Else
                        JobListSortBy = CompactView.GroupByCriteria.Client
                    End If

                    Dim myUseProjSubs As Integer = CInt(myKey.GetValue("UseProjectSubfolders"))
                    ' A missing value converts to 0 and so turns subfolders off; any non-zero
                    ' number turns them on.
                    UseProjectSubfolders = CBool(myUseProjSubs)
                Else
                    'create the settings folder
                    Dim NewKey = Registry.CurrentUser.CreateSubKey("Software\PelraFen\Nexus\Settings")
                    ' The new key is closed at once because nothing is written to it here; its
                    ' existence only means the next load takes the read branch.
                    NewKey?.Close()

                End If
            End Using
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Reads the same keys with the same defaults as LoadSettings, except that it does not copy the
    ''' save location into LastsaveLocation and assigns the subfolder flag from the integer
    ''' directly.
    ''' </summary>
    Private Sub ApplyMySettings()
        Try
            Using myKey = Registry.CurrentUser.OpenSubKey("Software\PelraFen\Nexus\Settings")
                If myKey IsNot Nothing Then
                    'load custom settings here
                    Dim tryRefresh As Integer = CInt(myKey.GetValue("RefreshInterval"))
                    If tryRefresh > 0 Then
                        RefreshInterval = CInt(tryRefresh)
                    End If

                    Dim tryServerTimeout As Integer = CInt(myKey.GetValue("ServerTimeout"))
                    If tryServerTimeout > 0 Then
                        ServerTimeout = CInt(tryServerTimeout)
                    End If

                    Dim MyListViewFontName As String = myKey.GetValue("DefaultFont")
                    If MyListViewFontName <> "" Then
                        Dim newlistviewfidilefont As Font = New Font(MyListViewFontName, 12)
                        DefaultListViewFont = newlistviewfidilefont
                    End If

                    Dim mySaveLocation As String = myKey.GetValue("DefaultSaveLocation")
                    If mySaveLocation <> "" Then
                        DefaultSaveLocation = mySaveLocation
                    End If

                    Dim myDCA As String = myKey.GetValue("DoubleClickAction")
                    If myDCA <> "" Then
                        DoubleClickAction = myDCA
                    End If

                    Dim myJLDisplay As String = myKey.GetValue("JobListDateFormat")
                    If myJLDisplay <> "" Then
                        Select Case myJLDisplay
                            Case "Short"
                                JobListDateFormat = DateDisplayFormats.Short
                            Case "Standard"
                                JobListDateFormat = DateDisplayFormats.Standard
                            Case "Long"
                                JobListDateFormat = DateDisplayFormats.Long
                            Case Else
                                JobListDateFormat = DateDisplayFormats.Friendly
                        End Select
                    Else
                        JobListDateFormat = DateDisplayFormats.Friendly
                    End If

                    Dim myJLStyle As String = myKey.GetValue("JobListStyle")
                    If myJLStyle <> "" Then
                        If myJLStyle = "Classic" Then
                            JobListStyle = JobListStyles.Classic
                        ElseIf myJLStyle = "Compact" Then
                            JobListStyle = JobListStyles.Compact
                        End If
                    Else
                        JobListStyle = JobListStyles.Classic
                    End If

                    Dim myJLSortBy As String = myKey.GetValue("JobListSortBy")
                    If myJLSortBy <> "" Then
                        If myJLSortBy = "Client" Then
                            JobListSortBy = CompactView.GroupByCriteria.Client
                        ElseIf myJLSortBy = "DueDate" Then
                            JobListSortBy = CompactView.GroupByCriteria.DueDate
                        End If
                    Else
                        JobListSortBy = CompactView.GroupByCriteria.Client
                    End If

                    Dim myUseProjSubs As Integer = CInt(myKey.GetValue("UseProjectSubfolders"))
                    ' The integer is converted implicitly, so 0 gives False and any other number
                    ' gives True, matching the CBool result in LoadSettings.
                    UseProjectSubfolders = myUseProjSubs

                Else
                    'create the settings folder
                    Dim NewKey = Registry.CurrentUser.CreateSubKey("Software\PelraFen\Nexus\Settings")
                    NewKey?.Close()

                End If
            End Using
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Each Add throws if the key is already present, so this must run only once per form instance.
    ''' </summary>
    Public Sub InitializeIconsAndMappings()
        fileExtensionToImageKey.Add(".doc", "word")
        fileExtensionToImageKey.Add(".docx", "word")
        fileExtensionToImageKey.Add(".mp4", "video")
        fileExtensionToImageKey.Add(".avi", "video")
        fileExtensionToImageKey.Add(".mov", "video")
        fileExtensionToImageKey.Add(".mpg", "video")
        fileExtensionToImageKey.Add(".pdf", "pdf")
        fileExtensionToImageKey.Add(".txt", "text")
        fileExtensionToImageKey.Add(".mp3", "mp3")
        fileExtensionToImageKey.Add(".ogg", "ogg")
        fileExtensionToImageKey.Add(".wav", "wav")
        fileExtensionToImageKey.Add(".wma", "wma")
        fileExtensionToImageKey.Add(".xls", "excel")
        fileExtensionToImageKey.Add(".xlsx", "excel")
        fileExtensionToImageKey.Add(".ppt", "powerpoint")
        fileExtensionToImageKey.Add(".pptx", "powerpoint")


        ' The three images are stored under the keys "no", "yes" and "maybe", which other code
        ' uses to look them up by name.
        yesNoMaybe_old.ImageSize = New Size(16, 16)
        yesNoMaybe_old.Images.Add("no", My.Resources.icons8_no_16)
        yesNoMaybe_old.Images.Add("yes", My.Resources.icons8_check_16)
        yesNoMaybe_old.Images.Add("maybe", My.Resources.icons8_blue_question_16)
    End Sub
    ''' <summary>
    ''' Looks the extension up in the dictionary filled by InitializeIconsAndMappings and falls back
    ''' to the "default" key in smallicons when there is no entry.
    ''' </summary>
    Public Function GetIconForExtension(ByVal [extension] As String) As Image
        Dim imageKey As String = Nothing
        ' Image extensions and ".mpeg" are not in the dictionary, so here they get the default
        ' icon even though the other two lookups map them.
        If Not fileExtensionToImageKey.TryGetValue([extension], imageKey) Then
            imageKey = "default"
        End If
        Return smallicons.Images(imageKey)
    End Function

    ''' <summary>
    ''' Maps an extension to a fixed position in an image list; for example ".MP4" becomes ".mp4"
    ''' and returns 8. Images and unknown extensions both return 0, so they share one slot.
    ''' </summary>
    Public Function GetIconIndexForExtension(ByVal [extension] As String) As Integer
        ' Lowercasing makes the match case-insensitive; a null extension throws here.
        [extension] = [extension].ToLower()
        Select Case [extension]
            Case ".doc", ".docx"
                Return 1 ' word
            Case ".txt"
                Return 3 ' text
            Case ".pdf"
                Return 2 ' pdf
            Case ".mp3"
                Return 4 ' mp3
            Case ".ogg"
                Return 5 ' ogg
            Case ".wav"
                Return 6 ' wav
            Case ".wma"
                Return 7 ' wma
            Case ".mp4", ".avi", ".mov", ".mpg", ".mpeg"
                Return 8 ' video
            Case ".jpg", ".jpeg", ".png", ".gif", ".bmp"
                Return 0 ' image
            Case ".xls", ".xlsx"
                Return 9 'excel
            Case ".ppt", ".pptx"
                Return 10 'powerpoint
            Case Else
                Return 0 ' default image
        End Select
    End Function
    ''' <summary>
    ''' Gives the same grouping as GetIconIndexForExtension but returns image-list keys, with a
    ''' separate "default" key for unknown extensions instead of sharing the image slot.
    ''' </summary>
    Public Function GetIconKeyForExtension(ByVal [extension] As String) As String
        [extension] = [extension].ToLower()
        Select Case [extension]
            Case ".doc", ".docx"
                Return "word"
            Case ".txt"
                Return "text"
            Case ".pdf"
                Return "pdf"
            Case ".mp3"
                Return "mp3"
            Case ".ogg"
                Return "ogg"
            Case ".wav"
                Return "wav"
            Case ".wma"
                Return "wma"
            Case ".mp4", ".avi", ".mov", ".mpg", ".mpeg"
                Return "video" ' use the appropriate key for the video icon.
            Case ".jpg", ".jpeg", ".png", ".gif", ".bmp"
                Return "image"
            Case ".xls", ".xlsx"
                Return "excel"
            Case ".ppt", ".pptx"
                Return "powerpoint"
            Case Else
                Return "default" ' use the appropriate key for the default/unknown icon.
        End Select
    End Function


    ''' <summary>
    ''' Path.GetExtension returns the last dot and what follows, for example ".PDF" for
    ''' "report.final.PDF", and an empty string when there is none, which takes the default icon.
    ''' </summary>
    Public Function GetIconForFilename(ByVal filename As String) As Image
        Dim extension As String = Path.GetExtension(filename)
        Return GetIconForExtension(extension)
    End Function

    ''' <summary>
    ''' Stretches each login control to the panel's inner width less its own left and right margins;
    ''' for example a 200-pixel client area and margins of 3 on each side give a width of 194.
    ''' </summary>
    Private Sub flp_SidePanel_Resize(sender As Object, e As PaintEventArgs)

        lbl_LoginStatus.Width = flp_SidePanel.ClientSize.Width - lbl_LoginStatus.Margin.Horizontal
        txt_Username.Width = flp_SidePanel.ClientSize.Width - txt_Username.Margin.Horizontal
        txt_Password.Width = flp_SidePanel.ClientSize.Width - txt_Password.Margin.Horizontal
        btn_LogInOut.Width = flp_SidePanel.ClientSize.Width - btn_LogInOut.Margin.Horizontal

    End Sub

    ''' <summary>
    ''' Stopping the timer before the login attempt means each time the timer is started it gives
    ''' one retry, not repeated ones.
    ''' </summary>
    Private Sub AppRenewRetryTimer_Tick(sender As Object, e As EventArgs)
        AppRenewRetryTimer.Stop()
        AppLogin()
    End Sub


    ''' <summary>
    ''' Splits the token on dots, requires exactly three segments, and decodes only the middle one
    ''' as base64url-encoded JSON into a dictionary.
    ''' </summary>
    Private Function DecodePayload(token As String) As Dictionary(Of String, Object)
        Dim segments As String() = token.Split(".")
        If segments.Length <> 3 Then
            Throw New ArgumentException("Invalid token format.")
        End If

        ' The payload is the second segment.
        Dim encodedPayload As String = segments(1)

        ' Base64 decoding might need padding, and also needs to replace URL safe characters
        encodedPayload = encodedPayload.Replace("-", "+").Replace("_", "/")
        ' Pads to a multiple of four; a 10-character segment gives (4 - 2) Mod 4 = 2 padding
        ' characters, while an 8-character one gives (4 - 0) Mod 4 = 0.
        encodedPayload = encodedPayload.PadRight(encodedPayload.Length + (4 - encodedPayload.Length Mod 4) Mod 4, "="c)

        ' Decode the bytes
        Dim payloadBytes As Byte() = Convert.FromBase64String(encodedPayload)
        ' Convert.FromBase64String above throws FormatException on invalid input, and none of
        ' these exceptions are caught here, so callers must handle them.
        Dim payloadString As String = Encoding.UTF8.GetString(payloadBytes)

        ' Deserialize the JSON string into a dictionary
        Dim jsonPayload As Dictionary(Of String, Object) = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(payloadString)

        Return jsonPayload
    End Function

    Private Sub txt_Password_KeyDown(sender As Object, e As KeyEventArgs) Handles txt_Password.KeyDown
        ' Pressing Enter in the password box runs the login button's click logic with the text box
        ' as sender and an empty EventArgs.
        If e.KeyCode = Keys.Enter Then
            Dim eventargs As New EventArgs
            btn_LogInOut_Click(sender, eventargs)
        End If
    End Sub


    ''' <summary>
    ''' Recurses through every nested child so hovering or double-clicking any inner label still
    ''' reaches the project handlers. Handlers are added without being removed first, so calling
    ''' this twice on the same control makes each event run twice.
    ''' </summary>
    Sub AddMouseEventsToControlAndItsChildren(ByVal ctrl As Control)
        AddHandler ctrl.MouseEnter, AddressOf HighlightControl
        AddHandler ctrl.MouseLeave, AddressOf RemoveHighlightControl
        AddHandler ctrl.DoubleClick, AddressOf Project_DoubleClick
        For Each childCtrl As Control In ctrl.Controls
            AddMouseEventsToControlAndItsChildren(childCtrl)
        Next
    End Sub
    ''' <summary>
    ''' Forwards the original sender and arguments so the async handler can tell which nested
    ''' control was double-clicked.
    ''' </summary>
    Private Sub Project_DoubleClick(ByVal sender As Object, ByVal e As EventArgs)
        HandleProjectDoubleClickAsync(sender, e)
    End Sub

    Public Sub RenderGlossaryWidget(project As Project, lv As ListView)
        ' Removing before adding keeps exactly one MouseUp subscription no matter how often the
        ' widget is re-rendered.
        RemoveHandler lv.MouseUp, AddressOf Glossary_MouseClick
        AddHandler lv.MouseUp, AddressOf Glossary_MouseClick

        lv.BeginUpdate()
        lv.Items.Clear()

        ' Each early return calls EndUpdate to balance the BeginUpdate above, so the list keeps
        ' repainting after being cleared.
        If project Is Nothing Then
            lv.EndUpdate()
            Return
        End If

        If project.metadata Is Nothing Then
            lv.EndUpdate()
            Return
        End If

        If project.metadata.Glossary Is Nothing Then
            lv.EndUpdate()
            Return
        End If

        ' Only active entries are listed, in order of their canonical term.
        For Each entry As GlossaryEntry In project.metadata.Glossary.Where(Function(x) x.Active = True).OrderBy(Function(x) x.Canonical)
            lv.Items.Add(New ListViewItem(entry.Canonical))
        Next

        lv.EndUpdate()
    End Sub

#End Region

    ' Normalize category input
    Private Function NormalizeCategory(input As String) As String
        ' Blank or missing categories become "Other"; others are trimmed and lowercased so "
        ' Witnesses " and "witnesses" group together.
        If String.IsNullOrWhiteSpace(input) Then
            Return "Other"
        End If
        Return input.Trim().ToLowerInvariant()
    End Function

    ''' <summary>
    ''' Adds a bold, title-cased header and then one indented label per participant to the panel,
    ''' with every label sharing the participants click handler.
    ''' </summary>
    Private Sub RenderCategory(container As FlowLayoutPanel, category As String, items As List(Of Participant))
        ' Category header
        Dim lblCategory As New Label() With {
            .Text = System.Globalization.CultureInfo.CurrentCulture.TextInfo.ToTitleCase(category),
            .Font = New Font(DefaultListViewFont.FontFamily, 9.0, FontStyle.Bold),
            .ForeColor = Color.Black,
            .AutoSize = True,
            .Margin = New Padding(0, 6, 0, 2)
        }
        container.Controls.Add(lblCategory)

        AddHandler lblCategory.MouseClick, AddressOf Participants_MouseClick

        For Each p In items
            Dim nameBuilder As String = p.Name
            Dim extras As New List(Of String)
            ' Title takes precedence over Role, and Party is always appended when present; for
            ' example Name with Title "Counsel" and Party "Plaintiff" gives "Name — Counsel,
            ' Plaintiff".
            If Not String.IsNullOrWhiteSpace(p.Title) Then extras.Add(p.Title) Else If Not String.IsNullOrWhiteSpace(p.Role) Then extras.Add(p.Role)
            If Not String.IsNullOrWhiteSpace(p.Party) Then extras.Add(p.Party)
            If extras.Count > 0 Then
                nameBuilder = $"{nameBuilder} — {String.Join(", ", extras)}"
            End If

            ' The 12-pixel left margin indents participants beneath their category header.
            Dim lblParticipant As New Label() With {
                .Text = nameBuilder,
                .Font = New Font(DefaultListViewFont.FontFamily, 9.0, FontStyle.Regular),
                .ForeColor = Color.Navy,
                .AutoSize = True,
                .Margin = New Padding(12, 0, 0, 2)
            }
            container.Controls.Add(lblParticipant)

            AddHandler lblParticipant.MouseClick, AddressOf Participants_MouseClick

        Next
    End Sub

End Class

End Namespace
