Namespace Nexus
Partial Class ParticipantEditor

    ' UI Controls
    Private split As SplitContainer
    Private lst As ListBox
    Private btnAdd As Button
    Private btnRemove As Button
    Private btnUp As Button
    Private btnDown As Button
    Private btnImport As Button

    Private txtName As TextBox
    Private cboCategory As ComboBox
    Private txtParty As TextBox
    Private txtRole As TextBox
    Private txtTitle As TextBox
    Private txtFirm As TextBox
    Private txtNotes As TextBox
    Private chkActive As CheckBox
    Private chkAppeared As CheckBox

    Private lblStatus As Label
    Private btnSave As Button
    Private btnCancel As Button

    Private Sub InitializeComponent()

    End Sub

End Class
End Namespace
