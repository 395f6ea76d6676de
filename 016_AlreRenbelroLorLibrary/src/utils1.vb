Imports System.IO
Imports System.Text
Imports System.Security.Cryptography
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql


''' <summary>
''' Groups the library's standalone string helpers: a shift cipher, HTML detection and stripping,
''' DES and salted SHA-512 routines, query-string checksum checks, and character-code conversions.
''' Only the connection string and strMessage carry state between calls.
''' </summary>
Public Class utils1

    ''' <summary>
    ''' Holds the connection string, set through ConnectionString; GUIDGen opens its database with
    ''' it, so it must be set before GUIDGen is called.
    ''' </summary>
    Private strConnectionString As String
    ''' <summary>
    ''' Holds the last input seen by HexToWord or ASCToWord, for ReturnMessage to report; each call
    ''' overwrites it.
    ''' </summary>
    Public strMessage As String = ""
    Dim strKey As String = "YOUR_SECRET_KEY"
    ''' <summary>
    ''' Default 8-byte DES key that EncryptString and DecryptString use when no key is passed. Both
    ''' methods also share Vector as the IV, so text encrypted with the default key decrypts only
    ''' while these two arrays stay unchanged.
    ''' </summary>
    Private TheKey As Byte() = {1, 2, 3,
                                4, 5, 6,
                                7, 8}

    ' Initialization vector.
    Private Vector As Byte() = {8, 7, 6,
                                5, 4, 3,
                                2, 1}

    Public Property ConnectionString() As String
        Get
            Return strConnectionString
        End Get
        Set(ByVal value As String)
            strConnectionString = value
        End Set
    End Property


    ''' <summary>
    ''' Applies a Caesar-style shift over the 36 symbols 0-9 then A-Z, held in slots 1 to 36 of
    ''' strArray. intMode 1 shifts forward and any other value shifts back. Indexes stay within
    ''' 1..36 only when the input holds just digits and letters (after upper-casing and removing
    ''' hyphens) and intShift is between 0 and 36.
    ''' </summary>
    Function SimpleEncryptDecrypt(ByVal strSourceString As String, ByVal intShift As Integer, ByVal intMode As Integer) As String

        Dim strArray(36) As String
        Dim intRow As Integer = 0
        Dim intAsc As Integer = 0

        Dim strNewString As String = ""

        strArray(1) = "0"
        strArray(2) = "1"
        strArray(3) = "2"
        strArray(4) = "3"
        strArray(5) = "4"
        strArray(6) = "5"
        strArray(7) = "6"
        strArray(8) = "7"
        strArray(9) = "8"
        strArray(10) = "9"
        strArray(11) = "A"
        strArray(12) = "B"
        strArray(13) = "C"
        strArray(14) = "D"
        strArray(15) = "E"
        strArray(16) = "F"
        strArray(17) = "G"
        strArray(18) = "H"
        strArray(19) = "I"
        strArray(20) = "J"
        strArray(21) = "K"
        strArray(22) = "L"
        strArray(23) = "M"
        strArray(24) = "N"
        strArray(25) = "O"
        strArray(26) = "P"
        strArray(27) = "Q"
        strArray(28) = "R"
        strArray(29) = "S"
        strArray(30) = "T"
        strArray(31) = "U"
        strArray(32) = "V"
        strArray(33) = "W"
        strArray(34) = "X"
        strArray(35) = "Y"
        strArray(36) = "Z"

        ' Upper-casing folds lowercase letters onto the same slots, and hyphens are dropped before
        ' mapping, so neither case nor dashes survive the round trip.
        strSourceString = strSourceString.ToUpper
        strSourceString = Replace(strSourceString, "-", "")

        If intMode = 1 Then 'Encrypt
            For intRow = 1 To strSourceString.Length
                intAsc = Asc(Mid(strSourceString, intRow, 1))

                ' Codes 65 and up are letters: 'A' (65) minus 54 gives slot 11, and '0' (48) minus
                ' 47 gives slot 1. For example, 'A' with shift 3 becomes 11 + 3 = 14, which is
                ' "D".
                If intAsc >= 65 Then
                    intAsc = intAsc - 54
                    intAsc = intAsc + intShift
                Else
                    intAsc = intAsc - 47
                    intAsc = intAsc + intShift
                End If

                ' Wraps past 'Z' back to the start. For example, 'Z' with shift 1 is 36 + 1 = 37,
                ' minus 36 gives slot 1, which is "0".
                If intAsc > 36 Then
                    intAsc = intAsc - 36
                End If

                strNewString = strNewString & strArray(intAsc)
            Next

        Else                'Decrypt
            For intRow = 1 To strSourceString.Length
                intAsc = Asc(Mid(strSourceString, intRow, 1))

                If intAsc >= 65 Then
                    intAsc = intAsc - 54
                    intAsc = intAsc - intShift
                Else
                    intAsc = intAsc - 47
                    intAsc = intAsc - intShift
                End If

                ' Wraps below slot 1 back to the end, mirroring encryption. For example, "0" with
                ' shift 1 is 1 - 1 = 0, plus 36 gives slot 36, which is "Z".
                If intAsc < 1 Then
                    intAsc = intAsc + 36
                End If
                strNewString = strNewString & strArray(intAsc)
            Next
        End If

        Return strNewString

    End Function


    ''' <summary>
    ''' Returns True as soon as any '&lt;' is followed later by a '&gt;'. For example, "a&lt;b&gt;c"
    ''' is True, while "a&gt;b" and "a&lt;b" are False. strResult collects the tag text but never
    ''' affects the result.
    ''' </summary>
    Function HTMLCheck(ByVal _strInString As String) As Boolean

        Dim intRow As Integer
        Dim strResult As String = ""
        Dim strChar As String = ""
        Dim bolHTML As Boolean = False
        Dim bolHTMLClose As Boolean = False

        HTMLCheck = False

        For intRow = 1 To Len(_strInString)
            strChar = Mid(_strInString, intRow, 1)

            If strChar = "<" Then
                bolHTML = True
                strResult = strChar
            End If

            If strChar = ">" Then
                If bolHTML Then
                    bolHTMLClose = True
                    strResult = strResult & strChar
                End If
            End If

            If strChar <> "<" And strChar <> ">" Then
                If bolHTML Then
                    strResult = strResult & strChar
                End If
            End If

            'Reset
            If bolHTML And bolHTMLClose Then
                ' Once a tag closes, the flags reset so that later pairs are checked the same way;
                ' the result stays True from then on.
                HTMLCheck = True
                strResult = ""
                bolHTML = False
                bolHTMLClose = False
            End If

        Next

    End Function

    ''' <summary>
    ''' Strips HTML using nested regex replaces, applied innermost first. &lt;br&gt; and &lt;br
    ''' /&gt; become CRLF before the generic tag pattern would delete them. The four entities are
    ''' decoded only after tags are removed, so a decoded "&amp;lt;" can no longer be taken for a
    ''' tag. "&amp;amp;" is left as it is.
    ''' </summary>
    Function HTMLToPlainText(ByVal _strInString As String) As String
        Return _
            System.Text.RegularExpressions.Regex.Replace( _
            System.Text.RegularExpressions.Regex.Replace( _
            System.Text.RegularExpressions.Regex.Replace( _
            System.Text.RegularExpressions.Regex.Replace( _
            System.Text.RegularExpressions.Regex.Replace( _
            System.Text.RegularExpressions.Regex.Replace( _
            System.Text.RegularExpressions.Regex.Replace( _
            _strInString, "<br>", vbCrLf, System.Text.RegularExpressions.RegexOptions.IgnoreCase), _
            "<br />", vbCrLf, System.Text.RegularExpressions.RegexOptions.IgnoreCase), _
            "<[^>]+>", ""), _
            "&nbsp;", " ", System.Text.RegularExpressions.RegexOptions.IgnoreCase), _
            "&quot;", """", System.Text.RegularExpressions.RegexOptions.IgnoreCase), _
            "&gt;", ">", System.Text.RegularExpressions.RegexOptions.IgnoreCase), _
            "&lt;", "<", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' Character scan that keeps text outside "&lt;...&gt;". For example, "a&lt;b&gt;c" gives "ac",
    ''' and a stray '&gt;' that opens no tag is kept. A second '&lt;' arriving inside an open tag
    ''' writes the pending "&lt;" held in strCommand into the output.
    ''' </summary>
    Function HTMLToPlainText_Old(ByVal _strInString As String) As String
        'Strips HTML from string

        Dim strCommand As String = ""
        Dim strResult As String = ""
        Dim strChar As String = ""
        Dim bolHTML As Boolean = False
        Dim bolHTMLClose As Boolean = False

        For intRow = 1 To Len(_strInString)

            strChar = Mid(_strInString, intRow, 1)

            If strChar = "<" Then
                If bolHTML Then
                    strResult = strResult + strCommand
                    strCommand = ""
                Else
                    bolHTML = True
                    If Not bolHTMLClose Then strCommand = strCommand + strChar
                End If
            End If

            If strChar = ">" Then
                bolHTMLClose = True
                ' A '>' outside a tag clears both flags here, so the check below appends the '>'
                ' as ordinary text.
                If bolHTML = False Then
                    bolHTML = False
                    bolHTMLClose = False
                End If
            End If

            If Not bolHTML And Not bolHTMLClose Then
                strResult = strResult + strChar
            End If

            'Reset
            If bolHTML And bolHTMLClose Then
                bolHTML = False
                bolHTMLClose = False
            End If

        Next

        Return strResult

    End Function

    ''' <summary>
    ''' Escapes &amp;, ", &gt; and &lt; as HTML entities. Ampersands must be replaced first;
    ''' otherwise the '&amp;' of each newly written entity would be escaped again, for example
    ''' "&amp;gt;" becoming "&amp;amp;gt;". Single quotes are not escaped.
    ''' </summary>
    Function ConvertToSpecialChars(ByVal _strInString As String) As String

        _strInString = Replace(_strInString, "&", "&amp;")
        _strInString = Replace(_strInString, """", "&quot;")
        _strInString = Replace(_strInString, ">", "&gt;")
        _strInString = Replace(_strInString, "<", "&lt;")

        Return _strInString

    End Function

    ''' <summary>
    ''' Asks the database for a GUID by running the stored procedure sp_GenerateGuidID. The GUID
    ''' comes back through the 16-byte uniqueidentifier output parameter "myid" and is returned in
    ''' the Guid's default string form.
    ''' </summary>
    Function GUIDGen() As String
        Dim db As SqlDatabase
        ' create command
        Dim dbCommand As System.Data.Common.DbCommand

        db = New SqlDatabase(strConnectionString)
        dbCommand = db.GetStoredProcCommand("sp_GenerateGuidID")
        ' The output parameter must be registered before execution; its value can only be read
        ' after ExecuteNonQuery has run.
        db.AddOutParameter(dbCommand, "myid", SqlDbType.UniqueIdentifier, 16)

        db.ExecuteNonQuery(dbCommand)

        'get our output parameter
        Dim clsGUID As System.Guid = CType(db.GetParameterValue(dbCommand, "myid"), System.Guid)
        Dim strGUID As String = clsGUID.ToString

        dbCommand.Dispose()
        dbCommand = Nothing

        Return strGUID

    End Function

    ''' <summary>
    ''' Turns every single quote into a double-quote character; the result has no single quotes
    ''' left.
    ''' </summary>
    Public Function ConvertQuotes(ByVal strIn As String) As String

        strIn = Replace(strIn, "'", """")

        Return strIn

    End Function

    ''' <summary>
    ''' Removes every null character one at a time. Each pass cuts out the first null InStr finds,
    ''' and the loop stops when InStr returns 0. For example, "a" &amp; vbNullChar &amp; "b" &amp;
    ''' vbNullChar gives "ab".
    ''' </summary>
    Public Function RemoveNulls(ByVal strIn As String) As String

        Dim counter As Integer = -1

        Do While counter <> 0
            counter = InStr(strIn, vbNullChar, CompareMethod.Text)

            If counter > 0 Then
                ' Joins the text before and after the null. Asking Mid for Len characters is
                ' enough to reach the end of the string.
                strIn = Mid(strIn, 1, counter - 1) & Mid(strIn, counter + 1, Len(strIn))
            End If

        Loop
        Return strIn

    End Function

    ''' <summary>
    ''' Builds a string of intKeyLength characters, each drawn from the codes 39 to 126. A length of
    ''' 0 or less gives "".
    ''' </summary>
    Function QSKeyGen(ByVal intKeyLength As Integer) As String
        ' **********************************************************
        ' Description: generating random ( unique ) querystring
        Dim intNumber As Integer
        Dim strChar As String
        Dim i As Integer
        Dim intMinNum As Integer = Asc("'")
        Dim intMaxNum As Integer = Asc("~")

        ' Initialize the random number generator.
        Dim rng As New RNGCryptoServiceProvider()
        Dim rndBytes(3) As Byte

        ' Initialize the strChar variable.
        strChar = ""

        ' Generate random value between minNum And maxNum.
        ' loop depends from the length given from parameter  
        For i = 1 To intKeyLength
            rng.GetBytes(rndBytes)
            ' Reads 4 random bytes as an unsigned integer and takes it modulo 88, the count of
            ' codes from 39 to 126, to pick an offset. For example, a value of 100 gives 100 Mod
            ' 88 = 12, and 39 + 12 = 51, the character "3".
            intNumber = intMinNum + CInt(BitConverter.ToUInt32(rndBytes, 0) Mod CUInt(intMaxNum - intMinNum + 1))
            strChar = strChar & CType(Chr(intNumber), String)
        Next i

        Return strChar

    End Function

    ''' <summary>
    ''' DES-encrypts the UTF-16 bytes of the text and returns Base64. Empty input, or a
    ''' CryptographicException, returns "". DecryptString reverses it only with the same key and
    ''' Vector.
    ''' </summary>
    Public Function EncryptString(ByVal strSourceString As String, Optional ByVal strMyKey As String = "") As String
        Dim des As New DESCryptoServiceProvider()

        Dim ms As New MemoryStream()
        Dim sourceByteArray As Byte()
        Dim resultByteArray As Byte()
        Dim myByte As Byte()
        Dim strResult As String = ""


        If strSourceString <> "" Then

            ' A non-empty key is used as its raw ASCII bytes, so it must fit DES's key size of 8
            ' bytes.
            If String.IsNullOrEmpty(strMyKey) Then
                myByte = TheKey
            Else
                myByte = Encoding.ASCII.GetBytes(strMyKey)
            End If

            sourceByteArray = Encoding.Unicode.GetBytes(strSourceString)

            Try
                ' Create a write - only encryption stream.
                Dim cs As New CryptoStream(ms, des.CreateEncryptor(myByte, Vector), CryptoStreamMode.Write)

                ' Write the byte array to the encryption stream. 
                cs.Write(sourceByteArray, 0, sourceByteArray.Length)
                ' FlushFinalBlock writes the last padded block. The memory stream is read only
                ' after this, so that the output is complete.
                cs.FlushFinalBlock()

                ' Retrieve the output byte array.
                resultByteArray = ms.ToArray()

                ms.Close()
                cs.Close()


                ' Convert encrypted string.
                strResult = Convert.ToBase64String(resultByteArray)
            Catch ex As CryptographicException
                strResult = ""
            End Try
        End If

        Return strResult

    End Function

    ''' <summary>
    ''' Reverses EncryptString. It decodes Base64, decrypts with the default key or the ASCII bytes
    ''' of strMyKey plus Vector, and reads the result as UTF-16. Empty input, bad Base64, or a wrong
    ''' key or padding all give "" rather than an exception.
    ''' </summary>
    Public Function DecryptString(ByVal strSourceString As String, Optional ByVal strMyKey As String = "") As String
        Dim des As New DESCryptoServiceProvider()

        Dim ms As New MemoryStream()
        Dim inputByteArray As Byte()
        Dim resultByteArray As Byte()
        Dim myByte As Byte()
        Dim strResult As String = ""

        If strSourceString <> "" Then

            If String.IsNullOrEmpty(strMyKey) Then
                myByte = TheKey
            Else
                myByte = Encoding.ASCII.GetBytes(strMyKey)
            End If

            ' Convert the encrypted string to a byte array.
            Try
                ' A FormatException from malformed Base64 ends the call at once with "".
                inputByteArray = Convert.FromBase64String(strSourceString)
            Catch ex As FormatException
                Return ""
            End Try


            Try
                ' Create a write - only decryption stream.
                Dim cs As New CryptoStream(ms, des.CreateDecryptor(myByte, Vector), CryptoStreamMode.Write)

                ' Write the byte array to the decryption stream. 
                cs.Write(inputByteArray, 0, inputByteArray.Length)
                cs.FlushFinalBlock()

                ' Retrieve the output byte array.
                resultByteArray = ms.ToArray()

                ms.Close()
                cs.Close()

                ' Must use the same Unicode (UTF-16) encoding that EncryptString used to turn the
                ' text into bytes.
                strResult = Encoding.Unicode.GetString(resultByteArray)

            Catch ex As CryptographicException
                strResult = ""
            End Try
        End If

        Return strResult

    End Function

    ''' <summary>
    ''' Hashes the UTF-8 bytes of the text followed by a fresh random salt. It returns Base64 of the
    ''' 64-byte hash followed by the salt, and hands the salt back through myKey as Base64. For
    ''' example, a 10-byte salt gives 74 bytes before encoding.
    ''' </summary>
    Public Function SHA512Encryption(ByVal strSourceString As String, ByRef myKey As String) As String

        'Generate random salt value
        Dim gen As New Random()
        ' Random.Next excludes its upper bound, so the salt is 1 to 255 bytes long;
        ' GetNonZeroBytes then fills it with no zero bytes.
        Dim saltSize As Integer = gen.Next(1, 256)

        Dim saltvalue(saltSize - 1) As Byte

        Dim myrng As New RNGCryptoServiceProvider
        myrng.GetNonZeroBytes(saltvalue)

        'Convert nagivate string
        Dim NavByteArray As Byte()
        NavByteArray = Encoding.UTF8.GetBytes(strSourceString)

        'Append salt value to nagivate byte
        Dim tmpByte As Byte()

        ' Sizes the buffer to hold the text bytes followed directly by the salt. The hash result
        ' and the returned string depend on this exact order.
        ReDim tmpByte((NavByteArray.Length + saltvalue.Length) - 1)

        Dim i As Integer

        For i = 0 To NavByteArray.Length - 1
            tmpByte(i) = NavByteArray(i)
        Next

        For i = 0 To saltvalue.Length - 1
            tmpByte((NavByteArray.Length) + i) = saltvalue(i)
        Next

        'Generate Hash
        Dim SHA512Managed As New SHA512Managed
        Dim hashValue() As Byte

        hashValue = SHA512Managed.ComputeHash(tmpByte)

        'Append to salt Value to Hashvalue
        Dim retByte(hashValue.Length + saltvalue.Length - 1) As Byte

        For i = 0 To hashValue.Length - 1
            retByte(i) = hashValue(i)
        Next
        For i = 0 To saltvalue.Length - 1
            retByte(hashValue.Length + i) = saltvalue(i)
        Next

        Dim retHashString As String
        ' Only the returned hash string carries the salt at its end; myKey carries the salt on its
        ' own.
        retHashString = Convert.ToBase64String(retByte)
        myKey = Convert.ToBase64String(saltvalue)

        Return retHashString

    End Function

    ''' <summary>
    ''' Rebuilds a hash string the way SHA512Encryption lays it out, using the UTF-8 bytes of myKey
    ''' as the salt. It compares the result to hashString as an exact, case-sensitive string.
    ''' </summary>
    Function VerifySHA512Hash(ByVal strSourceString As String, ByVal hashString As String, ByVal myKey As String) As Boolean

        Dim VerifyByte As Byte()

        'Convert inputs to byte[]
        VerifyByte = Encoding.UTF8.GetBytes(myKey)
        Dim tmpByte As Byte()

        Dim inputByte As Byte()
        inputByte = Encoding.UTF8.GetBytes(strSourceString)

        'Append salt Value to inputByte()
        ReDim tmpByte((inputByte.Length + VerifyByte.Length) - 1)

        Dim i As Integer

        For i = 0 To inputByte.Length - 1
            tmpByte(i) = inputByte(i)
        Next

        For i = 0 To VerifyByte.Length - 1
            tmpByte((inputByte.Length) + i) = VerifyByte(i)
        Next

        'Compute Hash
        Dim SHA512Managed As New SHA512Managed
        Dim hashValue() As Byte
        hashValue = SHA512Managed.ComputeHash(tmpByte)

        'Append salt value to hashValue

        Dim hashByte(hashValue.Length + VerifyByte.Length - 1) As Byte

        For i = 0 To hashValue.Length - 1
            hashByte(i) = hashValue(i)
        Next
        For i = 0 To VerifyByte.Length - 1
            hashByte(hashValue.Length + i) = VerifyByte(i)
        Next

        Dim expectedHashString As String
        expectedHashString = Convert.ToBase64String(hashByte)

        ' On a mismatch the function falls through and returns its default value, False.
        If expectedHashString = hashString Then Return True

    End Function

    ''' <summary>
    ''' Decrypts the query string with the default key and reads its "checksum" field. It removes
    ''' the "&amp;CHECKSUM=n" segment, sums the character codes of what remains, and compares that
    ''' sum with n.
    ''' </summary>
    Public Function ValidateQSCheckSum(ByVal strSourceString As String) As Boolean

        Dim strDecrypt As String
        Dim intServerSum As Integer
        Dim intClientSum As Integer
        Dim strAllGreeting As String
        Dim strCheckSum As String

        'Get the passed in greeting
        strDecrypt = DecryptString(strSourceString)

        'Get the checksum from the passed in string
        strCheckSum = RequestDString("checksum", strDecrypt)
        ' A non-numeric or missing checksum counts as 0. The Replace that follows then looks for
        ' "&CHECKSUM=0", matching case exactly, while RequestDString ignores case.
        If IsNumeric(strCheckSum) Then
            intServerSum = CInt(strCheckSum)
        Else
            intServerSum = 0
        End If

        'Strip out the checksum from the passed in string
        strAllGreeting = Replace(strDecrypt, "&CHECKSUM=" & CStr(intServerSum), "")

        'Calculate the checksum
        intClientSum = CalcCheckSum(strAllGreeting)

        'Compare the passed in checksum and the calculated checksum.
        If intServerSum = intClientSum Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Adds up the Asc code of every character. For example, "A=1" gives 65 + 61 + 49 = 175. Empty
    ''' input returns 0.
    ''' </summary>
    Public Function CalcCheckSum(ByVal strSourceString As String) As Integer

        Dim intLen As Integer
        Dim intSum As Integer = 0
        Dim intAsc As Integer

        CalcCheckSum = 0

        If strSourceString <> "" Then

            intLen = Len(strSourceString)

            For intCounter = 1 To intLen
                intAsc = Asc(Mid(strSourceString, intCounter, 1))
                intSum = intSum + intAsc
            Next
            Return intSum

        End If

    End Function

    ''' <summary>
    ''' Returns the value of a "name=value" pair in an &amp;-separated string, ignoring case. A
    ''' field that is not found gives "".
    ''' </summary>
    Public Function RequestDString(ByVal strFieldName As String, ByVal strSourceString As String) As String

        Dim strTemp As String
        Dim strChar As String
        Dim intPos As Integer
        Dim bolAMPFound As Boolean

        ' Both sides get a leading "&", so the first pair can match and a name cannot match the
        ' tail of a longer one; "id" does not match "&userid=".
        strTemp = ""

        bolAMPFound = False
        'Get Position of QueryString Parameter
        intPos = InStr(UCase("&" & strSourceString), UCase("&" & strFieldName & "="))

        'Action if Found
        If intPos <> 0 Then
            'Move pointer to end of parameter name
            intPos = intPos + Len(strFieldName) + 1
            'Loop thru getting parameter value
            Do
                'Exit if pointer out of string
                If intPos > Len(strSourceString) Then
                    ' The value ends at the end of the string or at the next '&', whichever comes
                    ' first.
                    bolAMPFound = True
                Else
                    ' intPos points into the original string. In "a=1&b=22", name "b" is found at
                    ' 5 in "&a=1&b=22"; 5 + 1 + 1 = 7 is the first "2" of the value "22".
                    strChar = Mid(strSourceString, intPos, 1)
                    If strChar <> "&" Then
                        strTemp = strTemp & strChar
                        intPos = intPos + 1
                    Else
                        bolAMPFound = True
                    End If
                End If

            Loop Until bolAMPFound
        End If
        Return strTemp

    End Function

    ''' <summary>
    ''' Joins the hex codes of the characters with no separator. For example, "AB" gives "4142".
    ''' Codes below 16 give a single digit, so the output is two digits per character only for codes
    ''' 16 to 255.
    ''' </summary>
    Public Function WordToHex(ByVal strEncKey As String) As String

        Dim strASCkey As String
        Dim lenKey As Integer
        Dim tmpKey As String
        Dim HexBlock As String
        Dim strChar As String
        Dim i As Integer
        Dim strTmp As String

        tmpKey = ""
        HexBlock = ""

        lenKey = Len(strEncKey)

        For i = 1 To lenKey
            strASCkey = Hex(CStr(Asc(Mid(strEncKey, i, 1))))
            strChar = strASCkey
            strTmp = HexBlock & strChar
            HexBlock = strTmp
        Next i

        Return HexBlock
    End Function

    ''' <summary>
    ''' Reads the hex string two digits at a time and turns each pair into a character. For example,
    ''' "4142" gives "AB". The input is also recorded in strMessage.
    ''' </summary>
    Public Function HexToWord(ByVal strAscKey As String) As String

        Dim strTmp As String
        Dim strHexaChar As String
        Dim tmpKey As String

        strTmp = ""
        strHexaChar = ""
        tmpKey = ""

        strMessage = "strAscKey=" & strAscKey

        ' CInt rounds halves to even. For example, a length of 5 gives 2 pairs, and a length of 7
        ' gives 4, where the last pair is a single digit.
        For i = 1 To CInt(Len(strAscKey) / 2)
            strTmp = Mid(strAscKey, (2 * i) - 2 + 1, 2)
            strHexaChar = Chr(FromHexToDecimal(strTmp))
            tmpKey = tmpKey & strHexaChar
        Next i

        Return tmpKey

    End Function

    ''' <summary>
    ''' Converts a two-digit hex string. For example, "7F" gives 7*16 + 15 = 127. Only uppercase A-F
    ''' are recognised, because HexaToDigit returns 0 for anything else.
    ''' </summary>
    Public Function FromHexToDecimal(ByVal HexaString As String) As Integer

        Dim intSubTotal As Integer
        Dim intTotal As Integer

        Dim tmpStr1 As String
        Dim tmpStr2 As String

        tmpStr1 = Left(HexaString, 1)
        tmpStr2 = Right(HexaString, 1)

        ' This is a string comparison: digits 0-9 sort at or below "9" and go through CInt, while
        ' letters sort above it and go through HexaToDigit.
        If tmpStr1 <= "9" Then
            intSubTotal = CInt(tmpStr1) * 16
        Else
            intSubTotal = HexaToDigit(tmpStr1) * 16
        End If

        intTotal = HexaToDigit(tmpStr2)

        FromHexToDecimal = intSubTotal + intTotal

    End Function

    ''' <summary>
    ''' Maps one uppercase hex digit to 0-15. Any other input matches no case and returns the
    ''' function's default, 0.
    ''' </summary>
    Public Function HexaToDigit(ByVal strHexaChar As String) As Integer

        Select Case strHexaChar
            Case "0"
                HexaToDigit = 0
            Case "1"
                HexaToDigit = 1
            Case "2"
                HexaToDigit = 2
            Case "3"
                HexaToDigit = 3
            Case "4"
                HexaToDigit = 4
            Case "5"
                HexaToDigit = 5
            Case "6"
                HexaToDigit = 6
            Case "7"
                HexaToDigit = 7
            Case "8"
                HexaToDigit = 8
            Case "9"
                HexaToDigit = 9
            Case "A"
                HexaToDigit = 10
            Case "B"
                HexaToDigit = 11
            Case "C"
                HexaToDigit = 12
            Case "D"
                HexaToDigit = 13
            Case "E"
                HexaToDigit = 14
            Case "F"
                HexaToDigit = 15
        End Select

    End Function


    ''' <summary>
    ''' Joins the decimal character codes with no separator. For example, "Ad" gives "65100".
    ''' ASCToWord splits this form back into characters.
    ''' </summary>
    Public Function WordToASC(ByVal strEncKey As String) As String

        Dim strASCCHR As String
        Dim lenKey As Integer
        Dim tmpKey As String
        Dim strChar As String
        Dim i As Integer
        Dim strTmp As String

        tmpKey = ""
        strASCCHR = ""

        lenKey = Len(strEncKey)

        For i = 1 To lenKey
            'Convert to Asc
            strChar = Asc(Mid(strEncKey, i, 1))

            'Append to strASCCHR
            strTmp = strASCCHR & strChar
            strASCCHR = strTmp

        Next i

        Return strASCCHR

    End Function

    ''' <summary>
    ''' Splits digits into character codes: a chunk starting with "1" takes 3 digits and any other
    ''' takes 2. This matches WordToASC only for codes 20-99 and 100-199. For example, "65100"
    ''' becomes "651000", which decodes to "A", then "d", and the trailing "0" is never read.
    ''' </summary>
    Public Function ASCToWord(ByVal strAscKey As String) As String

        Dim i As Integer
        Dim strHexaChar As String
        Dim strCharResult As String
        Dim tmpKey As String

        tmpKey = ""
        strCharResult = ""
        strHexaChar = ""

        ' An odd digit count gets a "0" appended, so that the last two-digit chunk has two
        ' characters.
        If Len(strAscKey) Mod 2 > 0 Then
            strAscKey = strAscKey & "0"
        End If

        strMessage = "strAscKey=" & strAscKey
        Dim intLenASCKey As Integer = Len(strAscKey)
        Dim intChunk As Integer
        Try
            i = 1
            ' The loop runs while i is less than the length, so a single leftover digit at the
            ' very end is skipped.
            Do While i < intLenASCKey
                'Codes 100 and up take three digits
                If Mid(strAscKey, i, 1) = "1" Then
                    intChunk = 3
                Else
                    intChunk = 2
                End If
                strHexaChar = Mid(strAscKey, i, intChunk)
                i = i + intChunk

                'Convert to string
                If CInt(strHexaChar) > 0 Then
                    ' A chunk of zero becomes a space. Any exception, such as a code Chr rejects,
                    ' makes the whole result "".
                    strCharResult = Chr(CInt(strHexaChar))
                Else
                    strCharResult = " "
                End If

                tmpKey = tmpKey & strCharResult
            Loop
        Catch ex As Exception
            tmpKey = ""
        End Try

        Return tmpKey

    End Function

    ''' <summary>
    ''' Returns yyMMddHHmmss as 12 digits. HH is the 24-hour clock, so a morning time and an
    ''' evening time give different stamps.
    ''' </summary>
    Public Function GenerateDateTimeStamp() As String

        Return (Replace(Replace(Replace(Format(Now(), "yy/MM/dd HH:mm:ss"), "/", ""), " ", ""), ":", ""))

    End Function

    ''' <summary>
    ''' Reports strMessage, the input of the most recent HexToWord or ASCToWord call.
    ''' </summary>
    Public Function ReturnMessage() As String
        Return strMessage
    End Function

    'Check for valid email
    Public Function IsValidEmail(ByVal thisEmail As String) As Boolean
        Dim r As New System.Text.RegularExpressions.Regex("^[a-zA-Z][\w\.-]*[a-zA-Z0-9]@[a-zA-Z0-9][\w\.-]*[a-zA-Z0-9]\.[a-zA-Z][a-zA-Z\.]*[a-zA-Z]$", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        Return r.IsMatch(thisEmail)
    End Function


End Class
