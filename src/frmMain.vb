Public Class frmMain

    Private Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        For Each nType As enumStartUpType In [Enum].GetValues(GetType(enumStartUpType))
            cboStartupType.Items.Add(nType)
        Next
        cboStartupType.SelectedIndex = 0
    End Sub

    Private Sub btnLogon_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLogon.Click
        ' The rest of the window opens up only after a logon.
        If Not mdLogon.DoLogon(txtUserName.Text, txtPassword.Text) Then
            MsgBox("Invalid User Name or Password", MsgBoxStyle.Exclamation)
            Exit Sub
        End If
        btnChangePassword.Enabled = True
        grpLicence.Enabled = True
        grpMail.Enabled = True
    End Sub

    Private Sub btnChangePassword_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnChangePassword.Click
        Using dlg As New dlgChangePassword
            dlg.ShowDialog(Me)
        End Using
    End Sub

    Private Sub btnGenerate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGenerate.Click
        ' The address text is built as IsRegMatch builds it from TCompany's cmpName and cmpFullAddr,
        ' whose lines end with vbCrLf whatever line ends the box gives.
        Dim szAddr As String = clsKeyCode.GetCompanyAddrLicenceName(txtShopName.Text.ToLower.Trim & Join(txtAddress.Lines, vbCrLf).ToLower.Trim)
        ' Each number is taken as its box shows it: typed text may not have reached Value yet.
        txtCode.Text = clsKeyCode.Encrypt_mPosCode(szAddr, Val(nudLicenseType.Text), Val(nudNumTerminal.Text), Val(nudNumMobile.Text),
                                                   chkTry.Checked, dtpExpDate.Value, cboStartupType.SelectedItem, Val(nudModuleType.Text),
                                                   txtComName.Text, txtEOrderMchtCode.Text)
    End Sub

    Private Sub btnSend_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSend.Click
        SendMail.Start.MainRun(New String() {txtTo.Text, txtFrom.Text, "Licence Code", txtCode.Text})
    End Sub

End Class
