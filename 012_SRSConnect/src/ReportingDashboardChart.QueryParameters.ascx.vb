' Provides text-substitution and relative-date helpers for a dashboard chart user control.
' QueryCheck flags query text containing data-changing keywords. GetQueryParameters runs a
' parameter query into a DataSet, and ReplaceQueryParameters copies one row of it into [QPARAMn]
' placeholders, while ReplaceSystemLabels and RemoveUnwantedTags rewrite report text further.
' GetKeyDate turns keys such as LASTMONTH or "THISWEEK +2" into range start or end dates,
' normalising aliases through ConvertSpecialCases and snapping weeks with FirstDayOfTheWeek and
' LastDayOfTheWeek. The class-level strConnect, strSQL, strDelimiter and oGlobalSettings supply
' the connection string, query buffer, date separator, and label and fiscal settings.
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports Microsoft.Practices.EnterpriseLibrary.Common
Imports System.Data.SqlClient
Imports System.Data
Imports quasaTor
Imports AlreRen.belroLor.Library
Imports versaCaptcha
Imports AlreRen.versaMenuDN4
Imports System.Web.UI.DataVisualization.Charting
Imports System.Drawing
Imports System.Linq
Imports System.Text.RegularExpressions

Partial Public Class ReportingDashboardChart
    Inherits System.Web.UI.UserControl

#Region "Replace Functions"

    ''' <summary>
    ''' Each keyword is searched case-insensitively together with its trailing space, so a hit needs
    ''' that space right after the word; InStr returns a position above zero on a hit, which If
    ''' treats as True.
    ''' </summary>
    Public Function QueryCheck(ByVal strQuery As String) As Boolean
        ' Return true if any instance of the following is found - DELETE, UPDATE, INSERT, APPEND
        Dim blnCheck As Boolean = False

        If InStr(strQuery, "DELETE ", CompareMethod.Text) Then
            blnCheck = True
        End If
        If InStr(strQuery, "UPDATE ", CompareMethod.Text) Then
            blnCheck = True
        End If
        If InStr(strQuery, "INSERT ", CompareMethod.Text) Then
            blnCheck = True
        End If
        If InStr(strQuery, "APPEND ", CompareMethod.Text) Then
            blnCheck = True
        End If

        Return blnCheck
    End Function

    ''' <summary>
    ''' Runs the text as given against strConnect and returns every result set in one DataSet;
    ''' ReplaceQueryParameters reads only its first table.
    ''' </summary>
    Public Function GetQueryParameters(ByVal strParametersQuery As String) As DataSet
        Dim db As SqlDatabase = New SqlDatabase(strConnect)

        Return db.ExecuteDataSet(CommandType.Text, strParametersQuery)

    End Function

    ''' <summary>
    ''' Column n (zero-based) of row intQueryItem in the first table fills placeholder [QPARAM n+1],
    ''' so column 0 replaces [QPARAM1]. Null cells are skipped, leaving their placeholder in the
    ''' text. When the flag is False the source comes back unchanged and the DataSet is not touched;
    ''' when True, the first table and that row must exist or indexing throws.
    ''' </summary>
    Public Function ReplaceQueryParameters(ByVal blnAvailableParametersQuery As Boolean, ByVal objQueryParameters As DataSet, _
                                           ByVal intQueryItem As Integer, ByVal strSourceString As String) As String

        Dim intParam As Integer = 0
        Dim strParamSrch As String = String.Empty
        Dim strParamVal As String = String.Empty

        strParamVal = strSourceString

        If blnAvailableParametersQuery = True Then
            ' Paramaters query returned data
            For intParam = 0 To objQueryParameters.Tables(0).Columns.Count - 1
                If IsDBNull(objQueryParameters.Tables(0).Rows(intQueryItem)(intParam)) = False Then

                    ' Match the paramater field in the EXCEL-01 template to the column of the query which returns a result
                    ' For more than one parameter value but only a single record render ONLY ONE record from the Params Query Result table
                    strParamSrch = "[QPARAM" & (intParam + 1).ToString & "]"

                    ' Set the replacement text
                    strParamVal = CStr(objQueryParameters.Tables(0).Rows(intQueryItem)(intParam))

                    ' The count argument is omitted, so every occurrence is replaced, and matching
                    ' ignores case, so [qparam1] is filled as well.
                    strSourceString = Replace(strSourceString, strParamSrch, strParamVal, 1, , CompareMethod.Text)

                End If
            Next

        End If
        Return strSourceString
    End Function

    ''' <summary>
    ''' Labels are numbered from 1 to the highest LabelID in tbl_SystemLabels, and each [SYSLABELn]
    ''' in the text, matched case-insensitively, is replaced by the SysLabels entry keyed
    ''' "SysLabeln". The caller's string is changed in place through ByRef.
    ''' </summary>
    Public Sub ReplaceSystemLabels(ByRef strReportData As String)

        Dim intID As Integer = 0
        Dim lngItem As Integer = 0
        Dim strLabelName As String
        Dim strLabel As String
        ' Get the number of labels in the array
        strSQL = "SELECT MAX(LabelID) As MaxID FROM tbl_SystemLabels"

        Dim db As SqlDatabase
        Dim oReader As SqlDataReader

        db = New SqlDatabase(strConnect)

        oReader = CType(db.ExecuteReader(CommandType.Text, strSQL), SqlDataReader)

        ' With no row or a null maximum, intID stays 0 and the loop below runs no times, leaving
        ' the text unchanged.
        If oReader.Read = True Then
            If Not IsDBNull(oReader.Item("MaxID")) Then
                intID = oReader.Item("MaxID")
            End If
        End If

        ' The reader is closed before the loop, which needs no further database access.
        oReader.Close()

        oReader = Nothing

        ' Every number up to the maximum is tried, including numbers that have no row in the
        ' table.
        For lngItem = 1 To intID
            strLabelName = "SysLabel" & lngItem.ToString
            strLabel = "[SYSLABEL" & lngItem.ToString & "]"
            strReportData = Replace(strReportData, strLabel, oGlobalSettings.SysLabels(strLabelName), 1, -1, CompareMethod.Text)
        Next

    End Sub

    ''' <summary>
    ''' Only the exact tags &lt;html&gt;, &lt;/html&gt;, &lt;body&gt; and &lt;/body&gt; are removed,
    ''' ignoring case; a tag carrying attributes, such as &lt;body class="x"&gt;, stays in the text.
    ''' </summary>
    Public Function RemoveUnwantedTags(ByVal strSourceData As String) As String
        Dim strReportData As String = String.Empty

        strSourceData = Replace(strSourceData, "<html>", "", 1, -1, CompareMethod.Text)
        strSourceData = Replace(strSourceData, "</html>", "", 1, -1, CompareMethod.Text)
        strSourceData = Replace(strSourceData, "<body>", "", 1, -1, CompareMethod.Text)
        Return Replace(strSourceData, "</body>", "", 1, -1, CompareMethod.Text)

    End Function

#End Region

#Region "Date Functions"


    ''' <summary>
    ''' Returns year, month and day joined by strDelimiter. Position 0 asks for the start of the
    ''' range and any other value for its end. Unknown keys come back exactly as given, and
    ''' THISFISCALYEAR returns an empty string when the fiscal settings are not dates.
    ''' </summary>
    Public Function GetKeyDate(ByVal inputDate As String, ByVal position As Integer) As String

        Dim tDate As Date
        Dim resultDate As String = String.Empty

        Dim strKey As String = ConvertSpecialCases(inputDate)


        Dim strWord As String = String.Empty  'THISMONTH/YEAR DAY etc
        Dim intNumber As Integer
        ' The minus sign is tested first, and only the first two pieces are read. A literal date
        ' such as "2024-01-05" splits into "2024" and 1, falls to Case Else and is returned as
        ' given; a second piece that is not a number makes CInt throw.
        If strKey.Contains("-") Then
            Dim arrString As String() = New String(2) {}
            arrString = strKey.Split("-")
            strWord = arrString(0).Trim
            intNumber = CInt(arrString(1).Trim)
        ElseIf strKey.Contains("+") Then
            Dim arrString As String() = New String(2) {}
            arrString = strKey.Split("+")
            strWord = arrString(0).Trim
            intNumber = CInt(arrString(1).Trim)
        Else
            strWord = strKey
            intNumber = 0
        End If

        ' strWord must match a case exactly. ConvertSpecialCases has already upper-cased it, and
        ' THISDAY and TODAY are handled identically.
        Select Case strWord

            Case "THISYEAR"
                If strKey.Contains("-") Then
                    tDate = Now().AddYears(-intNumber)

                ElseIf strKey.Contains("+") Then
                    tDate = Now().AddYears(intNumber)
                Else
                    tDate = Now()
                End If

                ' Year keys span 1 January to 31 December of the shifted year; DaysInMonth for
                ' December always gives 31.
                If position = 0 Then
                    resultDate = tDate.Year.ToString() & strDelimiter & "01" & strDelimiter & "01"
                Else
                    resultDate = tDate.Year.ToString() & strDelimiter & "12" & strDelimiter & DateTime.DaysInMonth(tDate.Year, 12).ToString()
                End If

            ' In March 2024, LASTMONTH becomes "THISMONTH -1" and tDate moves to February 2024.
            ' Position 0 gives 2024, 02 and 01 joined by strDelimiter, while position 1 gives 29
            ' as the day, taken from DaysInMonth for that leap year.
            Case "THISMONTH"
                If strKey.Contains("-") Then
                    tDate = Now().AddMonths(-intNumber)

                ElseIf strKey.Contains("+") Then
                    tDate = Now().AddMonths(intNumber)
                Else
                    tDate = Now()
                End If
                If position = 0 Then
                    resultDate = tDate.Year.ToString() & strDelimiter & Format(tDate.Month, "0#") & strDelimiter & "01"
                Else
                    resultDate = tDate.Year.ToString() & strDelimiter & Format(tDate.Month, "0#") & strDelimiter & DateTime.DaysInMonth(tDate.Year, tDate.Month).ToString()
                End If

            ' The offset moves whole weeks, then the date snaps to Monday for the start or Sunday
            ' for the end. Wednesday 2024-03-13 with THISWEEK -1 moves to 2024-03-06 and gives
            ' 2024-03-04 or 2024-03-10.
            Case "THISWEEK"
                If strKey.Contains("-") Then
                    tDate = Now().AddDays(-7 * intNumber)

                ElseIf strKey.Contains("+") Then
                    tDate = Now().AddDays(7 * intNumber)
                Else
                    tDate = Now()
                End If

                If position = 0 Then
                    tDate = FirstDayOfTheWeek(tDate)
                Else
                    tDate = LastDayOfTheWeek(tDate)
                End If

                resultDate = tDate.Year.ToString() & strDelimiter & Format(tDate.Month, "0#") & strDelimiter & Format(tDate.Day, "0#")

            Case "THISDAY"
                If strKey.Contains("-") Then
                    tDate = Now().AddDays(-intNumber)

                ElseIf strKey.Contains("+") Then
                    tDate = Now().AddDays(intNumber)
                Else
                    tDate = Now()
                End If

                resultDate = tDate.Year.ToString() & strDelimiter & Format(tDate.Month, "0#") & strDelimiter & Format(tDate.Day, "0#")

            ' This case is reached only with an offset, as in "TODAY +3", because the bare word
            ' was already rewritten to THISDAY.
            Case "TODAY"
                If strKey.Contains("-") Then
                    tDate = Now().AddDays(-intNumber)

                ElseIf strKey.Contains("+") Then
                    tDate = Now().AddDays(intNumber)
                Else
                    tDate = Now()
                End If

                resultDate = tDate.Year.ToString() & strDelimiter & Format(tDate.Month, "0#") & strDelimiter & Format(tDate.Day, "0#")

            Case "THISFISCALYEAR"

                Dim fiscalStart As String = oGlobalSettings.FiscalStart
                Dim fiscalEnd As String = oGlobalSettings.FiscalEnd
                If IsDate(fiscalStart) And IsDate(fiscalEnd) Then
                    ' The pattern strips digits, lower-case letters and a trailing upper-case
                    ' letter, so the setting's separator remains. Its first character splits the
                    ' setting, and pieces 1 and 2 are read as month and day, so the setting must
                    ' be in year-month-day order. For "2000-04-01" the separator is "-", giving
                    ' month 4 and day 1.
                    Dim reg As Regex = New Regex("[0-9]|[a-z]|[A-Z]$")
                    ' Replace alphabetical characters with empty string
                    ' Alphabetical characters are country/ regional specific need to be fetched and used
                    Dim strSplit As String = reg.Replace(fiscalStart, "")
                    strSplit = Mid(strSplit, 1, 1)
                    Dim dateStartMonth As Integer = CInt(Split(fiscalStart, strSplit)(1))
                    Dim dateStartDay As Integer = CInt(Split(fiscalStart, strSplit)(2))

                    strSplit = reg.Replace(fiscalEnd, "")
                    strSplit = Mid(strSplit, 1, 1)
                    Dim dateEndMonth As Integer = CInt(Split(fiscalEnd, strSplit)(1))
                    Dim dateEndDay As Integer = CInt(Split(fiscalEnd, strSplit)(2))

                    ' The month is compared, then the start day within the start month. With a
                    ' start of 04-01 and an end of 03-31,
                    ' August 2024 gives 2024-04-01 to 2025-03-31, and February 2024 falls to the
                    ' later branch, giving 2023-04-01 to 2024-03-31.
                    Dim endYearOffset As Integer = If(dateEndMonth > dateStartMonth Or (dateEndMonth = dateStartMonth And dateEndDay >= dateStartDay), 0, 1)
                    ' The three branches cover every month. From the start month and day onward,
                    ' the fiscal year began this calendar year; otherwise it began last year. The
                    ' end year adds endYearOffset to that start year.
                    If Now.Month > dateStartMonth Or (Now.Month = dateStartMonth And Now.Day >= dateStartDay) Then
                        If position = 0 Then
                            ' CDate parses the joined string, so strDelimiter must produce a form
                            ' that CDate accepts under the current culture.
                            tDate = CDate(Now.Year.ToString() & strDelimiter & dateStartMonth.ToString() & strDelimiter & dateStartDay.ToString())
                        Else
                            tDate = CDate((Now.AddYears(endYearOffset).Year.ToString() & strDelimiter & dateEndMonth.ToString() & strDelimiter & dateEndDay.ToString()))
                        End If
                    ElseIf Now.Month = dateStartMonth And Now.Day < dateStartDay Then
                        If position = 0 Then
                            tDate = CDate((Now.AddYears(-1).Year.ToString() & strDelimiter & dateStartMonth.ToString() & strDelimiter & dateStartDay.ToString()))
                        Else
                            tDate = CDate((Now.AddYears(endYearOffset - 1).Year.ToString() & strDelimiter & dateEndMonth.ToString() & strDelimiter & dateEndDay.ToString()))
                        End If
                    ElseIf Now.Month < dateStartMonth Then
                        If position = 0 Then
                            tDate = CDate((Now.AddYears(-1).Year.ToString() & strDelimiter & dateStartMonth.ToString() & strDelimiter & dateStartDay.ToString()))
                        Else
                            tDate = CDate((Now.AddYears(endYearOffset - 1).Year.ToString() & strDelimiter & dateEndMonth.ToString() & strDelimiter & dateEndDay.ToString()))
                        End If
                    End If

                    ' The parsed number is subtracted for a minus sign and added for a plus sign,
                    ' so LASTFISCALYEAR ("THISFISCALYEAR -1") moves both ends back one year.
                    If strKey.Contains("+") Then tDate = tDate.AddYears(intNumber) Else tDate = tDate.AddYears(-intNumber)
                    ' Month and day are padded to two digits, matching the other keys.
                    resultDate = tDate.Year.ToString() & strDelimiter & Format(tDate.Month, "0#") & strDelimiter & Format(tDate.Day, "0#")

                Else
                    resultDate = ""
                End If


            Case Else
                ' Returns the original input, not the upper-cased key.
                resultDate = inputDate
        End Select

        Return resultDate

    End Function

    ''' <summary>
    ''' Upper-cases the key and rewrites whole-key aliases into a base keyword with an offset, such
    ''' as YESTERDAY to "THISDAY -1". Anything else, including keys already carrying an offset, is
    ''' returned upper-cased but otherwise unchanged.
    ''' </summary>
    Private Function ConvertSpecialCases(ByVal input As String) As String
        Dim result As String = input.ToUpper()

        Select Case result

            Case "LASTYEAR"
                result = "THISYEAR -1"

            Case "LASTMONTH"
                result = "THISMONTH -1"

            Case "LASTWEEK"
                result = "THISWEEK -1"

            Case "YESTERDAY"
                result = "THISDAY -1"

            Case "TODAY"
                result = "THISDAY"

            Case "TOMORROW"
                result = "THISDAY +1"

            Case "LASTFISCALYEAR"
                result = "THISFISCALYEAR -1"

        End Select

        Return result

    End Function

    ''' <summary>
    ''' Weeks run Monday to Sunday, so the date steps back to the preceding Monday and a Sunday goes
    ''' back six days. The time of day is kept, but GetKeyDate formats only the date parts.
    ''' </summary>
    Private Function FirstDayOfTheWeek(ByVal day As DateTime) As DateTime
        Dim firstDayDate As DateTime

        Select Case day.DayOfWeek
            Case DayOfWeek.Monday
                firstDayDate = day
            Case DayOfWeek.Tuesday
                firstDayDate = day.AddDays(-1)
            Case DayOfWeek.Wednesday
                firstDayDate = day.AddDays(-2)
            Case DayOfWeek.Thursday
                firstDayDate = day.AddDays(-3)
            Case DayOfWeek.Friday
                firstDayDate = day.AddDays(-4)
            Case DayOfWeek.Saturday
                firstDayDate = day.AddDays(-5)
            Case DayOfWeek.Sunday
                firstDayDate = day.AddDays(-6)
        End Select

        Return firstDayDate
    End Function

    ''' <summary>
    ''' Steps forward to the Sunday ending the Monday-based week, so a Monday moves six days and a
    ''' Sunday returns itself.
    ''' </summary>
    Private Function LastDayOfTheWeek(ByVal day As DateTime) As DateTime
        Dim lastDayDate As DateTime

        Select Case day.DayOfWeek
            Case DayOfWeek.Monday
                lastDayDate = day.AddDays(6)
            Case DayOfWeek.Tuesday
                lastDayDate = day.AddDays(5)
            Case DayOfWeek.Wednesday
                lastDayDate = day.AddDays(4)
            Case DayOfWeek.Thursday
                lastDayDate = day.AddDays(3)
            Case DayOfWeek.Friday
                lastDayDate = day.AddDays(2)
            Case DayOfWeek.Saturday
                lastDayDate = day.AddDays(1)
            Case DayOfWeek.Sunday
                lastDayDate = day
        End Select

        Return lastDayDate

    End Function

#End Region


End Class
