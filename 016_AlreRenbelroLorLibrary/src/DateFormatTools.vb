' Prepares date and time formatting for one user or one contact, and hands every Display call and
' CorrectFormat to a TimezoneFormatTools set up in the constructor. Each constructor first loads
' system settings for the default region and the database timezone. It then looks up the person's
' culture and timezone and, when a culture is present, derives a region code from it. The code is
' Regions.UK for day-first short dates and Regions.USA for month-first ones, and it is negated
' when the long time pattern starts with HH.
Option Explicit On
Option Strict On

Imports Microsoft.VisualBasic
Imports System
Imports System.Globalization


#Region "Date Format Utility Library"

Public Class DateFormatTools

#Region "Class Variables"

    ''' <summary>
    ''' Only one of these two is filled, depending on which constructor ran.
    ''' </summary>
    Private oContactDetails As ContactDetails
    Private oUserDetails As UserDetails
    Private _oGlobalSettings As GlobalSettings
    Private _intRegionID As Integer
    Private _intUserID As Integer
    Private oTimezoneFormatTools As TimezoneFormatTools
    Private oCultureInfo As CultureInfo

#End Region

#Region "Properties"

    Public Property Region() As Integer
        Get
            Return _intRegionID
        End Get
        Set(ByVal value As Integer)
            _intRegionID = value
        End Set
    End Property


    ''' <summary>
    ''' Setting a positive ID reloads the user and recomputes the region code. Only _intRegionID and
    ''' oUserDetails change; the formatter keeps the Region, Timezone and Culture it received in the
    ''' constructor.
    ''' </summary>
    Public Property UserID() As Integer
        Get
            Return _intUserID
        End Get
        Set(ByVal value As Integer)
            _intUserID = value

            If _intUserID > 0 Then

                oUserDetails.UserID = _intUserID
                oUserDetails.GetUserDetails()

                If oUserDetails.UserRegion <> "" Then
                    oCultureInfo = New CultureInfo(oUserDetails.UserRegion)

                    If Mid(oCultureInfo.DateTimeFormat.ShortDatePattern, 1, 1).ToUpper = "D" Then
                        _intRegionID = Regions.UK
                    ElseIf Mid(oCultureInfo.DateTimeFormat.ShortDatePattern, 1, 1).ToUpper = "M" Then
                        _intRegionID = Regions.USA
                    Else
                        ' Here an unrecognised first letter gives 0, while the user constructor
                        ' falls back to Regions.UK. For example, a short date pattern starting
                        ' with yyyy gives 0 in this setter.
                        _intRegionID = 0
                    End If

                    ' The two-letter check is case-sensitive, so only an HH pattern negates the
                    ' code. en-GB (HH:mm:ss) gives -Regions.UK, while en-US (h:mm:ss tt) leaves
                    ' Regions.USA positive.
                    If Mid(oCultureInfo.DateTimeFormat.LongTimePattern, 1, 2) = "HH" Then
                        _intRegionID = _intRegionID * -1
                    End If
                End If

            End If
        End Set
    End Property

#End Region

#Region "Initialize"

    Public Sub New(ByVal ConnectionString As String, ByVal iUserID As Integer)
        _oGlobalSettings = New GlobalSettings
        _oGlobalSettings.ConnectionString = ConnectionString
        _oGlobalSettings.LoadSysSettings()
        ' The system region is the default and is kept when the user has no culture.
        _intRegionID = _oGlobalSettings.Region


        oUserDetails = New UserDetails
        oUserDetails.ConnectionString = ConnectionString
        oUserDetails.UserID = iUserID
        oUserDetails.GetUserDetails()
        _intUserID = iUserID

        If oUserDetails.UserRegion <> "" Then
            oCultureInfo = New CultureInfo(oUserDetails.UserRegion)

            If Mid(oCultureInfo.DateTimeFormat.ShortDatePattern, 1, 1).ToUpper = "D" Then
                _intRegionID = Regions.UK
            ElseIf Mid(oCultureInfo.DateTimeFormat.ShortDatePattern, 1, 1).ToUpper = "M" Then
                _intRegionID = Regions.USA
            Else
                ' In this constructor an unrecognised first letter falls back to Regions.UK, for
                ' example a pattern beginning with yyyy.
                _intRegionID = Regions.UK
            End If

            If Mid(oCultureInfo.DateTimeFormat.LongTimePattern, 1, 2) = "HH" Then
                _intRegionID = _intRegionID * -1
            End If
        End If

        ' The formatter is built after the region is settled, so it receives the final value, sign
        ' included.
        oTimezoneFormatTools = New TimezoneFormatTools
        oTimezoneFormatTools.DatabaseTimezone = _oGlobalSettings.DatabaseTimezone
        oTimezoneFormatTools.Timezone = oUserDetails.UserTimezone
        oTimezoneFormatTools.Culture = oUserDetails.UserRegion
        oTimezoneFormatTools.Region = _intRegionID
    End Sub

    Public Sub New(ByVal ConnectionString As String, ByVal ContactIDGUID As String)
        _oGlobalSettings = New GlobalSettings
        _oGlobalSettings.ConnectionString = ConnectionString
        _oGlobalSettings.LoadSysSettings()
        _intRegionID = _oGlobalSettings.Region

        oContactDetails = New ContactDetails
        oContactDetails.ConnectionString = ConnectionString
        ' New Guid throws FormatException for text that is not a GUID, before any contact lookup
        ' runs.
        oContactDetails.ContactID = New Guid(ContactIDGUID)
        oContactDetails.Get_ContactDetails()

        If oContactDetails.Culture <> "" Then
            oCultureInfo = New Globalization.CultureInfo(oContactDetails.Culture)

            If Mid(oCultureInfo.DateTimeFormat.ShortDatePattern, 1, 1).ToUpper = "D" Then
                _intRegionID = Regions.UK
            ElseIf Mid(oCultureInfo.DateTimeFormat.ShortDatePattern, 1, 1).ToUpper = "M" Then
                _intRegionID = Regions.USA
            Else
                ' An unrecognised pattern gives 0 in this constructor, unlike the user
                ' constructor. Negating 0 leaves it 0.
                _intRegionID = 0
            End If

            If Mid(oCultureInfo.DateTimeFormat.LongTimePattern, 1, 2) = "HH" Then
                _intRegionID = _intRegionID * -1
            End If
        End If

        oTimezoneFormatTools = New TimezoneFormatTools
        oTimezoneFormatTools.DatabaseTimezone = _oGlobalSettings.DatabaseTimezone
        oTimezoneFormatTools.Culture = oContactDetails.Culture
        oTimezoneFormatTools.Timezone = oContactDetails.Timezone
        oTimezoneFormatTools.Region = _intRegionID
    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' Each formatting method passes TimezoneConvert through unchanged to the formatter; it
    ''' defaults to True.
    ''' </summary>
    Public Function DisplayTimeFormat(ByVal datFormDate As Date, Optional ByVal TimezoneConvert As Boolean = True) As String

        Return oTimezoneFormatTools.DisplayTimeFormat(datFormDate, TimezoneConvert)

    End Function

    Public Function DisplayFormat(ByVal datFormDate As Date, Optional ByVal TimezoneConvert As Boolean = True) As String

        Return oTimezoneFormatTools.DisplayFormat(datFormDate, TimezoneConvert)

    End Function

    Public Function DisplayShortFormat(ByVal datFormDate As Date, Optional ByVal TimezoneConvert As Boolean = True) As String

        Return oTimezoneFormatTools.DisplayShortFormat(datFormDate, TimezoneConvert)

    End Function

    Public Function DisplayExtendedFormat(ByVal datFormDate As Date, Optional ByVal TimezoneConvert As Boolean = True) As String

        Return oTimezoneFormatTools.DisplayExtendedFormat(datFormDate, TimezoneConvert)

    End Function

    Public Function CorrectFormat(ByVal strFormDate As String, Optional ByVal TimezoneConvert As Boolean = True) As String

        Return oTimezoneFormatTools.CorrectFormat(strFormDate, TimezoneConvert)

    End Function

#End Region

End Class

#End Region
