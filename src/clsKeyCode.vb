#Region "imports"


#End Region

''' <summary>
''' Handles licence data for the application. GetKeyCode reads a stored key from TCommon once,
''' reverses EncryptKeyCode's byte shift on it and caches it in gszKeyCode, and IsKeyCodeValid
''' compares a supplied key with that cached value or with gszAryKeyCode(0). Encrypt_mPosCode and
''' Decrypt_mPosCode turn licence fields to and from one "||"-separated string passed through
''' clsAESEncrypt. GetCompanyRegCode and GetCompanyAddrLicenceName reduce a company name or address
''' to a normalised form, and GetCompName reads the company name from TCompany.
''' </summary>
Public Class clsKeyCode

#Region "Public function"

    Public Shared Function IsKeyCodeValid(ByVal szKeyCode As String, _
                                  ByVal szMerchantCode As String) As Boolean
        ' The first check can run the database read in GetKeyCode, so the first call needs a
        ' working connection; szMerchantCode plays no part in the result.
        If szKeyCode = GetKeyCode() Then
            Return True
        End If
        If szKeyCode = gszAryKeyCode(0) Then
            Return True
        End If
        Return False
    End Function

    Public Shared Function GetKeyCode() As String
        ' An empty gszKeyCode means nothing is cached yet, so only the first call, or a call after
        ' an empty result, reads the table.
        If gszKeyCode = "" Then
            Dim tbKey As DataTable = New DataTable
            Dim szSQL As String = " Select comString  from TCommon where comid=" & enumCommon.Common_KeyCode & "; "
            Call mdSqlComm.mdSQLFillData(szSQL, tbKey, Nothing)
            ' This assumes the query returns at least one row; with none, Rows(0) throws instead
            ' of falling back.
            gszKeyCode = tbKey.Rows(0).Item(0)
            ' Passing False adds 3 to each byte, which undoes a value stored with bEncrypt True.
            EncryptKeyCode(gszKeyCode, False)
            If gszKeyCode = "" Then
                gszKeyCode = gszAryKeyCode(0)
            End If
        End If
        Return gszKeyCode
    End Function

    Public Shared Function GetCompanyRegCode(ByVal input As String) As String
        If input.Length = 0 Then
            Return ""
        End If
        If input.ToLower.Equals("test company") Then Return ""

        Dim output As String
        ' Line breaks, commas, doubled single quotes, dots, hyphens and spaces are removed after
        ' lowercasing, so "ABC Sdn. Bhd." and "abc sdn bhd" give the same code.
        output = input.Replace(vbCrLf, "")
        output = output.ToLower
        output = output.Replace(",", "")
        output = output.Replace("''", "")
        output = output.Replace(".", "")
        output = output.Replace("-", "")
        output = output.Replace(" ", "")


        Dim szTryCode As String = clsAESEncrypt.AES_Encrypt_mPos(output)
        ' The encrypted text must be at least 10 characters long; the code is "A#" followed by
        ' characters 2–3 and 6–9 of it, uppercased, so it is always 8 characters.
        Return ("A#" & szTryCode.Substring(2, 2) & szTryCode.Substring(6, 4)).ToUpper
    End Function

    Public Shared Function GetCompanyAddrLicenceName(ByVal input As String) As String
        If input.Length = 0 Then
            Return ""
        End If
        If input.ToLower.Equals("test company") Then Return ""

        ' Blank lines are dropped before counting, so "12 Main St.\r\n\r\nKL" has two entries.
        Dim Addr() As String = input.Split(New String() {vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
        Dim szAddr As String
        ' As the code runs, one line is used alone and any longer address keeps only its first two
        ' lines joined, e.g. "12 Main St." and "KL, 50000" give "12mainstkl50000".
        If Addr.Length = 1 Then
            szAddr = Addr(0)
        Else
            If Addr.Length >= 5 Then
                szAddr = Addr(0) & Addr(1) & Addr(2)
            Else
                szAddr = Addr(0) & Addr(1)
            End If
            szAddr = Addr(0) & Addr(1)
        End If

        szAddr = szAddr.ToLower
        szAddr = szAddr.Replace(",", "")
        szAddr = szAddr.Replace("''", "")
        szAddr = szAddr.Replace(".", "")
        szAddr = szAddr.Replace("-", "")
        szAddr = szAddr.Replace(" ", "")
        szAddr = szAddr.Replace("|", "")
        Return szAddr

    End Function
    ''' <summary>
    ''' With Address all in one
    ''' </summary>
    ''' <param name="szRefCode"></param>
    ''' <param name="nVer"></param>
    ''' <param name="szAddr"></param>
    ''' <param name="LicenseType"></param>
    ''' <param name="nNumTerminal"></param>
    ''' <param name="nNumMobile"></param>
    ''' <param name="bTry"></param>
    ''' <param name="dtExpDate"></param>
    ''' <param name="nStartupType"></param>
    ''' <param name="nModuleType"></param>
    ''' <param name="szComName"></param>
    ''' <param name="szEOrderMchtCode"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function Decrypt_mPosCode(ByVal szRefCode As String, ByRef nVer As Integer, ByRef szAddr As String,
                                            ByRef LicenseType As Integer, ByRef nNumTerminal As Integer, ByRef nNumMobile As Integer,
                                            ByRef bTry As Boolean, ByRef dtExpDate As DateTime,
                                            ByRef nStartupType As enumStartUpType, ByRef nModuleType As Integer, ByRef szComName As String,
                                            ByRef szEOrderMchtCode As String) As Boolean

        '"0||3||6||3||1||2011-01-06"
        '"20||address||3||1||2||1||2010-01-01||2||4244||Test Company Sdn. Bhd."

        '20||address||3||1||2||1||2010-01-01||2||4244||Test Company Sdn. Bhd.||010101

        Dim szBuff As String
        Dim Version As String

        szBuff = clsAESEncrypt.AES_Decrypt_mPos(szRefCode)

        ' If valid Buffer, maybe ver >=0, will return True and nVer = xxx
        If szBuff = "" Then
            ' An empty decrypted string means the code could not be read, so none of the ByRef
            ' outputs are changed.
            Return False
        End If

        ' Fields are taken by position, so a buffer with fewer fields than its version needs
        ' throws IndexOutOfRangeException rather than returning False.
        Dim arCode() As String = szBuff.Split(New String() {"||"}, StringSplitOptions.None)
        Version = arCode(0)
        If Version = "1" Then
            nVer = mdVal(arCode(0))
            szAddr = arCode(1)
            LicenseType = mdVal(arCode(2))
            nNumTerminal = mdVal(arCode(3))
            nNumMobile = mdVal(arCode(4))
            ' Any value other than "0" counts as a trial licence.
            bTry = IIf(arCode(5) = "0", False, True)
            ' Date.Parse uses the current culture, which is why Encrypt_mPosCode writes the date
            ' as yyyy-MM-dd.
            dtExpDate = Date.Parse(arCode(6))
        ElseIf Version = "2" Then
            nVer = mdVal(arCode(0))
            szAddr = arCode(1)
            LicenseType = mdVal(arCode(2))
            nNumTerminal = mdVal(arCode(3))
            nNumMobile = mdVal(arCode(4))
            bTry = IIf(arCode(5) = "0", False, True)
            dtExpDate = Date.Parse(arCode(6))
            nStartupType = mdVal(arCode(7))
            nModuleType = mdVal(arCode(8))
            szComName = arCode(9)
        ElseIf Version = "3" Then
            nVer = mdVal(arCode(0))
            szAddr = arCode(1)
            LicenseType = mdVal(arCode(2))
            nNumTerminal = mdVal(arCode(3))
            nNumMobile = mdVal(arCode(4))
            bTry = IIf(arCode(5) = "0", False, True)
            dtExpDate = Date.Parse(arCode(6))
            nStartupType = mdVal(arCode(7))
            nModuleType = mdVal(arCode(8))
            szComName = arCode(9)
            szEOrderMchtCode = arCode(10)
        Else
            Return False
        End If
        Return True
    End Function

    Public Shared Function Encrypt_mPosCode(ByVal szAddr As String, _
                                     ByVal LicenseType As Integer, _
                                     ByVal nNumTerminal As Integer, _
                                     ByVal nNumMobile As Integer, _
                                     ByVal bTry As Boolean, _
                                     ByVal dtExpDate As DateTime, _
                                     ByVal nStartupType As enumStartUpType, _
                                     ByVal nModuleType As Integer, _
                                     ByVal szComName As String, _
                                     ByVal szEOrderMchtCode As String) As String
        'v3(Ver)||address||LicType||numTerminal||numMobile||IsTry(1/0)||ExpDate(2014-01-01)||startUp||modulStartup||ComName||EOrderMchtCode

        Dim szAllDesc As String, szRef As String
        ' This always writes the version 3 layout read by the last branch of Decrypt_mPosCode; any
        ' field containing "||" would move every later field when read back.
        szAllDesc = "3||" & szAddr & "||" & LicenseType & "||" & nNumTerminal & "||" & nNumMobile & "||" & IIf(bTry, "1", "0") & "||" & dtExpDate.ToString("yyyy-MM-dd") & "||" & nStartupType & "||" & nModuleType & "||" & szComName & "||" & szEOrderMchtCode

        szRef = clsAESEncrypt.AES_Encrypt_mPos(szAllDesc)
        Encrypt_mPosCode = szRef
    End Function

    Public Shared Sub EncryptKeyCode(ByRef szKeyCode As String, ByVal bEncrypt As Boolean)
        Dim arr() As Byte
        Dim zz As String

        zz = szKeyCode
        arr = System.Text.Encoding.UTF8.GetBytes(zz)
        For i As Integer = 0 To arr.Length - 1
            If bEncrypt Then
                ' Byte arithmetic has to stay between 0 and 255, so a byte below 3 cannot be
                ' shifted down and a byte above 252 cannot be shifted up.
                arr(i) = arr(i) - 3
            Else
                arr(i) = arr(i) + 3
            End If
        Next
        ' The bytes are read back as ASCII, so any shifted byte above 127 becomes "?" and cannot
        ' be shifted back to its first value.
        zz = Text.Encoding.ASCII.GetString(arr)
        szKeyCode = zz
    End Sub

    Public Shared Function GetCompName() As String
        Dim ds As DataSet = New DataSet
        Dim szSQL As String = " Select * from TCompany; "


        Call mdSqlComm.mdSQLFillData(szSQL, ds, Nothing)

        Dim tbl As DataTable = ds.Tables(0)
        ' An empty TCompany gives an empty name, and only the first row is ever used.
        If (tbl.Rows.Count = 0) Then Return ""

        Dim dr As DataRow = tbl.Rows(0)
        Return dr("cmpName")
    End Function

#End Region

End Class
