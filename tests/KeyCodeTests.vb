Public Class KeyCodeTests

    ' A registration code is "A#" and six characters, the same for the same name whatever its
    ' case, spaces and punctuation, and "" for no name or the test company.
    <Fact>
    Public Sub CompanyRegCodeDependsOnTheNameAlone()
        Dim szCode As String = clsKeyCode.GetCompanyRegCode("Kedai Maju, 12 Jalan-Satu.")
        Assert.Matches("^A#[0-9A-Z+/=]{6}$", szCode)
        Assert.Equal(szCode, clsKeyCode.GetCompanyRegCode("kedai maju 12 jalansatu"))
        Assert.NotEqual(szCode, clsKeyCode.GetCompanyRegCode("Kedai Baru, 12 Jalan Satu"))
        Assert.Equal("", clsKeyCode.GetCompanyRegCode(""))
        Assert.Equal("", clsKeyCode.GetCompanyRegCode("Test Company"))
    End Sub

    ' A trial code is "A#" and letters of its own alphabet, and changes with the date and name.
    <Fact>
    Public Sub TryDateCodeFollowsDateAndName()
        Dim dt As New Date(2027, 1, 6)
        Dim szCode As String = clsKeyCode.GenTryDate(dt, "Maju", "Jalan Satu")
        Assert.Matches("^A#[A9FC5RDX4E3H27YG]+$", szCode)
        Assert.Equal(szCode, clsKeyCode.GenTryDate(dt, "Maju", "Jalan Satu"))
        Assert.NotEqual(szCode, clsKeyCode.GenTryDate(dt.AddDays(1), "Maju", "Jalan Satu"))
        Assert.NotEqual(szCode, clsKeyCode.GenTryDate(dt, "Baru", "Jalan Satu"))
        Assert.Equal("4D616A75", clsKeyCode.Data_Asc_Hex("Maju"))
        Assert.Equal("Maju", clsKeyCode.Data_Hex_Asc("4D616A75"))
    End Sub

    ' Decrypt_mPosCode reads the version 1, 2 and 3 layouts, and refuses other text.
    <Fact>
    Public Sub DecryptReadsEachCodeLayout()
        Dim nVer, nLicType, nTerminal, nMobile, nModule As Integer
        Dim szAddr As String = "", szComName As String = "", szMcht As String = ""
        Dim bTry As Boolean, dtExp As Date, nStartup As enumStartUpType
        Dim decrypt = Function(szPlain As String) clsKeyCode.Decrypt_mPosCode(clsAESEncrypt.AES_Encrypt_mPos(szPlain), nVer, szAddr, nLicType, nTerminal, nMobile, bTry, dtExp, nStartup, nModule, szComName, szMcht)

        Assert.True(decrypt("1||addr1||3||6||3||1||2011-01-06"))
        Assert.Equal({1, 3, 6, 3}, {nVer, nLicType, nTerminal, nMobile})
        Assert.Equal("addr1", szAddr)
        Assert.True(bTry)
        Assert.Equal(New Date(2011, 1, 6), dtExp)

        Assert.True(decrypt("2||addr2||4||2||1||0||2010-01-01||2||4244||Test Company Sdn. Bhd."))
        Assert.Equal({2, 4, 2, 1, 4244}, {nVer, nLicType, nTerminal, nMobile, nModule})
        Assert.Equal("addr2", szAddr)
        Assert.False(bTry)
        Assert.Equal(enumStartUpType.POS_Barcode, nStartup)
        Assert.Equal("Test Company Sdn. Bhd.", szComName)

        Assert.True(decrypt("3||addr3||1||1||1||0||2010-01-01||4||0||Maju||010101"))
        Assert.Equal("010101", szMcht)
        Assert.Equal(enumStartUpType.POS_WithProp, nStartup)

        Assert.False(decrypt("4||addr||1||1||1||0||2010-01-01"))
        Assert.False(clsKeyCode.Decrypt_mPosCode("A#9FC5RD", nVer, szAddr, nLicType, nTerminal, nMobile, bTry, dtExp, nStartup, nModule, szComName, szMcht))
    End Sub

    ' The two directions of EncryptKeyCode undo each other; a wrong key code is refused.
    <Fact>
    Public Sub KeyCodeIsCheckedAgainstTheDatabase()
        Dim szKey As String = "Kedai 12"
        clsKeyCode.EncryptKeyCode(szKey, True)
        Assert.NotEqual("Kedai 12", szKey)
        clsKeyCode.EncryptKeyCode(szKey, False)
        Assert.Equal("Kedai 12", szKey)

        Assert.False(clsKeyCode.IsKeyCodeValid("Kedai 12", ""))
    End Sub

    ' GetCompName gives TCompany's cmpName, and "" with no company.
    <Fact>
    Public Sub CompNameComesFromTCompany()
        Assert.Equal("", clsKeyCode.GetCompName())
        WithCompany(Sub() Assert.Equal(SHOP, clsKeyCode.GetCompName()))
    End Sub

    Private Function IsRegMatch(ByRef szErr As String) As Boolean
        gLicenseNumMobile = 0 : gStartUpType = 0 : gModuleType = 0 : gnBchid = 0
        szErr = ""
        Return clsKeyCode.IsRegMatch(szErr)
    End Function

    ' A trial code for the company as IsRegMatch reads it, which expired yesterday.
    Private Function ExpiredTrialCode(ByVal szShop As String) As String
        Return clsKeyCode.Encrypt_mPosCode(clsKeyCode.GetCompanyAddrLicenceName(szShop.ToLower.Trim & SHOP_ADDR.ToLower.Trim),
                                           1, 2, 2, True, Today.AddDays(-1), enumStartUpType.POS_Retail, 0, SHOP_COMPANY, "")
    End Function

    ' Without a company there is no licence; without a code of its own the company runs as a
    ' trial with TCommon's startup and module settings, until it has over 300 transactions.
    <Fact>
    Public Sub UnregisteredCompanyRunsAsTrial()
        Dim szErr As String = ""
        Assert.False(IsRegMatch(szErr))

        WithCompany(
            Sub()
                Exec("UPDATE TCommon SET comInt32 = @p0 WHERE comid = @p1", CInt(enumStartUpType.POS_Retail), CInt(enumCommon.Common_KeyCode))
                Exec("UPDATE TCommon SET comInt32 = @p0 WHERE comid = @p1", 6, CInt(enumCommon.Common_Module))
                For Each szCode As String In {"", ExpiredTrialCode("Kedai Lain")}
                    Exec("UPDATE TCommon SET comString = @p0 WHERE comid = @p1", szCode, CInt(enumCommon.Common_Module))
                    Assert.True(IsRegMatch(szErr))
                    Assert.Equal("TrialVersion", szErr)
                    Assert.Equal(3, gLicenseNumMobile)
                    Assert.Equal(enumStartUpType.POS_Retail, CType(gStartUpType, enumStartUpType))
                    Assert.Equal(6 Or 33554432, gModuleType)
                Next

                Exec("WITH RECURSIVE n(i) AS (SELECT 1 UNION ALL SELECT i + 1 FROM n WHERE i < @p0) INSERT INTO TTrnHdr (trnid) SELECT i FROM n", 301)
                Assert.False(IsRegMatch(szErr))
                Assert.Equal("Error: Register", szErr)
            End Sub)
    End Sub

    ' An expired trial code of the company's own is refused; GetRegExpDate tells trial and date.
    <Fact>
    Public Sub ExpiredTrialCodeIsRefused()
        WithCompany(
            Sub()
                Dim bTry As Boolean, dtExp As Date = Today
                Assert.True(clsKeyCode.GetRegExpDate(bTry, dtExp))
                Assert.True(bTry)
                Assert.Equal(Nothing, dtExp)

                Exec("UPDATE TCommon SET comString = @p0 WHERE comid = @p1", ExpiredTrialCode(SHOP), CInt(enumCommon.Common_Module))
                Dim szErr As String = ""
                Assert.False(IsRegMatch(szErr))
                Assert.Equal("Error: Register Already Expired", szErr)

                Assert.True(clsKeyCode.GetRegExpDate(bTry, dtExp))
                Assert.True(bTry)
                Assert.Equal(Today.AddDays(-1), dtExp)
            End Sub)
    End Sub

    ' PresetPkgModule adds the module bit for head office or branch only to a known startup type
    ' with none of the package bits.
    <Fact>
    Public Sub PresetPkgModuleAddsTheDefaultPackage()
        gStartUpType = enumStartUpType.POS_Barcode : gModuleType = 1 : gnBchid = 0
        clsKeyCode.PresetPkgModule()
        Assert.Equal(1 Or 33554432, gModuleType)

        gModuleType = 1 : gnBchid = 2
        clsKeyCode.PresetPkgModule()
        Assert.Equal(1 Or 4194304, gModuleType)

        gModuleType = 524288
        clsKeyCode.PresetPkgModule()
        Assert.Equal(524288, gModuleType)

        gStartUpType = 0 : gModuleType = 0
        clsKeyCode.PresetPkgModule()
        Assert.Equal(0, gModuleType)
        gnBchid = 0
    End Sub

End Class
