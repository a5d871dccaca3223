Public Class AesTests

    ' A QR code carries its text back, and AES_IsValid_QRCode tells it from other text.
    <Fact>
    Public Sub QRCodeCarriesItsText()
        Dim szCode As String = clsAESEncrypt.AES_Encrypt_QRCode("Table 12, order 4471")
        Assert.True(clsAESEncrypt.AES_IsValid_QRCode(szCode))
        Assert.Equal("Table 12, order 4471", clsAESEncrypt.AES_Decrypt_QRCode(szCode))
        Assert.False(clsAESEncrypt.AES_IsValid_QRCode("Table 12, order 4471"))
    End Sub

    ' The mPos cipher carries its text back; an "A#" code or text that is no cipher gives "".
    <Fact>
    Public Sub MPosCipherCarriesItsText()
        Dim szCode As String = clsAESEncrypt.AES_Encrypt_mPos("Kedai Maju é")
        Assert.NotEqual("Kedai Maju é", szCode)
        Assert.Equal("Kedai Maju é", clsAESEncrypt.AES_Decrypt_mPos(szCode))
        Assert.Equal("", clsAESEncrypt.AES_Decrypt_mPos(clsKeyCode.GetCompanyRegCode("Kedai Maju")))
        Assert.Equal("", clsAESEncrypt.AES_Decrypt_mPos("not a cipher"))
    End Sub

End Class
