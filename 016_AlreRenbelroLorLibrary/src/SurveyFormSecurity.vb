Imports System
Imports System.Math
Imports System.Random

''' <summary>
''' Produces a token like FormSecurity's but with an 8-digit response id, a shift that changes with
''' each position, and no dashes in the result.
''' </summary>
Public Class SurveyFormSecurity

    ''' <summary>
    ''' The plain string is "VSCT" (4), HHmmss (6), FormID as 5 digits, ResponseID as 8 digits,
    ''' InstanceID as 4 digits and yyyyMMdd (8). That is 35 characters, followed by a 4-digit
    ''' checksum, for 39 in all. It is shifted and returned as one undashed string.
    ''' </summary>
    Public Function GenerateCheckSumGUID(ByVal FormID As Integer, _
                                        ByVal ResponseID As Integer, Optional ByVal InstanceID As Integer = 0) As String

        Dim strRetVal As String
        Dim strDate As String
        Dim strTime As String

        Dim strIDs As String

        Dim intEncryptKey As Integer

        strDate = Format(Now(), "yyyyMMdd")
        ' The formats already give digits only, so neither Replace changes anything.
        strDate = Replace(strDate, "/", "")

        strTime = Format(Now(), "HHmmss")
        strTime = Replace(strTime, ":", "")

        Dim objSurveyFormSecurity As New SurveyFormSecurity

        strRetVal = ""

        intEncryptKey = 16


        'First is to create a string of Date/Time that we can decode for use later.
        strIDs = FormID.ToString("00000") & ResponseID.ToString("00000000") & InstanceID.ToString("0000")

        strRetVal = "VSCT" & strTime & strIDs & strDate

        ' The 35-character sum is at most 35 × 90 = 3150, so the checksum always fits in four
        ' digits.
        strRetVal = strRetVal & objSurveyFormSecurity.CalcCheckSum(strRetVal).ToString("0000")

        ' Unlike FormSecurity, the result is not cut into dashed groups.
        strRetVal = objSurveyFormSecurity.SimpleEncryptDecrypt(strRetVal, intEncryptKey, 1)

        Return strRetVal


    End Function

    ''' <summary>
    ''' Same 36-character mapping as FormSecurity, but the shift grows before each character:
    ''' intShift += position, and it resets to 1 once it passes 36. Starting at 16, positions 1-6
    ''' use 17, 19, 22, 26, 31, then 37 becomes 1. The schedule depends only on position and the
    ''' starting shift, so decrypting with the same starting shift reverses it, but only on a string
    ''' of the same layout.
    ''' </summary>
    Public Function SimpleEncryptDecrypt(ByVal strSourceString As String, ByVal intShift As Integer, ByVal intMode As Integer) As String


        Dim intCount As Integer
        Dim intCurAsc As Integer

        Dim strCharSet(36) As String

        Dim strRetVal As String

        intCount = 0
        intCurAsc = 0

        strRetVal = ""

        'populate all the characters that we are going to deal with
        strCharSet(1) = "0"
        strCharSet(2) = "1"
        strCharSet(3) = "2"
        strCharSet(4) = "3"
        strCharSet(5) = "4"
        strCharSet(6) = "5"
        strCharSet(7) = "6"
        strCharSet(8) = "7"
        strCharSet(9) = "8"
        strCharSet(10) = "9"
        strCharSet(11) = "A"
        strCharSet(12) = "B"
        strCharSet(13) = "C"
        strCharSet(14) = "D"
        strCharSet(15) = "E"
        strCharSet(16) = "F"
        strCharSet(17) = "G"
        strCharSet(18) = "H"
        strCharSet(19) = "I"
        strCharSet(20) = "J"
        strCharSet(21) = "K"
        strCharSet(22) = "L"
        strCharSet(23) = "M"
        strCharSet(24) = "N"
        strCharSet(25) = "O"
        strCharSet(26) = "P"
        strCharSet(27) = "Q"
        strCharSet(28) = "R"
        strCharSet(29) = "S"
        strCharSet(30) = "T"
        strCharSet(31) = "U"
        strCharSet(32) = "V"
        strCharSet(33) = "W"
        strCharSet(34) = "X"
        strCharSet(35) = "Y"
        strCharSet(36) = "Z"

        'convert the string to upper case for processing
        strSourceString = strSourceString.ToUpper()

        'Remove all the dashes from the string
        strSourceString = Replace(strSourceString, "-", "")

        If intMode = 1 Then 'encrypt

            For intCount = 1 To strSourceString.Length

                intShift = intShift + intCount

                ' The reset keeps intShift between 1 and 36, which is why one wrap below is
                ' enough.
                If intShift > 36 Then
                    intShift = 1
                End If


                intCurAsc = Asc(Mid(strSourceString, intCount, 1))

                If intCurAsc >= 65 Then
                    'It is a letter
                    intCurAsc = intCurAsc - 54
                    intCurAsc = intCurAsc + intShift
                Else
                    intCurAsc = intCurAsc - 47
                    intCurAsc = intCurAsc + intShift
                End If
                If intCurAsc > 36 Then
                    intCurAsc = intCurAsc - 36
                End If

                'Character is encrypted, build back to the original string
                strRetVal = strRetVal & strCharSet(intCurAsc)

            Next
        Else 'decrypt

            For intCount = 1 To strSourceString.Length

                ' Decryption walks the same shift schedule as encryption, so each position is
                ' undone with the shift that produced it.
                intShift = intShift + intCount

                If intShift > 36 Then
                    intShift = 1
                End If

                intCurAsc = Asc(Mid(strSourceString, intCount, 1))

                If intCurAsc >= 65 Then
                    'It is a letter
                    intCurAsc = intCurAsc - 54
                    intCurAsc = intCurAsc - intShift
                Else
                    intCurAsc = intCurAsc - 47
                    intCurAsc = intCurAsc - intShift
                End If
                If intCurAsc < 1 Then
                    intCurAsc = intCurAsc + 36
                End If

                'Character is decrypted, build back to the original string
                strRetVal = strRetVal & strCharSet(intCurAsc)
            Next
        End If

        Return strRetVal

    End Function

    ''' <summary>
    ''' Identical to FormSecurity.CalcCheckSum: the sum of character codes, or 0 for an empty
    ''' string.
    ''' </summary>
    Public Function CalcCheckSum(ByVal strSourceString As String) As Integer

        Dim intCount As Integer
        Dim intRetVal As Integer

        intCount = 0
        intRetVal = 0


        If strSourceString = "" Then
            Exit Function
        End If

        Dim intStringLength As Integer
        intStringLength = Len(strSourceString)

        For intCount = 1 To intStringLength
            intRetVal = intRetVal + Asc(Mid(strSourceString, intCount, 1))
        Next

        Return intRetVal

    End Function


End Class
