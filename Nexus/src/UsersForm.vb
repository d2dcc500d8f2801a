Namespace Nexus
Public Class UsersForm


    Public Property NewUser As UserCreation
    Public Property UserInfo As UserCreation
    ''' <summary>
    ''' Stays 0 for a new user; only an existing user passed to the constructor sets it.
    ''' </summary>
    Dim UserId As Integer = 0

    ' Constructor that accepts a UserCreation object
    Public Sub New(Optional user As UserCreation = Nothing)
        InitializeComponent()

        'populate the combobox with roles
        Select Case Form1.MyRole
            ' If MyRole is neither Manager nor Admin, both lists stay empty and the required-field
            ' check in btn_Create_Click always fails.
            Case Form1.Roles.Manager
                cmb_Role.Items.AddRange(New String() {"User"})
                cmb_Status.Items.AddRange(New String() {"Probationary", "Active", "Suspended"})
            Case Form1.Roles.Admin
                cmb_Role.Items.AddRange(New String() {"Admin", "Manager", "User"})
                cmb_Status.Items.AddRange(New String() {"Probationary", "Active", "Suspended", "Inactive"})
        End Select

        ' If user is provided, populate the form fields
        If user IsNot Nothing Then
            ' Populate the form with the user's details for editing
            UserId = user.userId
            txt_Username.Text = user.username
            txt_Username.ReadOnly = True
            txt_DisplayName.Text = user.DisplayName
            txt_Email.Text = user.email
            ' A missing shortcode shows as blank, but saving always writes the "shortcode" key,
            ' even when it is empty.
            If user.MetadataDictionary.ContainsKey("shortcode") Then
                txt_Shortcode.Text = user.MetadataDictionary("shortcode").ToString
            Else
                txt_Shortcode.Text = String.Empty
            End If

            ' Walk the available roles in cmb_Role
            For Each roleItem In cmb_Role.Items
                Dim roleText As String = CStr(roleItem)
            Next

            ' Walk the available statuses in cmb_Status
            For Each roleItem In cmb_Status.Items
                Dim roleText As String = CStr(roleItem)
            Next

            ' Set the selection if a matching item is found
            cmb_Role.SelectedItem = user.role
            ' If the user's role or status is not among the items offered, nothing is selected and
            ' Save is refused until one is picked. For example, a Manager editing an Admin user
            ' only has "User" to choose from.
            cmb_Status.SelectedItem = user.status

            ' Clear password fields
            txt_Password.Text = String.Empty
            txt_ConfirmPassword.Text = String.Empty

            chk_ForceChange.Checked = user.forcePasswordChange


            ' Change form title and button text
            Me.Text = "Edit details for " & user.DisplayName
            ' btn_Create_Click uses this exact text to tell edit mode from create mode, so
            ' changing the caption here breaks saving.
            btn_Create.Text = "Save"
        Else
            Me.Text = "New User"
            btn_Create.Text = "Create"
        End If
    End Sub

    Private Sub UsersForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
    End Sub

    Private Sub btn_Create_Click(sender As Object, e As EventArgs) Handles btn_Create.Click
        ' Handle the create button click event

        If btn_Create.Text = "Save" Then

            ' Check for empty required fields
            If String.IsNullOrEmpty(txt_DisplayName.Text) OrElse
               String.IsNullOrEmpty(cmb_Role.Text) OrElse
               String.IsNullOrEmpty(cmb_Status.Text) OrElse
               cmb_Role.SelectedItem Is Nothing OrElse
               cmb_Status.SelectedItem Is Nothing Then
                ' Email and shortcode are optional in both modes, and the user name is read-only
                ' when editing.
                MessageBox.Show("Please fill in all required fields (Display Name, Role, and Status).")
                Return
            End If


            ' Password validation
            Dim password As String = txt_Password.Text

            ' A blank password when editing leaves UserInfo.password unset, so the current
            ' password is kept.
            If Not String.IsNullOrEmpty(password) Then

                ' Password complexity validation
                If Not IsPasswordComplex(password) Then
                    MessageBox.Show("Password does not meet complexity requirements. Please enter a password that is at least 8 characters long and contains at least 3 of the following: a lowercase letter, an uppercase letter, a digit, and a special character.")
                    Return
                End If

                ' Check if password and confirm password match (case-sensitive)
                If Not password.Equals(txt_ConfirmPassword.Text) Then
                    MessageBox.Show("Password confirmation does not match. Please confirm your password.")
                    Return
                End If
            End If

            ' Set the form result and store the updated user information (existing user)
            Me.UserInfo = New UserCreation With {
                .userId = UserId,
                .username = txt_Username.Text, ' Username cannot be changed
                .email = txt_Email.Text,
                .DisplayName = txt_DisplayName.Text,
                .role = cmb_Role.SelectedItem.ToString,
                .forcePasswordChange = chk_ForceChange.Checked,
                .status = cmb_Status.SelectedItem.ToString,
                .MetadataDictionary = New Dictionary(Of String, Object) From {{"shortcode", txt_Shortcode.Text}}
            }

            'if a new password has been set, store it here
            If Not String.IsNullOrEmpty(password) Then
                Me.UserInfo.password = password
            End If

            ' Only UserInfo is filled in edit mode and only NewUser in create mode. The caller
            ' should read the property that matches the mode.
            Me.DialogResult = DialogResult.OK
        Else

            ' Check for empty required fields
            If String.IsNullOrEmpty(txt_Username.Text) OrElse
               String.IsNullOrEmpty(txt_Password.Text) OrElse
               String.IsNullOrEmpty(cmb_Role.Text) OrElse
               String.IsNullOrEmpty(cmb_Status.Text) OrElse
               cmb_Role.SelectedItem Is Nothing OrElse
               cmb_Status.SelectedItem Is Nothing Then
                ' Display name is not required when creating, although it is when saving an edit.
                MessageBox.Show("Please fill in all required fields (Username, Password, Role, and Status).")
                Return
            End If


            ' Password validation
            Dim password As String = txt_Password.Text

            ' Password complexity validation
            If Not IsPasswordComplex(password) Then
                MessageBox.Show("Password does not meet complexity requirements. Please enter a password that is at least 8 characters long and contains at least 3 of the following: a lowercase letter, an uppercase letter, a digit, and a special character.")
                Return
            End If

            ' Check if password and confirm password match (case-sensitive)
            If Not password.Equals(txt_ConfirmPassword.Text) Then
                MessageBox.Show("Password confirmation does not match. Please confirm your password.")
                Return
            End If

            ' Store the new user information
            Me.NewUser = New UserCreation With {
                .username = txt_Username.Text,
                .email = txt_Email.Text,
                .DisplayName = txt_DisplayName.Text,
                .role = cmb_Role.SelectedItem.ToString(),
                .password = txt_Password.Text,
                .forcePasswordChange = chk_ForceChange.Checked,
                .status = cmb_Status.SelectedItem.ToString,
                .MetadataDictionary = New Dictionary(Of String, Object) From {{"shortcode", txt_Shortcode.Text}}
            }


            ' Set the form result and store the new user information
            Me.DialogResult = DialogResult.OK
        End If

    End Sub

    Private Sub btn_Close_Click(sender As Object, e As EventArgs) Handles btn_Close.Click
        ' Closing without setting DialogResult makes ShowDialog return Cancel.
        Me.Close()
    End Sub


    Private Function IsPasswordComplex(ByVal password As String) As Boolean
        Dim complexityScore As Integer = 0

        If password.Any(Function(c) Char.IsLower(c)) Then
            complexityScore += 1 ' Lowercase letter
        End If

        If password.Any(Function(c) Char.IsUpper(c)) Then
            complexityScore += 1 ' Uppercase letter
        End If

        If password.Any(Function(c) Char.IsDigit(c)) Then
            complexityScore += 1 ' Digit
        End If

        ' Only these eight symbols count as special. For example, "abc-def-12" scores 2 (lowercase
        ' and digit) and is rejected, while "abc!def-12" scores 3 and passes.
        If password.IndexOfAny("!@#$%^&*".ToCharArray()) >= 0 Then
            complexityScore += 1 ' Special character
        End If

        ' At least 8 characters and at least 3 of the 4 classes. For example, "Password1" passes
        ' (lowercase, uppercase and digit, 9 characters), but "Pass1!" fails on length.
        Return password.Length >= 8 AndAlso complexityScore >= 3
    End Function


End Class
End Namespace
