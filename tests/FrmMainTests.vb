''' <summary>
''' Drives frmMain through its controls as a user would, with the Ui helpers clicking buttons and
''' answering dialogs and message boxes from a timer. Each test builds its own frmMain and first
''' logs on as the seeded admin user, because the licence, mail and password controls stay disabled
''' until logon succeeds. Generate fills every input of the licence form and returns the code it
''' produces, which later tests decode or mail. The password test changes the stored user row and
''' the table itself, and puts both back in Finally blocks, so later tests can still log on with the
''' seeded password.
''' </summary>
Public Class FrmMainTests

    ' The seeded user logs on and the window opens up; a wrong or empty password is refused.
    <Fact>
    Public Sub LogonOpensTheWindowAndRefusesWrongPasswords()
        Using frm As New frmMain
            ' A wrong password and an empty one give the same message, and both leave the controls
            ' disabled.
            For Each szPw As String In {"wrong", ""}
                Assert.Equal({"Invalid User Name or Password"}, LogonMain(frm, "admin", szPw))
                Assert.False(Ctl(Of GroupBox)(frm, "grpLicence").Enabled)
                Assert.False(Ctl(Of Button)(frm, "btnChangePassword").Enabled)
            Next

            ' A good logon shows no message and fills the global user name, id and company.
            Assert.Empty(LogonMain(frm, "admin", "admin"))
            Assert.True(Ctl(Of GroupBox)(frm, "grpLicence").Enabled)
            Assert.True(Ctl(Of GroupBox)(frm, "grpMail").Enabled)
            Assert.True(Ctl(Of Button)(frm, "btnChangePassword").Enabled)
            Assert.Equal("admin", glUsrName)
            Assert.Equal(1, glUsrid)
            Assert.Equal("RegisterKey", glUsrCom)
        End Using
    End Sub

    ' Generate gives a code that Decrypt_mPosCode reads back field by field, the numbers as
    ' typed and the address lines as they end under Mono.
    <Fact>
    Public Sub GenerateGivesACodeThatDecryptsToTheFields()
        Using frm As New frmMain
            LogonMain(frm, "admin", "admin")
            Dim szCode As String = Generate(frm)

            Dim nVer, nLicType, nTerminal, nMobile, nModule As Integer
            Dim szAddr As String = "", szComName As String = "", szMcht As String = ""
            Dim bTry As Boolean, dtExp As Date, nStartup As enumStartUpType
            Assert.True(clsKeyCode.Decrypt_mPosCode(szCode, nVer, szAddr, nLicType, nTerminal, nMobile, bTry, dtExp, nStartup, nModule, szComName, szMcht))
            Assert.Equal(3, nVer)
            ' The address is typed with LF line endings, while the expected value is built from
            ' the CRLF constant, so both forms must reduce to the same licence name.
            Assert.Equal(clsKeyCode.GetCompanyAddrLicenceName(SHOP & SHOP_ADDR), szAddr)
            ' These four numbers come back as they were typed into the NumericUpDown boxes.
            Assert.Equal({2, 3, 4, 5}, {nLicType, nTerminal, nMobile, nModule})
            Assert.True(bTry)
            Assert.Equal(New Date(2027, 6, 30), dtExp)
            Assert.Equal(enumStartUpType.POS_Retail, nStartup)
            Assert.Equal(SHOP_COMPANY, szComName)
            Assert.Equal("M123", szMcht)
        End Using
    End Sub

    Private Function Generate(ByVal frm As frmMain) As String
        Ctl(Of TextBox)(frm, "txtShopName").Text = SHOP
        Ctl(Of TextBox)(frm, "txtAddress").Text = SHOP_ADDR.Replace(vbCrLf, vbLf)
        Ctl(Of TextBox)(frm, "txtComName").Text = SHOP_COMPANY
        Ctl(Of NumericUpDown)(frm, "nudLicenseType").Text = "2"
        Ctl(Of NumericUpDown)(frm, "nudNumTerminal").Text = "3"
        Ctl(Of NumericUpDown)(frm, "nudNumMobile").Text = "4"
        Ctl(Of NumericUpDown)(frm, "nudModuleType").Text = "5"
        Ctl(Of CheckBox)(frm, "chkTry").Checked = True
        Ctl(Of DateTimePicker)(frm, "dtpExpDate").Value = New Date(2027, 6, 30)
        ' The combo box holds enumStartUpType values, so the enum value itself is selected.
        Ctl(Of ComboBox)(frm, "cboStartupType").SelectedItem = enumStartUpType.POS_Retail
        Ctl(Of TextBox)(frm, "txtEOrderMchtCode").Text = "M123"
        ' Click runs the button inside RunModal, which closes any message box the generation
        ' shows.
        Click(frm, "btnGenerate")
        Return Ctl(Of TextBox)(frm, "txtCode").Text
    End Function

    ' Opens Change Password and saves szPw in both boxes; Nothing leaves the placeholder. Gives the
    ' messages shown and whether the dialog closed with OK.
    Private Function ChangePassword(ByVal frm As frmMain, ByVal szPw As String, ByVal szVerPw As String, ByRef bSaved As Boolean) As List(Of String)
        ' The result is first kept in a local, because a lambda cannot capture a ByRef parameter.
        ' It is copied into bSaved after Click returns.
        Dim bOK As Boolean
        Dim messages As List(Of String) = Click(frm, "btnChangePassword",
            Sub(dlg As Form)
                If szPw IsNot Nothing Then
                    Ctl(Of TextBox)(dlg, "txtPw").Text = szPw
                    Ctl(Of TextBox)(dlg, "txtVerPw").Text = szVerPw
                End If
                Ctl(Of Button)(dlg, "OK_Button").PerformClick()
                bOK = dlg.DialogResult = DialogResult.OK
                ' When OK leaves the dialog open because validation failed, Cancel closes it so
                ' the modal call returns.
                If Not bOK Then Ctl(Of Button)(dlg, "Cancel_Button").PerformClick()
            End Sub)
        bSaved = bOK
        Return messages
    End Function

    ' An empty or mismatched password is refused with its message; the placeholder saves
    ' nothing; a save that the database refuses is reported; a new password is saved, and logon
    ' then takes it and refuses the old one.
    <Fact>
    Public Sub ChangePasswordSavesOnlyAValidNewPassword()
        Using frm As New frmMain
            Dim bSaved As Boolean
            LogonMain(frm, "admin", "admin")
            ' A password made only of spaces counts as empty.
            Assert.Equal({"Password Cannot Empty"}, ChangePassword(frm, "  ", "  ", bSaved))
            Assert.False(bSaved)
            Assert.Equal({"User Password Verify Error"}, ChangePassword(frm, "secret1", "secret2", bSaved))
            Assert.False(bSaved)
            ' The placeholder closes the dialog with OK and no message, and the next logon with
            ' "admin" shows that the password is unchanged.
            Assert.Empty(ChangePassword(frm, Nothing, Nothing, bSaved))
            Assert.True(bSaved)
            Assert.Empty(LogonMain(frm, "admin", "admin"))
            ' Renaming the password column makes the save fail, which gives the error message.
            ' Finally renames it back for later tests.
            Exec("ALTER TABLE TCodeUser RENAME COLUMN usrPw TO usrPwOld")
            Try
                Assert.Equal({"Save Password Error"}, ChangePassword(frm, "secret1", "secret1", bSaved))
                Assert.False(bSaved)
            Finally
                Exec("ALTER TABLE TCodeUser RENAME COLUMN usrPwOld TO usrPw")
            End Try

            Try
                ' " secret1 " is accepted against "secret1", and logon then works with "secret1",
                ' so the spaces around the new password are dropped.
                Assert.Empty(ChangePassword(frm, " secret1 ", "secret1", bSaved))
                Assert.True(bSaved)
                Assert.Empty(LogonMain(frm, "admin", "secret1"))
                Assert.Equal({"Invalid User Name or Password"}, LogonMain(frm, "admin", "admin"))
            Finally
                ' Puts back the seeded password, stored in the form that GetPasswordEncrypt gives.
                Exec("UPDATE TCodeUser SET usrPw = @p0 WHERE usrid = 1", clsKeyCode.GetPasswordEncrypt("admin"))
            End Try
        End Using
    End Sub

    ' Send mails the code to the SMTP server.
    <Fact>
    Public Sub SendMailsTheCode()
        ' MAILDIR names the folder where the SMTP server drops each message. Files already in
        ' "new" are listed first, so the sent mail is the only new file.
        Dim szMaildir As String = IO.Path.Combine(Environment.GetEnvironmentVariable("MAILDIR"), "new")
        Using frm As New frmMain
            LogonMain(frm, "admin", "admin")
            Dim szCode As String = Generate(frm)
            Ctl(Of TextBox)(frm, "txtTo").Text = "customer@shop.example"
            Ctl(Of TextBox)(frm, "txtFrom").Text = "staff@registerkey.example"
            Dim before As String() = IO.Directory.GetFiles(szMaildir)
            Click(frm, "btnSend")

            Dim szMail As String = IO.File.ReadAllText(IO.Directory.GetFiles(szMaildir).Except(before).Single)
            Assert.Contains("From: staff@registerkey.example" & vbLf, szMail)
            Assert.Contains("To: customer@shop.example" & vbLf, szMail)
            Assert.Contains("Subject: Licence Code" & vbLf, szMail)
            ' Headers end in LF, and after the blank line the body is exactly the generated code.
            Assert.EndsWith(vbLf & vbLf & szCode, szMail.TrimEnd())
        End Using
    End Sub

End Class
