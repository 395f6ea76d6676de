Imports System.IO
Imports System.Text
Imports System.Security.Cryptography

Public Module EncryptionHelper
    'Generic function
    Public Function Encrypt(ByVal strText As String, ByVal strEncrKey As String) As String
        ' Decrypt uses the same IV bytes; changing them in one function only makes existing
        ' ciphertext unreadable.
        Dim byteIV() As Byte = {&H1, &H2, &H3, &H4, &H5, &H6, &H7, &H8}

        Try
            ' DES needs an 8-byte key, so only the first 8 characters are taken; they must encode
            ' to exactly 8 UTF-8 bytes, or creating the encryptor throws.
            Dim byteKey() As Byte = Encoding.UTF8.GetBytes(Left(strEncrKey, 8))
            Dim byteText() As Byte = Encoding.UTF8.GetBytes(strText)
            Dim des As New DESCryptoServiceProvider()
            Dim ms As New MemoryStream()
            Dim cs As New CryptoStream(ms, des.CreateEncryptor(byteKey, byteIV), CryptoStreamMode.Write)
            cs.Write(byteText, 0, byteText.Length)
            ' This pads and writes the last block (PKCS7 by default). For example, 5-byte "hello"
            ' becomes 8 bytes, which is 12 Base64 characters.
            cs.FlushFinalBlock()
            Return Convert.ToBase64String(ms.ToArray())
        Catch ex As Exception
            Throw
        End Try

    End Function

    Public Function Decrypt(ByVal strText As String, ByVal sDecrKey As String) As String
        Dim byteIV() As Byte = {&H1, &H2, &H3, &H4, &H5, &H6, &H7, &H8}
        Dim inputByteArray(strText.Length) As Byte

        Try
            Dim byteKey() As Byte = Encoding.UTF8.GetBytes(Left(sDecrKey, 8))
            Dim des As New DESCryptoServiceProvider()
            ' Input must be Base64 from Encrypt. Otherwise this throws FormatException, or
            ' FlushFinalBlock throws CryptographicException on bad padding.
            inputByteArray = Convert.FromBase64String(strText)
            Dim ms As New MemoryStream()
            Dim cs As New CryptoStream(ms, des.CreateDecryptor(byteKey, byteIV), CryptoStreamMode.Write)
            cs.Write(inputByteArray, 0, inputByteArray.Length)
            cs.FlushFinalBlock()
            Return Encoding.UTF8.GetString(ms.ToArray())
        Catch ex As Exception
            Throw
        End Try
    End Function
End Module
