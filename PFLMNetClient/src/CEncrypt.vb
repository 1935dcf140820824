Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Triple DES with a key held in the class, shared by the server and its clients. The cipher text
''' is Base64, so it survives being sent as ASCII bytes. Decrypting text that is not such a message
''' throws.
''' </summary>
Friend Class CEncrypt
    Private ReadOnly m_bytKey As Byte() = {&HC6, &H59, &HE, &H8A, &HD8, &HD0, &HE2, &HDB, &H97, &HD7, &H4E, &H6D, _
                                          &HE9, &H76, &HD, &HE9, &H8, &H1F, &HB6, &HEB, &HEF, &HA6, &H30, &H61}
    Private ReadOnly m_bytIV As Byte() = {&H97, &H19, &HB8, &HE7, &H61, &H34, &HC4, &H4B}

    Public Function EncryptEnhancedHardCoded3DES(ByVal strPlainText As String) As String
        Using udtTripleDES As New TripleDESCryptoServiceProvider()
            Dim bytPlain As Byte() = Encoding.UTF8.GetBytes(strPlainText)
            Dim bytCipher As Byte() = udtTripleDES.CreateEncryptor(m_bytKey, m_bytIV).TransformFinalBlock(bytPlain, 0, bytPlain.Length)
            Return Convert.ToBase64String(bytCipher)
        End Using
    End Function

    Public Function DecryptEnhancedHardCoded3DES(ByVal strCipherText As String) As String
        Using udtTripleDES As New TripleDESCryptoServiceProvider()
            Dim bytCipher As Byte() = Convert.FromBase64String(strCipherText)
            Dim bytPlain As Byte() = udtTripleDES.CreateDecryptor(m_bytKey, m_bytIV).TransformFinalBlock(bytCipher, 0, bytCipher.Length)
            Return Encoding.UTF8.GetString(bytPlain)
        End Using
    End Function

End Class
