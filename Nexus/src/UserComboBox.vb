Imports System.Windows.Forms

Namespace Nexus
Public Class UserComboBox
    Inherits ComboBox

    Private _users As New List(Of User)

    Public Property Users As List(Of User)
        Get
            Return _users
        End Get
        Set(value As List(Of User))
            ' The assigned list is kept by reference and sorted in place, so the caller's list
            ' order changes too.
            _users = value
            UpdateUserList()
        End Set
    End Property

    Private Sub UpdateUserList()
        ' Enable auto-complete
        Me.AutoCompleteMode = AutoCompleteMode.SuggestAppend
        Me.AutoCompleteSource = AutoCompleteSource.ListItems

        ' Sort users by DisplayName
        _users.Sort(Function(u1, u2) String.Compare(u1.DisplayName, u2.DisplayName))

        ' Set data source
        Me.DataSource = Nothing
        Me.DataSource = _users
        Me.DisplayMember = "DisplayName"
        Me.ValueMember = "userId" ' Or any unique identifier if needed

        ' Set the selected index to -1 to avoid defaulting to the first item
        Me.SelectedIndex = -1
    End Sub

    Protected Overrides Sub OnSelectedIndexChanged(e As EventArgs)
        MyBase.OnSelectedIndexChanged(e)
        Dim selectedUser As User = TryCast(MyBase.SelectedItem, User)
    End Sub
End Class
End Namespace
