' A user control for choosing several users. Choosing an entry in the combo box records that user
' in a selection list and adds a removable display control for them to a wrapping panel. Each
' display control's removal event takes that user back out of both the panel and the list. The
' ReadOnly setter swaps the editing controls for one label that joins the selected names with
' commas, and puts the editing controls back when ReadOnly is cleared.
Imports System.Windows.Forms

Namespace Nexus
Public Class PeoplePicker
    Inherits UserControl

    Private _users As List(Of User)
    Private _up As FlowLayoutPanel
    Private _uc As UserComboBox
    ''' <summary>
    ''' Live selection list that SelectedUsers returns. AddUser and userDisplay_UserRemoved keep it
    ''' in step with the display controls inside _up.
    ''' </summary>
    Private _selectedUsers As New List(Of User)
    Private _readOnly As Boolean = False

    Public Property [ReadOnly] As Boolean
        Get
            Return _readOnly
        End Get
        Set(value As Boolean)
            _readOnly = value
            UpdateReadOnlyMode()
        End Set
    End Property

    Private Sub UpdateReadOnlyMode()
        If _readOnly Then
            ' Clear detaches _up and _uc without disposing them, so they can be added again when
            ' ReadOnly is turned off. The label text is a snapshot of the selection taken now and
            ' is not refreshed later.
            Controls.Clear()
            Dim readOnlyLabel As New Label() With {
                    .AutoSize = True,
                    .Top = 5,
                    .Width = MyBase.Width,
                    .MaximumSize = New Size(MyBase.Width, 0)
                }
            readOnlyLabel.Text = String.Join(", ", _selectedUsers.Select(Function(u) u.DisplayName))
            Controls.Add(readOnlyLabel)
        Else
            ' The ToList copy matters because disposing a child removes it from Controls while the
            ' loop runs. This disposes the read-only label but keeps _up and _uc.
            For Each c As Control In Controls.Cast(Of Control)().Where(Function(x) x IsNot _up AndAlso x IsNot _uc).ToList()
                c.Dispose()
            Next
            Controls.Clear()
            Controls.Add(_up)
            Controls.Add(_uc)
        End If
    End Sub
    Private Sub SetControlsReadOnly(control As Control, isReadOnly As Boolean)
        For Each ctrl In control.Controls
            ctrl.Enabled = Not isReadOnly
            SetControlsReadOnly(ctrl, isReadOnly)
        Next
    End Sub

    ''' <summary>
    ''' Returns the internal list itself, so changes made through it are not reflected in the panel.
    ''' </summary>
    Public ReadOnly Property SelectedUsers As List(Of User)
        Get
            Return _selectedUsers
        End Get
    End Property

    ''' <summary>
    ''' The combo box is docked to the top and the wrapping panel fills the rest.
    ''' </summary>
    Public Sub New(UserList As List(Of User))
        _users = UserList
        _uc = New UserComboBox()
        _uc.Users = UserList
        _uc.Dock = DockStyle.Top
        AddHandler _uc.SelectedIndexChanged, AddressOf userCombo_SelectedIndexChanged
        _up = New FlowLayoutPanel() With {
                .FlowDirection = FlowDirection.LeftToRight,
                .WrapContents = True,
                .AutoSize = True,
                .Dock = DockStyle.Fill
            }
        Controls.Add(_up)
        Controls.Add(_uc)
    End Sub

    Private Sub PeoplePicker_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Clears any text left in the combo box once the control has loaded.
        _uc.Text = ""
    End Sub

    ''' <summary>
    ''' Adds to the current selection rather than replacing it. AddUser skips users who are already
    ''' selected.
    ''' </summary>
    Public Sub SetSelectedUsers(users As List(Of User))
        For Each user In users
            AddUser(user)
        Next
    End Sub

    Private Sub userCombo_SelectedIndexChanged(sender As Object, e As EventArgs)
        Dim selectedUser As User = TryCast(_uc.SelectedItem, User)
        If selectedUser IsNot Nothing Then
            AddUser(selectedUser)
        End If
    End Sub

    Private Sub AddUser(user As User)
        ' Duplicates are found by userId, so choosing the same user twice adds only one display
        ' control.
        If Not _selectedUsers.Any(Function(u) u.userId = user.userId) Then
            Dim userDisplayControl As New UserDisplayControl(user)
            AddHandler userDisplayControl.UserRemoved, AddressOf userDisplay_UserRemoved
            _up.Controls.Add(userDisplayControl)
            _selectedUsers.Add(user)
            ' Empties the combo box text after each addition so the next name can be typed.
            _uc.Text = ""
        End If
    End Sub

    Private Sub userDisplay_UserRemoved(sender As Object, e As EventArgs)
        Dim userDisplayControl As UserDisplayControl = TryCast(sender, UserDisplayControl)
        If userDisplayControl IsNot Nothing Then
            ' Takes the control out of the panel and its User out of the selection before
            ' disposing it.
            _up.Controls.Remove(userDisplayControl)
            _selectedUsers.Remove(userDisplayControl.User)
            userDisplayControl.Dispose()
        End If
    End Sub
End Class
End Namespace
