''' <summary>
''' Converts between DateTime values and region-dependent date text, with the Region value on the
''' instance choosing the day/month order. Region 2 means day-first order; 1 and every other value,
''' including the default 0 when Region is never set, use month-first order. The two display
''' functions format a DateTime for output. CorrectFormat goes the other way: it rearranges typed
''' text into year-month-day order so the result can be checked with IsDate whatever the region.
''' Region must be set before any of these calls.
''' </summary>
Public Class DateFormat

    Private _intRegionID As Integer

    Public Property Region() As Integer
        Get
            Return _intRegionID
        End Get
        Set(ByVal Value As Integer)
            _intRegionID = Value
        End Set
    End Property

    ''' <summary>
    ''' Long form with a 12-hour clock and AM/PM designator; day 5 of month 3 prints as "05/03/…"
    ''' under region 2 and "03/05/…" otherwise, with "/" and ":" taken from the current culture's
    ''' separators.
    ''' </summary>
    Public Function DisplayFormat(ByVal datFormDate As DateTime) As String

        Dim strFormDate As String

        Select Case _intRegionID
            Case 1
                strFormDate = Format(datFormDate, "MM/dd/yyyy h:mm:ss tt")
            Case 2
                strFormDate = Format(datFormDate, "dd/MM/yyyy h:mm:ss tt")
            Case Else 'US
                strFormDate = Format(datFormDate, "MM/dd/yyyy h:mm:ss tt")
        End Select

        DisplayFormat = strFormDate

    End Function

    ''' <summary>
    ''' Date-only counterpart of DisplayFormat, using the same region-to-order choice.
    ''' </summary>
    Public Function DisplayShortFormat(ByVal datFormDate As DateTime) As String

        Dim strFormDate As String

        Select Case _intRegionID
            Case 1
                strFormDate = Format(datFormDate, "MM/dd/yyyy")
            Case 2
                strFormDate = Format(datFormDate, "dd/MM/yyyy")
            Case Else 'US
                strFormDate = Format(datFormDate, "MM/dd/yyyy")
        End Select

        DisplayShortFormat = strFormDate

    End Function

    ''' <summary>
    ''' Splits the text into up to three runs of digits, reorders them as year-month-day by region,
    ''' appends whatever followed the third run, and returns "" if IsDate rejects the result.
    ''' </summary>
    Public Function CorrectFormat(ByVal strFormDate As String) As String

        Dim strOutDate As String

        Dim intCharacter As Integer
        Dim strReturnDate(3) As String
        Dim intCount As Integer

        ' Elements 1 to 3 hold the runs and element 0 is unused; intCount is the run being filled,
        ' so any non-digit closes it and moves to the next, and two separators in a row leave an
        ' empty run.
        intCount = 1
        strReturnDate(1) = ""
        strReturnDate(2) = ""
        strReturnDate(3) = ""

        Dim strCharacter As String
        Dim strDateContent As String
        Dim strDateRemains As String

        strDateContent = ""
        strDateRemains = ""
        strOutDate = ""

        For intCharacter = 1 To Len(strFormDate)
            strDateContent = Mid(strFormDate, intCharacter, 1)

            ' Once intCount passes 3, digits are no longer collected, so everything after the
            ' third run falls to the Else branch.
            If IsNumeric(strDateContent) And intCount < 4 Then
                strReturnDate(intCount) = strReturnDate(intCount) & strDateContent
            Else
                ' The character that ends the third run and every character after it are kept
                ' verbatim; "7/4/99 8:15" gives runs "7","4","99" and remains " 8:15".
                If intCount >= 3 Then
                    strDateRemains = strDateRemains & strDateContent
                End If
                intCount = intCount + 1
            End If

        Next

        ' The third run is taken as the year; with the example above, region 2 builds "99-4-7" and
        ' other regions build "99-7-4".
        Select Case _intRegionID
            Case 1
                strDateContent = strReturnDate(3) & "-" & strReturnDate(1) & "-" & strReturnDate(2)
            Case 2
                strDateContent = strReturnDate(3) & "-" & strReturnDate(2) & "-" & strReturnDate(1)
            Case Else 'US
                strDateContent = strReturnDate(3) & "-" & strReturnDate(1) & "-" & strReturnDate(2)
        End Select

        ' Trim removes the leading separator when nothing but that separator followed the third
        ' run.
        strOutDate = Trim(strDateContent & strDateRemains)

        If Not (IsDate(strOutDate)) Then
            strOutDate = ""
        End If

        CorrectFormat = strOutDate

    End Function

End Class
