' Turns dates into display strings, and turns user-typed dates back into a year-first form for the
' database, shifting between a database time zone and a user time zone where both are configured.
' Callers set Culture, Region, DatabaseTimezone and Timezone first; the Display methods and
' CorrectFormat read these fields and none of the methods writes them. Each Display method tries
' four paths in the same order: database zone to user zone, local time to user zone, culture
' formatting without a shift, then fixed patterns keyed on Region. CorrectFormat runs the other
' way, from user text in the user zone to yyyy-MM-dd HH:mm:ss in the database zone.
Imports System.Globalization

Public Class TimezoneFormatTools
  ''' <summary>
  ''' Culture name passed to CultureInfo.GetCultureInfo in every culture branch; a name the platform
  ''' does not know makes that call throw.
  ''' </summary>
  Private _strCulture As String = String.Empty
  Public Property Culture As String
    Get
      Return _strCulture
    End Get
    Set(value As String)
      _strCulture = value
    End Set
  End Property
  ''' <summary>
  ''' Compared with Regions members only in the fallback branches, which run when no culture or zone
  ''' branch applies.
  ''' </summary>
  Private _intRegionID As Integer = 0
  Public Property Region As Integer
    Get
      Return _intRegionID
    End Get
    Set(value As Integer)
      _intRegionID = value
    End Set
  End Property
  ''' <summary>
  ''' System time zone id of the stored dates, resolved with TimeZoneInfo.FindSystemTimeZoneById;
  ''' when empty, the Display methods shift from local time instead.
  ''' </summary>
  Private _strDBTimezone As String = String.Empty
  Public Property DatabaseTimezone As String
    Get
      Return _strDBTimezone
    End Get
    Set(value As String)
      _strDBTimezone = value
    End Set
  End Property
  ''' <summary>
  ''' System time zone id of the viewer; when empty, no Display method shifts the date, and
  ''' CorrectFormat orders the date parts by Region instead of by culture.
  ''' </summary>
  Private _strTimezone As String = String.Empty
  Public Property Timezone As String
    Get
      Return _strTimezone
    End Get
    Set(value As String)
      _strTimezone = value
    End Set
  End Property

  ''' <summary>
  ''' Widens lone one-letter day and month tokens so that short dates always pad, e.g. "d.M.yyyy"
  ''' becomes "dd.MM.yyyy"; \b needs a word boundary on both sides, so "dd", "MMM" and "dddd" stay
  ''' as they are.
  ''' </summary>
  Public Function PatchDateFormat(pattern As String) As String
    Dim intermediateString As String = System.Text.RegularExpressions.Regex.Replace(pattern, "\bd\b", "dd")
    Return System.Text.RegularExpressions.Regex.Replace(intermediateString, "\bM\b", "MM")
  End Function

  ''' <summary>
  ''' Formats the time of day only. Branch order matters: with TimezoneConvert True and Timezone
  ''' empty, Culture is ignored and the Region fallback runs; with TimezoneConvert False, any zones
  ''' that are set are ignored.
  ''' </summary>
  Public Function DisplayTimeFormat(datFormDate As Date, Optional TimezoneConvert As Boolean = True) As String
    Dim FunctionResult As String = ""
    'between time zones
    If _strTimezone <> "" And _strDBTimezone <> "" And TimezoneConvert = True Then
      'get time formatting based on provided culture
      Dim culture1 As CultureInfo = CultureInfo.GetCultureInfo(_strCulture)
      ' In this branch the shift from DatabaseTimezone to Timezone has no Try around it, so an
      ' exception from the zone lookup or the conversion reaches the caller.
      Dim TimeFormat1 As String = String.Empty
      TimeFormat1 = culture1.DateTimeFormat.LongTimePattern
      'convert time based on time zones
      datFormDate = TimeZoneInfo.ConvertTime(New Date(datFormDate.Ticks, DateTimeKind.Unspecified), TimeZoneInfo.FindSystemTimeZoneById(_strDBTimezone), TimeZoneInfo.FindSystemTimeZoneById(_strTimezone))
      'set return value
      FunctionResult = Format(datFormDate, TimeFormat1)
      'only convert to timezone
    ElseIf _strTimezone <> "" And _strDBTimezone = "" And TimezoneConvert = True Then
      'get time formatting based on provided culture
      Dim culture1 As CultureInfo = CultureInfo.GetCultureInfo(_strCulture)
      Dim TimeFormat1 As String = String.Empty
      TimeFormat1 = culture1.DateTimeFormat.LongTimePattern
      'convert time based on time zones
      Try
        ' The ticks are rewrapped as Unspecified so that whatever Kind the caller's value had is
        ' dropped; the two-argument ConvertTime then reads them as local clock time and moves them
        ' to Timezone.
        datFormDate = TimeZoneInfo.ConvertTime(New Date(datFormDate.Ticks, DateTimeKind.Unspecified), TimeZoneInfo.FindSystemTimeZoneById(_strTimezone))
      Catch ex As Exception
        ' Retry with the same ticks marked Local; an exception here, such as one for an unknown
        ' zone id, is not caught.
        datFormDate = TimeZoneInfo.ConvertTime(New Date(datFormDate.Ticks, DateTimeKind.Local), TimeZoneInfo.FindSystemTimeZoneById(_strTimezone))
      End Try
      'set return value
      FunctionResult = Format(datFormDate, TimeFormat1)
    ElseIf _strCulture <> "" And TimezoneConvert = False Then
      'get time formatting based on provided culture
      Dim culture1 As CultureInfo = CultureInfo.GetCultureInfo(_strCulture)
      ' Reached only when TimezoneConvert is False and Culture is set; the time is shown as given.
      Dim TimeFormat1 As String = String.Empty
      TimeFormat1 = culture1.DateTimeFormat.LongTimePattern
      'set return value
      FunctionResult = Format(datFormDate, TimeFormat1)
    Else
      'get time formatting based on provided region
      Select Case _intRegionID
        ' Fixed patterns: both Mil regions give 24-hour HH, while USA, UK and any other value give
        ' 12-hour h with the tt designator, so 14:05:09 shows as "14:05:09" or as "2:05:09"
        ' followed by the afternoon designator.
        Case Regions.USAMil 'American English
          FunctionResult = Format(datFormDate, "HH:mm:ss")
        Case Regions.UKMil 'English Australia, canada, New Zealand, Great Britain, Singapore
          FunctionResult = Format(datFormDate, "HH:mm:ss")
        Case Regions.USA 'American English
          FunctionResult = Format(datFormDate, "h:mm:ss tt")
        Case Regions.UK 'English Australia, canada, New Zealand, Great Britain, Singapore
          FunctionResult = Format(datFormDate, "h:mm:ss tt")
        Case Else
          FunctionResult = Format(datFormDate, "h:mm:ss tt")
      End Select

    End If
    Return FunctionResult
  End Function
  ''' <summary>
  ''' Date plus time: the widened short date pattern is joined with a space to the long time
  ''' pattern, e.g. "d.M.yyyy" and "HH:mm:ss" give "dd.MM.yyyy HH:mm:ss", so 20 March 2019 at 14:05
  ''' shows as "20.03.2019 14:05:00".
  ''' </summary>
  Public Function DisplayFormat(datFormDate As Date, Optional TimezoneConvert As Boolean = True) As String
    Dim FunctionResult As String = ""

    'between time zones
    If _strTimezone <> "" And _strDBTimezone <> "" And TimezoneConvert = True Then
      'get time formatting based on provided culture
      Dim culture1 As CultureInfo = CultureInfo.GetCultureInfo(_strCulture)
      Dim ShortDateFormat1 As String = String.Empty
      Dim LongTimeFormat1 As String = String.Empty
      Dim DateTimeFormat1 As String = String.Empty

      '20.03.2019
      Dim givenDateFormat As String = culture1.DateTimeFormat.ShortDatePattern
      Dim patchedDateFormat As String = PatchDateFormat(givenDateFormat)
      ShortDateFormat1 = patchedDateFormat
      LongTimeFormat1 = culture1.DateTimeFormat.LongTimePattern
      DateTimeFormat1 = ShortDateFormat1 & " " & LongTimeFormat1
      'convert time based on time zones
      Try
        ' Marked Unspecified, the ticks are read as wall time in DatabaseTimezone and moved to
        ' Timezone, e.g. a stored 12:00 in a zone one hour behind the user's zone shows as 13:00.
        datFormDate = TimeZoneInfo.ConvertTime(New Date(datFormDate.Ticks, DateTimeKind.Unspecified), TimeZoneInfo.FindSystemTimeZoneById(_strDBTimezone), TimeZoneInfo.FindSystemTimeZoneById(_strTimezone))
      Catch ex As Exception
        ' Retried with the ticks marked Local if the first attempt throws; an exception from this
        ' retry reaches the caller.
        datFormDate = TimeZoneInfo.ConvertTime(New Date(datFormDate.Ticks, DateTimeKind.Local), TimeZoneInfo.FindSystemTimeZoneById(_strDBTimezone), TimeZoneInfo.FindSystemTimeZoneById(_strTimezone))
      End Try
      'set return value
      FunctionResult = Format(datFormDate, DateTimeFormat1)
      'only convert to timezone      
    ElseIf _strTimezone <> "" And _strDBTimezone = "" And TimezoneConvert = True Then
      'get time formatting based on provided culture
      Dim culture1 As CultureInfo = CultureInfo.GetCultureInfo(_strCulture)
      Dim ShortDateFormat1 As String = String.Empty
      Dim LongTimeFormat1 As String = String.Empty
      Dim DateTimeFormat1 As String = String.Empty

      '20.03.2019
      Dim givenDateFormat As String = culture1.DateTimeFormat.ShortDatePattern
      Dim patchedDateFormat As String = PatchDateFormat(givenDateFormat)
      ShortDateFormat1 = patchedDateFormat
      LongTimeFormat1 = culture1.DateTimeFormat.LongTimePattern
      DateTimeFormat1 = ShortDateFormat1 & " " & LongTimeFormat1
      'convert time based on time zones

      Try
        ' With no database zone, the two-argument ConvertTime treats the Unspecified ticks as
        ' local time and moves them to Timezone.
        datFormDate = TimeZoneInfo.ConvertTime(New Date(datFormDate.Ticks, DateTimeKind.Unspecified), TimeZoneInfo.FindSystemTimeZoneById(_strTimezone))
      Catch ex As Exception
        datFormDate = TimeZoneInfo.ConvertTime(New Date(datFormDate.Ticks, DateTimeKind.Local), TimeZoneInfo.FindSystemTimeZoneById(_strTimezone))
      End Try
      'set return value
      FunctionResult = Format(datFormDate, DateTimeFormat1)
    ElseIf _strCulture <> "" And TimezoneConvert = False Then
      'get time formatting based on provided culture
      Dim culture1 As CultureInfo = CultureInfo.GetCultureInfo(_strCulture)
      Dim ShortDateFormat1 As String = String.Empty
      Dim LongTimeFormat1 As String = String.Empty
      Dim DateTimeFormat1 As String = String.Empty

      '20.03.2019
      Dim givenDateFormat As String = culture1.DateTimeFormat.ShortDatePattern
      Dim patchedDateFormat As String = PatchDateFormat(givenDateFormat)
      ShortDateFormat1 = patchedDateFormat
      LongTimeFormat1 = culture1.DateTimeFormat.LongTimePattern
      DateTimeFormat1 = ShortDateFormat1 & " " & LongTimeFormat1
      'set return value
      FunctionResult = Format(datFormDate, DateTimeFormat1)
    Else
      'get time formatting based on provided region
      Select Case _intRegionID
        ' Fixed patterns: the US regions put the month first, while UK and any other value put the
        ' day first; the Mil variants use 24-hour time.
        Case Regions.USAMil 'American English
          FunctionResult = Format(datFormDate, "MM/dd/yyyy HH:mm:ss")
        Case Regions.UKMil 'English Australia, canada, New Zealand, Great Britain, Singapore
          FunctionResult = Format(datFormDate, "dd/MM/yyyy HH:mm:ss")
        Case Regions.USA 'American English
          FunctionResult = Format(datFormDate, "MM/dd/yyyy h:mm:ss tt")
        Case Regions.UK 'English Australia, canada, New Zealand, Great Britain, Singapore
          FunctionResult = Format(datFormDate, "dd/MM/yyyy h:mm:ss tt")
        Case Else
          FunctionResult = Format(datFormDate, "dd/MM/yyyy h:mm:ss tt")
      End Select

    End If
    Return FunctionResult
  End Function

  ''' <summary>
  ''' Date only, in the widened short date pattern; the zone shift can still change the date shown,
  ''' e.g. 23:30 in the database zone becomes the next day in a zone two hours ahead.
  ''' </summary>
  Public Function DisplayShortFormat(datFormDate As Date, Optional TimezoneConvert As Boolean = True) As String
    Dim FunctionResult As String = ""
    'between time zones
    If _strTimezone <> "" And _strDBTimezone <> "" And TimezoneConvert = True Then
      'get time formatting based on provided culture
      Dim culture1 As CultureInfo = CultureInfo.GetCultureInfo(_strCulture)
      Dim ShortDateFormat1 As String = String.Empty
      Dim DateTimeFormat1 As String = String.Empty

      '20.03.2019
      Dim givenDateFormat As String = culture1.DateTimeFormat.ShortDatePattern
      Dim patchedDateFormat As String = PatchDateFormat(givenDateFormat)
      ShortDateFormat1 = patchedDateFormat
      DateTimeFormat1 = ShortDateFormat1
      'convert time based on time zones
      Try
        datFormDate = TimeZoneInfo.ConvertTime(New Date(datFormDate.Ticks, DateTimeKind.Unspecified), TimeZoneInfo.FindSystemTimeZoneById(_strDBTimezone), TimeZoneInfo.FindSystemTimeZoneById(_strTimezone))
      Catch ex As Exception
        datFormDate = TimeZoneInfo.ConvertTime(New Date(datFormDate.Ticks, DateTimeKind.Local), TimeZoneInfo.FindSystemTimeZoneById(_strDBTimezone), TimeZoneInfo.FindSystemTimeZoneById(_strTimezone))
      End Try
      'set return value
      FunctionResult = Format(datFormDate, DateTimeFormat1)
      'only convert to timezone      
    ElseIf _strTimezone <> "" And _strDBTimezone = "" And TimezoneConvert = True Then
      'get time formatting based on provided culture
      Dim culture1 As CultureInfo = CultureInfo.GetCultureInfo(_strCulture)
      Dim ShortDateFormat1 As String = String.Empty
      Dim DateTimeFormat1 As String = String.Empty

      '20.03.2019
      Dim givenDateFormat As String = culture1.DateTimeFormat.ShortDatePattern
      Dim patchedDateFormat As String = PatchDateFormat(givenDateFormat)
      ShortDateFormat1 = patchedDateFormat
      DateTimeFormat1 = ShortDateFormat1
      'convert time based on time zones
      Try
        datFormDate = TimeZoneInfo.ConvertTime(New Date(datFormDate.Ticks, DateTimeKind.Unspecified), TimeZoneInfo.FindSystemTimeZoneById(_strTimezone))
      Catch ex As Exception
        datFormDate = TimeZoneInfo.ConvertTime(New Date(datFormDate.Ticks, DateTimeKind.Local), TimeZoneInfo.FindSystemTimeZoneById(_strTimezone))
      End Try

      'set return value
      FunctionResult = Format(datFormDate, DateTimeFormat1)
    ElseIf _strCulture <> "" And TimezoneConvert = False Then
      'get time formatting based on provided culture
      Dim culture1 As CultureInfo = CultureInfo.GetCultureInfo(_strCulture)
      Dim ShortDateFormat1 As String = String.Empty
      Dim DateTimeFormat1 As String = String.Empty

      '20.03.2019
      Dim givenDateFormat As String = culture1.DateTimeFormat.ShortDatePattern
      Dim patchedDateFormat As String = PatchDateFormat(givenDateFormat)
      ShortDateFormat1 = patchedDateFormat
      DateTimeFormat1 = ShortDateFormat1
      'set return value
      FunctionResult = Format(datFormDate, DateTimeFormat1)
    Else
      'get time formatting based on provided region
      Select Case _intRegionID
        ' Month first for USA and USAMil, day first otherwise; without a time part, the Mil
        ' variants match their plain ones.
        Case Regions.USAMil 'American English
          FunctionResult = Format(datFormDate, "MM/dd/yyyy")
        Case Regions.UKMil 'English Australia, canada, New Zealand, Great Britain, Singapore
          FunctionResult = Format(datFormDate, "dd/MM/yyyy")
        Case Regions.USA 'American English
          FunctionResult = Format(datFormDate, "MM/dd/yyyy")
        Case Regions.UK 'English Australia, canada, New Zealand, Great Britain, Singapore
          FunctionResult = Format(datFormDate, "dd/MM/yyyy")
        Case Else
          FunctionResult = Format(datFormDate, "dd/MM/yyyy")
      End Select

    End If
    Return FunctionResult
  End Function

  ''' <summary>
  ''' Uses the culture's FullDateTimePattern, which spells out the weekday and month names, and
  ''' skips PatchDateFormat.
  ''' </summary>
  Public Function DisplayExtendedFormat(datFormDate As Date, Optional TimezoneConvert As Boolean = True) As String
    Dim FunctionResult As String = ""

    'between time zones
    If _strTimezone <> "" And _strDBTimezone <> "" And TimezoneConvert = True Then
      'get time formatting based on provided culture
      Dim culture1 As CultureInfo = CultureInfo.GetCultureInfo(_strCulture)
      Dim LongDateFormat1 As String = String.Empty
      LongDateFormat1 = culture1.DateTimeFormat.FullDateTimePattern
      'convert time based on time zones
      Try
        datFormDate = TimeZoneInfo.ConvertTime(New Date(datFormDate.Ticks, DateTimeKind.Unspecified), TimeZoneInfo.FindSystemTimeZoneById(_strDBTimezone), TimeZoneInfo.FindSystemTimeZoneById(_strTimezone))
      Catch ex As Exception
        datFormDate = TimeZoneInfo.ConvertTime(New Date(datFormDate.Ticks, DateTimeKind.Local), TimeZoneInfo.FindSystemTimeZoneById(_strDBTimezone), TimeZoneInfo.FindSystemTimeZoneById(_strTimezone))
      End Try
      'set return value
      FunctionResult = Format(datFormDate, LongDateFormat1)
      'only convert to timezone      
    ElseIf _strTimezone <> "" And _strDBTimezone = "" And TimezoneConvert = True Then
      'get time formatting based on provided culture
      Dim culture1 As CultureInfo = CultureInfo.GetCultureInfo(_strCulture)
      Dim LongDateFormat1 As String = String.Empty
      LongDateFormat1 = culture1.DateTimeFormat.FullDateTimePattern
      'convert time based on time zones
      Try
        datFormDate = TimeZoneInfo.ConvertTime(New Date(datFormDate.Ticks, DateTimeKind.Unspecified), TimeZoneInfo.FindSystemTimeZoneById(_strTimezone))
      Catch ex As Exception
        datFormDate = TimeZoneInfo.ConvertTime(New Date(datFormDate.Ticks, DateTimeKind.Local), TimeZoneInfo.FindSystemTimeZoneById(_strTimezone))
      End Try
      'set return value
      FunctionResult = Format(datFormDate, LongDateFormat1)
    ElseIf _strCulture <> "" And TimezoneConvert = False Then
      'get time formatting based on provided culture
      Dim culture1 As CultureInfo = CultureInfo.GetCultureInfo(_strCulture)
      Dim LongDateFormat1 As String = String.Empty
      LongDateFormat1 = culture1.DateTimeFormat.FullDateTimePattern
      'set return value
      FunctionResult = Format(datFormDate, LongDateFormat1)
    Else
      'get time formatting based on provided region
      Select Case _intRegionID
        ' US patterns write a two-digit day after the month name and UK patterns a bare day before
        ' it, so 5 March 2019 gives "Tuesday, March 05, 2019" against "Tuesday, 5 March 2019".
        Case Regions.USAMil 'American English
          FunctionResult = Format(datFormDate, "dddd, MMMM dd, yyyy HH:mm:ss")
        Case Regions.UKMil 'English Australia, canada, New Zealand, Great Britain, Singapore
          FunctionResult = Format(datFormDate, "dddd, d MMMM yyyy HH:mm:ss")
        Case Regions.USA 'American English
          FunctionResult = Format(datFormDate, "dddd, MMMM dd, yyyy h:mm:ss tt")
        Case Regions.UK 'English Australia, canada, New Zealand, Great Britain, Singapore
          FunctionResult = Format(datFormDate, "dddd, d MMMM yyyy h:mm:ss tt")
        Case Else
          FunctionResult = Format(datFormDate, "dddd, d MMMM, yyyy h:mm:ss tt")
      End Select

    End If
    Return FunctionResult
  End Function

  ''' <summary>
  ''' Turns user text such as "20.03.2019 14:05" into year-month-day text that IsDate accepts, then
  ''' shifts it from Timezone to DatabaseTimezone when both are set and blnTimezoneConvert is True.
  ''' The first three runs of digits become date parts and the rest is kept as the time. The part
  ''' order comes from the culture's short date pattern when Timezone is set, otherwise from Region.
  ''' Text that does not form a date gives an empty string.
  ''' </summary>
  Public Function CorrectFormat(strFormDate As String, Optional ByVal blnTimezoneConvert As Boolean = True) As String
    Dim tmpRes As String = ""
    Dim tmpRes2 As String = ""
    ' Indexes 1 to 3 hold the digit runs; index 0 is never written.
    Dim tmpArr(3) As String
    Dim tmpPart As String = ""
    Dim i As Integer = 0
    ' Says which date part the next digit joins; each non-digit moves it on, and from 4 upward
    ' every character goes to tmpPart.
    Dim intElement As Integer = 0
    'between time zones
    If _strTimezone <> "" Then
      'get time formatting based on provided culture
      Dim culture1 As CultureInfo = CultureInfo.GetCultureInfo(_strCulture)
      Dim LongTimeFormat1 As String = String.Empty
      Dim ShortDateFormat1 As String = String.Empty
      Dim DateTimeFormat1 As String = String.Empty
      '20.03.2019
      Dim givenDateFormat As String = culture1.DateTimeFormat.ShortDatePattern
      Dim patchedDateFormat As String = PatchDateFormat(givenDateFormat)
      ShortDateFormat1 = patchedDateFormat
      LongTimeFormat1 = culture1.DateTimeFormat.LongTimePattern
      DateTimeFormat1 = ShortDateFormat1 & " " & LongTimeFormat1
      intElement = 1
      tmpArr(1) = ""
      tmpArr(2) = ""
      tmpArr(3) = ""
      tmpRes = ""
      tmpPart = ""
      tmpRes2 = ""
      ' Trace for "20/03/2019 14:05": the digits fill parts 1 to 3 as "20", "03" and "2019"; the
      ' two slashes move the counter to 3; the space arrives at 3, so it starts tmpPart and moves
      ' the counter to 4, after which "14:05" is appended as well, giving " 14:05".
      For i = 1 To Len(strFormDate)
        tmpRes = Mid(strFormDate, i, 1)
        If IsNumeric(tmpRes) = True And intElement < 4 Then
          tmpArr(intElement) = tmpArr(intElement) & tmpRes
        Else
          ' A leading or doubled separator moves the counter on without any digits, which shifts
          ' every later part by one place.
          If intElement >= 3 Then
            tmpPart = tmpPart & tmpRes
          End If
          intElement = intElement + 1
        End If
      Next

      ' The first letter of the widened short date pattern sets the order: D means day-month-year
      ' input, M means month-day-year, and anything else is taken as year-month-day already;
      ' "dd.MM.yyyy" with parts 20, 03 and 2019 gives "2019-03-20".
      Select Case Mid(ShortDateFormat1, 1, 1).ToUpper
        Case "D"
          tmpRes = tmpArr(3) & "-" & tmpArr(2) & "-" & tmpArr(1)
        Case "M"
          tmpRes = tmpArr(3) & "-" & tmpArr(1) & "-" & tmpArr(2)
        Case Else
          tmpRes = tmpArr(1) & "-" & tmpArr(2) & "-" & tmpArr(3)
      End Select
      tmpRes2 = Trim(tmpRes & tmpPart)
      ' A month part of 13, for example, fails here, and the method returns an empty string.
      If IsDate(tmpRes2) = False Then
        tmpRes2 = ""
      Else
        If _strTimezone <> "" And _strDBTimezone <> "" And blnTimezoneConvert = True Then
          Try
            ' The reverse of the Display methods: the text is read as wall time in Timezone and
            ' moved to DatabaseTimezone, so 14:05 entered in a zone one hour ahead of the database
            ' zone becomes "… 13:05:00".
            tmpRes2 = Format(TimeZoneInfo.ConvertTime(New Date(CDate(tmpRes2).Ticks, DateTimeKind.Unspecified), TimeZoneInfo.FindSystemTimeZoneById(_strTimezone), TimeZoneInfo.FindSystemTimeZoneById(_strDBTimezone)), "yyyy-MM-dd HH:mm:ss")
          Catch ex As Exception
            tmpRes2 = Format(TimeZoneInfo.ConvertTime(New Date(CDate(tmpRes2).Ticks, DateTimeKind.Local), TimeZoneInfo.FindSystemTimeZoneById(_strTimezone), TimeZoneInfo.FindSystemTimeZoneById(_strDBTimezone)), "yyyy-MM-dd HH:mm:ss")
          End Try

        ElseIf _strDBTimezone = "" And blnTimezoneConvert = False Then
          ' With no database zone and conversion off, the text is only reformatted to the same
          ' yyyy-MM-dd HH:mm:ss layout; in the other combinations the year-first text is returned
          ' as built.
          tmpRes2 = Format(CType(tmpRes2, DateTime), "yyyy-MM-dd HH:mm:ss")
        End If
      End If
    Else
      'default to current local timezone DD/MM/YYYY HH:MM:SS format
      intElement = 1
      tmpArr(1) = ""
      tmpArr(2) = ""
      tmpArr(3) = ""
      tmpRes = ""
      tmpPart = ""
      tmpRes2 = ""
      For i = 1 To Len(strFormDate)
        tmpRes = Mid(strFormDate, i, 1)
        If IsNumeric(tmpRes) = True And intElement < 4 Then
          tmpArr(intElement) = tmpArr(intElement) & tmpRes
        Else
          If intElement >= 3 Then
            tmpPart = tmpPart & tmpRes
          End If
          intElement = intElement + 1
        End If
      Next
      ' Without a user zone, Region sets the order: the US regions read month first, while UK and
      ' any other value read day first, so "03/20/2019" with USA becomes "2019-03-20".
      Select Case _intRegionID
        Case Regions.USAMil
          tmpRes = tmpArr(3) & "-" & tmpArr(1) & "-" & tmpArr(2)
        Case Regions.UKMil
          tmpRes = tmpArr(3) & "-" & tmpArr(2) & "-" & tmpArr(1)
        Case Regions.USA
          tmpRes = tmpArr(3) & "-" & tmpArr(1) & "-" & tmpArr(2)
        Case Regions.UK
          tmpRes = tmpArr(3) & "-" & tmpArr(2) & "-" & tmpArr(1)
        Case Else
          tmpRes = tmpArr(3) & "-" & tmpArr(2) & "-" & tmpArr(1)
      End Select

      tmpRes2 = Trim(tmpRes & tmpPart)
      If IsDate(tmpRes2) = False Then
        tmpRes2 = ""
      Else
        If _strTimezone <> "" And _strDBTimezone <> "" And blnTimezoneConvert = True Then
          Try
            tmpRes2 = Format(TimeZoneInfo.ConvertTime(New Date(CDate(tmpRes2).Ticks, DateTimeKind.Unspecified), TimeZoneInfo.FindSystemTimeZoneById(_strTimezone), TimeZoneInfo.FindSystemTimeZoneById(_strDBTimezone)), "yyyy-MM-dd HH:mm:ss")
          Catch ex As Exception
            tmpRes2 = Format(TimeZoneInfo.ConvertTime(New Date(CDate(tmpRes2).Ticks, DateTimeKind.Local), TimeZoneInfo.FindSystemTimeZoneById(_strTimezone), TimeZoneInfo.FindSystemTimeZoneById(_strDBTimezone)), "yyyy-MM-dd HH:mm:ss")
          End Try
        End If
      End If
    End If
    ' An empty result means the input could not be read as a date.
    Return tmpRes2
  End Function

End Class
