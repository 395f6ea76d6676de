Imports Microsoft.VisualBasic
Imports System
''' <summary>
''' General helpers for character shifting, key-stream encoding, timestamps and checksums.
''' EncryptString and DecryptString both read strKey, so a round trip needs the same key value
''' on both sides.
''' </summary>
Public Class utils1
    ' Legacy vbLib General Utility Functions ----------------------- 09/04/2019


    ' Global Variables
    Private strKey As String = "ENCRYPTION_KEY_PLACEHOLDER"

    ''' <summary>
    ''' Shifts each character around the 36-symbol ring 0-9 then A-Z. Mode 1 adds intShift and
    ''' any other mode subtracts it, so mode 2 with the same shift reverses mode 1. Example with
    ''' shift 15: A is cell 11, and 11+15=26 gives P. Z is cell 36, and 36+15=51, less 36, is
    ''' 15, which gives E.
    ''' </summary>
    Public Function SimpleEncryptDecrypt(ByVal strSourceString As String, ByVal intShift As Integer, ByVal intMode As Integer) As String

        ' function to code a string using simple character shifting for code and decode
        ' PLEASE NOTE - This function should not be used for anything sensitive. As the algorithm is very
        ' visible it would be a trivial task to work our how it works and breaking the code.
        '
        ' Written 01/07/2009
        '
        ' Inputs  strSourceString  - Source string to be encrypted or dencrypted
        '         intShift         - Shift amount / decrypt amount (use -1 * shift amount for reverse).
        '         intMode          - Mode (Encrypt = 1 / Decrypt = 2)
        ' Outputs encrypted or decryption result 
        '
        ' Dependencies - None
        ' 


        Dim strCharArray(36) As String
        Dim lLoop1 As Integer = 0
        Dim intCharCodeCell As Integer = 0
        Dim strReturnString As String = ""


        ' Initialise coding character array
        ' 0 -9 & A-Z consequetive
        strCharArray(1) = "0"
        strCharArray(2) = "1"
        strCharArray(3) = "2"
        strCharArray(4) = "3"
        strCharArray(5) = "4"
        strCharArray(6) = "5"
        strCharArray(7) = "6"
        strCharArray(8) = "7"
        strCharArray(9) = "8"
        strCharArray(10) = "9"
        strCharArray(11) = "A"
        strCharArray(12) = "B"
        strCharArray(13) = "C"
        strCharArray(14) = "D"
        strCharArray(15) = "E"
        strCharArray(16) = "F"
        strCharArray(17) = "G"
        strCharArray(18) = "H"
        strCharArray(19) = "I"
        strCharArray(20) = "J"
        strCharArray(21) = "K"
        strCharArray(22) = "L"
        strCharArray(23) = "M"
        strCharArray(24) = "N"
        strCharArray(25) = "O"
        strCharArray(26) = "P"
        strCharArray(27) = "Q"
        strCharArray(28) = "R"
        strCharArray(29) = "S"
        strCharArray(30) = "T"
        strCharArray(31) = "U"
        strCharArray(32) = "V"
        strCharArray(33) = "W"
        strCharArray(34) = "X"
        strCharArray(35) = "Y"
        strCharArray(36) = "Z"

        ' Force upper case and remove dash
        strSourceString = strSourceString.ToUpper
        ' Dashes are dropped before shifting, so the output is shorter than the input by the
        ' number of dashes.
        strSourceString = Replace(strSourceString, "-", "")


        If intMode = 1 Then
            For lLoop1 = 1 To strSourceString.Length
                intCharCodeCell = Asc(Mid$(strSourceString, lLoop1, 1))
                ' Codes of 65 and above are read as letters, mapping A=11 to Z=36. Lower codes
                ' are read as digits, mapping 0=1 to 9=10. Only 0-9 and A-Z land on a filled
                ' cell, and cell 0 is never filled.
                If intCharCodeCell >= 65 Then
                    intCharCodeCell = intCharCodeCell - 54
                    intCharCodeCell = intCharCodeCell + intShift
                Else
                    intCharCodeCell = intCharCodeCell - 47
                    intCharCodeCell = intCharCodeCell + intShift
                End If
                ' One wrap keeps the cell within 1..36 only while intShift is between 0 and
                ' 36.
                If intCharCodeCell > 36 Then
                    intCharCodeCell = intCharCodeCell - 36
                End If
                strReturnString = strReturnString & strCharArray(intCharCodeCell)
            Next lLoop1
        Else
            For lLoop1 = 1 To strSourceString.Length
                intCharCodeCell = Asc(Mid$(strSourceString, lLoop1, 1))
                If intCharCodeCell >= 65 Then
                    intCharCodeCell = intCharCodeCell - 54
                    intCharCodeCell = intCharCodeCell - intShift
                Else
                    intCharCodeCell = intCharCodeCell - 47
                    intCharCodeCell = intCharCodeCell - intShift
                End If
                ' One wrap back up keeps the cell within 1..36 only while intShift is between
                ' 0 and 36.
                If intCharCodeCell < 1 Then
                    intCharCodeCell = intCharCodeCell + 36
                End If
                strReturnString = strReturnString & strCharArray(intCharCodeCell)
            Next lLoop1
        End If

        ' Return value
        Return (strReturnString)


    End Function


    ''' <summary>
    ''' Returns yyMMddHHmmss as 12 digits. HH is the 24-hour clock, so a morning time and an
    ''' evening time give different stamps.
    ''' </summary>
    Public Function GenerateDateTimeStamp() As String

        Return (Replace(Replace(Replace(Format(Now(), "yy/MM/dd HH:mm:ss"), "/", ""), " ", ""), ":", ""))

    End Function

    ''' <summary>
    ''' Adds a key character to each source character within the 88-code range 39 to 126,
    ''' cycling through strKey. Example: source A (65-39=26) with key B (66-39=27) gives 53, and
    ''' 53 plus 39 is 92, the backslash. A character outside the range, such as a space or an
    ''' accented letter, is kept as it is (the key still moves on). An empty source or key returns
    ''' an empty string.
    ''' </summary>
    Public Function EncryptString(ByVal strSourceString As String) As String

        ' Function to encrypt string - uses character chr shift encrypt algorithmn
        '
        ' Written 30/05/2006
        ' Version 1.0.0
        '
        ' Inputs  strSourceString  - Source string to be encrypted 
        '         strKey           - Encryption key
        '                       
        ' Outputs strEncryptString - Encrypted string
        '
        ' Dependencies - None
        ' 

        Dim lLoop As Integer
        Dim lSourceValue As Integer
        Dim lKeyValue As Integer
        Dim strReturnString As String = ""

        ' PLEASE NOTE - This function uses a proprietary character stream encryption
        ' algorithm - should not be uses to encrypt sensitive data

        ' Do encrypt if we have data to work with
        If strSourceString <> "" And strKey <> "" Then

            ' Remove any ampersands
            strSourceString = Replace(strSourceString, "&", "*")

            Dim lKeyOffset As Integer
            Dim lSourceLoop As Integer
            Dim lKeyCycle As Integer = 0

            ' Loop here to encrypt each string character using modulus encryption technique
            For lLoop = 1 To Len(strSourceString)

                ' Picks the key character for this position, restarting at the first once the
                ' key is used up. With a 4-character key, positions 1 to 4 use key characters
                ' 1 to 4, position 5 restarts at 1 and position 6 uses 2.
                lKeyOffset = lKeyCycle * Len(strKey)
                If lLoop - lKeyOffset > Len(strKey) Then
                    lKeyCycle = lKeyCycle + 1
                    lSourceLoop = 1
                Else
                    lSourceLoop = lLoop - lKeyOffset
                End If

                lSourceValue = (Asc(Mid$(strKey, lSourceLoop, 1))) - 39

                ' Calculate encrypted value, add key and subtract 39 to bring into recognised character range
                lKeyValue = (Asc(Mid$(strSourceString, lLoop, 1)) - 39) + lSourceValue

                ' If character is above range, move back down to bottom character (39)
                If lKeyValue > 87 Then
                    ' With source and key characters in 39..126, both parts lie in 0..87. The
                    ' sum is then at most 174, and one subtraction of 88 brings it back into
                    ' 0..86.
                    lKeyValue = lKeyValue - 88
                End If
                lKeyValue = lKeyValue + 39

                ' A character below 39 or above 126 lies outside the range and is kept as it is
                If Asc(Mid$(strSourceString, lLoop, 1)) < 39 Or Asc(Mid$(strSourceString, lLoop, 1)) > 126 Then
                    lKeyValue = Asc(Mid$(strSourceString, lLoop, 1))
                End If

                ' Build encrypted string
                strReturnString = strReturnString & Chr(lKeyValue)

            Next lLoop

        End If

        Return (strReturnString)

    End Function

    ''' <summary>
    ''' Reverses EncryptString with the same strKey by subtracting the key character instead of
    ''' adding it. Example: 92-39=53, less key B's 27, is 26, and 26 plus 39 is 65, which is A.
    ''' </summary>
    Public Function DecryptString(ByVal strSourceString As String) As String

        ' Function to decrypt string - uses character chr shift encrypt algorithmn
        '
        ' Written 30/05/2006
        ' Version 1.0.0
        '
        ' Inputs  strSourceString  - Source string to be decrypted 
        '         strKey           - Encryption key
        '                       
        ' Outputs strDecryptString - Decrypted string
        '
        ' Dependencies - None
        ' 

        Dim lLoop As Integer
        Dim lSourceValue As Integer
        Dim lKeyValue As Integer
        Dim strReturnString As String = ""

        ' PLEASE NOTE - This function uses a proprietary character stream encryption
        ' algorithm - should not be uses to encrypt sensitive data

        ' Do decrypt if we have data to work with
        If strSourceString <> "" And strKey <> "" Then

            Dim lKeyOffset As Integer
            Dim lSourceLoop As Integer
            Dim lKeyCycle As Integer = 0

            ' Loop here to decrypt each string character using modulus encryption technique
            For lLoop = 1 To Len(strSourceString)

                ' This key cycle must stay identical to the one in EncryptString, or decoded
                ' text will not match the original.
                lKeyOffset = lKeyCycle * Len(strKey)
                If lLoop - lKeyOffset > Len(strKey) Then
                    lKeyCycle = lKeyCycle + 1
                    lSourceLoop = 1
                Else
                    lSourceLoop = lLoop - lKeyOffset
                End If

                lSourceValue = (Asc(Mid$(strKey, lSourceLoop, 1))) - 39

                ' Calculate decrypted value, subtract key and 39 to bring into recognised character range
                lKeyValue = (Asc(Mid$(strSourceString, lLoop, 1)) - 39) - lSourceValue

                ' If character is below range, move back up to top of range
                If lKeyValue < 0 Then
                    lKeyValue = lKeyValue + 88
                End If
                lKeyValue = lKeyValue + 39

                ' A character below 39 or above 126 was kept as it is by EncryptString
                If Asc(Mid$(strSourceString, lLoop, 1)) < 39 Or Asc(Mid$(strSourceString, lLoop, 1)) > 126 Then
                    lKeyValue = Asc(Mid$(strSourceString, lLoop, 1))
                End If

                ' Build decrypted string
                strReturnString = strReturnString & Chr(lKeyValue)

            Next lLoop

            ' Replace ampersand
            strReturnString = Replace(strReturnString, "*", "&")

        End If

        Return (strReturnString)

    End Function

    ''' <summary>
    ''' Sums the character codes, so the order of the characters does not change the result.
    ''' Example: AB gives 65+66=131. Empty input returns 0.
    ''' </summary>
    Public Function CalcCheckSum(ByVal strSourceString As String) As Integer

        ' Function to calculate a simple checksum using total asc total
        '
        ' Written 30/05/2006
        ' Version 1.0.0
        '
        ' Inputs  strSourceString  - Source string to be checksumed 
        '                       
        ' Outputs lReturnValue     - Calculated checksum
        '
        ' Dependencies - None
        ' 

        Dim lLoop As Integer
        Dim lReturnValue As Integer = 0

        ' PLEASE NOTE - This function uses a simple asc additions algorithm

        ' Do checksum if we have data to work with
        If strSourceString <> "" Then

            ' Loop to build checksum
            For lLoop = 1 To Len(strSourceString)
                lReturnValue = lReturnValue + Asc(Mid$(strSourceString, lLoop, 1))
            Next lLoop

        End If

        Return (lReturnValue)

    End Function

End Class
