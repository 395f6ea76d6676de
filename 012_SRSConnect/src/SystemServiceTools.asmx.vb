Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Data
Imports System.Data.Common
Imports System.Configuration
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Web
Imports System.Web.UI
Imports System.Xml
Imports AlreRen.belroLor.Library
Imports AlreRen.belroLor.Library.Resources
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

''' <summary>
''' Summary description for System
''' </summary>
<WebService(Namespace:="http://tempuri.org/")>
<WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)>
<Script.Services.ScriptService()>
<ToolboxItem(False)>
Public Class SystemServiceTools
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Settings object read by GetCultureDetails for DatabaseTimezone and by Priority for Region.
    ''' Like the other fields, it is created for each instance of the service class.
    ''' </summary>
    Private oGlobalSettings As New AlreRen.belroLor.Library.GlobalSettings
    Private oPortalSettings As New PortalGlobalSettings
    ''' <summary>
    ''' Captured once while the fields are initialised. Field initialisers run in declaration order,
    ''' so oPortalSettings already exists here. GetStatesByCountry, Assignment, Keys, Priority,
    ''' PriorityList and both knowledgebase methods connect through this value, while UpdateTemplate
    ''' reads oPortalSettings.ConnectionString directly.
    ''' </summary>
    Private strConnect As String = oPortalSettings.ConnectionString

    ''' <summary>
    ''' Builds an UpdateTemplate XML document from a stored call update template. When a non-zero
    ''' record ID is given, it also copies that template's attachments onto the record through
    ''' sp_CopyAttachment. The XML is built and loaded before any copying, so the returned document
    ''' is the same whether or not attachments are copied.
    ''' </summary>
    <WebMethod()>
    Public Function UpdateTemplate(ByVal intTemplateID As Integer, ByVal intRecordID As Integer, ByVal intRecordTypeID As Integer, ByVal strUpdateGUID As String) As XmlDocument
        Dim oCallUpdate As New AlreRen.belroLor.Library.CallUpdateTemplateDetails
        Dim oXMLDOC As New XmlDocument
        Dim strXMLDOC As String = String.Empty
        Dim intCommentsToSolution As Integer = 0
        Dim intClosedConfirmation As Integer = 0
        Dim intClosureTypeID As Integer = 0
        ' SiteID is the tenant number. It is later turned into a single bit flag, 2 ^ SiteID, for
        ' the TargetSysReplication parameter.
        Dim intSysReplication As Integer = oPortalSettings.SiteID   'Tenant

        oCallUpdate.ConnectionString = oPortalSettings.ConnectionString
        oCallUpdate.TemplateID = intTemplateID
        ' ConnectionString and TemplateID must be set before this call, because it fills the
        ' TemplateName, Mail*, Subject, Body, flag and ID properties that are read below.
        oCallUpdate.GetCallUpdateTemplateDetails()

        ' The two Boolean template settings are written into the XML as 1/0 rather than
        ' True/False, so the client always receives numeric flags.
        If oCallUpdate.CommentsToSolution = True Then
            intCommentsToSolution = 1
        Else
            intCommentsToSolution = 0
        End If

        If oCallUpdate.ClosedConfirmation = True Then
            intClosedConfirmation = 1
        Else
            intClosedConfirmation = 0
        End If

        intClosureTypeID = oCallUpdate.ClosureTypeID

        ' Special characters are escaped by XMLSafe below

        strXMLDOC = "<TemplateData>" & _
                        "<TemplateName>" & Me.XMLSafe(oCallUpdate.TemplateName) & "</TemplateName>" & _
                        "<UpdateTypeID>" & oCallUpdate.UpdateTypeID.ToString & "</UpdateTypeID>" & _
                        "<CallStatusID>" & oCallUpdate.CallStatusID.ToString & "</CallStatusID>" & _
                        "<MailTo>" & Me.XMLSafe(oCallUpdate.MailTo) & "</MailTo>" & _
                        "<MailCc>" & Me.XMLSafe(oCallUpdate.MailCc) & "</MailCc>" & _
                        "<MailBcc>" & Me.XMLSafe(oCallUpdate.MailBcc) & "</MailBcc>" & _
                        "<Subject>" & Me.XMLSafe(oCallUpdate.Subject) & "</Subject>" & _
                        "<Body><![CDATA[" & oCallUpdate.Body & "]]></Body>" & _
                        "<SignatureID>" & oCallUpdate.SignatureID.ToString & "</SignatureID>" & _
                        "<CommentsToSolution>" & intCommentsToSolution.ToString & "</CommentsToSolution>" & _
                        "<ClosedConfirmation>" & intClosedConfirmation.ToString & "</ClosedConfirmation>" & _
                        "<ClosureTypeID>" & intClosureTypeID.ToString & "</ClosureTypeID>" & _
                        "</TemplateData>"

        ' The root becomes <UpdateTemplate><TemplateData>…</TemplateData></UpdateTemplate>. Text
        ' fields pass through XMLSafe, but Body is placed raw inside a CDATA section so its markup
        ' reaches the client unescaped.
        strXMLDOC = "<UpdateTemplate>" & strXMLDOC & "</UpdateTemplate>"
        ' LoadXml throws if the concatenated string is not well formed. Nothing here catches that,
        ' so the exception propagates to the web service caller before any attachment is copied.
        oXMLDOC.LoadXml(strXMLDOC)

        'Copy attachments to this item
        If intRecordID <> 0 Then
            ' This block runs only for a non-zero intRecordID. With zero there is no target
            ' record, and only the template XML is returned.
            Dim i As Integer = 0
            Dim intActionCount As Integer = 0
            Dim intSeqNum As Integer = 0
            Dim intTargetActionCount As Integer = 0

            ' Used only to supply the TargetActionCount for each copied attachment.
            Dim oSysTools As New SystemTools
            oSysTools.ConnectionString = oPortalSettings.ConnectionString

            Dim db2 As New SqlDatabase(oPortalSettings.ConnectionString)
            Dim strSQL As String = String.Empty

            ' Reads the template's attachment rows for TemplateTypeID 13 (call templates, as the
            ' parameter comment below notes), ordered by SeqNum so the copies are made in sequence
            ' order.
            strSQL = "SELECT ActionCount, SeqNum FROM tbl_TemplateAttachments WHERE TemplateID = " & intTemplateID.ToString & " AND TemplateTypeID = 13 ORDER BY SeqNum"

            Dim ds As New DataSet
            ds = db2.ExecuteDataSet(CommandType.Text, strSQL)

            ' Each row is copied separately. NULL ActionCount or SeqNum values are turned into 0,
            ' and any row where either value is 0 is skipped.
            For i = 0 To ds.Tables(0).Rows.Count - 1
                If Not IsDBNull(ds.Tables(0).Rows(i).Item("ActionCount")) Then
                    ' The Object-to-Integer assignment relies on implicit conversion, which needs
                    ' Option Strict Off.
                    intActionCount = ds.Tables(0).Rows(i).Item("ActionCount")
                Else
                    intActionCount = 0
                End If

                If Not IsDBNull(ds.Tables(0).Rows(i).Item("SeqNum")) Then
                    intSeqNum = ds.Tables(0).Rows(i).Item("SeqNum")
                Else
                    intSeqNum = 0
                End If

                ' Both values must be non-zero. For example, ActionCount 2 with SeqNum 0 is
                ' skipped, while ActionCount 2 with SeqNum 1 is copied.
                If intActionCount <> 0 And intSeqNum <> 0 Then

                    ' Fetched again for every copied row rather than once before the loop, so each
                    ' copy uses the count current at that moment.
                    intTargetActionCount = oSysTools.Get_TempAttachmentCount()

                    'Copy from the request to this record
                    Dim dbCommand As DbCommand = db2.GetStoredProcCommand("sp_CopyAttachment")
                    db2.AddInParameter(dbCommand, "SourceRecordID", SqlDbType.Int, intTemplateID)
                    db2.AddInParameter(dbCommand, "SourceRecordTypeID", SqlDbType.Int, 13) 'Template Type (13 = Call Templates)
                    db2.AddInParameter(dbCommand, "SourceActionCount", SqlDbType.Int, intActionCount)
                    db2.AddInParameter(dbCommand, "SourceSeqNum", SqlDbType.Int, intSeqNum)
                    db2.AddInParameter(dbCommand, "TargetRecordID", SqlDbType.Int, intRecordID)
                    db2.AddInParameter(dbCommand, "TargetRecordTypeID", SqlDbType.Int, intRecordTypeID)
                    db2.AddInParameter(dbCommand, "TargetActionCount", SqlDbType.Int, intTargetActionCount)
                    db2.AddInParameter(dbCommand, "TargetUpdateGUID", SqlDbType.NVarChar, strUpdateGUID)
                    ' In VB, ^ yields a Double, and CInt converts it back. SiteID 0 gives 1 and
                    ' SiteID 3 gives 8. A SiteID of 31 or more exceeds the Integer range, and CInt
                    ' throws an OverflowException.
                    db2.AddInParameter(dbCommand, "TargetSysReplication", SqlDbType.Int, CInt(2 ^ intSysReplication))    'Tenant
                    ' A 4-byte integer output parameter, matching the size of SqlDbType.Int.
                    db2.AddOutParameter(dbCommand, "RetVal", SqlDbType.Int, 4)
                    db2.ExecuteNonQuery(dbCommand)
                    Dim oReturnValue As Integer = db2.GetParameterValue(dbCommand, "RetVal")
                    ' A new command is created for each copied row, so each one is disposed inside
                    ' the loop.
                    dbCommand.Dispose()
                    dbCommand = Nothing

                End If
            Next

            ' The DataSet is released only after every row has been processed.
            ds.Dispose()
            ds = Nothing

            db2 = Nothing
            oSysTools = Nothing

        End If

        ' Returns the template XML loaded earlier. Attachment copying does not change it.
        Return oXMLDOC
    End Function

    ''' <summary>
    ''' Describes a culture for a client as XML under a CultureInfo root. It returns the culture's
    ''' short date, full date/time and long time patterns and its currency symbol. It also returns
    ''' the current date and time converted from the database time zone to the requested zone and
    ''' formatted with those patterns, plus a sample currency amount. Any exception is turned into
    ''' an Error element inside the same root instead of failing the call.
    ''' </summary>
    <WebMethod()>
    Public Function GetCultureDetails(ByVal CultureName As String, ByVal TimezoneName As String) As XmlDocument
        Dim strXMLCult As String = String.Empty
        ' When DatabaseTimezone is empty, the dates below use the server's Now without any time
        ' zone conversion.
        Dim strTimezone As String = oGlobalSettings.DatabaseTimezone

        Try

            ' If either argument is empty, nothing is appended, and the result is an empty
            ' <CultureInfo></CultureInfo> document.
            If CultureName <> "" And TimezoneName <> "" Then
                ' An unknown culture name raises CultureNotFoundException and an unknown zone ID
                ' raises TimeZoneNotFoundException. Both are caught by the outer Catch.
                Dim oCultureInfo As CultureInfo = CultureInfo.GetCultureInfo(CultureName)
                Dim oTZI As TimeZoneInfo = TimeZoneInfo.FindSystemTimeZoneById(TimezoneName)

                strXMLCult &= "<ShortDateFormat>" & oCultureInfo.DateTimeFormat.ShortDatePattern & "</ShortDateFormat>"
                strXMLCult &= "<LongDateFormat>" & oCultureInfo.DateTimeFormat.FullDateTimePattern & "</LongDateFormat>"
                strXMLCult &= "<LongTimeFormat>" & oCultureInfo.DateTimeFormat.LongTimePattern & "</LongTimeFormat>"
                strXMLCult &= "<CurrencySymbol>" & oCultureInfo.NumberFormat.CurrencySymbol & "</CurrencySymbol>"


                If strTimezone <> "" Then
                    Try
                        ' Building the DateTime from Now.Ticks with Unspecified kind makes
                        ' ConvertTime read the server clock value as a time in the database zone.
                        ' If that call throws, for example for a time that does not exist in the
                        ' source zone, the Catch retries with Local kind. If the retry also
                        ' throws, the outer Catch replaces all output with an Error element.
                        strXMLCult &= "<ShortDate>" & Format(TimeZoneInfo.ConvertTime(New DateTime(Now.Ticks, DateTimeKind.Unspecified), TimeZoneInfo.FindSystemTimeZoneById(oGlobalSettings.DatabaseTimezone), oTZI), oCultureInfo.DateTimeFormat.ShortDatePattern) & "</ShortDate>"
                    Catch ex As Exception
                        strXMLCult &= "<ShortDate>" & Format(TimeZoneInfo.ConvertTime(New DateTime(Now.Ticks, DateTimeKind.Local), TimeZoneInfo.FindSystemTimeZoneById(oGlobalSettings.DatabaseTimezone), oTZI), oCultureInfo.DateTimeFormat.ShortDatePattern) & "</ShortDate>"
                    End Try
                    ' Each value reads Now separately, so ShortDate, LongDate and LongTime can
                    ' straddle a second or day boundary and disagree slightly.
                    Try
                        strXMLCult &= "<LongDate>" & Format(TimeZoneInfo.ConvertTime(New DateTime(Now.Ticks, DateTimeKind.Unspecified), TimeZoneInfo.FindSystemTimeZoneById(oGlobalSettings.DatabaseTimezone), oTZI), oCultureInfo.DateTimeFormat.FullDateTimePattern) & "</LongDate>"
                    Catch ex As Exception
                        strXMLCult &= "<LongDate>" & Format(TimeZoneInfo.ConvertTime(New DateTime(Now.Ticks, DateTimeKind.Local), TimeZoneInfo.FindSystemTimeZoneById(oGlobalSettings.DatabaseTimezone), oTZI), oCultureInfo.DateTimeFormat.FullDateTimePattern) & "</LongDate>"
                    End Try
                    Try
                        strXMLCult &= "<LongTime>" & Format(TimeZoneInfo.ConvertTime(New DateTime(Now.Ticks, DateTimeKind.Unspecified), TimeZoneInfo.FindSystemTimeZoneById(oGlobalSettings.DatabaseTimezone), oTZI), oCultureInfo.DateTimeFormat.LongTimePattern) & "</LongTime>"
                    Catch ex As Exception
                        strXMLCult &= "<LongTime>" & Format(TimeZoneInfo.ConvertTime(New DateTime(Now.Ticks, DateTimeKind.Local), TimeZoneInfo.FindSystemTimeZoneById(oGlobalSettings.DatabaseTimezone), oTZI), oCultureInfo.DateTimeFormat.LongTimePattern) & "</LongTime>"
                    End Try

                Else
                    ' Without a database zone, the server's local time is formatted directly. oTZI
                    ' must still resolve above, even though it is not applied here.
                    strXMLCult &= "<ShortDate>" & Format(Now(), oCultureInfo.DateTimeFormat.ShortDatePattern) & "</ShortDate>"
                    strXMLCult &= "<LongDate>" & Format(Now(), oCultureInfo.DateTimeFormat.FullDateTimePattern) & "</LongDate>"
                    strXMLCult &= "<LongTime>" & Format(Now(), oCultureInfo.DateTimeFormat.LongTimePattern) & "</LongTime>"
                End If

                ' A fixed sample amount formatted with the "c" specifier shows the caller the
                ' symbol position, grouping and decimals. For example, en-US renders it as
                ' $123,456,789.00.
                strXMLCult &= "<Currency>" & 123456789.ToString("c", oCultureInfo) & "</Currency>"
            End If

        Catch ex As Exception
            ' Stack traces are included only when the Debug app setting equals TRUE, in any letter
            ' case. If the key is missing, ToUpper is called on Nothing, and that exception is
            ' thrown from inside this Catch and leaves the method.
            If ConfigurationManager.AppSettings("Debug").ToUpper = "TRUE" Then
                ' The "<br />" separators become empty br child elements inside Error, while the
                ' source, message and trace text are escaped by XMLSafe so the document still
                ' loads.
                strXMLCult = "<Error>Source: " & Me.XMLSafe(ex.Source) & "<br />Message: " & Me.XMLSafe(ex.Message) & "<br />Stack Trace: " & Me.XMLSafe(ex.StackTrace) & "</Error>"
            Else
                strXMLCult = "<Error>Source: " & Me.XMLSafe(ex.Source) & "<br />Message: " & Me.XMLSafe(ex.Message) & "</Error>"
            End If
        End Try

        ' Both the normal and the error paths share the CultureInfo root, so callers can check for
        ' an Error child.
        strXMLCult = "<CultureInfo>" & strXMLCult & "</CultureInfo>"

        Dim oXMLDocument As New XmlDocument
        oXMLDocument.LoadXml(strXMLCult)

        Return oXMLDocument

    End Function

    ''' <summary>
    ''' EnableSession is required so that ClientSecurityTools can see the caller's session during
    ''' RunCheck. The result is &lt;isLogin&gt;True&lt;/isLogin&gt; or
    ''' &lt;isLogin&gt;False&lt;/isLogin&gt;, using Boolean.ToString capitalisation.
    ''' </summary>
    <WebMethod(EnableSession:=True)>
    Public Function IsLogin() As XmlDocument
        Dim xmlOutput As New XmlDocument
        Dim strXML As String = String.Empty
        Dim blnIsLogin As Boolean = False
        Dim oClientSecurityTools As New ClientSecurityTools

        If oClientSecurityTools.RunCheck = True Then
            blnIsLogin = True
        End If

        strXML = "<isLogin>" & blnIsLogin.ToString & "</isLogin>"

        xmlOutput.LoadXml(strXML)
        Return xmlOutput
    End Function

    ''' <summary>
    ''' Returns the state/province rows joined with their country as DataSet XML. When no rows
    ''' match, it returns the NotFound marker. Both results use the NewDataSet root, so a client can
    ''' test for the NotFound child.
    ''' </summary>
    <WebMethod()>
    Public Function GetStatesByCountry(CountryID As Integer) As XmlDocument
        Dim xmlOutput As New XmlDocument
        Dim strXML As String = "<NewDataSet><NotFound /></NewDataSet>"
        Dim strSQL As String = String.Empty
        Dim ds As DataSet
        Dim db As New SqlDatabase(strConnect)

        ' Select * across the join returns CountryID from both tables. The DataTable renames the
        ' duplicate column, for example to CountryID1, and that name appears in the XML.
        strSQL = "Select * From tbl_VCRMStateProvince Inner Join tbl_VCRMCountries On tbl_VCRMCountries.CountryID = tbl_VCRMStateProvince.CountryID " &
                " Where tbl_VCRMStateProvince.CountryID = " & CountryID & " Order By StateName"

        ds = db.ExecuteDataSet(CommandType.Text, strSQL)

        If ds.Tables(0).Rows.Count > 0 Then
            ' GetXml uses the default DataSet and table names, producing NewDataSet with one Table
            ' element per row.
            strXML = ds.GetXml
        End If

        xmlOutput.LoadXml(strXML)
        Return xmlOutput

    End Function

#Region " Assignment "

    ''' <summary>
    ''' This method is used to return the assignment queue information based on the supplied assigned level, and parent ids.
    ''' </summary>
    ''' <param name="intAssignmentLevel">1= Queue, 2= Group, 3= User (Public, Group User Relationship), 4= User (Private)</param>
    ''' <param name="intParent1ID">1st Parent ID</param>
    ''' <param name="intParent2ID">2nd Parent ID</param>
    ''' <returns>XmlDocument</returns>
    ''' <remarks></remarks>
    <WebMethod()>
    Public Function Assignment(ByVal intAssignmentLevel As Integer, ByVal intParent1ID As Integer, ByVal intParent2ID As Integer) As XmlDocument

        ' The level chooses both the query and which columns are read back. Level 1 ignores both
        ' parent IDs, levels 2 and 4 use only intParent1ID as the QueueID, and level 3 uses
        ' intParent1ID as the QueueID and intParent2ID as the GroupID.
        Dim oXmlDoc As New XmlDocument
        Dim strXML As String = String.Empty
        Dim strValue As String = String.Empty
        Dim strText As String = String.Empty
        Dim strQueueID As String = String.Empty
        Dim strGroupID As String = String.Empty
        Dim strSQLStatement As String = String.Empty
        Dim db2 As New SqlDatabase(strConnect)
        Dim dr2 As SqlDataReader

        ' Any level other than 1–4 leaves strSQLStatement empty, and the ExecuteReader call below
        ' fails.
        Select Case intAssignmentLevel
            Case 1
                'Queue
                strSQLStatement = "SELECT tbl_Queues.QueueID, tbl_Queues.QueueName From tbl_Queues WHERE QueueStatus = 1 Order By QueueName"

            Case 2
                'Group
                strSQLStatement = "SELECT DISTINCT tbl_QueueGroups.QueueID, tbl_QueueGroups.GroupID, tbl_Groups.GroupName, tbl_Groups.GroupStatus " & _
                                    "From tbl_QueueGroups INNER JOIN tbl_Groups ON tbl_QueueGroups.GroupID = tbl_Groups.GroupID " & _
                                    "WHERE QueueID = " & intParent1ID.ToString & " AND GroupStatus = 1 Order By GroupName"

            Case 3
                'User (Public, Group user Interaction)
                strSQLStatement = "SELECT DISTINCT tbl_QueueGroupUsers.QueueID, tbl_QueueGroupUsers.GroupID, " & _
                                    "tbl_QueueGroupUsers.UserID, tbl_Users.Username, tbl_Users.FirstName, tbl_Users.LastName, " & _
                                    "tbl_Users.CanBeAssignedJobs " & _
                                    "From tbl_QueueGroupUsers " & _
                                    "INNER JOIN tbl_Users ON tbl_QueueGroupUsers.UserID = tbl_Users.UserID " & _
                                    "WHERE QueueID = " & intParent1ID.ToString & " AND GroupID = " & intParent2ID.ToString & " AND CanBeAssignedJobs = 1 Order By LastName"

            Case 4
                'User (Private Queue)
                strSQLStatement = "SELECT DISTINCT tbl_QueueUsers.QueueID, tbl_QueueUsers.UserID, " & _
                                    "tbl_Users.Username, tbl_Users.FirstName, tbl_Users.LastName " & _
                                    "From tbl_QueueUsers " & _
                                    "INNER JOIN tbl_Users ON tbl_QueueUsers.UserID = tbl_Users.UserID " & _
                                    "WHERE QueueID = " & intParent1ID.ToString & " Order By LastName"
        End Select

        dr2 = db2.ExecuteReader(CommandType.Text, strSQLStatement)

        'Add Select Queues
        strXML = "<assignmentdata>" & _
                    "<text>{ Select Below }</text><value>0</value>" & _
                  "</assignmentdata>"

        Select Case intAssignmentLevel
            Case 1
                Do While dr2.Read
                    strText = String.Empty
                    strValue = String.Empty
                    ' The Object values are converted to String implicitly. Only the display text
                    ' is escaped, because the value is a numeric ID.
                    If Not IsDBNull(dr2("QueueName")) Then strText = dr2("QueueName")
                    If Not IsDBNull(dr2("QueueID")) Then strValue = dr2("QueueID")
                    strText = XMLSafe(strText)

                    strXML &= "<assignmentdata>" & _
                                "<text>" & strText & "</text>" & _
                                "<value>" & strValue & "</value>" & _
                              "</assignmentdata>"
                Loop
            ' Level 2 lists groups attached to the queue. DISTINCT removes repeats from the
            ' queue/group join.
            Case 2
                Do While dr2.Read
                    strText = String.Empty
                    strValue = String.Empty
                    If Not IsDBNull(dr2("GroupName")) Then strText = dr2("GroupName")
                    If Not IsDBNull(dr2("GroupID")) Then strValue = dr2("GroupID")
                    strText = XMLSafe(strText)

                    strXML &= "<assignmentdata>" & _
                                "<text>" & strText & "</text>" & _
                                "<value>" & strValue & "</value>" & _
                              "</assignmentdata>"
                Loop
            ' Public-queue users (3) and private-queue users (4) share the same output shape.
            ' Level 4 simply has no GroupID column, which is not read here.
            Case 3, 4
                Do While dr2.Read
                    strText = String.Empty
                    strValue = String.Empty
                    If Not IsDBNull(dr2("FirstName")) Then strText = dr2("FirstName")
                    ' Builds "First Last". With a NULL FirstName the text becomes " Last" with a
                    ' leading space, and with a NULL LastName it is just the first name.
                    If Not IsDBNull(dr2("LastName")) Then strText = strText & " " & CStr(dr2("LastName"))
                    If Not IsDBNull(dr2("UserID")) Then strValue = dr2("UserID")
                    strText = XMLSafe(strText)

                    strXML &= "<assignmentdata>" & _
                                "<text>" & strText & "</text>" & _
                                "<value>" & strValue & "</value>" & _
                              "</assignmentdata>"
                Loop
        End Select

        ' The reader is closed only after the loop finishes. Closing it releases the connection
        ' that ExecuteReader opened.
        dr2.Close()
        dr2 = Nothing
        db2 = Nothing

        ' The result has an assignment root holding one assignmentdata element per option,
        ' starting with the prompt entry.
        strXML = "<assignment>" & strXML & "</assignment>"
        oXmlDoc.LoadXml(strXML)
        Return oXmlDoc

    End Function

#End Region

#Region " Keys "

    ''' <summary>
    ''' This method is used to return the current keys from the Request Management keyset, based on the supplied parent key IDs and the level.
    ''' </summary>
    ''' <param name="intKeyLevel">1= Primary Key, 2= Secondary Key, 3= Tertiary Key</param>
    ''' <param name="intParent1ID">1st Parent ID, 0/Null if the key level is 1</param>
    ''' <param name="intParent2ID">2nd Parent ID, 0/Null if the key level is 1 or 2</param>
    ''' <param name="intQueueID">Queue ID of Keyset used to filter keys</param>
    ''' <returns>XmlDocument</returns>
    ''' <remarks></remarks>
    <WebMethod()>
    Public Function Keys(ByVal intKeyLevel As Integer, ByVal intParent1ID As Integer, ByVal intParent2ID As Integer, ByVal intQueueID As Integer) As XmlDocument
        ' Returns one level of the queue's key hierarchy as keydata options. Level 1 lists primary
        ' keys used in the queue's keysets, level 2 lists the secondary keys under intParent1ID,
        ' and level 3 lists the tertiary keys under both parents. DISTINCT is needed because
        ' tbl_QueueKeySets repeats a key on every keyset row that contains it.
        Dim oXmlDoc As New XmlDocument
        Dim strXML As String = String.Empty
        Dim strText As String = String.Empty
        Dim strSQLStatement As String = String.Empty
        Dim db2 As New SqlDatabase(strConnect)
        Dim dr2 As SqlDataReader

        ' Any level other than 1–3 leaves the SQL empty, and the ExecuteReader call below fails.
        Select Case intKeyLevel
            Case 1
                'Primary Key
                strSQLStatement = "SELECT DISTINCT tbl_QueueKeySets.PrimaryKeyID, tbl_PrimaryKeys.PrimaryKey " & _
                                  "From tbl_QueueKeySets " & _
                                  "INNER JOIN tbl_PrimaryKeys ON tbl_QueueKeySets.PrimaryKeyID = tbl_PrimaryKeys.PrimaryKeyID " & _
                                  "WHERE QueueID = " & intQueueID.ToString & " Order By PrimaryKey"

            Case 2
                'Secondary Key
                strSQLStatement = "SELECT DISTINCT tbl_QueueKeySets.SecondaryKeyID, tbl_SecondaryKeys.SecondaryKey " & _
                                  "From tbl_QueueKeySets " & _
                                  "INNER JOIN tbl_SecondaryKeys ON tbl_QueueKeySets.SecondaryKeyID = tbl_SecondaryKeys.SecondaryKeyID " & _
                                  "WHERE QueueID = " & intQueueID.ToString & " AND PrimaryKeyID = " & intParent1ID.ToString & " Order By SecondaryKey"

            Case 3
                'Tertiary Key
                strSQLStatement = "SELECT DISTINCT tbl_QueueKeySets.TertiaryKeyID, tbl_TertiaryKeys.TertiaryKey " & _
                                  "From tbl_QueueKeySets " & _
                                  "INNER JOIN tbl_TertiaryKeys ON tbl_QueueKeySets.TertiaryKeyID = tbl_TertiaryKeys.TertiaryKeyID " & _
                                  "WHERE QueueID = " & intQueueID.ToString & _
                                  " AND tbl_QueueKeySets.PrimaryKeyID = " & intParent1ID.ToString & _
                                  " AND tbl_QueueKeySets.SecondaryKeyID = " & intParent2ID.ToString & _
                                  " Order By TertiaryKey"

        End Select

        dr2 = db2.ExecuteReader(CommandType.Text, strSQLStatement)

        'Add Select Key
        strXML = "<keydata>" & _
                    "<text>{ Select Below }</text><value>0</value>" & _
                  "</keydata>"

        Dim strKey As String = ""
        Select Case intKeyLevel
            Case 1
                Do While dr2.Read
                    strKey = ""
                    ' Only the key text is checked for NULL. A NULL text gives an empty text
                    ' element, while a NULL ID makes CStr throw an InvalidCastException.
                    If Not IsDBNull(dr2("PrimaryKey")) Then
                        strKey = dr2("PrimaryKey")
                        strKey = XMLSafe(strKey)
                    End If

                    strXML &= "<keydata>" & _
                                "<text>" & strKey & "</text>" & _
                                "<value>" & CStr(dr2("PrimaryKeyID")) & "</value>" & _
                              "</keydata>"
                Loop
            Case 2
                Do While dr2.Read
                    strKey = ""
                    If Not IsDBNull(dr2("SecondaryKey")) Then
                        strKey = dr2("SecondaryKey")
                        strKey = XMLSafe(strKey)
                    End If

                    strXML &= "<keydata>" & _
                                "<text>" & strKey & "</text>" & _
                                "<value>" & CStr(dr2("SecondaryKeyID")) & "</value>" & _
                              "</keydata>"
                Loop
            Case 3
                Do While dr2.Read
                    strKey = ""
                    If Not IsDBNull(dr2("TertiaryKey")) Then
                        strKey = dr2("TertiaryKey")
                        strKey = XMLSafe(strKey)
                    End If

                    strXML &= "<keydata>" & _
                                "<text>" & strKey & "</text>" & _
                                "<value>" & CStr(dr2("TertiaryKeyID")) & "</value>" & _
                              "</keydata>"
                Loop
        End Select
        dr2.Close()
        dr2 = Nothing
        db2 = Nothing

        ' The result has a keys root holding keydata elements. For example, two primary keys give
        ' three entries including the prompt.
        strXML = "<keys>" & strXML & "</keys>"
        oXmlDoc.LoadXml(strXML)
        Return oXmlDoc

    End Function

#End Region

#Region " Priority "

    ''' <summary>
    ''' This method is used to return the due date and the priority level associated to the keyset or the priority passed in.
    ''' </summary>
    ''' <param name="intReqPriority">If Not 0 Then Calculate Date based on this priority.</param>
    ''' <param name="intQueueID">Queue ID associated to the request, used as criteria.</param>
    ''' <param name="intKey1">1st Key ID associated to the request, used as criteria.</param>
    ''' <param name="intKey2">2nd Key ID associated to the request, used as criteria.</param>
    ''' <param name="intKey3">3rd Key ID associated to the request, used as criteria.</param>
    ''' <param name="strCallLogDate">Call Log Date used to calc due date.</param>
    ''' <returns>XmlDocument</returns>
    ''' <remarks></remarks>
    <WebMethod(EnableSession:=True)>
    Public Function Priority(ByVal intReqPriority As Integer, ByVal intQueueID As Integer, ByVal intKey1 As Integer, ByVal intKey2 As Integer, ByVal intKey3 As Integer, ByVal strCallLogDate As String) As XmlDocument
        ' When intReqPriority is 0, the priority, message and template ID come from the keyset row
        ' matching the queue and all three keys. When it is non-zero, the caller's priority is
        ' used and no message or template is returned. Either way, a non-zero priority triggers a
        ' due date calculation from strCallLogDate.
        Dim strSQLStatement As String = String.Empty
        Dim intPriority As Integer = 0
        Dim intTemplateID As Integer = 0
        Dim xmlCallLoggedDueDate As String = String.Empty
        Dim strMessage As String = String.Empty
        Dim intSystemUserID As Integer = 0
        Dim oXmlDoc As New XmlDocument
        Dim strXML As String = String.Empty
        Dim dtmOutput As DateTime
        Dim oSystemTools As New AlreRen.belroLor.Library.SystemTools
        oSystemTools.ConnectionString = Me.strConnect

        'Initialize variables
        intPriority = 0
        intTemplateID = 0
        xmlCallLoggedDueDate = String.Empty
        strMessage = String.Empty


        'Get timezone information from the session object
        If Not IsNothing(Session("SYSTEM_USER")) Then
            'Instantiate date/time functions (needed to get current date/time and calculate next due date based on company time zone)
            Dim oDateTimeFunctions As New AlreRen.belroLor.Library.DateFormatTools(Me.strConnect, CType(Session("SYSTEM_USER"), ClientDetails).ClientID)

            'Get system user information from the session object
            intSystemUserID = CType(Session("SYSTEM_USER"), ClientDetails).SystemUserID
        End If

        If intReqPriority = 0 Then

            'Lookup Selected Keys Priority
            Dim dbPriority As New SqlDatabase(Me.strConnect)

            ' The match needs all three key IDs and the queue. Only the first row read is used.
            strSQLStatement = "SELECT Priority, Message, TemplateID " & _
                                    "FROM tbl_QueueKeySets " & _
                                    "WHERE PrimaryKeyID = " & intKey1.ToString & _
                                    " AND SecondaryKeyID = " & intKey2.ToString & _
                                    " AND TertiaryKeyID = " & intKey3.ToString & _
                                    " AND QueueID = " & intQueueID.ToString
            Dim drPriority As SqlDataReader = dbPriority.ExecuteReader(CommandType.Text, strSQLStatement)
            ' When no row matches, the priority stays 0, no due date is calculated, and dtmOutput
            ' keeps the default DateTime value, which is still written to tzcalldate.
            If drPriority.Read Then
                If Not IsDBNull(drPriority("Priority")) Then
                    intPriority = drPriority("Priority")
                Else
                    intPriority = 0
                End If
                If Not IsDBNull(drPriority("Message")) Then
                    strMessage = CType(drPriority("Message"), String).Trim
                Else
                    strMessage = ""
                End If
                If Not IsDBNull(drPriority("TemplateID")) Then
                    intTemplateID = CType(drPriority("TemplateID"), Integer)
                Else
                    intTemplateID = 0
                End If
            End If
            drPriority.Close()
            drPriority = Nothing
            dbPriority = Nothing

            'Calc due date based on call logged date in case we need user data fields from the
            ' call logged date at this stage in case user data fields located in different tables
            ' contain different information
            If intPriority <> 0 Then
                ' The string is converted to a date implicitly using the current culture. A string
                ' that cannot be parsed throws an InvalidCastException, which is not caught here.
                dtmOutput = strCallLogDate
                ' The returned due date text is placed unescaped into the duedate element.
                ' tzcalldate shows whatever value dtmOutput holds after this call.
                xmlCallLoggedDueDate = oSystemTools.CalcDueDate(intQueueID, intPriority, dtmOutput, oGlobalSettings.Region, intSystemUserID)
            End If
        Else
            intPriority = intReqPriority
            dtmOutput = strCallLogDate
            xmlCallLoggedDueDate = oSystemTools.CalcDueDate(intQueueID, intPriority, dtmOutput, oGlobalSettings.Region, intSystemUserID)
        End If

        oSystemTools = Nothing

        'Strip special chars
        strMessage = XMLSafe(strMessage)

        ' When intReqPriority is 0, priority and templateid come from the keyset row. When it is
        ' non-zero, templateid is 0 and the message is empty.
        strXML = "<prioritydata>" & _
                        "<priority>" & intPriority.ToString & "</priority>" & _
                        "<message>" & strMessage & "</message>" & _
                        "<templateid>" & intTemplateID.ToString & "</templateid>" & _
                        "<tzcalldate>" & dtmOutput & "</tzcalldate>" & _
                        "<duedate>" & xmlCallLoggedDueDate & "</duedate>" & _
                    "</prioritydata>"

        oXmlDoc.LoadXml(strXML)
        Return oXmlDoc

    End Function

    ''' <summary>
    ''' This method is used to return the priority levels based on the supplied queue id.
    ''' </summary>
    ''' <param name="intQueueID">Queue ID The list of priorities are associated too.</param>
    ''' <returns>XmlDocument</returns>
    ''' <remarks></remarks>
    <WebMethod()>
    Public Function PriorityList(ByVal intQueueID As Integer) As XmlDocument
        Dim oXmlDoc As New XmlDocument
        Dim strXML As String = String.Empty
        Dim strValue As String = String.Empty
        Dim strText As String = String.Empty
        Dim strSQLStatement As String = String.Empty
        Dim db2 As New SqlDatabase(strConnect)
        Dim dr2 As SqlDataReader

        ' Lists every row of tbl_Priority and labels it with this queue's DisplayLabel through a
        ' correlated subquery. The subquery errors in SQL Server if a queue has more than one
        ' tbl_QueueDueDates row for the same PriorityID.
        strSQLStatement = "SELECT tbl_Priority.PriorityID, (Select tbl_QueueDueDates.DisplayLabel From tbl_QueueDueDates Where QueueID = " & _
                            intQueueID.ToString & " And PriorityID = tbl_Priority.PriorityID) AS DisplayLabel From tbl_Priority Order By tbl_Priority.PriorityID"

        dr2 = db2.ExecuteReader(CommandType.Text, strSQLStatement)

        strXML = ""

        Do While dr2.Read
            strValue = ""
            strText = ""
            If Not IsDBNull(dr2("PriorityID")) Then strValue = dr2("PriorityID")
            ' The text is "ID label" when a label exists, for example "3 High", and falls back to
            ' just "3" when it does not.
            If Not IsDBNull(dr2("DisplayLabel")) Then
                strText = strValue & " " & CStr(dr2("DisplayLabel"))
                strText = XMLSafe(strText)
            Else
                strText = strValue
            End If

            ' Because the text falls back to the ID, in effect only rows with a NULL PriorityID
            ' are dropped. Unlike Assignment and Keys, no prompt entry is added.
            If Not strValue = "" And Not strText = "" Then
                strXML &= "<listdata>" & _
                        "<text>" & strText & "</text>" & _
                        "<value>" & strValue & "</value>" & _
                      "</listdata>"
            End If

        Loop

        dr2.Close()
        dr2 = Nothing

        ' When there are no priorities, the result is an empty prioritylist element.
        strXML = "<prioritylist>" & strXML & "</prioritylist>"
        oXmlDoc.LoadXml(strXML)

        Return oXmlDoc

    End Function

#End Region

#Region " Knowledgebase Publishing "

    ''' <summary>
    ''' This method is used to return publicly accessible Knowledgebase Articles associated to the supplied queue and key values.
    ''' </summary>
    ''' <param name="QueueID">Queue Associated to the Keyset. Integer</param>
    ''' <param name="Key1">Primary Key Value. Integer</param>
    ''' <param name="Key2">Secondary Key Value. Integer</param>
    ''' <param name="Key3">Tertiary Key Value. Integer</param>
    ''' <param name="MaxRecords">Maximum Number of Records to Return. Integer</param>
    ''' <param name="Weighting">Sort Data by Selected Determinate. Integer; 0 - Article Title, 1 - Most Recently Updated, 2 - Most Helpful Votes Cast.</param>
    ''' <returns>XmlDocument</returns>
    ''' <remarks></remarks>
    <WebMethod()>
    Public Function GetKBArticlesByQueueKeySetAsXML(ByVal QueueID As Integer, ByVal Key1 As Integer, ByVal Key2 As Integer, ByVal Key3 As Integer, ByVal MaxRecords As Integer, Weighting As Integer) As XmlDocument
        ' TOP(MaxRecords) with 0 returns no rows and therefore the NotFound marker, while a
        ' negative value makes SQL Server reject the query.
        Dim oXMLDOC As New XmlDocument
        Dim strXML As String = "<NewDataSet><NotFound /></NewDataSet>"
        Dim ds As DataSet
        Dim strSQL As String = String.Empty
        Dim db As New SqlDatabase(strConnect)

        ' The WHERE clause on tbl_kbkeysets columns drops the unmatched article rows that the
        ' RIGHT OUTER JOIN would otherwise keep. The YesVote subquery errors if an article has
        ' more than one tbl_kblog row.
        strSQL = "SELECT DISTINCT TOP(" & MaxRecords.ToString & ") dbo.tbl_kbarticles.ArticleID, dbo.tbl_kbarticles.ArticleNum, dbo.tbl_kbarticles.ArticleTitle, dbo.tbl_kbarticles.ArticleUpdate, " & _
                 "(SELECT ArticleYes AS YesVote FROM dbo.tbl_kblog WHERE (ArticleID = dbo.tbl_kbarticles.ArticleID)) AS YesVote " & _
                 "FROM dbo.tbl_kbkeysets RIGHT OUTER JOIN dbo.tbl_kbarticles ON dbo.tbl_kbkeysets.ArticleID = dbo.tbl_kbarticles.ArticleID " & _
                 "WHERE (dbo.tbl_kbkeysets.QueueID = " & QueueID.ToString & ") AND (dbo.tbl_kbkeysets.PrimaryKeyID = " & Key1.ToString & ") "

        ' A key of 0 acts as "any". Key3 is applied only when Key2 is positive, so Key2 0 with
        ' Key3 5 filters by queue and primary key alone.
        If Key2 > 0 Then
            strSQL &= "AND (dbo.tbl_kbkeysets.SecondaryKeyID = " & Key2.ToString & ") "
            If Key3 > 0 Then
                strSQL &= "AND (dbo.tbl_kbkeysets.TertiaryKeyID = " & Key3.ToString & ") "
            End If
        End If

        ' Only articles flagged for public access are returned.
        strSQL &= " AND dbo.tbl_kbarticles.EnablePublicAccess = 1"

        ' Unknown weighting values fall back to ordering by title, the same as 0.
        Select Case Weighting
            Case 0
                strSQL &= " ORDER BY ArticleTitle"
            Case 1
                strSQL &= " ORDER BY ArticleUpdate DESC"
            Case 2
                strSQL &= " ORDER BY YesVote DESC"
            Case Else
                strSQL &= " ORDER BY ArticleTitle"
        End Select

        ds = db.ExecuteDataSet(CommandType.Text, strSQL)

        ' As in GetStatesByCountry, both outcomes share the NewDataSet root.
        If ds.Tables(0).Rows.Count > 0 Then
            strXML = ds.GetXml
        End If

        oXMLDOC.LoadXml(strXML)
        Return oXMLDOC
    End Function

    ''' <summary>
    ''' This method is used to return Knowledgebase Articles associated to the supplied queue and key values.
    ''' </summary>
    ''' <param name="QueueID">Queue Associated to the Keyset. Integer</param>
    ''' <param name="Key1">Primary Key Value. Integer</param>
    ''' <param name="Key2">Secondary Key Value. Integer</param>
    ''' <param name="Key3">Tertiary Key Value. Integer</param>
    ''' <param name="MaxRecords">Maximum Number of Records to Return. Integer</param>
    ''' <param name="Weighting">Not used.</param>
    ''' <returns>JSON String</returns>
    ''' <remarks></remarks>
    <WebMethod(), Script.Services.ScriptMethod(ResponseFormat:=Script.Services.ResponseFormat.Json)>
    Public Function GetKBArticlesByQueueKeySetAsString(ByVal QueueID As Integer, ByVal Key1 As Integer, ByVal Key2 As Integer, ByVal Key3 As Integer, ByVal MaxRecords As Integer, Weighting As Integer) As String
        Dim oXMLDOC As New XmlDocument
        Dim strSQL As String = String.Empty

        ' Unlike the XML version, all three keys must match exactly, with no public-access filter
        ' and no ordering. Key2 0 matches only keyset rows whose SecondaryKeyID is 0. Weighting is
        ' not read.
        strSQL = "SELECT DISTINCT TOP(" & MaxRecords.ToString & ") dbo.tbl_kbarticles.ArticleID, dbo.tbl_kbarticles.ArticleNum, dbo.tbl_kbarticles.ArticleTitle " & _
                 "FROM dbo.tbl_kbkeysets RIGHT OUTER JOIN dbo.tbl_kbarticles ON dbo.tbl_kbkeysets.ArticleID = dbo.tbl_kbarticles.ArticleID " & _
                 "WHERE (dbo.tbl_kbkeysets.QueueID = " & QueueID.ToString & ") AND (dbo.tbl_kbkeysets.PrimaryKeyID = " & Key1.ToString & ") AND (dbo.tbl_kbkeysets.SecondaryKeyID = " & Key2.ToString & ") AND (dbo.tbl_kbkeysets.TertiaryKeyID = " & Key3.ToString & ")"

        Dim ds As DataSet = New Microsoft.Practices.EnterpriseLibrary.Data.Sql.SqlDatabase(strConnect).ExecuteDataSet(CommandType.Text, strSQL)

        Dim strArticles As String = String.Empty
        Dim strArticle As String = String.Empty
        Dim i As Integer = 0
        Dim intArticleID As Integer = 0
        Dim strArticleNum As String = String.Empty
        Dim strArticleTitle As String = String.Empty

        ' The JSON is assembled by hand, with each name and value passed through Serialize so
        ' quotes, backslashes and control characters are escaped as JSON string literals.
        Dim s As New System.Web.Script.Serialization.JavaScriptSerializer()

        For i = 0 To ds.Tables(0).Rows.Count - 1

            intArticleID = 0
            strArticleNum = String.Empty
            strArticleTitle = String.Empty

            ' NULL columns fall back to 0 or an empty string instead of failing the row.
            If Not IsDBNull(ds.Tables(0).Rows(i).Item("ArticleID")) Then intArticleID = ds.Tables(0).Rows(i).Item("ArticleID")
            If Not IsDBNull(ds.Tables(0).Rows(i).Item("ArticleNum")) Then strArticleNum = ds.Tables(0).Rows(i).Item("ArticleNum")
            If Not IsDBNull(ds.Tables(0).Rows(i).Item("ArticleTitle")) Then strArticleTitle = ds.Tables(0).Rows(i).Item("ArticleTitle")


            ' ArticleID is serialised from its string form, so the client receives a string. For
            ' example, ID 42 appears as "ArticleID": "42".
            strArticle = "{" & s.Serialize("ArticleID") & ": " & s.Serialize(intArticleID.ToString) & ", " & s.Serialize("ArticleNum") & ": " & s.Serialize(strArticleNum) & ", " & s.Serialize("ArticleTitle") & ": " & s.Serialize(strArticleTitle) & "}"

            ' Articles are joined with ", ", with no leading comma before the first one.
            If strArticles = String.Empty Then
                strArticles = strArticle
            Else
                strArticles &= ", " & strArticle
            End If
        Next

        ' The result is {"Data": [ … ]}, or {"Data": []} when nothing matched. The Json response
        ' format then serialises this returned string as a JSON string value.
        strArticles = "{" & Chr(34) & "Data" & Chr(34) & ": [" & strArticles & "]}"

        Return strArticles
    End Function

    ''' <summary>
    ''' Escapes text for XML element content. It has no WebMethod attribute, so it is not exposed as
    ''' a service operation. The ampersand must be replaced first. Otherwise, the "&amp;lt;" and
    ''' "&amp;gt;" produced below would become "&amp;amp;lt;" and "&amp;amp;gt;". For example,
    ''' "a&lt;b&amp;c" becomes "a&amp;lt;b&amp;amp;c". Quotes are left unchanged, which suits
    ''' element text but not attribute values.
    ''' </summary>
    Public Function XMLSafe(ByVal strTextData As String) As String
        strTextData = Replace(strTextData, "&", "&amp;") 'Ampersand
        strTextData = Replace(strTextData, ">", "&gt;") 'Greater then
        strTextData = Replace(strTextData, "<", "&lt;") 'Less Then
        Return strTextData
    End Function

#End Region

End Class
