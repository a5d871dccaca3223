Imports System
Imports System.Data
Imports System.Security.Cryptography
Imports System.Text

Public Class clsAESEncrypt
    ''' <summary>
    ''' The two key strings are never used whole. The mPos functions take the first five and last
    ''' four characters, and the QR code functions take the first four and last five.
    ''' </summary>
    Private Shared m_szAES_Key_mPos As String = "<MPOS_AES_KEY_PLACEHOLDER>"
    Private Shared m_szAES_Key_QRCode As String = "<QRCODE_AES_KEY_PLACEHOLDER>"
    ''' <summary>
    ''' QR code text must start with this prefix; AES_IsValid_QRCode checks for it and
    ''' AES_Decrypt_QRCode strips that many characters.
    ''' </summary>
    Private Shared m_szAES_Key_Prefix As String = "http://www.codes.example/code.aspx?n="

#Region "AES Encrypt and Decrypt for mPos"

    Public Shared Function AES_Encrypt_mPos(ByVal input As String) As String
        Return AES_Encrypt(Left(m_szAES_Key_mPos, 5) & Right(m_szAES_Key_mPos, 4), input)
    End Function

    Public Shared Function AES_Decrypt_mPos(ByVal szCode As String) As String
        Return AES_Decrypt(Left(m_szAES_Key_mPos, 5) & Right(m_szAES_Key_mPos, 4), szCode)
    End Function

#End Region

#Region "AES Encrypt and Decrypt for QRCode"

    ''' <summary>
    ''' The input is valid only if it starts with the prefix and has more than ten characters after
    ''' it, which covers the index 6 that AES_Decrypt_QRCode reads.
    ''' </summary>
    Public Shared Function AES_IsValid_QRCode(ByVal input As String) As Boolean
        If input.Length > (10 + m_szAES_Key_Prefix.Length) AndAlso input.StartsWith(m_szAES_Key_Prefix) Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' After encryption, the Base64 character at index 6 is raised by one and the last character by
    ''' 7 plus the original index-6 code mod 10. For example, 'Q' (81) gives iToAdd 1 and becomes
    ''' 'R', and a final '=' (61) becomes 69, 'E'.
    ''' </summary>
    Public Shared Function AES_Encrypt_QRCode(ByVal input As String) As String
        Dim szCode As String = AES_Encrypt(Left(m_szAES_Key_QRCode, 4) & Right(m_szAES_Key_QRCode, 5), input)
        Dim iCheckSum_ed_Char As Integer, iToAdd As Integer
        iCheckSum_ed_Char = Convert.ToInt32(szCode.Chars(6))
        ' iToAdd is taken before the increment so that decryption, which decrements first,
        ' recomputes the same digit.
        iToAdd = iCheckSum_ed_Char Mod 10
        iCheckSum_ed_Char += 1
        szCode = szCode.Remove(6, 1).Insert(6, Chr(iCheckSum_ed_Char))

        iCheckSum_ed_Char = Convert.ToInt32(szCode.Chars(szCode.Length - 1))
        iCheckSum_ed_Char += (7 + iToAdd)
        ' szCode is not reassigned until the end, so both Length-1 values refer to the original
        ' length and the Insert puts the shifted character back at the end.
        szCode = szCode.Remove(szCode.Length - 1, 1).Insert(szCode.Length - 1, Chr(iCheckSum_ed_Char))
        szCode = m_szAES_Key_Prefix & szCode
        Return szCode
    End Function

    ''' <summary>
    ''' The UTF-8 bytes of szKey are copied into a 16-byte array, cut off at 16 bytes or left
    ''' zero-filled if shorter. The same 16 bytes serve as both key and IV, and the result is Base64
    ''' of CBC/PKCS7 ciphertext.
    ''' </summary>
    Private Shared Function AES_Encrypt(ByVal szKey As String, ByVal input As String) As String
        Dim RM As New RijndaelManaged
        Dim Result As String = ""
        Try
            Dim bKey(31) As Byte
            Dim bIV() As Byte = Encoding.UTF8.GetBytes(szKey)

            RM.Padding = System.Security.Cryptography.PaddingMode.PKCS7
            RM.KeySize = 128
            RM.BlockSize = 128

            RM.Mode = CipherMode.CBC

            ' This replaces the 32-byte array so the key length matches the 128-bit KeySize set
            ' above.
            bKey = New Byte(15) {}
            Dim iLength As Integer = bIV.Length
            If iLength > bKey.Length Then
                iLength = bKey.Length
            End If
            Array.Copy(bIV, bKey, iLength)

            RM.Key = bKey
            RM.IV = bKey

            'Create the encryptor
            'Since we are working with strings we will encode the clear string and the encrypted data 
            Dim Encryptor As ICryptoTransform = RM.CreateEncryptor()
            Dim Input64String() As Byte = Encoding.UTF8.GetBytes(input)
            'Now we will store our encrypted string into a new 64-based string from our encryption
            Result = Convert.ToBase64String(Encryptor.TransformFinalBlock(Input64String, 0, Input64String.Length))

            Return Result
        Catch ex As Exception
            ' On any error a message box is shown and execution falls through to return "".
            MsgBox(ex.Message)

        End Try

        Return ""
    End Function

    ''' <summary>
    ''' This method has no handler, so input lacking the prefix or with fewer than seven characters
    ''' after it throws from Substring or Chars.
    ''' </summary>
    Public Shared Function AES_Decrypt_QRCode(ByVal input As String) As String
        Dim szCode As String = input.Substring(m_szAES_Key_Prefix.Length, input.Length - m_szAES_Key_Prefix.Length)

        Dim iCheckSum_ed_Char As Integer, iToAdd As Integer
        iCheckSum_ed_Char = Convert.ToInt32(szCode.Chars(6))
        iCheckSum_ed_Char -= 1
        ' Taking the mod after the decrement restores the character first, so 'R' (82) becomes 81
        ' and gives the 1 used in encryption, and 'E' (69) minus 8 gives back '='.
        iToAdd = iCheckSum_ed_Char Mod 10
        szCode = szCode.Remove(6, 1).Insert(6, Chr(iCheckSum_ed_Char))

        iCheckSum_ed_Char = Convert.ToInt32(szCode.Chars(szCode.Length - 1))
        iCheckSum_ed_Char -= (7 + iToAdd)
        szCode = szCode.Remove(szCode.Length - 1, 1).Insert(szCode.Length - 1, Chr(iCheckSum_ed_Char))

        Return AES_Decrypt(Left(m_szAES_Key_QRCode, 4) & Right(m_szAES_Key_QRCode, 5), szCode)
    End Function

    Private Shared Function AES_Decrypt(ByVal szKey As String, ByVal input As String) As String
        Dim RM As New RijndaelManaged
        Try
            ' Input beginning with "A#" returns "" without any attempt to decrypt.
            If input.StartsWith("A#") = True Then
                Return ""
            End If

            RM.Mode = CipherMode.CBC
            RM.Padding = System.Security.Cryptography.PaddingMode.PKCS7
            RM.KeySize = 128
            RM.BlockSize = 128

            Dim Input64String() As Byte = Convert.FromBase64String(input)
            Dim bKey() As Byte

            Dim bIV() As Byte = Encoding.UTF8.GetBytes(szKey)

            bKey = New Byte(15) {}
            Dim iLength As Integer = bIV.Length
            If iLength > bKey.Length Then
                iLength = bKey.Length
            End If
            Array.Copy(bIV, bKey, iLength)

            RM.Key = bKey
            RM.IV = bKey

            'Bytes of the byte array will be transformed to the new byte array by the ICryptoTransform interface
            Dim DecryptedBytes As Byte() = RM.CreateDecryptor().TransformFinalBlock(Input64String, 0, Input64String.Length)
            Dim szInput As String = Encoding.UTF8.GetString(DecryptedBytes)
            Return szInput
        Catch ex As Exception

        End Try

        ' Bad Base64, a wrong key or a padding error are all swallowed, so "" stands for both
        ' failure and an empty plaintext.
        Return ""
    End Function

#End Region

End Class
