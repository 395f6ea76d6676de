''' <summary>
''' Encrypts and decrypts strings with DES, producing and accepting Base64 text. Both functions take
''' the first eight characters of the key as UTF-8 key bytes and use the same fixed eight-byte IV.
''' Decrypt therefore reverses Encrypt only when it is given a key string with the same first eight
''' characters. Any error from key setup, Base64 decoding or padding is rethrown unchanged to the
''' caller.
''' </summary>
Public Module EncryptionHelper

    ' Shared Key Encryption Routine 
    Public Function Encrypt(strText As String, strEncrKey As String) As String

        Dim byteIV As Byte() = {18, 52, 86, 120, 144, 171, 205, 239}

        Try
            ' DES needs an 8-byte key, so a key shorter than eight characters, or one whose first
            ' eight characters encode to more than eight UTF-8 bytes, makes CreateEncryptor throw.
            Dim byteKey As Byte() = System.Text.Encoding.UTF8.GetBytes(Left(strEncrKey, 8))

            Dim byteInput As Byte() = System.Text.Encoding.UTF8.GetBytes(strText)

            Dim des As System.Security.Cryptography.DESCryptoServiceProvider = New System.Security.Cryptography.DESCryptoServiceProvider()
            Dim ms As System.IO.MemoryStream = New System.IO.MemoryStream()
            Dim cs As System.Security.Cryptography.CryptoStream = New System.Security.Cryptography.CryptoStream(ms, des.CreateEncryptor(byteKey, byteIV), System.Security.Cryptography.CryptoStreamMode.Write)

            cs.Write(byteInput, 0, byteInput.Length)
            cs.FlushFinalBlock()

            Return Convert.ToBase64String(ms.ToArray())
        Catch e As Exception
            Throw
        End Try

    End Function

    ' Decryption Routine 
    Public Function Decrypt(strText As String, sDecrKey As String) As String
        Dim byteIV As Byte() = {18, 52, 86, 120, 144, 171, 205, 239}
        Dim inputByteArray As Byte() = New Byte(strText.Length) {}

        Try
            Dim byteKey As Byte() = System.Text.Encoding.UTF8.GetBytes(Left(sDecrKey, 8))

            Dim des As System.Security.Cryptography.DESCryptoServiceProvider = New System.Security.Cryptography.DESCryptoServiceProvider()
            inputByteArray = Convert.FromBase64String(strText)

            Dim ms As System.IO.MemoryStream = New System.IO.MemoryStream()

            Dim cs As System.Security.Cryptography.CryptoStream = New System.Security.Cryptography.CryptoStream(ms, des.CreateDecryptor(byteKey, byteIV), System.Security.Cryptography.CryptoStreamMode.Write)

            cs.Write(inputByteArray, 0, inputByteArray.Length)
            ' This is where padding is checked and removed, so a wrong key or altered ciphertext
            ' can throw a CryptographicException here.
            cs.FlushFinalBlock()

            Return System.Text.Encoding.UTF8.GetString(ms.ToArray())
        Catch e As Exception
            Throw
        End Try


    End Function

End Module
