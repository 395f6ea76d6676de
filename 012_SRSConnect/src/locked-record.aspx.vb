Imports AlreRen.belroLor.Library
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

Public Class locked_record
    Inherits System.Web.UI.Page

#Region "Variables"
    Dim strConnect As String = String.Empty
    Public oPortalGlobalSettings As New PortalGlobalSettings
    Public oGlobalSettings As New AlreRen.belroLor.Library.GlobalSettings

#End Region

    Public RecordLockedBy As String = String.Empty

    Public gToken As String = String.Empty
    Public gUserID As Integer = -1


    ''' <summary>
    ''' Requires a passing security check, then copies numeric record IDs from the query string into
    ''' hidden fields so they persist across postbacks.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        strConnect = oPortalGlobalSettings.ConnectionString

        Dim oPortalSecurityTools As New ClientSecurityTools
        oPortalSecurityTools.ConnectionString = strConnect
        ' A failed check redirects to denied.aspx, which ends the request before the user fields
        ' are set.
        If Not oPortalSecurityTools.RunCheck Then
            Response.Redirect("denied.aspx")
        Else
            gUserID = oPortalSecurityTools.ClientDetails.SystemUserID
            gToken = oPortalSecurityTools.ClientDetails.AuthToken
        End If

        If Not Page.IsPostBack Then
            ' A missing or non-numeric value leaves the hidden field unchanged.
            If IsNumeric(Request.QueryString("recordtypeid")) Then
                hdnRecordTypeID.Value = CInt(Request.QueryString("recordtypeid"))
            End If
            If IsNumeric(Request.QueryString("recordid")) Then
                hdnRecordID.Value = CInt(Request.QueryString("recordid"))
            End If

            If IsNumeric(hdnRecordID.Value) And IsNumeric(hdnRecordTypeID.Value) Then
                Dim intRecordID As Integer = CInt(hdnRecordID.Value)
                Dim intRecordTypeID As Integer = CInt(hdnRecordTypeID.Value)

                ' The locker's name comes from the query string, and is read only when both IDs
                ' are numeric.
                RecordLockedBy = Request.QueryString("lockedby")
            End If

        End If
        oPortalSecurityTools  =Nothing
        ' Binds the page on every request, postbacks included, so binding expressions see the
        ' public fields set above.
        Page.DataBind()

    End Sub

    ''' <summary>
    ''' Returns the first and last name of the user holding the lock. Only record type 1 has a
    ''' query, so other types and missing rows return "".
    ''' </summary>
    Public Function GetLockedUser(ByVal intRecordID As Integer, ByVal intRecordTypeID As Integer) As String
        Dim strSQLQuery As String = String.Empty
        Dim tLockedUser As String = String.Empty

        Select Case intRecordTypeID
            Case 1
                strSQLQuery = "SELECT FirstName, LastName FROM tbl_Calls INNER JOIN tbl_Users ON tbl_Calls.RecordLocked = tbl_Users.UserID  WHERE tbl_Calls.CallID = " & intRecordID.ToString

        End Select

        If Not strSQLQuery = "" Then
            Dim oDB As Database = New SqlDatabase(strConnect)
            Dim oReader As SqlClient.SqlDataReader = oDB.ExecuteReader(CommandType.Text, strSQLQuery)

            ' FirstName "X" and LastName "Y" give "X Y"; a null first name with LastName "Y" gives
            ' " Y".
            If oReader.Read Then
                If Not IsDBNull(oReader("FirstName")) Then
                    tLockedUser = oReader("FirstName")
                Else
                    tLockedUser = ""
                End If

                If Not IsDBNull(oReader("LastName")) Then
                    tLockedUser &= " " & oReader("LastName")
                End If
            End If

            oReader.Close()
            oReader = Nothing
            oDB = Nothing
        End If

        Return tLockedUser
    End Function

    Protected WithEvents form1 As System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents hdnRecordID As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hdnRecordTypeID As System.Web.UI.HtmlControls.HtmlInputHidden

End Class
