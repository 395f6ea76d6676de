Imports System
Imports system.Web
Imports system.Web.Mail
Imports System.Net.Mail
Imports System.Security.Cryptography

''' <summary>
''' String helpers: a shift cipher over digits and letters, HTML tag detection and stripping, entity
''' escaping, keyed query-string scrambling with a checksum, and hex or decimal character-code
''' conversion.
''' </summary>
Public Class utils1

    ''' <summary>
    ''' Last input recorded by HexToWord or ASCToWord, returned by ReturnMessage.
    ''' </summary>
    Public strMessage As String = ""

    ''' <summary>
    ''' Key cycled character by character by EncryptString and DecryptString; text scrambled under
    ''' one key only decodes under the same key.
    ''' </summary>
    Private strKey As String = "YOUR_QUERYSTRING_ENCRYPTION_KEY"

    ''' <summary>
    ''' Caesar shift over the 36 symbols 0-9 then A-Z: each character maps to an index 1..36, is
    ''' shifted up in mode 1 or down otherwise, and wraps once. With shift 3, mode 1 turns "Z9" into
    ''' "2C" and mode 0 turns "2C" back into "Z9".
    ''' </summary>
    Public Function SimpleEncryptDecrypt(ByVal strSourceString As String, ByVal intShift As Integer, ByVal intMode As Integer) As String

        'decrypt mode = 1 or encrypt = 0 mode
        'decrypt mode = pass mode as 1
        'encrypt mode = pass mode as 0

        Dim intTempCount As Integer
        Dim intCharValue As Integer

        Dim strOutString As String
        ' Element 0 is unused, so index 1 is "0" and index 36 is "Z", matching the 1-based values
        ' computed below.
        Dim strEnAlphaBet(36) As String

        strEnAlphaBet(1) = "0"
        strEnAlphaBet(2) = "1"
        strEnAlphaBet(3) = "2"
        strEnAlphaBet(4) = "3"
        strEnAlphaBet(5) = "4"
        strEnAlphaBet(6) = "5"
        strEnAlphaBet(7) = "6"
        strEnAlphaBet(8) = "7"
        strEnAlphaBet(9) = "8"
        strEnAlphaBet(10) = "9"
        strEnAlphaBet(11) = "A"
        strEnAlphaBet(12) = "B"
        strEnAlphaBet(13) = "C"
        strEnAlphaBet(14) = "D"
        strEnAlphaBet(15) = "E"
        strEnAlphaBet(16) = "F"
        strEnAlphaBet(17) = "G"
        strEnAlphaBet(18) = "H"
        strEnAlphaBet(19) = "I"
        strEnAlphaBet(20) = "J"
        strEnAlphaBet(21) = "K"
        strEnAlphaBet(22) = "L"
        strEnAlphaBet(23) = "M"
        strEnAlphaBet(24) = "N"
        strEnAlphaBet(25) = "O"
        strEnAlphaBet(26) = "P"
        strEnAlphaBet(27) = "Q"
        strEnAlphaBet(28) = "R"
        strEnAlphaBet(29) = "S"
        strEnAlphaBet(30) = "T"
        strEnAlphaBet(31) = "U"
        strEnAlphaBet(32) = "V"
        strEnAlphaBet(33) = "W"
        strEnAlphaBet(34) = "X"
        strEnAlphaBet(35) = "Y"
        strEnAlphaBet(36) = "Z"

        ' Upper-casing lets lower-case letters map to the same index, and hyphens are dropped, so
        ' they never appear in the output.
        strSourceString = strSourceString.ToUpper()
        strSourceString = Replace(strSourceString, "-", "")

        If intMode = 1 Then
            For intTempCount = 1 To strSourceString.Length
                ' Codes 65 and up become 11..36 ('A' 65 minus 54 is 11), and lower codes become
                ' 1..10 ('0' 48 minus 47 is 1); any other character gives an index outside 1..36
                ' and fails at the array lookup.
                intCharValue = Asc(Mid(strSourceString, intTempCount, 1))
                'shift 1..9
                If intCharValue >= 65 Then
                    'A - Z
                    intCharValue = intCharValue - 54
                    intCharValue = intCharValue + intShift
                Else
                    '0 -9
                    intCharValue = intCharValue - 47
                    intCharValue = intCharValue + intShift
                End If
                ' Only one wrap is applied, so the shift must stay within 0..36 for every index to
                ' land in range.
                If intCharValue > 36 Then
                    intCharValue = intCharValue - 36
                End If
                strOutString = strOutString + strEnAlphaBet(intCharValue)
            Next
        Else
            For intTempCount = 1 To strSourceString.Length
                intCharValue = Asc(Mid(strSourceString, intTempCount, 1))
                'shift 1..9
                If intCharValue >= 65 Then
                    'A - Z
                    intCharValue = intCharValue - 54
                    intCharValue = intCharValue - intShift
                Else
                    '0 -9
                    intCharValue = intCharValue - 47
                    intCharValue = intCharValue - intShift
                End If
                ' Mirror of the wrap above: with shift 3, '2' gives 3 - 3 = 0, and adding 36 lands
                ' on index 36, "Z".
                If intCharValue < 1 Then
                    intCharValue = intCharValue + 36
                End If
                strOutString = strOutString + strEnAlphaBet(intCharValue)
            Next
        End If

        SimpleEncryptDecrypt = strOutString

    End Function

    ''' <summary>
    ''' Returns True if any '&lt;' is later followed by a '&gt;'; "a&lt;b&gt;c" gives True, while
    ''' "a&gt;b&lt;c" and a lone "&lt;" give False, because a '&gt;' seen before any '&lt;' is
    ''' ignored.
    ''' </summary>
    Public Function HTMLCheck(ByVal _strInString As String) As Boolean

        HTMLCheck = False

        Dim _intCount As Integer
        Dim _strChar As String
        Dim _strContent As String = ""
        _strChar = ""
        Dim _strEndCharEnc As Boolean = False
        Dim _strEndCharFound As Boolean = False

        For _intCount = 1 To Len(_strInString)

            _strChar = Mid(_strInString, _intCount, 1)

            If _strChar = "<" Then
                _strEndCharEnc = True
                _strContent = _strChar
            End If
            If _strChar = ">" Then
                If _strEndCharEnc Then
                    _strEndCharFound = True
                    _strContent = _strContent & _strChar
                End If
            End If
            If _strChar <> "<" And _strChar <> ">" Then
                If _strEndCharEnc Then
                    _strContent = _strContent & _strChar
                End If
            End If
            If _strEndCharEnc = True And _strEndCharFound = True Then
                HTMLCheck = True
                _strContent = ""
                _strEndCharEnc = False
                _strEndCharFound = False
            End If

        Next

    End Function

    ''' <summary>
    ''' Drops each '&lt;' through the next '&gt;', inclusive, and keeps the rest: "a&lt;b&gt;c"
    ''' gives "ac". An unclosed tag drops everything after it ("a&lt;b" gives "a"). A '&gt;' with no
    ''' open tag is kept ("a&gt;b" stays "a&gt;b").
    ''' </summary>
    Public Function HTMLToPlainText(ByVal _strInString As String) As String

        Dim _intCount As Integer
        Dim _strContent As String = ""
        Dim _strChar As String
        _strChar = ""
        Dim _strEndCharEnc As Boolean = False

        Dim _strIrrelString As String = ""

        Dim _strEndCharFound As Boolean = False

        For _intCount = 1 To Len(_strInString)

            _strChar = Mid(_strInString, _intCount, 1)

            ' A second '<' inside an open tag emits the earlier '<' held in _strIrrelString; the
            ' text between the two is still dropped, so "<a<b>c" gives "<c".
            If _strChar = "<" Then
                If _strEndCharEnc Then
                    _strContent = _strContent & _strIrrelString
                    _strIrrelString = ""
                Else
                    _strEndCharEnc = True
                    If Not _strEndCharFound Then
                        _strIrrelString = _strIrrelString & _strChar
                    End If
                End If
            End If
            ' A stray '>' resets both flags at once, so the check below copies it to the output.
            If _strChar = ">" Then
                _strEndCharFound = True
                If Not _strEndCharEnc Then
                    _strEndCharEnc = False
                    _strEndCharFound = False
                End If
            End If
            If Not _strEndCharEnc And Not _strEndCharFound Then
                _strContent = _strContent & _strChar
            End If
            ' The closing '>' has already been skipped by the check above, so clearing the flags
            ' here only resumes copying from the next character.
            If _strEndCharEnc = True And _strEndCharFound = True Then
                _strEndCharEnc = False
                _strEndCharFound = False
            End If

        Next

        HTMLToPlainText = _strContent

    End Function

    ''' <summary>
    ''' '&amp;' is escaped first so the ampersands of the entities added afterwards are not escaped
    ''' again; "&lt;" becomes "&amp;lt;", not "&amp;amp;lt;". Single quotes are left as they are.
    ''' </summary>
    Public Function ConvertToSpecialChars(ByVal _strInString As String) As String

        _strInString = Replace(_strInString, "&", "&amp;")
        _strInString = Replace(_strInString, """", "&quot;")
        _strInString = Replace(_strInString, ">", "&gt;")
        _strInString = Replace(_strInString, "<", "&lt;")

        ConvertToSpecialChars = _strInString

    End Function

    ''' <summary>
    ''' Guid.ToString uses the default 36-character hyphenated form.
    ''' </summary>
    Public Function GUIDGen() As String
        Dim strGUID As String
        strGUID = Guid.NewGuid().ToString
        GUIDGen = strGUID
    End Function

    ''' <summary>
    ''' Every single quote becomes a double quote; no other character changes.
    ''' </summary>
    Public Function ConvertQuotes(ByVal strIn As String) As String
        strIn = Replace(strIn, "'", """")
        ConvertQuotes = strIn
    End Function

    ''' <summary>
    ''' Builds a key of intKeyLength characters drawn from codes 39..126, the same 88-code span that
    ''' EncryptString and DecryptString work over.
    ''' </summary>
    Public Function QSKeyGen(ByVal intKeyLength As Integer) As String

        Const conLowerBound As Integer = 39
        Const conUpperBound As Integer = 126

        Dim intLoopCounter As Integer
        Dim intRandomNumber As Integer

        Dim strEncString As String

        strEncString = ""

        Dim rngRandom As New RNGCryptoServiceProvider()
        Dim bytRandom(0) As Byte

        For intLoopCounter = 1 To intKeyLength
            Do
                rngRandom.GetBytes(bytRandom)
            Loop While bytRandom(0) >= 2 * (conUpperBound - conLowerBound + 1)
            intRandomNumber = bytRandom(0) Mod (conUpperBound - conLowerBound + 1) + conLowerBound
            strEncString = strEncString & Chr(intRandomNumber) & ""
        Next

        QSKeyGen = strEncString

    End Function

    ''' <summary>
    ''' Adds each character's offset from code 39 to the matching key character's offset, modulo 88,
    ''' so output stays within codes 39..126. '&amp;' is first replaced with '*', and DecryptString
    ''' turns every '*' back into '&amp;', so a literal '*' comes back as '&amp;'.
    ''' </summary>
    Public Function EncryptString(ByVal strSourceString As String) As String

        Dim intLoopCount As Integer
        Dim intTempValue As Integer
        Dim intPosInKey As Integer
        Dim intSourceStringPos As Integer
        Dim intEncStringPosValue As Integer
        Dim intKeyStringPosValue As Integer
        Dim intSourceStringPosValue As Integer
        Dim strEncString As String

        strEncString = ""

        If strSourceString <> "" And strKey <> "" Then

            strSourceString = Replace(strSourceString, "&", "*")

            intTempValue = 0

            For intLoopCount = 1 To Len(strSourceString)
                ' intTempValue counts completed passes over the key; with a 4-character key,
                ' characters 1-4 use key positions 1-4, character 5 starts the next pass at
                ' position 1, and character 6 uses 6 - 4 = 2.
                intSourceStringPos = intTempValue * Len(strKey)

                If intLoopCount - intSourceStringPos > Len(strKey) Then
                    intTempValue = intTempValue + 1
                    intPosInKey = 1
                Else
                    intPosInKey = intLoopCount - intSourceStringPos
                End If

                intKeyStringPosValue = Asc(Mid(strKey, intPosInKey, 1)) - 39
                intSourceStringPosValue = Asc(Mid(strSourceString, intLoopCount, 1)) - 39

                intEncStringPosValue = intSourceStringPosValue + intKeyStringPosValue

                ' Offsets are 0..87 each, so the sum is at most 174 and one subtraction of 88 is
                ' enough; source offset 87 ('~') plus key offset 26 gives 113, then 25, output
                ' code 64 ('@').
                If intEncStringPosValue > 87 Then
                    intEncStringPosValue = intEncStringPosValue - 88
                End If

                intEncStringPosValue = intEncStringPosValue + 39

                ' Characters outside 39..126, such as a space, pass through unchanged but still
                ' consume a key position, so both functions stay aligned.
                If intSourceStringPosValue < 0 Or intSourceStringPosValue > 87 Then
                    intEncStringPosValue = intSourceStringPosValue + 39
                End If

                strEncString = strEncString & Chr(intEncStringPosValue)

            Next

        End If

        EncryptString = strEncString

    End Function

    ''' <summary>
    ''' Inverse of EncryptString: subtracts the key offset and adds 88 when the result is negative;
    ''' offset 25 minus key offset 26 gives -1, then 87, code 126. Key positions advance exactly as
    ''' in EncryptString.
    ''' </summary>
    Public Function DecryptString(ByVal strSourceString As String) As String

        Dim intLoopCount As Integer
        Dim intTempValue As Integer
        Dim intPosInKey As Integer

        Dim intSourceStringPos As Integer
        Dim intDecStringPosValue As Integer
        Dim intKeyStringPosValue As Integer
        Dim intSourceStringPosValue As Integer

        Dim strDecString As String

        strDecString = ""

        If strSourceString <> "" And strKey <> "" Then

            intTempValue = 0

            For intLoopCount = 1 To Len(strSourceString)
                intSourceStringPos = intTempValue * Len(strKey)

                If intLoopCount - intSourceStringPos > Len(strKey) Then
                    intTempValue = intTempValue + 1
                    intPosInKey = 1
                Else
                    intPosInKey = intLoopCount - intSourceStringPos
                End If

                intKeyStringPosValue = Asc(Mid(strKey, intPosInKey, 1)) - 39
                intSourceStringPosValue = Asc(Mid(strSourceString, intLoopCount, 1)) - 39

                intDecStringPosValue = intSourceStringPosValue - intKeyStringPosValue

                If intDecStringPosValue < 0 Then
                    intDecStringPosValue = intDecStringPosValue + 88
                End If

                intDecStringPosValue = intDecStringPosValue + 39

                If intSourceStringPosValue < 0 Or intSourceStringPosValue > 87 Then
                    intDecStringPosValue = intSourceStringPosValue + 39
                End If

                strDecString = strDecString & Chr(intDecStringPosValue)

            Next
            ' Restores the '&' characters that EncryptString turned into '*'.
            strDecString = Replace(strDecString, "*", "&")
        End If

        DecryptString = strDecString

    End Function

    ''' <summary>
    ''' Decrypts the string, reads its checksum field, removes "&amp;CHECKSUM=" plus that number,
    ''' and compares the number with CalcCheckSum of what remains. "id=5" sums to 105+100+61+53 =
    ''' 319, so "id=5&amp;CHECKSUM=319" validates.
    ''' </summary>
    Public Function ValidateQSCheckSum(ByVal strSourceString As String) As Boolean

        Dim blnCheckSum As Boolean
        Dim intInputCheckSum As Integer
        Dim intCalculatedCheckSum As Integer

        Dim strDecString As String
        Dim strInputCheckSum As String

        strDecString = DecryptString(strSourceString)
        strInputCheckSum = RequestDString("checksum", strDecString)

        ' A missing or non-numeric checksum becomes 0, which only matches an empty remainder.
        If Not IsNumeric(strInputCheckSum) Then
            strInputCheckSum = "0"
        End If

        intInputCheckSum = CInt(strInputCheckSum)

        ' Replace here is case-sensitive, so the field must be written in upper case and without
        ' leading zeros, or it stays in the string and the sums differ.
        strDecString = Replace(strDecString, "&CHECKSUM=" & intInputCheckSum, "")

        intCalculatedCheckSum = CalcCheckSum(strDecString)

        If Int(intInputCheckSum) = Int(intCalculatedCheckSum) Then
            blnCheckSum = True
        Else
            blnCheckSum = False
        End If

        ValidateQSCheckSum = blnCheckSum

    End Function

    ''' <summary>
    ''' Plain sum of character codes, so order does not matter: "ab" and "ba" both give 195, and ""
    ''' gives 0.
    ''' </summary>
    Public Function CalcCheckSum(ByVal strSourceString As String) As Integer

        Dim intTotalValue As Integer
        Dim intLoopCount As Integer

        intTotalValue = 0

        If strSourceString <> "" Then
            For intLoopCount = 1 To Len(strSourceString)
                intTotalValue = intTotalValue + Asc(Mid(strSourceString, intLoopCount, 1))
            Next
        End If

        CalcCheckSum = intTotalValue

    End Function

    ''' <summary>
    ''' Returns the value after "name=" up to the next '&amp;' or the end of the string, matching
    ''' the name case-insensitively; a missing field gives "", and with repeats the first one wins.
    ''' </summary>
    Public Function RequestDString(ByVal strFieldName As String, ByVal strSourceString As String) As String

        Dim blnEndOfString As Boolean
        Dim intPosOfString As Integer
        Dim intCharLoopCounter As Integer
        Dim strResult As String
        Dim strTempString As String

        strResult = ""
        blnEndOfString = False

        ' Prefixing '&' to both strings makes the name match only at the start or after a '&', so
        ' "xid=" is not taken for "id=".
        intPosOfString = InStr(UCase("&" & strSourceString), UCase("&" & strFieldName & "="))

        If intPosOfString <> 0 Then
            ' The match position in the prefixed string equals the name's start in the original,
            ' so adding the name length plus 1 for '=' lands on the value. For "a=1&id=42", "&ID="
            ' is found at 5 and the value starts at 8.
            intPosOfString = intPosOfString + Len(strFieldName) + 1
            Do
                If intPosOfString > Len(strSourceString) Then
                    blnEndOfString = True
                Else
                    strTempString = Mid(strSourceString, intPosOfString, 1)
                    If strTempString <> "&" Then
                        strResult = strResult & strTempString
                        intPosOfString = intPosOfString + 1
                    Else
                        blnEndOfString = True
                    End If
                End If
            Loop While Not blnEndOfString
        End If

        RequestDString = strResult

    End Function

    ''' <summary>
    ''' Joins the unpadded hex code of each character: "A" gives "41", but a tab gives just "9".
    ''' HexToWord reads fixed pairs, so a round trip only holds for codes 16..255.
    ''' </summary>
    Public Function WordToHex(ByVal strEncKey As String) As String

        Dim intLoopCount As Integer
        Dim intLength As Integer
        Dim strWordValue As String
        Dim strHexValue As String
        Dim strTempString As String
        Dim strReturnString As String

        strTempString = ""
        strWordValue = ""
        strHexValue = ""
        strReturnString = ""

        intLength = Len(strEncKey)

        For intLoopCount = 1 To intLength
            strTempString = Mid(strEncKey, intLoopCount, 1)
            strWordValue = Asc(strTempString)
            strHexValue = Hex(strWordValue)
            strReturnString = strReturnString & strHexValue
        Next

        WordToHex = strReturnString

    End Function

    ''' <summary>
    ''' Reads the text as two-digit hex pairs and turns each pair into a character. The length over
    ''' 2 is rounded half-to-even: 5 characters give 2 pairs, while 7 give 4, the last pair being a
    ''' single character.
    ''' </summary>
    Public Function HexToWord(ByVal strAscKey As String) As String

        Dim strWordValue As String
        Dim strHexValue As String
        Dim intDecimalValue As Integer
        Dim strReturnString As String
        Dim strTempString As String

        Dim intLoopCount As Integer
        Dim intHexLength As Integer

        strTempString = ""
        strReturnString = ""

        strWordValue = ""
        strHexValue = ""
        intDecimalValue = 0

        strMessage = "strAscKey=" & strAscKey

        intHexLength = Len(strAscKey) / 2

        For intLoopCount = 1 To intHexLength
            strTempString = Mid(strAscKey, 2 * intLoopCount - 2 + 1, 2)
            intDecimalValue = FromHexToDecimal(strTempString)
            strWordValue = Chr(intDecimalValue)
            strReturnString = strReturnString & strWordValue
        Next

        HexToWord = strReturnString

    End Function

    ''' <summary>
    ''' Value is first digit × 16 plus second digit: "4F" gives 79. A one-character input is read as
    ''' both digits, so "A" gives 170.
    ''' </summary>
    Public Function FromHexToDecimal(ByVal HexaString As String) As Integer

        Dim strFirstChar As String
        Dim strSecondChar As String
        Dim intFirstDecimal As Integer
        Dim intSecondDecimal As Integer
        Dim intdecimal As Integer

        strFirstChar = Left(HexaString, 1)
        strSecondChar = Right(HexaString, 1)

        ' String comparison sends '0'-'9' to CInt and every other character to HexaToDigit.
        If strFirstChar <= "9" Then
            intFirstDecimal = CInt(strFirstChar) * 16
        Else
            intFirstDecimal = HexaToDigit(strFirstChar) * 16
        End If

        intSecondDecimal = HexaToDigit(strSecondChar)

        intdecimal = intFirstDecimal + intSecondDecimal

        FromHexToDecimal = intdecimal

    End Function

    ''' <summary>
    ''' Only '0'-'9' and upper-case 'A'-'F' are recognised; anything else, lower case included,
    ''' gives 0.
    ''' </summary>
    Public Function HexaToDigit(ByVal strHexaChar As String) As Integer

        Dim strProducedValue As Integer

        Select Case strHexaChar
            Case "0"
                strProducedValue = 0
            Case "1"
                strProducedValue = 1
            Case "2"
                strProducedValue = 2
            Case "3"
                strProducedValue = 3
            Case "4"
                strProducedValue = 4
            Case "5"
                strProducedValue = 5
            Case "6"
                strProducedValue = 6
            Case "7"
                strProducedValue = 7
            Case "8"
                strProducedValue = 8
            Case "9"
                strProducedValue = 9
            Case "A"
                strProducedValue = 10
            Case "B"
                strProducedValue = 11
            Case "C"
                strProducedValue = 12
            Case "D"
                strProducedValue = 13
            Case "E"
                strProducedValue = 14
            Case "F"
                strProducedValue = 15
        End Select

        HexaToDigit = strProducedValue

    End Function

    ''' <summary>
    ''' Joins the decimal codes with no separators: "Az" gives "65122".
    ''' </summary>
    Public Function WordToASC(ByVal strEncKey As String) As String

        Dim intLoopCount As Integer
        Dim intLength As Integer
        Dim strTempString As String
        Dim strReturnString As String
        Dim strWordValue As String

        strTempString = ""
        strWordValue = ""
        strReturnString = ""

        intLength = Len(strEncKey)

        For intLoopCount = 1 To intLength
            strTempString = Mid(strEncKey, intLoopCount, 1)
            strWordValue = Asc(strTempString)
            strReturnString = strReturnString & strWordValue
        Next

        WordToASC = strReturnString

    End Function

    ''' <summary>
    ''' Splits decimal codes back into characters: a chunk starting with '1' is read as three digits
    ''' (100-199) and any other as two (10-99). "65122" gives "Az"; codes below 10 or above 199 do
    ''' not come back out.
    ''' </summary>
    Public Function ASCToWord(ByVal strAscKey As String) As String

        Dim intLoopCount As Integer
        Dim intAschLength As Integer
        Dim intModOfChars As Integer
        Dim intChunkLength As Integer
        Dim strTempString As String
        Dim strReturnString As String
        Dim strAscValue As String

        strTempString = ""
        strAscValue = ""
        strReturnString = ""

        intModOfChars = Len(strAscKey) Mod 2

        ' Odd lengths get a trailing '0'; the loop stops before the last position, so a final lone
        ' digit is never read as a chunk.
        If intModOfChars > 0 Then
            strAscKey = strAscKey & "0"
        End If

        strMessage = "strAscKey=" & strAscKey

        intAschLength = Len(strAscKey)

        Try
            intLoopCount = 1
            Do While intLoopCount < intAschLength
                If Mid(strAscKey, intLoopCount, 1) = "1" Then
                    intChunkLength = 3
                Else
                    intChunkLength = 2
                End If
                strTempString = Mid(strAscKey, intLoopCount, intChunkLength)
                intLoopCount = intLoopCount + intChunkLength
                ' A chunk of value 0 becomes a space rather than a null character.
                If (CInt(strTempString)) > 0 Then
                    strAscValue = Chr(CInt(strTempString))
                Else
                    strAscValue = " "
                End If
                strReturnString = strReturnString & strAscValue
            Loop
        Catch ex As Exception
            strReturnString = ""
        End Try

        ASCToWord = strReturnString

    End Function

    ''' <summary>
    ''' Returns the last input recorded by HexToWord or ASCToWord, or "" if neither has run on this
    ''' instance.
    ''' </summary>
    Public Function ReturnMessage() As String

        Dim strReturnMessage As String

        strReturnMessage = strMessage

        ReturnMessage = strReturnMessage

    End Function

End Class
