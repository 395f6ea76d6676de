' Shared helpers for putting values into SQL text: one date format that all callers share and can
' change, and a Boolean-to-bit converter.
Imports System
Imports System.Data ' ADO data functionality
Imports System.Data.SqlClient ' SQL database functionality
Imports Microsoft.VisualBasic

Public Class DBTools
    Private Shared strDBDateFormat As String = "yyyy/MM/dd HH:mm:ss"

    Public Shared Property DBDateFormat() As String
        Get
            Return strDBDateFormat
        End Get
        Set(ByVal Value As String)
            strDBDateFormat = Value
        End Set
    End Property

    Public Shared Function DBDateWriteFormat(datSource As Date) As String
        ' Format uses the current culture, so each slash in the pattern becomes that culture's
        ' date separator.
        Return Format(datSource, strDBDateFormat)
    End Function

    ''' <summary>
    ''' True gives "1" and False gives "0", ready to place in SQL as a bit literal.
    ''' </summary>
    Public Shared Function DBBoolean(ByVal blnIn As Boolean) As String
        If blnIn = True Then
            Return "1"
        Else
            Return "0"
        End If

    End Function
End Class
