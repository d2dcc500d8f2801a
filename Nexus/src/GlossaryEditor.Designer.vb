Namespace Nexus
Partial Class GlossaryEditor
    Inherits System.Windows.Forms.Form

    'ui controls
    Private split As SplitContainer
    Private lst As ListBox
    Private btnAdd As Button
    Private btnRemove As Button
    Private btnUp As Button
    Private btnDown As Button
    Private btnImport As Button

    Private txtTerm As TextBox
    Private txtMisspellings As TextBox
    Private txtNotes As TextBox
    Private txtAliases As TextBox
    Private chkActive As CheckBox

    Private lblStatus As Label
    Private btnSave As Button
    Private btnCancel As Button

End Class
End Namespace
