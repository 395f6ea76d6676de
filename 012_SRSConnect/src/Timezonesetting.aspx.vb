' Lets a signed-in client choose a timezone and culture. First load fills both lists from lookup
' tables and puts a blank "{ Select Below }" entry on top. A postback writes the selections to
' tbl_VCRMContact, then validates the user again through CheckUser and rebuilds the session with
' SetUserSession, so the new timezone and culture apply without logging out. hdnUpdated and
' lblError report the outcome of the write.
Imports System
Imports System.Data
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports AlreRen.belroLor.Library
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

Partial Class TimezoneSetting
    Inherits System.Web.UI.Page

    Public oGlobalSettings As New AlreRen.belroLor.Library.GlobalSettings
    Dim oPortalGlobalSettings As New PortalGlobalSettings
    ''' <summary>
    ''' Taken from PortalGlobalSettings, not from the DSN entry TaskUpdate reads; all three queries
    ''' here use it.
    ''' </summary>
    Dim strConnect As String = oPortalGlobalSettings.ConnectionString
    Dim oClientSecurityCheck As New ClientSecurityTools

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        'Declare the variables
        Dim strCompanyID As String = String.Empty
        Dim strContactID As String = String.Empty
        Dim strUsername As String = String.Empty

        'Security check
        If oClientSecurityCheck.RunCheck Then
            ' Only the username comes from the session; the later re-validation fills in the rest.
            strUsername = CType(Session("SYSTEM_USER"), ClientDetails).Username
        Else
            ' Server.Transfer ends the current request, so a failed check never reaches the
            ' update.
            Server.Transfer("denied.aspx")
        End If

        Dim strAliasEmail As String = String.Empty
        Dim strLastName As String = String.Empty
        Dim strCulture As String = String.Empty
        If Not Page.IsPostBack Then
            DisplayTimezones()
            DisplayRegions()
        Else
            'Update Timezone on VCRMContact
            UpdateTimezone(strUsername)

            'Re-login to reload session
            Dim intSystemUserID As Integer = -1
            ' These start empty and are passed to CheckUser; what it leaves in them is what
            ' SetUserSession stores.
            Dim strPassword As String = String.Empty

            Dim strFirstName As String = String.Empty
            strLastName = String.Empty
            strCulture = String.Empty
            Dim strTimezone As String = String.Empty

            Dim strEmail As String = oClientSecurityCheck.CheckUser(ValidationMode.Standard, oPortalGlobalSettings.ClientValidationConnectionString, oPortalGlobalSettings.ClientValidationQuery, strCompanyID, strContactID, intSystemUserID, strUsername, strPassword, strFirstName, strLastName, oPortalGlobalSettings.ClientValidationVersaCRM, oPortalGlobalSettings.CanManageProfile, "", strTimezone, strCulture, False)
            ' An empty result from CheckUser leaves the existing session as it was; the alias
            ' email is looked up only when an alias query is configured.
            If strEmail <> "" Then
                If oPortalGlobalSettings.ClientAliasEmailQuery <> "" Then
                    strAliasEmail = oClientSecurityCheck.GetAliasEmail(strUsername, oPortalGlobalSettings.ClientValidationConnectionString, oPortalGlobalSettings.ClientAliasEmailQuery)
                End If
                oClientSecurityCheck.SetUserSession(strCompanyID, strContactID, intSystemUserID, strUsername, strFirstName, strLastName, strEmail, strAliasEmail, oPortalGlobalSettings.CanManageProfile, False, strTimezone, strCulture)
            End If
        End If
    End Sub

    Sub DisplayTimezones()
        Dim db As New SqlDatabase(strConnect)
        Dim strQuery As String = String.Empty
        
        ' Listed in offset order; the label is shown and TimezoneName is the value that gets
        ' stored.
        strQuery = "SELECT TimezoneName, TimezoneLabel FROM tbl_Timezone ORDER BY TimezoneOffsetMinutes "
        Dim dr As SqlDataReader
        dr = CType(db.ExecuteReader(CommandType.Text, strQuery), SqlDataReader)
        Do While dr.Read()
            lstTimezone.Items.Add(New ListItem(dr("TimezoneLabel"), dr("TimezoneName")))
        Loop
        dr.Close()
        dr = Nothing

        lstTimezone.DataBind()
        ' Inserted after binding so it sits first with an empty value, which NULLIF in
        ' UpdateTimezone turns into NULL so the stored timezone is kept.
        lstTimezone.Items.Insert(0, New ListItem("{ Select Below }", ""))
    End Sub

    Sub DisplayRegions()
        Dim db As New SqlDatabase(strConnect)
        Dim strQuery As String = String.Empty

        ' Name is the value saved as Culture; DisplayName is only shown.
        strQuery = "SELECT Name, DisplayName FROM tbl_CultureInfo ORDER BY DisplayName "
        Dim dr As SqlDataReader
        dr = CType(db.ExecuteReader(CommandType.Text, strQuery), SqlDataReader)
        Do While dr.Read()
            lstRegion.Items.Add(New ListItem(dr("DisplayName"), dr("Name")))
        Loop
        dr.Close()
        dr = Nothing

        lstRegion.DataBind()
        lstRegion.Items.Insert(0, New ListItem("{ Select Below }", ""))
    End Sub

    Sub UpdateTimezone(ByVal strUsername As String)
        Try
            Dim db As New SqlDatabase(strConnect)
            Dim strQuery As String = String.Empty

            'Query to update tbl_VCRMContact
            strQuery = "UPDATE tbl_VCRMContact " & _
                       "SET Timezone = COALESCE(NULLIF(@Timezone, ''), Timezone), " & _
                       "Culture = COALESCE(NULLIF(@Culture, ''), Culture) " & _
                       "WHERE Username = " & _
                       "@Username"

            Dim cmd As DbCommand = db.GetSqlStringCommand(strQuery)
            db.AddInParameter(cmd, "@Timezone", DbType.String, lstTimezone.SelectedValue)
            db.AddInParameter(cmd, "@Culture", DbType.String, lstRegion.SelectedValue)
            db.AddInParameter(cmd, "@Username", DbType.String, strUsername.ToString)
            db.ExecuteNonQuery(cmd)
            hdnUpdated.Value = "1"
        Catch ex As Exception
            hdnUpdated.Value = ""
            lblError.Text = "An error occurred while trying to update.<br />" & _
                            "Source: " & ex.Source & "<br />" & _
                            "Message: " & ex.Message & "<br />"
        End Try
    End Sub
End Class
