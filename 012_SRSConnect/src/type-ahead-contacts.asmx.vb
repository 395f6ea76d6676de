' Web service with two web methods that look up contacts in a CRM database for a type-ahead
' control. The connection string and module number come from a settings object that is read at the
' start of each call. GetContacts picks a prefix-match query from the search mode and the module
' number, runs it and returns at most 50 rows as XML under a ContactData root. GetContactDetails
' takes the configured contact lookup query and cuts it at its first WHERE. It then adds a
' module-specific WHERE for the chosen contact and returns the rows under a ContactDetails root.
' The ContactID and CompanyID values returned by GetContacts are the ones GetContactDetails
' expects back.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Xml
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports Microsoft.VisualBasic
Imports System.Data

<WebService(Namespace:="http://srsconnect.example/webservices/")> _
Public Class type_ahead_contacts
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Supplies CRMDSN, CRMModule and ContactLookupQuery, which each web method copies into locals
    ''' before building its query.
    ''' </summary>
    Private oGlobalSettings As New AlreRen.belroLor.Library.GlobalSettings


#Region " Web Form Designer Generated Code "

    Public Sub New()
        MyBase.New()

        'This call is required by the Web Services Designer.
        InitializeComponent()
    End Sub

    'This call is required by the Web Services Designer.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        'Required by the Web Services Designer
        components = New System.ComponentModel.Container()
        'CODEGEN: The Web Services Designer requires the following procedure
        'It can be modified using the Web Services Designer.  
        'Do not modify it using the code editor.
    End Sub

    ''' <summary>
    ''' The components container is disposed only when disposing is True and it was created, and the
    ''' base class is always disposed after it.
    ''' </summary>
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        'CODEGEN: This procedure is required by the Web Services Designer
        'Do not modify it using the code editor.
        If disposing AndAlso Not components Is Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'NOTE: The following procedure is required by the Web Services Designer
    'It can be modified using the Web Services Designer.  
    'Do not modify it using the code editor.
    Private components As System.ComponentModel.IContainer

#End Region

    <WebMethod()> _
    Public Function GetContacts(ByVal strFilter As String, ByVal intMode As Integer) As XmlDocument
        Dim oDoc As New XmlDocument
        Dim sXML As String = String.Empty
        Dim strSQL As String = String.Empty
        Dim sCRMDSN As String = oGlobalSettings.CRMDSN
        ' Module VCRM is searched in tbl_Contacts and VCRM7 in vew_VCRMCompanyAndContactDetails,
        ' and the output column names are the same for both: CompanyID, ContactID, Contact.
        Dim intCRMModule As Integer = oGlobalSettings.CRMModule

        'Choose sql query based on mode...
        Select Case intMode
            Case 0
                'Full name
                Select Case intCRMModule
                    ' No query is set for modules 3 or 4 in any mode, so they always return an
                    ' empty ContactData document.
                    Case 3
                        'Client UserKB Database
                    Case 4
                        'Support Desk 
                    Case vConnectEnumeratorsAndLists.CRMModules.VCRM
                        ' Both conditions share @Filter, so the text matches either the first name
                        ' or the surname. CompanyID is always 0 for this module. A NULL Company
                        ' drops the bracketed part, so the contact still gets a name.
                        strSQL = "SELECT TOP 50 0 As CompanyID, tbl_Contacts.RecNum As ContactID, " & _
                                 "tbl_Contacts.FirstName + ' ' + tbl_Contacts.Surname + ISNULL(' (' + " & _
                                 "tbl_Contacts.Company + ')', '') AS Contact FROM tbl_Contacts WHERE " & _
                                 "(tbl_Contacts.FirstName LIKE @Filter) OR " & _
                                 "(tbl_Contacts.Surname LIKE @Filter) ORDER BY KnownAs, " & _
                                 "Surname, Company"
                    Case vConnectEnumeratorsAndLists.CRMModules.VCRM7
                        ' NULL IDs become '' so every row keeps a value for both ID columns. The
                        ' CASE on OrgName avoids a NULL Contact, since joining NULL with + gives
                        ' NULL under the default SQL Server setting.
                        strSQL = "SELECT TOP 50 " & _
                                 "(CASE WHEN CAST(vew_VCRMCompanyAndContactDetails.OrganizationID As nvarchar(50)) IS NULL THEN '' ELSE " & _
                                                "CAST(vew_VCRMCompanyAndContactDetails.OrganizationID As nvarchar(50)) END) As CompanyID, " & _
                                 "(CASE WHEN CAST(vew_VCRMCompanyAndContactDetails.ContactID As nvarchar(50)) IS NULL THEN '' ELSE " & _
                                                "CAST(vew_VCRMCompanyAndContactDetails.ContactID As nvarchar(50)) END) As ContactID, " & _
                                 "(CASE WHEN vew_VCRMCompanyAndContactDetails.OrgName Is Not NULL THEN " & _
                                                        "vew_VCRMCompanyAndContactDetails.FirstName + ' ' + " & _
                                                        "vew_VCRMCompanyAndContactDetails.LastName + ' (' + " & _
                                                        "vew_VCRMCompanyAndContactDetails.OrgName + ')' " & _
                                             "ELSE " & _
                                                        "vew_VCRMCompanyAndContactDetails.FirstName + ' ' + " & _
                                                        "vew_VCRMCompanyAndContactDetails.LastName " & _
                                             "END) AS Contact " & _
                                 "FROM vew_VCRMCompanyAndContactDetails " & _
                                 "WHERE (vew_VCRMCompanyAndContactDetails.FirstName LIKE @Filter) OR " & _
                                        "(vew_VCRMCompanyAndContactDetails.LastName LIKE @Filter) " & _
                                 "ORDER BY KnownAs, LastName, OrgName"
                End Select

            Case 1
                'OrgName
                Select Case intCRMModule
                    Case 3
                        'Client UserKB Database
                    Case 4
                        'Support Desk 
                    Case vConnectEnumeratorsAndLists.CRMModules.VCRM
                        ' No ISNULL is needed here, because a LIKE test never matches NULL, so
                        ' every row returned has a Company.
                        strSQL = "SELECT TOP 50 0 As CompanyID, tbl_Contacts.RecNum As ContactID, " & _
                                 "tbl_Contacts.Company + ' (' + " & _
                                 "tbl_Contacts.FirstName + ' ' + " & _
                                 "tbl_Contacts.Surname + ')' AS Contact " & _
                                 "FROM tbl_Contacts " & _
                                 "WHERE tbl_Contacts.Company LIKE @Filter " & _
                                 "ORDER BY Company, KnownAs, Surname"
                    Case vConnectEnumeratorsAndLists.CRMModules.VCRM7
                        ' As in the VCRM branch, rows with a NULL OrgName are excluded by the LIKE
                        ' filter, so the concatenation always has an organisation name.
                        strSQL = "SELECT TOP 50 " & _
                                 "(CASE WHEN CAST(vew_VCRMCompanyAndContactDetails.OrganizationID As nvarchar(50)) IS NULL THEN '' ELSE CAST(vew_VCRMCompanyAndContactDetails.OrganizationID As nvarchar(50)) END) As CompanyID, " & _
                                 "(CASE WHEN CAST(vew_VCRMCompanyAndContactDetails.ContactID As nvarchar(50)) IS NULL THEN '' ELSE CAST(vew_VCRMCompanyAndContactDetails.ContactID As nvarchar(50)) END) As ContactID, " & _
                                 "vew_VCRMCompanyAndContactDetails.OrgName + ' (' + " & _
                                 "vew_VCRMCompanyAndContactDetails.FirstName + ' ' + " & _
                                 "vew_VCRMCompanyAndContactDetails.LastName + ')' AS Contact " & _
                                 "FROM vew_VCRMCompanyAndContactDetails " & _
                                 "WHERE vew_VCRMCompanyAndContactDetails.OrgName LIKE @Filter " & _
                                 "ORDER BY OrgName, FirstName, LastName"
                End Select
            Case 2
                'FirstName
                Select Case intCRMModule
                    Case 3
                        'Client UserKB Database
                    Case 4
                        'Support Desk 
                    Case vConnectEnumeratorsAndLists.CRMModules.VCRM
                        ' Only the first name is matched, and results are ordered by FirstName
                        ' first so the closest prefix matches group together.
                        strSQL = "SELECT TOP 50 0 As CompanyID, tbl_Contacts.RecNum As ContactID, " & _
                                 "tbl_Contacts.FirstName + ' ' + tbl_Contacts.Surname + ISNULL(' (' + " & _
                                 "tbl_Contacts.Company + ')', '') AS Contact " & _
                                 "FROM tbl_Contacts " & _
                                 "WHERE tbl_Contacts.FirstName LIKE @Filter " & _
                                 "ORDER BY FirstName, Surname, Company"
                    Case vConnectEnumeratorsAndLists.CRMModules.VCRM7
                        strSQL = "SELECT TOP 50 " & _
                                 "(CASE WHEN CAST(vew_VCRMCompanyAndContactDetails.OrganizationID As nvarchar(50)) IS NULL THEN '' ELSE CAST(vew_VCRMCompanyAndContactDetails.OrganizationID As nvarchar(50)) END) As CompanyID, " & _
                                 "(CASE WHEN CAST(vew_VCRMCompanyAndContactDetails.ContactID As nvarchar(50)) IS NULL THEN '' ELSE CAST(vew_VCRMCompanyAndContactDetails.ContactID As nvarchar(50)) END) As ContactID, " & _
                                 "(CASE WHEN vew_VCRMCompanyAndContactDetails.OrgName IS NOT NULL THEN " & _
                                                        "vew_VCRMCompanyAndContactDetails.FirstName + ' ' + " & _
                                                        "vew_VCRMCompanyAndContactDetails.LastName + ' (' + " & _
                                                        "vew_VCRMCompanyAndContactDetails.OrgName + ')' " & _
                                             "ELSE " & _
                                                        "vew_VCRMCompanyAndContactDetails.FirstName + ' ' + " & _
                                                        "vew_VCRMCompanyAndContactDetails.LastName " & _
                                             "END) AS Contact " & _
                                 "FROM vew_VCRMCompanyAndContactDetails " & _
                                 "WHERE vew_VCRMCompanyAndContactDetails.FirstName LIKE @Filter " & _
                                 "ORDER BY FirstName, LastName, OrgName"
                End Select
            Case 3
                Select Case intCRMModule
                    Case 3
                        'Client UserKB Database
                    Case 4
                        'Support Desk 
                    Case vConnectEnumeratorsAndLists.CRMModules.VCRM
                        ' The VCRM Contact text is "Surname FirstName (Company)" with a space,
                        ' while the VCRM7 branch below uses "LastName, FirstName" with a comma.
                        strSQL = "SELECT TOP 50 0 As CompanyID, tbl_Contacts.RecNum As ContactID, " & _
                                 "tbl_Contacts.Surname + ' ' + " & _
                                 "tbl_Contacts.FirstName + ISNULL(' (' + " & _
                                 "tbl_Contacts.Company + ')', '') AS Contact " & _
                                 "FROM tbl_Contacts " & _
                                 "WHERE tbl_Contacts.Surname LIKE @Filter " & _
                                 "ORDER BY Surname, FirstName, Company"
                    Case vConnectEnumeratorsAndLists.CRMModules.VCRM7
                        strSQL = "SELECT TOP 50 " & _
                                 "(CASE WHEN CAST(vew_VCRMCompanyAndContactDetails.OrganizationID As nvarchar(50)) IS NULL THEN '' ELSE CAST(vew_VCRMCompanyAndContactDetails.OrganizationID As nvarchar(50)) END) As CompanyID, " & _
                                 "(CASE WHEN CAST(vew_VCRMCompanyAndContactDetails.ContactID As nvarchar(50)) IS NULL THEN '' ELSE CAST(vew_VCRMCompanyAndContactDetails.ContactID As nvarchar(50)) END) As ContactID, " & _
                                 "(CASE WHEN vew_VCRMCompanyAndContactDetails.OrgName IS NOT NULL THEN " & _
                                                        "vew_VCRMCompanyAndContactDetails.LastName + ', ' + " & _
                                                        "vew_VCRMCompanyAndContactDetails.FirstName + ' (' + " & _
                                                        "vew_VCRMCompanyAndContactDetails.OrgName + ')' " & _
                                             "ELSE " & _
                                                        "vew_VCRMCompanyAndContactDetails.LastName + ', ' + " & _
                                                        "vew_VCRMCompanyAndContactDetails.FirstName " & _
                                             "END) AS Contact " & _
                                 "FROM vew_VCRMCompanyAndContactDetails " & _
                                 "WHERE vew_VCRMCompanyAndContactDetails.LastName LIKE @Filter " & _
                                 "ORDER BY LastName, FirstName, OrgName"
                End Select
            Case 4
                Select Case intCRMModule
                    Case 3
                        'Client UserKB Database
                    Case 4
                        'Support Desk 
                    Case vConnectEnumeratorsAndLists.CRMModules.VCRM
                        ' Contact holds only the email address, and no name or company is added.
                        strSQL = "SELECT TOP 50 0 As CompanyID, tbl_Contacts.RecNum As ContactID, " & _
                                 "tbl_Contacts.BEmail AS Contact " & _
                                 "FROM tbl_Contacts " & _
                                 "WHERE tbl_Contacts.BEmail LIKE @Filter " & _
                                 "ORDER BY BEmail"
                    Case vConnectEnumeratorsAndLists.CRMModules.VCRM7
                        strSQL = "SELECT TOP 50 " & _
                                 "(CASE WHEN CAST(vew_VCRMCompanyAndContactDetails.OrganizationID As nvarchar(50)) IS NULL THEN '' ELSE CAST(vew_VCRMCompanyAndContactDetails.OrganizationID As nvarchar(50)) END) As CompanyID, " & _
                                 "(CASE WHEN CAST(vew_VCRMCompanyAndContactDetails.ContactID As nvarchar(50)) IS NULL THEN '' ELSE CAST(vew_VCRMCompanyAndContactDetails.ContactID As nvarchar(50)) END) As ContactID, " & _
                                 "vew_VCRMCompanyAndContactDetails.EmailAddress1 AS Contact " & _
                                 "FROM vew_VCRMCompanyAndContactDetails " & _
                                 "WHERE vew_VCRMCompanyAndContactDetails.EmailAddress1 LIKE @Filter " & _
                                 "ORDER BY EmailAddress1"
                End Select
        End Select

        ' Returning an empty ContactData element keeps the same root element for callers when no
        ' query applies, for example with intMode 5 or with module 3.
        If strSQL = String.Empty Then
            oDoc.LoadXml("<ContactData />")
            Return oDoc
        End If

        Dim db As Database = New SqlDatabase(sCRMDSN)
        Dim cmd As DbCommand = db.GetSqlStringCommand(strSQL)
        ' Appending % makes the filter a prefix match: "Sm" becomes "Sm%" and matches Smith. A %
        ' or _ typed by the user still acts as a LIKE wildcard. If strFilter is Nothing, VB
        ' concatenation gives "%", which matches every non-NULL value, up to the TOP 50 limit.
        db.AddInParameter(cmd, "@Filter", DbType.String, strFilter & "%")
        Dim ds As New DataSet
        ds = db.ExecuteDataSet(cmd)
        ' DataSetName becomes the root element of GetXml. Each row is written as a child element
        ' with one element per column.
        ds.DataSetName = "ContactData"
        sXML = ds.GetXml
        oDoc.LoadXml(sXML)

        Return oDoc
    End Function

    <WebMethod()> _
    Public Function GetContactDetails(ByVal strContactID As String, ByVal strCompanyID As String) As XmlDocument
        Dim oDoc As New XmlDocument
        Dim sXML As String = String.Empty
        Dim strSQL As String = String.Empty
        Dim sCRMDSN As String = oGlobalSettings.CRMDSN
        Dim intCRMModule As Integer = oGlobalSettings.CRMModule

        'Contact details sql...
        Dim sContactLookupQuery As String = oGlobalSettings.ContactLookupQuery
        ' InStr with CompareMethod.Text finds the first "WHERE" in any letter case and returns a
        ' 1-based position. Mid keeps everything before it: for "SELECT * FROM v WHERE x=1", WHERE
        ' starts at 17, so the first 16 characters "SELECT * FROM v " are kept, trailing space
        ' included. If the query has no WHERE, InStr returns 0 and Mid gets a length of -1, which
        ' raises an ArgumentException. A WHERE inside a subquery, or inside a longer word, would
        ' cut there.
        sContactLookupQuery = Mid(sContactLookupQuery, 1, InStr(sContactLookupQuery, "WHERE", CompareMethod.Text) - 1)

        strSQL = sContactLookupQuery

        ' For any other module value no WHERE is added.
        Select Case intCRMModule
            Case vConnectEnumeratorsAndLists.CRMModules.VCRM
                'Original CRM
                strSQL = strSQL & "WHERE (RecNum = @ContactID) "
            Case vConnectEnumeratorsAndLists.CRMModules.VCRM7
                'vCRM 7
                strSQL = strSQL & _
                         "WHERE (ToBeDeleted = 0 OR ToBeDeleted Is NULL) AND (CAST(ContactID As nvarchar(50)) = @ContactID) AND (AddressNumber = 1) "
                ' A company ID of Nothing compares equal to "" in VB, so Nothing also leaves out
                ' the organisation condition.
                If strCompanyID <> "" Then strSQL = strSQL & " AND (CAST(OrganizationID As nvarchar(50)) = @CompanyID) "
        End Select

        Dim db As Database = New SqlDatabase(sCRMDSN)
        Dim cmd As DbCommand = db.GetSqlStringCommand(strSQL)
        ' @ContactID is always added, even for modules whose query does not reference it, and a
        ' Nothing ID is sent as an empty string.
        db.AddInParameter(cmd, "@ContactID", DbType.String, If(strContactID, String.Empty))
        ' The test matches the one that adds the @CompanyID condition, so the parameter is present
        ' exactly when the SQL uses it.
        If strCompanyID <> "" Then db.AddInParameter(cmd, "@CompanyID", DbType.String, strCompanyID)
        Dim ds As New DataSet
        ds = db.ExecuteDataSet(cmd)
        ' The root element is ContactDetails here, unlike GetContacts, so callers can tell the two
        ' result documents apart.
        ds.DataSetName = "ContactDetails"
        sXML = ds.GetXml
        oDoc.LoadXml(sXML)

        Return oDoc
    End Function

End Class
