' A Windows Forms dialog that loads the "SystemPrompts" global variable from a web API, lists each
' prompt it contains, lets the user edit the prompt text and writes the whole set back with a PUT.
' On Load, FetchVar gets and deserializes the bundle, and BuildEditorList turns the attributed
' PromptSet properties into ordered, editable items that the list box binds to. Text box edits
' flow into the selected item on Validated and set a dirty flag, which drives the status label and
' the close confirmation. Save checks each item, copies the values into a new PromptSet by
' reflection and sends it through UpdateVar using the bearer token given to the constructor.
Imports System.ComponentModel
Imports System.Net.Http
Imports System.Reflection

Namespace Nexus
Public Class PromptEditor
    Inherits Form

    ''' <summary>
    ''' SiteURL and ApiPath are copied from Form1 when the form is created, and both requests build
    ''' their address as SiteURL + ApiPath + "/vars/{key}".
    ''' </summary>
    Public SiteURL As String = Form1.SiteURL
    Public ApiPath As String = Form1.ApiPath
    Public ServerTimeout As Integer = 300

    ' --------------------------------------------------------------------
    ' Working data
    ' --------------------------------------------------------------------
    Private _working As BindingList(Of PromptEditorItem)
    ''' <summary>
    ''' Set only when a validated edit changes an item's value, cleared after loading and after a
    ''' successful save, and read by FormClosing to decide whether to ask before closing.
    ''' </summary>
    Private _isDirty As Boolean = False
    ''' <summary>
    ''' True only while a list selection writes an item into txtPrompt, so the Validated handler
    ''' does not treat that write as a user edit.
    ''' </summary>
    Private _suppressEditorEvents As Boolean = False

    ' --------------------------------------------------------------------
    ' UI controls
    ' --------------------------------------------------------------------
    Private split As SplitContainer
    Private lstPrompts As ListBox
    Private txtPrompt As TextBox
    Private lblWarning As Label
    Private lblStatus As Label
    Private btnSave As Button
    Private btnCancel As Button

    ''' <summary>
    ''' Bearer token used for both the fetch and the update request.
    ''' </summary>
    Private SavedToken As String = Nothing

    ''' <summary>
    ''' The token is stored before anything else, because the Load handler wired here starts the
    ''' fetch that needs it.
    ''' </summary>
    Public Sub New(UserToken As String)

        MyBase.New()
        SavedToken = UserToken
        BuildUi()

        AddHandler Load, AddressOf PromptEditor_Load
        AddHandler FormClosing, AddressOf PromptEditor_FormClosing
    End Sub

    Private Sub BuildUi()
        Text = "Manage System Prompts"
        StartPosition = FormStartPosition.CenterParent
        MinimumSize = New Size(900, 560)
        Size = New Size(1000, 650)

        ' Split container
        split = New SplitContainer() With {.Dock = DockStyle.Fill, .Orientation = Orientation.Vertical}

        ' ----------------------------------------------------------------
        ' Left: list
        ' ----------------------------------------------------------------
        lstPrompts = New ListBox() With {.Dock = DockStyle.Fill}
        split.Panel1.Controls.Add(lstPrompts)

        ' ----------------------------------------------------------------
        ' Right: editor pane
        ' ----------------------------------------------------------------
        Dim rightWrap As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .Padding = New Padding(10),
            .RowCount = 3,
            .ColumnCount = 1
        }
        ' The first row takes all remaining height for the editor and the other rows size to their
        ' content, so the warning label takes no space while it is hidden.
        rightWrap.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        rightWrap.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        rightWrap.RowStyles.Add(New RowStyle(SizeType.AutoSize))

        txtPrompt = New TextBox() With {.Dock = DockStyle.Fill, .Multiline = True, .ScrollBars = ScrollBars.Vertical, .Font = New Font("Consolas", 10)}
        lblWarning = New Label() With {.ForeColor = Color.DarkRed, .AutoSize = True, .Visible = False}

        rightWrap.Controls.Add(txtPrompt, 0, 0)
        rightWrap.Controls.Add(lblWarning, 0, 1)

        ' Bottom button bar inside right panel
        Dim bottomBar As New Panel() With {.Dock = DockStyle.Bottom, .Height = 44}
        lblStatus = New Label() With {.Left = 8, .Top = 12, .AutoSize = True}
        btnSave = New Button() With {.Text = "Save", .Width = 90}
        btnCancel = New Button() With {.Text = "Cancel", .Width = 90}

        ' Keeps the buttons right-aligned with 8 px gaps; for example, at a bar width of 500,
        ' Cancel.Left = 500 - 90 - 8 = 402 and Save.Left = 402 - 90 - 8 = 304.
        AddHandler bottomBar.Resize, Sub()
                                         btnCancel.Left = bottomBar.ClientSize.Width - btnCancel.Width - 8
                                         btnSave.Left = btnCancel.Left - btnSave.Width - 8
                                         btnSave.Top = 8
                                         btnCancel.Top = 8
                                     End Sub
        bottomBar.Controls.AddRange({lblStatus, btnSave, btnCancel})
        split.Panel2.Controls.Add(rightWrap)
        split.Panel2.Controls.Add(bottomBar)

        Controls.Add(split)

        ' Wire up events
        AddHandler lstPrompts.SelectedIndexChanged, AddressOf lstPrompts_SelectedIndexChanged
        AddHandler txtPrompt.Validated, AddressOf txtPrompt_Validated
        AddHandler btnSave.Click, AddressOf btnSave_Click
        AddHandler btnCancel.Click, AddressOf btnCancel_Click

        ' Sets the initial hint text before any data is loaded.
        UpdateDirtyUi()
    End Sub

    Private Sub PromptEditor_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        ' Makes the left list pane 300 px wide once the form is on screen.
        split.SplitterDistance = 300
    End Sub

    ''' <summary>
    ''' Reflects over PromptSet's public instance properties and drops any without
    ''' PromptMetadataAttribute, then sorts the rest by the attribute's Order (properties with Order
    ''' 2 and 1 come out as 1 then 2). Each item's Key is the property name, which Save later uses
    ''' to find the property again. A null or non-string property value becomes "".
    ''' </summary>
    Private Function BuildEditorList(ps As PromptSet) As BindingList(Of PromptEditorItem)
        Dim list = GetType(PromptSet).GetProperties(BindingFlags.Public Or BindingFlags.Instance) _
            .Select(Function(p)
                        Dim attr = p.GetCustomAttribute(Of PromptMetadataAttribute)()
                        If attr Is Nothing Then Return Nothing
                        Return New With {
                            .Order = attr.Order,
                            .Item = New PromptEditorItem() With {
                                .Key = p.Name,
                                .Label = attr.Label,
                                .Required = attr.Required,
                                .RequiresToken = attr.RequiresToken,
                                .Value = If(TryCast(p.GetValue(ps), String), "")
                            }
                        }
                    End Function) _
            .Where(Function(x) x IsNot Nothing) _
            .OrderBy(Function(x) x.Order) _
            .Select(Function(x) x.Item) _
            .ToList()
        Return New BindingList(Of PromptEditorItem)(list)
    End Function

    Private Sub lstPrompts_SelectedIndexChanged(sender As Object, e As EventArgs)
        Dim item = TryCast(lstPrompts.SelectedItem, PromptEditorItem)
        If item IsNot Nothing Then
            _suppressEditorEvents = True
            ' Values are stored with LF line endings but the TextBox needs CRLF to show line
            ' breaks, so they are converted here and converted back on Validated and on Save.
            txtPrompt.Text = item.Value.Replace(vbLf, vbCrLf)
            _suppressEditorEvents = False

            ' A RequiresToken of Nothing means the prompt has no token requirement, so the warning
            ' is hidden.
            If item.RequiresToken IsNot Nothing Then
                lblWarning.Text = $"Must include token: {item.RequiresToken}"
                lblWarning.Visible = True
            Else
                lblWarning.Visible = False
            End If
        End If
    End Sub

    Private Sub txtPrompt_Validated(sender As Object, e As EventArgs)
        If Not _suppressEditorEvents Then
            Dim item = TryCast(lstPrompts.SelectedItem, PromptEditorItem)
            ' Compares the LF-normalized text, so leaving the editor without changing anything
            ' does not mark the form dirty.
            If item IsNot Nothing AndAlso item.Value <> txtPrompt.Text.Replace(vbCrLf, vbLf) Then
                item.Value = txtPrompt.Text.Replace(vbCrLf, vbLf)
                _isDirty = True
                UpdateDirtyUi()
            End If
        End If
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs)
        ' Close still raises FormClosing, so unsaved edits still get the confirmation prompt.
        DialogResult = DialogResult.Cancel
        Close()
    End Sub

    Private Sub PromptEditor_FormClosing(sender As Object, e As FormClosingEventArgs)
        If _isDirty Then
            Dim result = MessageBox.Show("You have unsaved changes. Close without saving?", "Unsaved Changes", MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
            If result = DialogResult.No Then
                ' Cancelling the event keeps the dialog open with its edits, while a clean form
                ' closes without asking.
                e.Cancel = True
            End If
        End If
    End Sub

    Private Sub UpdateDirtyUi()
        lblStatus.Text = If(_isDirty, "Unsaved changes.", "Changes are not saved until you click Save.")
    End Sub

    ''' <summary>
    ''' Any exception from fetching or building the list is swallowed by the empty Catch, and
    ''' FetchVar already shows its own message box on failure. In either case _working stays Nothing
    ''' and the list binds to nothing.
    ''' </summary>
    Private Async Sub PromptEditor_Load(sender As Object, e As EventArgs)
        Try
            Dim globVar As GlobalVariable = Await FetchVar("SystemPrompts", GetType(SystemPromptsBundle))

            If globVar IsNot Nothing AndAlso globVar.ValueJson IsNot Nothing Then
                ' If ValueJson is not a SystemPromptsBundle, TryCast gives Nothing and reading
                ' spb.Prompts throws, which lands in the empty Catch.
                Dim spb As SystemPromptsBundle = TryCast(globVar.ValueJson, SystemPromptsBundle)
                _working = BuildEditorList(spb.Prompts)
            End If
        Catch ex As Exception

        End Try

        lstPrompts.DataSource = _working
        lstPrompts.DisplayMember = "Label"
        ' Selecting index 0 raises SelectedIndexChanged, which fills the editor with the first
        ' prompt.
        If _working IsNot Nothing AndAlso _working.Count > 0 Then lstPrompts.SelectedIndex = 0
        ' Binding and the first selection are not user edits, so the form starts clean.
        _isDirty = False
        UpdateDirtyUi()
    End Sub

    Private Async Sub btnSave_Click(sender As Object, e As EventArgs)
        If _working Is Nothing Then Exit Sub

        Dim bundle As New SystemPromptsBundle() With {
                .Version = $"{Now.Year.ToString()}{Now.Month.ToString("00")}{Now.Day.ToString("00")}{Chr(Now.Hour + 65)}",
                .Prompts = New PromptSet()
            }

        ' Items are checked in list order, and the first failure shows a message and returns
        ' before anything is sent. Values already copied into the bundle are then simply
        ' discarded.
        For Each item In _working
            If item.Required AndAlso String.IsNullOrWhiteSpace(item.Value) Then
                MessageBox.Show($"{item.Label} cannot be empty.")
                Exit Sub
            End If
            If item.RequiresToken IsNot Nothing AndAlso Not item.Value.Contains(item.RequiresToken) Then
                MessageBox.Show($"{item.Label} must contain {item.RequiresToken}.")
                Exit Sub
            End If
            ' Looks up the PromptSet property by the name stored in Key, so each item writes back
            ' to the property it was read from.
            Dim prop = GetType(PromptSet).GetProperty(item.Key)
            prop.SetValue(bundle.Prompts, item.Value.Replace(vbCrLf, vbLf))
        Next
        ' The timestamp is stored in UTC, while CreatedAt and UpdatedAt below use local time.
        bundle.LastUpdatedUtc = Date.UtcNow

        Dim updatedVar = New GlobalVariable() With {
                .KeyName = "SystemPrompts",
                .Description = "QUARANO System Prompts",
                .CreatedAt = Now,
                .UpdatedAt = Now,
                .ValueJson = bundle
            }
        ' UpdateVar shows its own error message first, so a failure produces two message boxes.
        Dim ok = Await UpdateVar("SystemPrompts", updatedVar)
        If Not ok Then
            MessageBox.Show("Failed to save system prompts.")
            Exit Sub
        End If

        ' The dirty flag is cleared before Close so that FormClosing does not ask about changes
        ' that were just saved.
        _isDirty = False
        DialogResult = DialogResult.OK
        Close()
    End Sub

    ''' <summary>
    ''' Creates a new HttpClient for each call with the bearer header and serializes with
    ''' TypeNameHandling.Auto. That setting writes a type name wherever a value's runtime type
    ''' differs from its declared member type. It returns True only on a success status code, and a
    ''' failed status or any exception shows a message and returns False.
    ''' </summary>
    Private Async Function UpdateVar(keyName As String, updatedVar As GlobalVariable) As Task(Of Boolean)

        Try
            Using client As New HttpClient
                client.DefaultRequestHeaders.Authorization = New System.Net.Http.Headers.AuthenticationHeaderValue("Bearer", SavedToken)
                Dim JsonSettings As New Newtonsoft.Json.JsonSerializerSettings
                JsonSettings.TypeNameHandling = Newtonsoft.Json.TypeNameHandling.Auto
                Dim SerVar As String = Newtonsoft.Json.JsonConvert.SerializeObject(updatedVar, JsonSettings)
                Dim content = New StringContent(SerVar, System.Text.Encoding.UTF8, "application/json")
                Using response = Await client.PutAsync($"{SiteURL}{ApiPath}/vars/{keyName}", content)
                    If response.IsSuccessStatusCode Then
                        Return True
                    Else
                        MsgBox($"Failed to update global variable with status code: {response.StatusCode}", MsgBoxStyle.Exclamation, "System Prompts")
                        Return False
                    End If
                End Using
            End Using

        Catch ex As Exception
            MsgBox($"An error occurred: {ex.Message}", MsgBoxStyle.Exclamation, "System Prompts")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sends a GET to /vars/{keyName} and deserializes the GlobalVariable without type names. It
    ''' then converts ValueJson into varType, whether the server sent it as an encoded JSON string
    ''' or as a nested JSON object, which arrives as a JToken. A failed status or any exception
    ''' shows a message and returns Nothing.
    ''' </summary>
    Friend Async Function FetchVar(keyName As String, varType As System.Type) As Task(Of GlobalVariable)
        Try
            Using client As New HttpClient
                client.DefaultRequestHeaders.Authorization = New System.Net.Http.Headers.AuthenticationHeaderValue("Bearer", SavedToken)
                Using response = Await client.GetAsync($"{SiteURL}{ApiPath}/vars/{keyName}")
                    If response.IsSuccessStatusCode Then
                        Dim GlobVarStr As String = Await response.Content.ReadAsStringAsync
                        Dim JsonSettings As New Newtonsoft.Json.JsonSerializerSettings
                        JsonSettings.TypeNameHandling = Newtonsoft.Json.TypeNameHandling.None
                        Dim Globvar As GlobalVariable = Newtonsoft.Json.JsonConvert.DeserializeObject(Of GlobalVariable)(GlobVarStr, JsonSettings)
                        ' A string ValueJson holds JSON text and is parsed a second time into
                        ' varType. Any other type is left unchanged.
                        If TypeOf Globvar.ValueJson Is String Then
                            Globvar.ValueJson = Newtonsoft.Json.JsonConvert.DeserializeObject(CStr(Globvar.ValueJson), varType, JsonSettings)
                        ElseIf TypeOf Globvar.ValueJson Is Newtonsoft.Json.Linq.JToken Then
                            Globvar.ValueJson = DirectCast(Globvar.ValueJson, Newtonsoft.Json.Linq.JToken).ToObject(varType, Newtonsoft.Json.JsonSerializer.Create(JsonSettings))
                        End If
                        Return Globvar
                    Else
                        MsgBox($"Failed to fetch global variable with status code: {response.StatusCode}", MsgBoxStyle.Exclamation, "System Prompts")
                        Return Nothing
                    End If
                End Using
            End Using
        Catch ex As Exception
            MsgBox($"An error occurred: {ex.Message}", MsgBoxStyle.Exclamation, "System Prompts")
            Return Nothing
        End Try
    End Function
End Class
End Namespace
