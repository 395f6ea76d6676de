' Declares frmMain's delegate types: two parameterless completion signatures and a log-text
' updater that takes a mode number and a text line.
Imports System.Security.Cryptography
Imports System.Web
Imports System.Char
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices.Marshal
Imports System.Security.Authentication
Imports Microsoft.Win32
Imports Microsoft.Web.Administration
Imports Ionic.Zip
Imports System.Management
Imports System.Math


Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    Public Delegate Sub InternetThreadCompleteDelegate()
    Public Delegate Sub ThreadCompleteDelegate()
    Private Delegate Sub UpdateLogTextDelegate(ByVal uMode As Integer, ByVal textLine As String)

    ''' <summary>
    ''' These repeat the three signatures above one for one, so a method that fits either delegate
    ''' of a pair fits both.
    ''' </summary>
    Public Delegate Sub eventInternetThreadCompleteEventHandler()
    Public Delegate Sub eventThreadCompleteEventHandler()
    Private Delegate Sub eventUpdateLogTextEventHandler(ByVal uMode As Integer, ByVal textLine As String)

End Class
