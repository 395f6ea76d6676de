''' <summary>
''' Formats dates for display and turns typed date strings into year-first text, both driven by the
''' Region number. Region 1 and any other value, including an unset 0, read and write month-first
''' order, while 2 uses day-first order. CorrectFormat reverses the display order by splitting the
''' entered text into numeric parts and rebuilding it as year-month-day so that it can be validated.
''' </summary>
Public Class DateFormat
    Private _intRegionID As Integer

    Public Property Region() As Integer
        Get
            Return _intRegionID
        End Get
        Set(ByVal value As Integer)
            _intRegionID = value
        End Set
    End Property

    ''' <summary>
    ''' Uses a 12-hour clock with no leading zero on the hour, plus an AM/PM designator; the "/" and
    ''' ":" in the pattern become the current culture's separators.
    ''' </summary>
    Public Function DisplayFormat(ByVal datFormDate As Date) As String
        Dim strReturnDate As String

        strReturnDate = String.Empty

        Select Case _intRegionID

            Case 1  ' United States of America

                strReturnDate = Format(datFormDate, "MM/dd/yyyy h:mm:ss tt")

            Case 2  ' United Kingdom

                strReturnDate = Format(datFormDate, "dd/MM/yyyy h:mm:ss tt")

            Case Else

                strReturnDate = Format(datFormDate, "MM/dd/yyyy h:mm:ss tt")

        End Select

        Return strReturnDate

    End Function

    Public Function DisplayShortFormat(ByVal datFormDate As Date) As String
        Dim strReturnDate As String

        strReturnDate = String.Empty

        Select Case _intRegionID

            Case 1  ' United States of America

                strReturnDate = Format(datFormDate, "MM/dd/yyyy")

            Case 2  ' United Kingdom

                strReturnDate = Format(datFormDate, "dd/MM/yyyy")

            Case Else

                strReturnDate = Format(datFormDate, "MM/dd/yyyy")

        End Select

        Return strReturnDate

    End Function

    Public Function CorrectFormat(ByVal strFormDate As String) As String
        Dim strFormatArr(3) As String
        Dim strDummy As String
        Dim strDummy1 As String
        Dim strFormatted As String
        Dim intCount1 As Integer
        Dim intCount2 As Integer

        intCount2 = 1

        strFormatArr(1) = String.Empty
        strFormatArr(2) = String.Empty
        strFormatArr(3) = String.Empty
        strDummy = String.Empty
        strDummy1 = String.Empty
        strFormatted = String.Empty

        ' Each digit run fills slots 1 to 3 (slot 0 is unused), and each non-digit ends a run.
        ' From the separator after the third run onward, every character, digits included, goes to
        ' the time tail strDummy1. For example, "12/25/2023 10:30 AM" gives 12, 25 and 2023, with
        ' the tail " 10:30 AM".
        For intCount1 = 1 To Len(strFormDate)
            strDummy = Mid(strFormDate, intCount1, 1)
            If IsNumeric(strDummy) And intCount2 < 4 Then
                strFormatArr(intCount2) = strFormatArr(intCount2) & strDummy
            Else
                If intCount2 >= 3 Then
                    strDummy1 = strDummy1 & strDummy
                End If
                intCount2 = intCount2 + 1
            End If

        Next

        ' With the example above, region 1 builds "2023-12-25", and region 2 would need
        ' "25/12/2023" as input to produce the same result.
        Select Case _intRegionID
            Case 1
                strDummy = strFormatArr(3) & "-" & strFormatArr(1) & "-" & strFormatArr(2)
            Case 2
                strDummy = strFormatArr(3) & "-" & strFormatArr(2) & "-" & strFormatArr(1)
            Case Else
                strDummy = strFormatArr(3) & "-" & strFormatArr(1) & "-" & strFormatArr(2)
        End Select

        strFormatted = Trim(strDummy & strDummy1)

        ' Input that does not rebuild into a parsable date gives an empty string; empty input
        ' becomes "--" and ends here.
        If Not IsDate(strFormatted) Then
            strFormatted = String.Empty
        End If

        Return strFormatted
    End Function

End Class
