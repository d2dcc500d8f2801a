' Dialog for editing a hearing's file number, description and its panel, staff, counsel and
' witness lists. The constructor makes sure all four lists exist and binds each one to a grid
' through its own BindingSource, so grid edits change the lists directly. OK copies the text boxes
' back before closing.
Namespace Nexus
Public Class HearingInfoBox
    Public Property HearingInfo As HearingInformation

    Sub New(Info As HearingInformation)
        Dim panel As New BindingSource
        Dim staff As New BindingSource
        Dim counsel As New BindingSource
        Dim witnesses As New BindingSource

        ' A supplied object is edited in place, and only its missing lists are replaced with empty
        ' ones so that binding never receives Nothing.
        If Info IsNot Nothing Then
            HearingInfo = Info
            If HearingInfo.Panel Is Nothing Then HearingInfo.Panel = New List(Of HearingPanel)
            If HearingInfo.Staff Is Nothing Then HearingInfo.Staff = New List(Of HearingStaff)
            If HearingInfo.Counsel Is Nothing Then HearingInfo.Counsel = New List(Of HearingCounsel)
            If HearingInfo.Witnesses Is Nothing Then HearingInfo.Witnesses = New List(Of HearingWitness)
        Else
            HearingInfo = New HearingInformation
            HearingInfo.Panel = New List(Of HearingPanel)
            HearingInfo.Staff = New List(Of HearingStaff)
            HearingInfo.Counsel = New List(Of HearingCounsel)
            HearingInfo.Witnesses = New List(Of HearingWitness)
        End If

        InitializeComponent()
        ' The controls exist only after InitializeComponent, so all control setup comes after that
        ' call.
        txt_FileNo.Text = HearingInfo.FileNo
        txt_Description.Text = HearingInfo.Description

        panel.DataSource = HearingInfo.Panel
        staff.DataSource = HearingInfo.Staff
        counsel.DataSource = HearingInfo.Counsel
        witnesses.DataSource = HearingInfo.Witnesses
        dgv_Panel.DataSource = panel
        dgv_Staff.DataSource = staff
        dgv_Counsel.DataSource = counsel
        dgv_Witnesses.DataSource = witnesses

        ' Rows the user adds or deletes go straight into the bound list.
        dgv_Panel.AllowUserToAddRows = True
        dgv_Panel.AllowUserToDeleteRows = True
        dgv_Staff.AllowUserToAddRows = True
        dgv_Staff.AllowUserToDeleteRows = True
        dgv_Counsel.AllowUserToAddRows = True
        dgv_Counsel.AllowUserToDeleteRows = True
        dgv_Witnesses.AllowUserToAddRows = True
        dgv_Witnesses.AllowUserToDeleteRows = True
    End Sub

    Private Sub btn_OK_Click(sender As Object, e As EventArgs) Handles btn_OK.Click
        ' Only the text fields need copying here, because grid edits are already in the lists.
        HearingInfo.FileNo = txt_FileNo.Text
        HearingInfo.Description = txt_Description.Text
        DialogResult = Windows.Forms.DialogResult.OK
        Close()
    End Sub

    Private Sub btn_Cancel_Click(sender As Object, e As EventArgs) Handles btn_Cancel.Click
        ' Cancel discards the text-box values but keeps any grid edits already made to the lists.
        DialogResult = Windows.Forms.DialogResult.Cancel
        Close()

    End Sub
End Class
End Namespace
