Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Namespace Encryption
''' <summary>
''' This Class implment Encryption and Decryption with Tripple DES.
''' </summary>
Friend NotInheritable Class TripleDesCipher


    Private m_objCryptoService As TripleDESCryptoServiceProvider

    Protected Friend Sub New(ByVal strKey As String)

        m_objCryptoService = New TripleDESCryptoServiceProvider

        'this line assing byte value of Key
        m_objCryptoService.Key = DeriveKey(strKey, m_objCryptoService.KeySize \ 8)

        'Intial Vector[IV] is derived from an empty string, sized to the block length
        m_objCryptoService.IV = DeriveKey("", m_objCryptoService.BlockSize \ 8)
    End Sub

    ''' <summary>
    ''' converts Crypto Key into Byte Array 
    ''' </summary>
    ''' <param name="strCryptoPass">Actual Key</param>
    ''' <param name="numBytes">Length of Byte Array eg.It can be 24[Tripple DES]</param>
    ''' <returns>Byte Array</returns>

    Protected Friend Function DeriveKey(ByVal strCryptoPass As String, ByVal numBytes As Integer) As Byte()
        Dim objSHA As New SHA1CryptoServiceProvider
        Dim bytePassword() As Byte = Encoding.Unicode.GetBytes(strCryptoPass)

        Dim byteHash() As Byte = objSHA.ComputeHash(bytePassword)
        ReDim Preserve byteHash(numBytes - 1)
        Return byteHash
    End Function


    ''' <summary>
    ''' Crypt(Encript Text)
    ''' </summary>
    ''' <param name="strSourceText">text going to crypt it(PlanText)</param>
    ''' <returns>Encript Test</returns>
    Protected Friend Function Encrypt(ByVal strSourceText As String) As String
        Dim byteSourceText() As Byte = Encoding.Unicode.GetBytes(strSourceText)
        Dim objMemoryStream As New MemoryStream
        Dim objCryptoStream As New CryptoStream(objMemoryStream, _
          m_objCryptoService.CreateEncryptor, _
          CryptoStreamMode.Write)

        objCryptoStream.Write(byteSourceText, 0, byteSourceText.Length)

        objCryptoStream.FlushFinalBlock()

        Return Convert.ToBase64String(objMemoryStream.ToArray)
    End Function


    ''' <summary>
    ''' Decrypt (PlanText)
    ''' </summary>
    ''' <param name="strDestinationText">Get Encript Text(CipherText) & DeCrypt Text</param>
    ''' <returns>Decrypted TExt</returns>
    Protected Friend Function Decrypt(ByVal strDestinationText As String) As String
        Dim strValue As String
        Try
            Dim byteDestinationText() As Byte = Convert.FromBase64String(strDestinationText)
            Dim objMemoryStream As New MemoryStream
            Dim objCryptoStream As New CryptoStream(objMemoryStream, _
              m_objCryptoService.CreateDecryptor, _
              CryptoStreamMode.Write)

            objCryptoStream.Write(byteDestinationText, 0, byteDestinationText.Length)

            objCryptoStream.FlushFinalBlock()

            strValue = Encoding.Unicode.GetString(objMemoryStream.ToArray)
        Catch ex As Exception
            strValue = ""
        End Try
        Return strValue
    End Function
End Class

End Namespace
