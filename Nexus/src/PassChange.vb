Namespace Nexus
''' <summary>
''' Modal dialog: OK leaves the typed new password in NewPassword, while Cancel leaves it unset.
''' When forced, cancelling first asks the user to confirm.
''' </summary>
Public Class PassChange
    Public Property NewPassword As String

    Private ReadOnly isForced As Boolean
    Private currentPasswordHash As String
    ''' <summary>
    ''' cp is checked against Form1.ComputeSha256Hash of the typed current password, so it must come
    ''' from that same function.
    ''' </summary>
    Public Sub New(forced As Boolean, cp As String)

        ' This call is required by the designer.
        InitializeComponent()

        isForced = forced
        currentPasswordHash = cp
        ' Add any initialization after the InitializeComponent() call.

    End Sub
    Private Sub btn_OK_Click(sender As Object, e As EventArgs) Handles btn_OK.Click
        ' Validate the current, new and confirm password
        If ValidatePassword() Then
            ' Set the new password and close the form
            NewPassword = txt_NewPassword.Text
            DialogResult = DialogResult.OK
            Close()
        End If

    End Sub

    ''' <summary>
    ''' Esc also lands here because btn_Cancel is the form's CancelButton, so forced mode cannot be
    ''' skipped by keyboard.
    ''' </summary>
    Private Sub btn_Cancel_Click(sender As Object, e As EventArgs) Handles btn_Cancel.Click
        ' Just close the form if canceled
        If isForced = True Then
            Dim confirmCancel = MessageBox.Show("You must change your password." &
                          vbCrLf & "You will be logged out if you Cancel." &
                          vbCrLf & "Are you sure you want to Cancel the password change?",
                          "Password Change Required",
                          MessageBoxButtons.YesNo,
                          MessageBoxIcon.Exclamation)

            ' Answering No keeps the dialog open with its fields intact.
            If confirmCancel = DialogResult.Yes Then
                ' Close the form
                DialogResult = DialogResult.Cancel
                Close()
            End If
        Else
            DialogResult = DialogResult.Cancel
            Close()
        End If
    End Sub
    ''' <summary>
    ''' Checks run in order and stop at the first failure, so each attempt shows one message.
    ''' </summary>
    Private Function ValidatePassword() As Boolean
        ' Validate the current password, the new password and confirm password
        Dim enteredPassword = txt_NewPassword.Text
        Dim confirmPassword = txt_ConfirmPassword.Text

        ' Validate the current password against its stored hash
        If Not currentPasswordHash = Form1.ComputeSha256Hash(txt_CurrentPassword.Text) Then
            MessageBox.Show("You entered the incorrect Current password.", "Invalid Password", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If

        ' Validate if the new password and confirm password match
        If Not enteredPassword.Equals(confirmPassword) Then
            MessageBox.Show("The new password and the confirmation do not match.", "Invalid Password", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If

        If Not IsPasswordComplex(enteredPassword) Then
            MessageBox.Show("Password does not meet complexity requirements. Please enter a password that is at least 8 characters long and contains at least 3 of the following: a lowercase letter, an uppercase letter, a digit, and a special character.")
            Return False
        End If

        ' Validate if the new password and current password do not match
        If enteredPassword.Equals(txt_CurrentPassword.Text) Then
            MessageBox.Show("Your new password cannot be the same as your old password.", "Invalid Password", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' "abcdEF12" passes (lower, upper, digit, length 8). "Abcdefgh" fails with two classes. Only
    ''' the eight listed symbols count as special, so "?" or "-" add nothing.
    ''' </summary>
    Private Function IsPasswordComplex(password As String) As Boolean
        Dim complexityCount As Integer = 0

        ' Check if password contains at least one lowercase letter
        If password.Any(Function(c) Char.IsLower(c)) Then
            complexityCount += 1
        End If

        ' Check if password contains at least one uppercase letter
        If password.Any(Function(c) Char.IsUpper(c)) Then
            complexityCount += 1
        End If

        ' Check if password contains at least one digit
        If password.Any(Function(c) Char.IsDigit(c)) Then
            complexityCount += 1
        End If

        ' Check if password contains at least one special character
        If password.IndexOfAny("!@#$%^&*".ToCharArray()) >= 0 Then
            complexityCount += 1
        End If

        ' Check if password meets the complexity requirement
        Return password.Length >= 8 AndAlso complexityCount >= 3
    End Function
End Class
End Namespace
