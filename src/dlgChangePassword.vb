''' <summary>
''' Dialog for changing the logged-in user's password. On load it shows the user name and fills both
''' password boxes with a placeholder. OK validates the entries, and only when the text differs from
''' the placeholder does it store the encrypted password for glUsrid. The dialog closes with OK only
''' if saving succeeds.
''' </summary>
Public Class dlgChangePassword
    ''' <summary>
    ''' Leaving both boxes at this value means the existing password is kept.
    ''' </summary>
    Const _szDummyPw As String = "~![}{~%*"
    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        If Not SavePassword(glUsrid) Then Exit Sub

        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub dlgChangePassword_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        txtName.Text = glUsrName
        txtPw.Text = _szDummyPw
        txtVerPw.Text = _szDummyPw
    End Sub
    Private Function SavePassword(ByVal id As Integer) As Boolean
        Dim bSuc As Boolean = False
        Dim szSql As String

        ' Both fields are trimmed before comparison, so leading or trailing spaces are ignored and
        ' are never saved.
        If txtPw.Text.Trim = "" Then
            MsgBox("Password Cannot Empty", MsgBoxStyle.Exclamation)
            Return False
        ElseIf txtPw.Text.Trim <> txtVerPw.Text.Trim Then
            MsgBox("User Password Verify Error", MsgBoxStyle.Exclamation)
            Return False
        End If

        mdWait(True)
        Dim ret  'int - sucess, string - error msg
        bSuc = True
        ' When the placeholder is left unchanged, no update runs and bSuc stays True.
        If _szDummyPw <> txtPw.Text.Trim Then
            szSql = "" + _
                    " UPDATE TCodeUser SET usrPw=N'" & clsKeyCode.GetPasswordEncrypt(txtPw.Text.Trim).Replace("'", "''") & "' where usrid=" & id & vbCrLf
            szSql += " Select 1" + vbCrLf
            ret = mdSQLTransEndRet(szSql)
            ' An Integer result means success, a String is shown as the error text, and anything
            ' else is reported as a generic failure.
            If TypeOf (ret) Is Integer Then

            ElseIf TypeOf (ret) Is String Then
                MsgBox(ret, MsgBoxStyle.Exclamation)
                bSuc = False
            Else
                MsgBox("Save Password Error", MsgBoxStyle.Exclamation)
                bSuc = False
            End If
        End If
        mdWait(False)
        Return (bSuc)
    End Function

End Class
