Partial Public Class clsKeyCode

#Region "Registration"

    Public Shared Function IsRegMatch(ByRef szErr As String) As Boolean
        Dim OldVersion As Integer, LicenseType As Integer, StartupType As Integer, ModulType As Integer
        Dim NumMobile As Integer, NumTerminal As Integer
        Dim dr As DataRow
        Dim ds As DataSet = New DataSet
        Dim szSQL As String = " Select * from TCompany; "
        szSQL &= _
        " Select comString, comInt32 from TCommon where  comid=" & enumCommon.Common_KeyCode & ";"
        szSQL &= _
         " Select comString, comInt32 from TCommon where  comid=" & enumCommon.Common_Module & ";"

        szSQL &= _
        " Select count(*) from TPntInfo where  piType=" & EnumPntType.POS_Terminal & ";"

        Call mdSqlComm.mdSQLFillData(szSQL, ds, Nothing)

        Dim tblCmp As DataTable = ds.Tables(0)
        If (tblCmp.Rows.Count = 0) Then Return False

        Dim szKeyCode As String = ds.Tables(1).Rows(0).Item("comString")
        EncryptKeyCode(szKeyCode, False)

        Dim szModuleCode As String = ds.Tables(2).Rows(0).Item("comString")

        Dim IsReged As Boolean, bTry As Boolean
        Dim szCompAddrLicenseName As String, szLicCompAddrName As String
        Dim RegExpDate As Date, szLicCompName As String, szEOrderMchtCode As String

        dr = tblCmp.Rows(0)

        szLicCompAddrName = ""
        szCompAddrLicenseName = ""
        RegExpDate = Nothing
        szLicCompName = "": szEOrderMchtCode = ""

        szCompAddrLicenseName = GetCompanyAddrLicenceName(dr.Item("cmpName").ToLower.Trim & _
                                                     dr.Item("cmpFullAddr").ToLower.Trim)

        IsReged = Decrypt_mPosCode(szModuleCode, OldVersion, szLicCompAddrName, LicenseType, NumTerminal, NumMobile, bTry, RegExpDate, StartupType, ModulType, szLicCompName, szEOrderMchtCode)

        Dim nTransCountChk As Boolean = CheckTransRecordOverLimit()

        If Not IsReged Then
            If nTransCountChk Then
                szErr = "Error: Register"
                Return False
            End If
            szErr = "TrialVersion"
            gLicenseNumMobile = 3
            gStartUpType = If(IsDBNull(ds.Tables(1).Rows(0).Item("comInt32")), 1, ds.Tables(1).Rows(0).Item("comInt32"))
            gModuleType = If(IsDBNull(ds.Tables(2).Rows(0).Item("comInt32")), 0, ds.Tables(2).Rows(0).Item("comInt32"))
            PresetPkgModule()
            Return True
        End If
        If (szCompAddrLicenseName <> szLicCompAddrName) Then
            If nTransCountChk Then
                szErr = "Error: Register"
                Return False
            End If
            szErr = "TrialVersion"
            gLicenseNumMobile = 3
            gStartUpType = If(IsDBNull(ds.Tables(1).Rows(0).Item("comInt32")), 1, ds.Tables(1).Rows(0).Item("comInt32"))
            gModuleType = If(IsDBNull(ds.Tables(2).Rows(0).Item("comInt32")), 0, ds.Tables(2).Rows(0).Item("comInt32"))
            PresetPkgModule()
            Return True
        End If
        If OldVersion >= 2 Then
            If szLicCompName.ToLower.Trim <> dr.Item("cmpActComName").ToLower.Trim Then
                If nTransCountChk Then
                    szErr = "Error: Register"
                    Return False
                End If
                szErr = "TrialVersion"
                gLicenseNumMobile = 3
                gStartUpType = If(IsDBNull(ds.Tables(1).Rows(0).Item("comInt32")), 1, ds.Tables(1).Rows(0).Item("comInt32"))
                gModuleType = If(IsDBNull(ds.Tables(2).Rows(0).Item("comInt32")), 0, ds.Tables(2).Rows(0).Item("comInt32"))
                PresetPkgModule()
                Return True
            End If
        End If

        If bTry Then
            If Now > RegExpDate Then
                szErr = "Error: Register Already Expired"
                Return False
            End If
        End If
        If ds.Tables(3).Rows(0)(0) > NumTerminal Then
            szErr = "Error: License is " & NumTerminal & " Terminal. Current have " & ds.Tables(3).Rows(0)(0) & " Terminal."
            Return False
        End If

        Dim szSql2 As String = "", tbTmp As DataTable = New DataTable
        If OldVersion >= 2 Then
            If StartupType <> mdVal(ds.Tables(1).Rows(0).Item("comInt32")) Then
                szSql2 &= " Update TCommon Set comInt32=" & StartupType & " where comid=" & enumCommon.Common_KeyCode & ";"
            End If

            If ModulType <> mdVal(ds.Tables(2).Rows(0).Item("comInt32")) Then
                szSql2 &= " Update TCommon Set comInt32=" & ModulType & " where comid=" & enumCommon.Common_Module & ";"
            End If
        Else
            'db move from old to new, so need to get from reg
            StartupType = If(IsDBNull(ds.Tables(1).Rows(0).Item("comInt32")), 0, ds.Tables(1).Rows(0).Item("comInt32"))
            If StartupType = 0 Then
                StartupType = mdVal(mdRegGetLocalMachineString("StartupType", "0"))
                If StartupType = 0 Then StartupType = 1
                szSql2 &= " Update TCommon Set comInt32=" & StartupType & " where comid=" & enumCommon.Common_KeyCode & ";"

            End If
            If IsDBNull(ds.Tables(2).Rows(0).Item("comInt32")) Then
                szSql2 &= " Update TCommon Set comInt32=0 where comid=" & enumCommon.Common_Module & ";"
            End If
        End If

        If szSql2 <> "" Then
            Call mdSQLFillData(szSql2, tbTmp, Nothing)
        End If

        gLicenseNumMobile = NumMobile
        gStartUpType = StartupType
        gModuleType = ModulType

        'need to run at the first load time. otherwise, Module not setting yet.
        PresetPkgModule()

        Return True
    End Function

    Public Shared Sub PresetPkgModule()
        Select Case gStartUpType
            Case enumStartUpType.POS_Rtl_PLU, enumStartUpType.POS_Barcode, enumStartUpType.POS_Retail, enumStartUpType.POS_WithProp

                If (gModuleType And 524288) = 0 AndAlso (gModuleType And 1048576) = 0 AndAlso _
                    (gModuleType And 2097152) = 0 AndAlso (gModuleType And 4194304) = 0 AndAlso _
                    (gModuleType And 8388608) = 0 AndAlso (gModuleType And 16777216) = 0 AndAlso _
                    (gModuleType And 33554432) = 0 Then

                    If gnBchid = 0 Then
                        gModuleType = gModuleType Or 33554432
                    Else
                        gModuleType = gModuleType Or 4194304
                    End If
                End If
        End Select
    End Sub

    Public Shared Function GetRegExpDate(ByRef IsTryVer As Boolean, ByRef DateExpired As Date) As Boolean
        Dim ds As DataSet = New DataSet
        Dim szSQL As String = " Select * from TCompany; "
        szSQL &= " Select comString, comInt32 from TCommon where  comid=" & enumCommon.Common_Module & ";"
        Call mdSqlComm.mdSQLFillData(szSQL, ds, Nothing)

        If ds.Tables(0).Rows.Count = 0 Then Return False

        Dim OldVersion As Integer, LicenseType As Integer, StartupType As Integer, ModulType As Integer
        Dim NumMobile As Integer, NumTerminal As Integer
        Dim RegKeyCode As String
        Dim bTry As Boolean

        RegKeyCode = ds.Tables(1).Rows(0).Item("comString")
        If RegKeyCode = "" Then
            IsTryVer = True
            DateExpired = Nothing
            Return True
        End If

        Dim dr As DataRow = ds.Tables(0).Rows(0)
        Dim szCompAddrLicenseName As String = "", szLicCompAddrName As String = "", RegExpDate As Date = Nothing

        Dim szLicCompName As String = "", szEOrderMchtCode As String = ""

        szCompAddrLicenseName = GetCompanyAddrLicenceName(dr.Item("cmpName").ToLower.Trim & _
                                                     dr.Item("cmpFullAddr").ToLower.Trim)

        Dim bCodeValid As Boolean = Decrypt_mPosCode(RegKeyCode, OldVersion, szLicCompAddrName, LicenseType, NumTerminal, NumMobile, bTry, RegExpDate, StartupType, ModulType, szLicCompName, szEOrderMchtCode)
        If Not bCodeValid Then Exit Function

        If bTry Then
            IsTryVer = True
            DateExpired = RegExpDate
            Return True
        End If

        IsTryVer = False
        DateExpired = Nothing

    End Function


#End Region

#Region "Encryption"

    Private Shared gszAryKeyCode() As String = _
    {"Zz99Aa11", "JK5d6", "pKhG54", _
    "Sd46eW", "K3yHt6", "Kjh89W", "jAfD6T", "xGb5Yt", "qkg8E6c", _
    "ChkE46", "jKK89h", "RtR78e", "mNt78y", "AhF7R4", "We5h9H", _
    "KpP9W", "Qkp9rT", "Qwh95r", "kJh8Qr5", "9R5kdf", "8tYre", _
    "6QknM", "Wey6w", _
    "8Qwk", "8yCx", "Xd3A", "Af5d", "Hjk7W", "k8KtE", "Erw5M", "Mwt7", "AxY7y", _
    "6GhRe", "3mNy", "6W3eT", "kP83d", _
    "7Yhj", "yK9W", "j9Hg3", "kTr7", "bH4Thk", "jGhTr3", "k7Tye", "7Yfde", "hWe4T", "dQw5Yt", _
    "tr8G", "Hj9K", "pT8D", "Dfg7w", "aHk7Gy", "kHg8W", "eWmY5n", "N7Re", "mY7W", "Mha3Dw", "BkJ8", _
    "C7yR", "cD5JP", "K5YqH", "Hke6D", "Wa7jK", "Fg4weR", "My8dQ3", "Kny6W"}

    Public Shared Function GenTryDate(ByRef dateRet As Date, _
                                      ByRef szCompChr As String, _
                                      ByRef szAddrChr As String) As String
        Dim szBuff As String, chk As Integer = 0
        Dim gszKeyCodeAryChar() As String = _
        {"A", "9", "F", "C", "5", "R", "D", _
         "X", "4", "E", "3", "H", "2", "7", _
         "Y", "G"}

        szBuff = dateRet.ToString("yyMMdd")

        szBuff += Data_Asc_Hex(szCompChr & szAddrChr)

        For i As Integer = 0 To szBuff.Length - 1
            chk += Asc(szBuff.Chars(i))
        Next
        chk = chk Mod 100
        szBuff += chk.ToString("00")

        GenTryDate = ""
        For i As Integer = 0 To szBuff.Length - 1
            GenTryDate += gszKeyCodeAryChar(Val("&h" & szBuff.Chars(i)))
        Next
        GenTryDate = "A#" & GenTryDate
    End Function

    Public Shared Function Data_Asc_Hex(ByVal Data As String) As String
        Dim AddData As String
        Data_Asc_Hex = ""
        Do While Data.Length > 0
            AddData = Hex(Asc(Data.Substring(0, 1).ToString))
            Data = Data.Substring(1, (Data.Length - 1))
            Data_Asc_Hex = Data_Asc_Hex + AddData
        Loop
    End Function
    Public Shared Function Data_Hex_Asc(ByVal Data As String) As String
        Data_Hex_Asc = ""
        Do While Data.Length > 0
            Dim AddData As String = Chr(Val("&h" & Data.Substring(0, 2)))
            Data = Data.Substring(2, Data.Length - 2)
            Data_Hex_Asc = Data_Hex_Asc + AddData
        Loop
    End Function

    Public Shared Function GetNumberMobile(ByVal szDirtyEncrypt As String) As Integer
        Return 100
    End Function

#End Region

End Class

Partial Public Class clsKeyCode

    Public Shared Function CheckTransRecordOverLimit() As Boolean
        Dim szKey As String = mdRegistry.mdRegGetLocalMachineString("xxxxxxxxxx", "0")
        If szKey = "1" Then Return False
        Dim szSQL As String = " Select count(*) from TTrnHdr ; "
        Dim tbTemp As New DataTable
        Call mdSQLFillData(szSQL, tbTemp, Nothing)

        If mdVal(tbTemp.Rows(0)(0)) > 300 Then Return True
        Return False
    End Function


    Public Shared Function GetPasswordEncrypt(ByVal szVal As String) As String
        If szVal = "" Then Return ""
        Dim aryABCaps() As String = {"M", "P", "0", "2", "6", "T", "3", "K", "J", "N", "8", "H", "B", "7", "Y", "G", "Q", _
                                     "M", "9", "F", "C", "5", "R", "D", "X", "4", "E", "S", "W", "A", "O", _
                                     "0", "Q", "W", "E", "R", "T", "Y", "U", "I", "O", _
                                     "P", "I", "Z", "A", "S", "D", "F", "G", "H", "J", _
                                     "K", "L", "Z", "X", "C", "V", "B", "N", "M"}

        Dim ARY_KEY_DECRYPT() As String = _
        {"0", "9", "F", "C", "5", "R", "D", "X", "4", "E", _
         "S", "W", "A", "Q", "W", "E", "R", "T", "Y", "U", _
         "I", "O", "P", "I", "Z", "A", "S", "D", "F", "G", _
         "H", "J", "K", "L", "Z", "X", "C", "V", "B", "N", _
         "M", "P", "2", "6", "T", "3", "K", "J", "N", "8", _
         "H", "B", "7", "Y", "G", "Q", "M"}

        Dim nTmp As Integer
        Dim szRet As String = ""
        Dim arByte() As Byte

        arByte = System.Text.Encoding.ASCII.GetBytes(szVal)
        For i As Integer = 0 To arByte.Length - 1
            nTmp = arByte(i)
            szRet &= aryABCaps(nTmp Mod (UBound(aryABCaps) - 1))
            szRet &= ARY_KEY_DECRYPT(nTmp Mod (UBound(ARY_KEY_DECRYPT) - 1))
        Next
        Return szRet
    End Function

End Class
