' A dialog for creating or editing a project. The first constructor sets up a new project with a
' layout list and a people picker. The second fills the controls from an existing Project and can
' lock them read-only. Choosing a layout sets SelectedLayout and shows its Base64 thumbnail, which
' the mouse-move handler uses for zone tooltips. On OK, btn_OK_Click builds a new Project from the
' controls, the stored ID and visibility, the layout picked by the layout rule and the picker's
' users, then closes with DialogResult.OK.
Imports System.IO
Namespace Nexus
Public Class HearingPropertiesBox
    ''' <summary>
    ''' Copied from the edited project into the result on OK; the create constructor never sets it,
    ''' so new projects carry 0.
    ''' </summary>
    Private ProjectID As Integer
    Public Property ProjectDetails As Project

    Private peoplePicker As PeoplePicker
    Private Layouts As List(Of CLE_Root)
    Private SelectedLayout As CLE_Root
    ''' <summary>
    ''' Set True only by the create constructor, which lets non-admins store their chosen layout on
    ''' OK.
    ''' </summary>
    Private IsNewLayout As Boolean = False

    ''' <summary>
    ''' The edited project's layout, kept so OK can fall back to it; it stays Nothing when creating.
    ''' </summary>
    Private oldLayout As CLE_Root

    Private ToolTip1 As New ToolTip()
    ''' <summary>
    ''' Defaults to "Active" for new projects. No control edits it, so an edited project's value is
    ''' passed back unchanged.
    ''' </summary>
    Private visibility As String = "Active"
    Public Sub New(ByVal UserList As List(Of User), ByVal Layouts As List(Of CLE_Root))
        InitializeComponent()

        ' Add a PeoplePicker control to the form
        peoplePicker = New PeoplePicker(UserList)
        peoplePicker.Location = New Point(94, 268)
        peoplePicker.Size = New Size(264, 300)
        Controls.Add(peoplePicker)

        Width = 698
        Height = 420
        FormBorderStyle = FormBorderStyle.FixedToolWindow
        Me.Layouts = Layouts
        cmb_Layout.Items.AddRange(Layouts.Select(Function(x) x.Name).ToArray())
        ' The handler is attached before SelectedIndex is set, so selecting index 0 loads the
        ' first thumbnail and sets SelectedLayout at once. With an empty list SelectedLayout stays
        ' Nothing.
        AddHandler cmb_Layout.SelectedIndexChanged, AddressOf cmb_Layout_SelectedIndexChanged
        If cmb_Layout.Items.Count > 0 Then
            cmb_Layout.SelectedIndex = 0
        End If
        IsNewLayout = True
    End Sub

    Private Sub cmb_Layout_SelectedIndexChanged(sender As Object, e As EventArgs)
        If cmb_Layout.SelectedItem IsNot Nothing Then
            Dim selectedLayoutName As String = cmb_Layout.SelectedItem.ToString()
            ' Matching is by name, so duplicate names always resolve to the first layout in the
            ' list.
            SelectedLayout = Layouts.FirstOrDefault(Function(x) x.Name = selectedLayoutName)
            If SelectedLayout IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(SelectedLayout.Thumbnail) Then
                Dim imageBytes As Byte() = Convert.FromBase64String(SelectedLayout.Thumbnail)
                Using ms As New MemoryStream(imageBytes)
                    Using img As Image = Image.FromStream(ms)
                        ' Copied into a new Bitmap because an image from Image.FromStream needs
                        ' its stream kept open. The copy outlives both Using blocks. A blank
                        ' thumbnail leaves the previous image showing.
                        pb_Layout.Image = New Bitmap(img)
                    End Using
                End Using
            End If
        End If
    End Sub

    Public Sub New(ByVal projectDetails As Project, ByVal UserList As List(Of User), ByVal [ReadOnly] As Boolean)
        InitializeComponent()

        ' Prefill the controls with the existing project's details 
        With projectDetails
            ' Only admins load the layout list, and only if the project has a layout. GetLayouts
            ' is Async Sub, so the constructor carries on before the layouts arrive.
            If Form1.MyRole = Form1.Roles.Admin Then
                If projectDetails.Layout IsNot Nothing Then
                    GetLayouts(projectDetails.Layout)
                End If
            End If
            oldLayout = projectDetails.Layout
            ProjectID = projectDetails.projectId
            txt_ProjectName.Text = .projectName
            txt_Description.Text = .Description

            '' Client SELECT BOX
            Dim index As Integer = cmb_Client.Items.IndexOf(.Client)
            ' A client not in the list is shown as typed text, so the stored value is kept and
            ' saved back on OK.
            If index <> -1 Then
                cmb_Client.SelectedIndex = index
            Else
                cmb_Client.Text = .Client
            End If

            dtp_DueDate.Value = .DueDate

            index = cmb_Client.Items.IndexOf(.Client)
            If index <> -1 Then
                cmb_Language.SelectedIndex = index
            Else
                cmb_Language.Text = .Language
            End If

            index = cmb_Client.Items.IndexOf(.Status)
            If index <> -1 Then
                cmb_Status.SelectedIndex = index
            Else
                cmb_Status.Text = .Status
            End If

            txt_Duration.Text = .Duration

            visibility = .visibility
        End With

        ' Initialize and add the PeoplePicker control
        peoplePicker = New PeoplePicker(UserList)

        ' Now fill the list of users for the people picker
        Dim users_To_Preload As List(Of User) = UserList.Where(Function(u) projectDetails.Users.Any(Function(pu) pu.UserId = u.userId)).ToList()

        peoplePicker.SetSelectedUsers(users_To_Preload)

        peoplePicker.Location = New Point(94, 268)
        peoplePicker.Size = New Size(264, 300)
        Controls.Add(peoplePicker)

        ' Text boxes are made read-only. The combo boxes and date picker are hidden and covered by
        ' read-only TextBoxes at the same spot that show their current text.
        If [ReadOnly] Then
            txt_ProjectName.ReadOnly = True
            txt_Description.ReadOnly = True
            txt_Duration.ReadOnly = True
            peoplePicker.ReadOnly = True

            Dim t2 As TextBox = New TextBox() With {
                    .Text = cmb_Client.Text,
                    .Location = cmb_Client.Location,
                    .Size = cmb_Client.Size
                }
            t2.ReadOnly = True
            Dim t = t2
            Controls.Add(t)
            cmb_Client.Visible = False

            ' The due date is shown as a long date string, sized like the client box.
            Dim t3 As TextBox = New TextBox() With {
                    .Text = dtp_DueDate.Value.ToLongDateString(),
                    .Location = dtp_DueDate.Location,
                    .Size = New Size(cmb_Client.Size.Width, cmb_Client.Size.Height)
                }
            t3.ReadOnly = True
            Dim t_dt = t3
            Controls.Add(t_dt)
            dtp_DueDate.Visible = False

            Dim t4 As TextBox = New TextBox() With {
                    .Text = cmb_Language.Text,
                    .Location = cmb_Language.Location,
                    .Size = cmb_Language.Size
                }
            t4.ReadOnly = True
            Dim t_l = t4
            Controls.Add(t_l)
            cmb_Language.Visible = False

            Dim t5 As TextBox = New TextBox() With {
                    .Text = cmb_Status.Text,
                    .Location = cmb_Status.Location,
                    .Size = cmb_Status.Size
                }
            t5.ReadOnly = True
            Dim t_s = t5
            Controls.Add(t_s)
            cmb_Status.Visible = False

        Else
            ' Only the editable form is made taller; the read-only form keeps its designer height.
            Height = 480
        End If

        ' Admins get the wider form; everyone else gets a 389-pixel width.
        If Form1.MyRole = Form1.Roles.Admin Then
            Width = 698
        Else
            Width = 389
        End If
        FormBorderStyle = FormBorderStyle.FixedToolWindow

    End Sub
    Private Sub pb_Layout_MouseMove(sender As Object, e As MouseEventArgs) Handles pb_Layout.MouseMove
        ' The 'e.Location' gives the position relative to the PictureBox
        If SelectedLayout Is Nothing OrElse SelectedLayout.Zones Is Nothing OrElse SelectedLayout.ZoneTooltips Is Nothing Then
            ToolTip1.SetToolTip(pb_Layout, "")
            Return
        End If

        ' Zones and ZoneTooltips are paired by index, and the first zone containing the point
        ' wins. A point inside zones 1 and 3 shows ZoneTooltips(1).
        For i As Integer = 0 To SelectedLayout.Zones.Count - 1
            If SelectedLayout.Zones(i).ToRectangle().Contains(e.Location) Then
                ToolTip1.SetToolTip(pb_Layout, SelectedLayout.ZoneTooltips(i))
                Return
            End If
        Next

        ' The tooltip is cleared when the pointer is over no zone.
        ToolTip1.SetToolTip(pb_Layout, "")
    End Sub

    Private Sub btn_OK_Click(sender As Object, e As EventArgs) Handles btn_OK.Click
        ' Store the new or updated project details in ProjectDetails
        ProjectDetails = New Project With {
            .projectId = ProjectID,
            .projectName = txt_ProjectName.Text,
            .Description = txt_Description.Text,
            .Client = cmb_Client.Text,
            .DueDate = dtp_DueDate.Value,
            .Language = cmb_Language.Text,
            .Status = cmb_Status.Text,
            .Duration = txt_Duration.Text,
            .visibility = visibility
        }
        ' Layout rule: new hearings and administrators store the selected layout when one is set;
        ' otherwise oldLayout is kept.
        If (IsNewLayout Or Form1.MyRole = Form1.Roles.Admin) AndAlso SelectedLayout IsNot Nothing Then
            ProjectDetails.Layout = SelectedLayout
        Else
            ' A non-admin editing a project always lands here, because IsNewLayout is False, so
            ' the stored layout is kept.
            ProjectDetails.Layout = oldLayout
        End If

        ' Users are rebuilt from the picker with only UserId set on each ProjectUser.
        ProjectDetails.Users = peoplePicker.SelectedUsers _
        .Select(Function(u) New ProjectUser With {.UserId = u.userId}).ToList()

        ' Set the dialog result and close the form
        DialogResult = DialogResult.OK
        Close()
    End Sub

    Private Sub btn_Cancel_Click(sender As Object, e As EventArgs) Handles btn_Cancel.Click
        ' Set the dialog result and close the form
        DialogResult = DialogResult.Cancel
        Close()
    End Sub
    Public Async Sub GetLayouts(ByVal currentLayout As CLE_Root)
        ' The empty list is used only for its type, which tells FetchVar what to read "Layouts"
        ' as.
        Dim Layouts As New List(Of CLE_Root)
        Dim varLayouts = Await Form1.FetchVar("Layouts", Layouts.GetType())
        If varLayouts IsNot Nothing Then
            Dim LayoutsT As Object = varLayouts.ValueJson
            ' Me.Layouts is replaced only when ValueJson is exactly a List(Of CLE_Root).
            If LayoutsT.GetType() Is GetType(List(Of CLE_Root)) Then
                Me.Layouts = LayoutsT
            End If

            Me.cmb_Layout.Items.AddRange(Me.Layouts.Select(Function(x) x.Name).ToArray())
            AddHandler Me.cmb_Layout.SelectedIndexChanged, AddressOf Me.cmb_Layout_SelectedIndexChanged
            If Me.cmb_Layout.Items.Count > 0 Then
                ' Selecting by name raises SelectedIndexChanged, which sets SelectedLayout and the
                ' thumbnail. If no item has that name, nothing is selected.
                Me.cmb_Layout.SelectedItem = currentLayout.Name
            End If
        End If
    End Sub
End Class
End Namespace
