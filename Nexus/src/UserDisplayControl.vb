Namespace Nexus
''' <summary>
''' Removable tag showing one user's display name with a red X. Clicking the X only raises
''' UserRemoved, so the handler must take the control off its parent.
''' </summary>
Public Class UserDisplayControl

    Public Event UserRemoved As EventHandler

    Public Sub New(user As User)
        _user = user

        ' Create a container control for layout
        Dim container As New FlowLayoutPanel() With {
            .BorderStyle = BorderStyle.FixedSingle,
            .FlowDirection = FlowDirection.LeftToRight,
            .AutoSize = True
        }

        ' Create a Label for the user
        With lblName
            .Text = user.DisplayName
            .Font = New Font(FontFamily.GenericSansSerif, 8)
            .AutoSize = True
        End With
        container.Controls.Add(lblName) ' Add the label to the container

        With picBoxRemove
            .BorderStyle = BorderStyle.None
            .Margin = New Padding(2)
            .Size = New Size(11, 11)
            .BackColor = Color.Transparent
            .Cursor = Cursors.Hand
            .Location = New Point(lblName.Width, 0)
            .Image = My.Resources.Red_X_11px
        End With
        container.Controls.Add(picBoxRemove)

        ' Add the container to this UserControl
        Me.Controls.Add(container)

        ' Adjust the size of this UserControl based on the content
        Me.Height = lblName.PreferredHeight + 3
        ' Width is the label width plus the 11 px icon plus 15 px of slack. For example, a 60 px
        ' label gives an 86 px control.
        Me.Width = lblName.Width + picBoxRemove.Width + 15

    End Sub

    Private _user As User
    Public Property User() As User
        Get
            Return _user
        End Get
        Set(ByVal value As User)
            ' Value must not be Nothing, since DisplayName is read at once to refresh the label.
            _user = value
            Me.lblName.Text = _user.DisplayName
        End Set
    End Property

    Private Sub picBoxRemove_Click(sender As Object, e As EventArgs) Handles picBoxRemove.Click
        RaiseEvent UserRemoved(Me, EventArgs.Empty)
    End Sub

End Class
End Namespace
