Option Explicit On
Imports System
Imports System.Data

Module mdLogon

    ''' <summary>
    ''' An empty password fails before any query. The password is encrypted with clsKeyCode and
    ''' compared with usrPw, and quotes in the user name are doubled. A query error shows a message
    ''' box and returns False.
    ''' </summary>
    Function DoLogon(ByVal szUserName As String, ByVal szPassword As String) As Boolean
        If szPassword = "" Then Return False
        Dim bFilled As Boolean
        Dim dt As New DataTable
        Dim bResult As Boolean = False
        Dim szPWEnc As String = clsKeyCode.GetPasswordEncrypt(szPassword)

        Dim szSql As String = "Select usrid,usrLoginName,usrComp from TCodeUser where " &
            "usrLoginName='" & Replace(szUserName, "'", "''") & "' and usrPw='" & szPWEnc & "'"
        Try
            bFilled = mdSqlComm.mdSQLFillData(szSql, dt, Nothing)
        Catch ex As Exception
            MsgBox("Internet Error : " & ex.Message, MsgBoxStyle.Critical)
            Return False
        End Try

        If Not bFilled Then Return False
        ' If several rows match, only the first sets the mdConst user id, name and company.
        If dt.Rows.Count > 0 Then
            mdConst.glUsrid = CInt(dt.Rows(0)("usrid"))
            mdConst.glUsrName = CStr(dt.Rows(0)("usrLoginName"))
            mdConst.glUsrCom = CStr(dt.Rows(0)("usrComp"))
            bResult = True
        End If

        Return bResult

    End Function

End Module
