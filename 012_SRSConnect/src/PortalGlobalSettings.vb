' Loads one portal instance's configuration rows from the tbl_PortalSettings table into shared
' fields and exposes them through properties. The caller sets ConnectionString, then calls
' LoadGlobalSettings with an instance number. LoadGlobalSettings reads every active row for that
' instance in ID order and passes each row's name, type code and four raw values to
' SetPropertyValue. SetPropertyValue turns the raw text into a boolean, integer or string
' according to the type code, using BuildConnectionString for the two connection types, and stores
' the result in the field chosen by the lower-cased setting name. Because every field is Shared, a
' load through one instance is seen by every instance of the class in the process.
Imports System.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Web

Public Class PortalGlobalSettings
    ''' <summary>
    ''' Every backing field is Shared while the properties are instance members, so all
    ''' PortalGlobalSettings objects read one common set of values. A field keeps whatever it held
    ''' before if its setting row is absent, inactive or unrecognised. On first use that is the type
    ''' default: 0, False, or Nothing for strings.
    ''' </summary>
    Private Shared strConnectionString As String
    Private Shared strClientValidationConnectionString As String
    Private Shared intSiteID As Integer
    ''' <summary>
    ''' Assigned at the start of LoadGlobalSettings, before the query runs, so it reflects the last
    ''' requested instance even when that load fails.
    ''' </summary>
    Private Shared intInstanceID As Integer
    Private Shared intDefaultLanguageID As Integer
    Private Shared strSiteURL As String
    Private Shared strAppTitle As String
    Private Shared strCompanyName As String
    Private Shared intClientValidationMode As Integer
    Private Shared strClientValidationQuery As String
    Private Shared blnClientValidationVersaCRM As Boolean
    Private Shared strClientReminderQuery As String
    Private Shared strClientAliasEmailQuery As String
    Private Shared blnRemoveDomainFromUsername As Boolean
    Private Shared blnAllowSecondaryRequestor As Boolean
    Private Shared blnApplyQueueRestrictions As Boolean
    Private Shared strAllowedQueues As String
    Private Shared strClientDomain As String
    Private Shared blnEnableTasks As Boolean
    Private Shared blnEnableApprovals As Boolean
    Private Shared blnEnableKB As Boolean
    Private Shared blnEnableDocuments As Boolean
    Private Shared blnEnableCalendar As Boolean
    Private Shared blnEnableForms As Boolean
    Private Shared blnEnableHotNews As Boolean
    Private Shared intHotNewsQueueID As Integer
    Private Shared blnEnableCallComments As Boolean
    Private Shared blnShowCallComments As Boolean
    Private Shared blnShowCorrespondenceHistory As Boolean
    Private Shared blnEnableEmailSent As Boolean
    Private Shared blnEnableDDPCNotification As Boolean
    Private Shared blnEnableResolveAndClose As Boolean
    Private Shared blnEnableFaxSent As Boolean
    Private Shared blnEnableServiceCatalogue As Boolean
    Private Shared blnEnableDashboard As Boolean
    Private Shared intDefaultDashboardID As Integer
    Private Shared blnEnableTaskComments As Boolean
    Private Shared blnShowTaskComments As Boolean
    Private Shared blnShowTaskCorrespondenceHistory As Boolean
    Private Shared blnCanManageProfile As Boolean
    Private Shared blnCheckBodyForHTML As Boolean
    Private Shared intNewCallTemplateID As Integer
    Private Shared strSysAdminEmail As String
    Private Shared intRegion As Integer
    Private Shared intPageSize As Integer
    Private Shared blnShowLogout As Boolean
    Private Shared strCorporateLogo As String
    Private Shared blnEmailToDB As Boolean
    Private Shared strUploadPath As String
    Private Shared strMailServer As String
    Private Shared intSMTPPort As Integer
    Private Shared intSMTPTimeout As Integer
    Private Shared blnSMTPAuthentication As Boolean
    Private Shared strSMTPAccount As String
    Private Shared strSMTPPassword As String
    Private Shared blnSMTPSSL As Boolean
    Private Shared strMailTo As String
    Private Shared strMailFrom As String
    Private Shared strMailSubject As String
    Private Shared intPasswordReminderTemplateID As Integer
    Private Shared intWelcomeTemplateID As Integer
    Private Shared blnApplyCustomRoutingRules As Boolean
    ''' <summary>
    ''' Held as an Integer rather than a Boolean, so it is filled only by a row whose type puts a
    ''' number into the integer local in SetPropertyValue.
    ''' </summary>
    Private Shared intEnableChat As Integer
    Private Shared strAssignToOrganizationGUID As String
    Private Shared strDomainRestriction As String
    Private Shared blnAllowSignup As Boolean
    ''' <summary>
    ''' Integer-valued like EnableChat: a numeric-typed row fills it, and any other type stores 0.
    ''' </summary>
    Private Shared intAppendTaskNotes As Integer
    Private Shared strWelcomeNote As String
    Private Shared strHomeLoginNote As String
    Private Shared blnEnableAssets As Boolean

    ''' <summary>
    ''' The only writable property and the only value not read from the settings table. It must be
    ''' assigned before LoadGlobalSettings, which opens its SqlDatabase with this value. Because the
    ''' field is Shared, setting it through one instance changes it for all.
    ''' </summary>
    Public Property ConnectionString As String
        Get
            Return strConnectionString
        End Get
        Set(value As String)
            strConnectionString = value
        End Set
    End Property

    ''' <summary>
    ''' Holds the BuildConnectionString result only when the clientvalidationconnectionstring row
    ''' has the clientvalidationdb type. A text-typed row stores its trimmed Value1 as given, and
    ''' types that fill no string store an empty string.
    ''' </summary>
    Public ReadOnly Property ClientValidationConnectionString As String
        Get
            Return strClientValidationConnectionString
        End Get
    End Property

    Public ReadOnly Property SiteID As Integer
        Get
            Return intSiteID
        End Get
    End Property

    ''' <summary>
    ''' Reports the argument of the most recent LoadGlobalSettings call, whether or not that load
    ''' succeeded.
    ''' </summary>
    Public ReadOnly Property InstanceID As Integer
        Get
            Return intInstanceID
        End Get
    End Property

    Public ReadOnly Property DefaultLanguageID As Integer
        Get
            Return intDefaultLanguageID
        End Get
    End Property

    Public ReadOnly Property SiteURL As String
        Get
            Return strSiteURL
        End Get
    End Property

    Public ReadOnly Property AppTitle() As String
        Get
            Return strAppTitle
        End Get
    End Property

    Public ReadOnly Property CompanyName() As String
        Get
            Return strCompanyName
        End Get
    End Property

    Public ReadOnly Property ClientValidationMode() As Integer
        Get
            Return intClientValidationMode
        End Get
    End Property

    Public ReadOnly Property ClientValidationQuery As String
        Get
            Return strClientValidationQuery
        End Get
    End Property

    Public ReadOnly Property ClientValidationVersaCRM As Boolean
        Get
            Return blnClientValidationVersaCRM
        End Get
    End Property

    Public ReadOnly Property ClientReminderQuery As String
        Get
            Return strClientReminderQuery
        End Get
    End Property

    Public ReadOnly Property ClientAliasEmailQuery As String
        Get
            Return strClientAliasEmailQuery
        End Get
    End Property

    Public ReadOnly Property RemoveDomainFromUsername As Boolean
        Get
            Return blnRemoveDomainFromUsername
        End Get
    End Property

    Public ReadOnly Property AllowSecondaryRequestor() As Boolean
        Get
            Return blnAllowSecondaryRequestor
        End Get
    End Property

    Public ReadOnly Property ApplyQueueRestrictions() As Boolean
        Get
            Return blnApplyQueueRestrictions
        End Get
    End Property

    ''' <summary>
    ''' Taken from the string local, so a text row gives its Value1. An sqlcustomqueue row gives its
    ''' Value1 only when that value is not numeric.
    ''' </summary>
    Public ReadOnly Property AllowedQueues As String
        Get
            Return strAllowedQueues
        End Get
    End Property

    Public ReadOnly Property ClientDomain As String
        Get
            Return strClientDomain
        End Get
    End Property

    Public ReadOnly Property EnableTasks As Boolean
        Get
            Return blnEnableTasks
        End Get
    End Property

    Public ReadOnly Property EnableApprovals As Boolean
        Get
            Return blnEnableApprovals
        End Get
    End Property

    Public ReadOnly Property EnableKB As Boolean
        Get
            Return blnEnableKB
        End Get
    End Property

    Public ReadOnly Property EnableDocuments As Boolean
        Get
            Return blnEnableDocuments
        End Get
    End Property

    Public ReadOnly Property EnableCalendar As Boolean
        Get
            Return blnEnableCalendar
        End Get
    End Property

    Public ReadOnly Property EnableForms As Boolean
        Get
            Return blnEnableForms
        End Get
    End Property

    Public ReadOnly Property EnableHotNews As Boolean
        Get
            Return blnEnableHotNews
        End Get
    End Property

    ''' <summary>
    ''' Taken from the integer local, so a numeric row or a numeric sqlcustomqueue value fills it.
    ''' Anything else leaves 0.
    ''' </summary>
    Public ReadOnly Property HotNewsQueueID As Integer
        Get
            Return intHotNewsQueueID
        End Get
    End Property

    Public ReadOnly Property EnableCallComments() As Boolean
        Get
            Return blnEnableCallComments
        End Get
    End Property

    Public ReadOnly Property EnableServiceCatalogue As Boolean
        Get
            Return blnEnableServiceCatalogue
        End Get
    End Property

    Public ReadOnly Property EnableDashboard As Boolean
        Get
            Return blnEnableDashboard
        End Get
    End Property

    ''' <summary>
    ''' Exposed as DefaultDashboard and backed by the field set from the defaultdashboard row. It is
    ''' 0 when that row is missing or its Value1 is not numeric.
    ''' </summary>
    Public ReadOnly Property DefaultDashboard() As Integer
        Get
            Return intDefaultDashboardID
        End Get
    End Property

    Public ReadOnly Property ShowCallComments As Boolean
        Get
            Return blnShowCallComments
        End Get
    End Property

    Public ReadOnly Property ShowCorrespondenceHistory As Boolean
        Get
            Return blnShowCorrespondenceHistory
        End Get
    End Property

    Public ReadOnly Property EnableEmailSent As Boolean
        Get
            Return blnEnableEmailSent
        End Get
    End Property

    Public ReadOnly Property EnableDDPCNotification As Boolean
        Get
            Return blnEnableDDPCNotification
        End Get
    End Property

    Public ReadOnly Property EnableResolveAndClose As Boolean
        Get
            Return blnEnableResolveAndClose
        End Get
    End Property

    Public ReadOnly Property EnableFaxSent As Boolean
        Get
            Return blnEnableFaxSent
        End Get
    End Property

    Public ReadOnly Property EnableTaskComments As Boolean
        Get
            Return blnEnableTaskComments
        End Get
    End Property

    Public ReadOnly Property ShowTaskComments As Boolean
        Get
            Return blnShowTaskComments
        End Get
    End Property

    Public ReadOnly Property ShowTaskCorrespondenceHistory As Boolean
        Get
            Return blnShowTaskCorrespondenceHistory
        End Get
    End Property

    Public ReadOnly Property CanManageProfile As Boolean
        Get
            Return blnCanManageProfile
        End Get
    End Property

    Public ReadOnly Property CheckBodyForHTML As Boolean
        Get
            Return blnCheckBodyForHTML
        End Get
    End Property

    Public ReadOnly Property NewCallTemplateID As Integer
        Get
            Return intNewCallTemplateID
        End Get
    End Property

    Public ReadOnly Property SysAdminEmail As String
        Get
            Return strSysAdminEmail
        End Get
    End Property

    Public ReadOnly Property Region As Integer
        Get
            Return intRegion
        End Get
    End Property

    ''' <summary>
    ''' Holds 0 when no pagesize row is loaded or its Value1 is not numeric.
    ''' </summary>
    Public ReadOnly Property PageSize As Integer
        Get
            Return intPageSize
        End Get
    End Property

    Public ReadOnly Property ShowLogout As Boolean
        Get
            Return blnShowLogout
        End Get
    End Property

    Public ReadOnly Property CorporateLogo As String
        Get
            Return strCorporateLogo
        End Get
    End Property

    Public ReadOnly Property EmailToDB() As Boolean
        Get
            Return blnEmailToDB
        End Get
    End Property

    Public ReadOnly Property UploadPath() As String
        Get
            Return strUploadPath
        End Get
    End Property

    Public ReadOnly Property MailServer As String
        Get
            Return strMailServer
        End Get
    End Property

    ''' <summary>
    ''' Like the other integer settings, this holds 0 unless a numeric smtpport row was loaded.
    ''' </summary>
    Public ReadOnly Property SMTPPort As Integer
        Get
            Return intSMTPPort
        End Get
    End Property

    Public ReadOnly Property SMTPTimeout As Integer
        Get
            Return intSMTPTimeout
        End Get
    End Property

    Public ReadOnly Property SMTPAuthentication As Boolean
        Get
            Return blnSMTPAuthentication
        End Get
    End Property

    Public ReadOnly Property SMTPAccount As String
        Get
            Return strSMTPAccount
        End Get
    End Property

    ''' <summary>
    ''' Returns the trimmed Value1 of the smtppassword row, so leading or trailing spaces stored
    ''' with a password are not kept.
    ''' </summary>
    Public ReadOnly Property SMTPPassword As String
        Get
            Return strSMTPPassword
        End Get
    End Property

    Public ReadOnly Property SMTPSSL As Boolean
        Get
            Return blnSMTPSSL
        End Get
    End Property


    Public ReadOnly Property MailTo As String
        Get
            Return strMailTo
        End Get
    End Property

    Public ReadOnly Property MailFrom As String
        Get
            Return strMailFrom
        End Get
    End Property

    Public ReadOnly Property MailSubject As String
        Get
            Return strMailSubject
        End Get
    End Property

    Public ReadOnly Property PasswordReminderTemplateID As Integer
        Get
            Return intPasswordReminderTemplateID
        End Get
    End Property

    Public ReadOnly Property WelcomeTemplateID As Integer
        Get
            Return intWelcomeTemplateID
        End Get
    End Property

    Public ReadOnly Property ApplyCustomRoutingRules As Boolean
        Get
            Return blnApplyCustomRoutingRules
        End Get
    End Property

    ''' <summary>
    ''' Set only from the integer local, so a boolean-typed enablechat row whose value is 'True'
    ''' still stores 0.
    ''' </summary>
    Public ReadOnly Property EnableChat As Integer
        Get
            Return intEnableChat
        End Get
    End Property

    Public ReadOnly Property AssignToOrganizationGUID As String
        Get
            Return strAssignToOrganizationGUID
        End Get
    End Property

    Public ReadOnly Property DomainRestriction As String
        Get
            Return strDomainRestriction
        End Get
    End Property

    Public ReadOnly Property AllowSignup As Boolean
        Get
            Return blnAllowSignup
        End Get
    End Property

    Public ReadOnly Property AppendTaskNotes As Integer
        Get
            Return intAppendTaskNotes
        End Get
    End Property

    Public ReadOnly Property WelcomeNote As String
        Get
            Return strWelcomeNote
        End Get
    End Property

    Public ReadOnly Property HomeLoginNote As String
        Get
            Return strHomeLoginNote
        End Get
    End Property

    Public ReadOnly Property EnableAssets As Boolean
        Get
            Return blnEnableAssets
        End Get
    End Property


    ''' <summary>
    ''' Returns True when the query and every row were processed without an exception, and False
    ''' otherwise. Settings applied before an exception stay in place, so a False result can leave a
    ''' partly updated set of values.
    ''' </summary>
    Public Function LoadGlobalSettings(ByVal InstanceID As Integer) As Boolean
        Dim blnReturn As Boolean = True
        Dim MyDataset As New DataSet
        Dim strSQL As String = String.Empty
        Dim strName As String = String.Empty
        Dim strValue1 As String = String.Empty
        Dim strValue2 As String = String.Empty
        Dim strValue3 As String = String.Empty
        Dim strValue4 As String = String.Empty
        Dim intTypeID As Integer = 0
        Dim intCount As Integer = 0

        ' Recorded before the Try block, so InstanceID reports this argument even if the
        ' connection or the query fails.
        intInstanceID = InstanceID

        Try
            ' Uses the Shared connection string. Any failure creating the database object, opening
            ' it or running the query is caught below and becomes a False result.
            Dim db As New SqlDatabase(strConnectionString)

            'Load Database:
            strSQL = "SELECT ID, Name, Description, TypeID, Value1, Value2, Value3, Value4 FROM tbl_PortalSettings WITH (NOLOCK) WHERE InstanceID = " + InstanceID.ToString + " AND Status = 1 ORDER BY ID"

            ' The instance number is an Integer turned into text, so the filter is a plain numeric
            ' literal. Only rows with Status = 1 are read. ORDER BY ID fixes the processing order:
            ' if two active rows share a name, the one with the higher ID is applied last and
            ' wins.
            MyDataset = db.ExecuteDataSet(CommandType.Text, strSQL)

            ' An empty result runs no iterations, returns True and leaves all fields as they were.
            ' The loop sits inside the Try, so an exception on one row ends the loop, skips every
            ' later row and makes the function return False.
            For intCount = 0 To MyDataset.Tables(0).Rows.Count - 1
                ' Rows with a null Name are skipped, because without a name there is no field to
                ' route them to.
                If Not IsDBNull(MyDataset.Tables(0).Rows(intCount)("Name")) Then
                    'Get the common information about this setting:
                    strName = MyDataset.Tables(0).Rows(intCount)("Name")

                    'Get the information markers:
                    If Not IsDBNull(MyDataset.Tables(0).Rows(intCount)("TypeID")) Then
                        ' A null TypeID becomes 0, which SetPropertyValue handles like any other
                        ' type code. If 0 matches no type, no local is filled and the named field
                        ' receives its type default.
                        intTypeID = MyDataset.Tables(0).Rows(intCount)("TypeID")
                    Else
                        intTypeID = 0
                    End If
                    If Not IsDBNull(MyDataset.Tables(0).Rows(intCount)("Value1")) Then
                        ' Null values become empty strings so SetPropertyValue can trim all four
                        ' without a null check. Value2 to Value4 matter only to the two
                        ' connection-string types.
                        strValue1 = MyDataset.Tables(0).Rows(intCount)("Value1")
                    Else
                        strValue1 = ""
                    End If
                    If Not IsDBNull(MyDataset.Tables(0).Rows(intCount)("Value2")) Then
                        strValue2 = MyDataset.Tables(0).Rows(intCount)("Value2")
                    Else
                        strValue2 = ""
                    End If
                    If Not IsDBNull(MyDataset.Tables(0).Rows(intCount)("Value3")) Then
                        strValue3 = MyDataset.Tables(0).Rows(intCount)("Value3")
                    Else
                        strValue3 = ""
                    End If
                    If Not IsDBNull(MyDataset.Tables(0).Rows(intCount)("Value4")) Then
                        strValue4 = MyDataset.Tables(0).Rows(intCount)("Value4")
                    Else
                        strValue4 = ""
                    End If

                    'Set the property based on the information that was inside of the database:
                    SetPropertyValue(strName, intTypeID, strValue1, strValue2, strValue3, strValue4)
                End If
            Next

        Catch ex As Exception
            ' The exception itself is discarded, and the False return is the only signal the
            ' caller gets.
            blnReturn = False
        End Try

        ' Runs after the Try, so the DataSet is disposed whether the load succeeded or not. If the
        ' query failed, this is still the empty DataSet created at declaration.
        MyDataset.Dispose()
        MyDataset = Nothing

        Return blnReturn
    End Function


    ''' <summary>
    ''' Converts one setting row in two passes. The first Select Case reads the type code and fills
    ''' at most one typed local from the trimmed values. The second picks a Shared field by the
    ''' lower-cased name and copies in the local that matches the field's type. Name and type must
    ''' agree: a Boolean field reads blnValue, so a row with that name but a numeric type stores
    ''' False. The function returns True even for unknown names or swallowed exceptions.
    ''' </summary>
    Private Function SetPropertyValue(ByVal strName As String, ByVal intTypeID As Integer, ByVal strValue1 As String, ByVal strValue2 As String, ByVal strValue3 As String, ByVal strValue4 As String) As Boolean
        ' Each typed local starts at its default, and that default is what a field receives when
        ' the row's type fills a different local.
        Dim blnValue As Boolean = False
        Dim strValue As String = ""
        Dim intValue As Integer = 0
        Dim datValue As Date = Nothing

        ' Every value is trimmed, passwords and connection parts included, so surrounding spaces
        ' in the table never reach a field or a connection string.
        strValue1 = strValue1.Trim
        strValue2 = strValue2.Trim
        strValue3 = strValue3.Trim
        strValue4 = strValue4.Trim

        Try
            Select Case intTypeID
                Case CrmConfig.SettingType.numeric
                    ' Non-numeric or empty text leaves intValue at 0. CInt rounds fractional text,
                    ' so '3.7' gives 4, and '2.5' gives 2 because VB rounds halves to even. Text
                    ' too large for an Integer, such as '3000000000', makes CInt throw. The empty
                    ' Catch then skips the name mapping, so the field keeps its previous value
                    ' instead of being reset.
                    If IsNumeric(strValue1) Then
                        intValue = CInt(strValue1)
                    End If
                Case CrmConfig.SettingType.text
                    strValue = strValue1
                Case CrmConfig.SettingType.boolean
                    ' Only 'TRUE' in any letter case, or exactly '1', gives True; 'yes', '0' or an
                    ' empty value leave False. For example, ' True ' is trimmed to 'True',
                    ' uppercased to 'TRUE' and sets True.
                    If strValue1.ToUpper = "TRUE" Then
                        blnValue = True
                    End If
                    If strValue1 = "1" Then
                        blnValue = True
                    End If
                Case CrmConfig.SettingType.dateandtime
                    If IsDate(strValue1) Then
                        datValue = strValue1
                    End If
                Case CrmConfig.SettingType.databaseconnection
                    ' Both connection types go through BuildConnectionString, which switches on
                    ' the same type code to choose the format. Value1 to Value4 act as server,
                    ' database, user name and password.
                    strValue = BuildConnectionString(intTypeID, strValue1, strValue2, strValue3, strValue4)
                Case CrmConfig.SettingType.clientvalidationdb
                    strValue = BuildConnectionString(intTypeID, strValue1, strValue2, strValue3, strValue4)
                Case CrmConfig.SettingType.sqlcustomqueue
                    ' A numeric Value1 fills only intValue and a non-numeric one only strValue, so
                    ' this type can feed either an Integer or a String field. For example, '12'
                    ' stores 12 into an Integer field but an empty string into a String field.
                    If IsNumeric(strValue1) Then
                        intValue = CInt(strValue1)
                    Else
                        strValue = strValue1
                    End If
            End Select

            ' Matching ignores case because the name is lowered before comparison. A name that
            ' matches no Case falls through and changes nothing.
            Select Case strName.ToLower
                Case "appendtasknotes"
                    intAppendTaskNotes = intValue
                Case "clientvalidationconnectionstring"
                    strClientValidationConnectionString = strValue
                Case "siteid"
                    intSiteID = intValue
                Case "siteurl"
                    strSiteURL = strValue
                Case "apptitle"
                    strAppTitle = strValue
                Case "companyname"
                    strCompanyName = strValue
                Case "clientvalidationmode"
                    intClientValidationMode = intValue
                Case "clientvalidationquery"
                    strClientValidationQuery = strValue
                Case "clientvalidationversacrm"
                    blnClientValidationVersaCRM = blnValue
                Case "clientreminderquery"
                    strClientReminderQuery = strValue
                Case "clientaliasemailquery"
                    strClientAliasEmailQuery = strValue
                Case "defaultdashboard"
                    intDefaultDashboardID = intValue
                Case "defaultlanguageid"
                    intDefaultLanguageID = intValue
                Case "removedomainfromusername"
                    blnRemoveDomainFromUsername = blnValue
                Case "allowsecondaryrequestor"
                    blnAllowSecondaryRequestor = blnValue
                Case "applycustomroutingrules"
                    blnApplyCustomRoutingRules = blnValue
                Case "applyqueuerestrictions"
                    blnApplyQueueRestrictions = blnValue
                Case "allowedqueues"
                    strAllowedQueues = strValue
                Case "clientdomain"
                    strClientDomain = strValue
                Case "enabletasks"
                    blnEnableTasks = blnValue
                Case "enableapprovals"
                    blnEnableApprovals = blnValue
                Case "enablekb"
                    blnEnableKB = blnValue
                Case "enabledocuments"
                    blnEnableDocuments = blnValue
                Case "enablecalendar"
                    blnEnableCalendar = blnValue
                Case "enableforms"
                    blnEnableForms = blnValue
                Case "enablehotnews"
                    blnEnableHotNews = blnValue
                ' Reads intValue, so either the numeric type or a numeric sqlcustomqueue value can
                ' set it.
                Case "hotnewsqueueid"
                    intHotNewsQueueID = intValue
                Case "enablecallcomments"
                    blnEnableCallComments = blnValue
                Case "enabledashboard"
                    blnEnableDashboard = blnValue
                Case "enableservicecatalogue"
                    blnEnableServiceCatalogue = blnValue
                Case "showcallcomments"
                    blnShowCallComments = blnValue
                Case "showcorrespondencehistory"
                    blnShowCorrespondenceHistory = blnValue
                Case "enabletaskcomments"
                    blnEnableTaskComments = blnValue
                Case "showtaskcomments"
                    blnShowTaskComments = blnValue
                Case "showtaskcorrespondencehistory"
                    blnShowTaskCorrespondenceHistory = blnValue
                Case "canmanageprofile"
                    blnCanManageProfile = blnValue
                Case "checkbodyforhtml"
                    blnCheckBodyForHTML = blnValue
                Case "newcalltemplateid"
                    intNewCallTemplateID = intValue
                Case "sysadminemail"
                    strSysAdminEmail = strValue
                Case "region"
                    intRegion = intValue
                Case "pagesize"
                    intPageSize = intValue
                Case "showlogout"
                    blnShowLogout = blnValue
                Case "corporatelogo"
                    strCorporateLogo = strValue
                Case "emailtodb"
                    blnEmailToDB = blnValue
                Case "uploadpath"
                    strUploadPath = strValue
                Case "mailserver"
                    strMailServer = strValue
                Case "smtpport"
                    intSMTPPort = intValue
                Case "smtptimeout"
                    intSMTPTimeout = intValue
                Case "smtpauthentication"
                    blnSMTPAuthentication = blnValue
                Case "smtpaccount"
                    strSMTPAccount = strValue
                Case "smtppassword"
                    strSMTPPassword = strValue
                Case "smtpssl"
                    blnSMTPSSL = blnValue
                Case "mailto"
                    strMailTo = strValue
                Case "mailfrom"
                    strMailFrom = strValue
                Case "mailsubject"
                    strMailSubject = strValue
                Case "passwordremindertemplateid"
                    intPasswordReminderTemplateID = intValue
                Case "homeloginnote"
                    strHomeLoginNote = strValue
                Case "welcomenote"
                    strWelcomeNote = strValue
                Case "welcometemplateid"
                    intWelcomeTemplateID = intValue
                ' Reads intValue, so the enablechat row needs a numeric type for its number to be
                ' kept.
                Case "enablechat"
                    intEnableChat = intValue
                Case "assigntoorganizationguid"
                    strAssignToOrganizationGUID = strValue
                Case "domainrestriction"
                    strDomainRestriction = strValue
                Case "allowsignup"
                    blnAllowSignup = blnValue
                Case "enableassets"
                    blnEnableAssets = blnValue
                Case "enableemailsent"
                    blnEnableEmailSent = blnValue
                Case "enableddpcnotification"
                    blnEnableDDPCNotification = blnValue
                Case "enableresolveandclose"
                    blnEnableResolveAndClose = blnValue
                Case "enablefaxsent"
                    blnEnableFaxSent = blnValue
            End Select

        Catch ex As Exception

        End Try

        ' The result carries no information. Failures show only as fields left unchanged or at
        ' their defaults.
        Return True
    End Function


    ''' <summary>
    ''' Builds one of two connection-string formats from server, database, user name and password,
    ''' chosen by the type code. databaseconnection gives an OLE DB string with provider=SQLOLEDB.1,
    ''' and clientvalidationdb gives a Server=/Database= string. Any other type code returns an
    ''' empty string. The type parameter is declared As String, so the Integer passed by
    ''' SetPropertyValue is converted to text on entry and back to a number for the Case
    ''' comparisons.
    ''' </summary>
    Public Function BuildConnectionString(ByVal intTypeID As String, ByVal strServer As String, ByVal strDatabase As String, ByVal strUsername As String, ByVal strPassword As String) As String
        Dim strConnection As String = String.Empty

        Select Case intTypeID
            Case CrmConfig.SettingType.databaseconnection
                ' Integrated security is used only when both user name and password equal 'SSPI'
                ' in any letter case. For example, user 'sspi', password 'SSPI', server 'srv' and
                ' database 'db' give 'provider=SQLOLEDB.1;data source=srv; initial
                ' catalog=db;Integrated Security=SSPI;'. If only one of them is 'SSPI', both go in
                ' literally as uid and pwd. And evaluates both sides, so both arguments must be
                ' non-null.
                If strUsername.ToUpper = "SSPI" And strPassword.ToUpper = "SSPI" Then
                    strConnection = "provider=SQLOLEDB.1;" & _
                                "data source=" & strServer & "; " & _
                                "initial catalog=" & strDatabase & ";" & _
                                "Integrated Security=SSPI;"
                Else
                    ' The SQL-login form ends with pwd and no trailing semicolon. Values are
                    ' concatenated exactly as received, so the user name and password become part
                    ' of the returned string.
                    strConnection = "provider=SQLOLEDB.1;" & _
                                   "data source=" & strServer & "; " & _
                                   "initial catalog=" & strDatabase & ";" & _
                                   "uid=" & strUsername & ";" & _
                                   "pwd=" & strPassword
                End If
            Case CrmConfig.SettingType.clientvalidationdb
                If strUsername.ToUpper = "SSPI" And strPassword.ToUpper = "SSPI" Then
                    ' The same SSPI rule in the second format: server 'srv', database 'db' and
                    ' SSPI credentials give 'Server=srv; Database=db;Integrated Security=SSPI;'.
                    strConnection = "Server=" & strServer & "; " & _
                                "Database=" & strDatabase & ";" & _
                                "Integrated Security=SSPI;"
                Else
                    ' Otherwise the credentials go in as uid and pwd. For example, user 'portal'
                    ' and password 'x' give 'Server=srv; Database=db;uid=portal;pwd=x'.
                    strConnection = "Server=" & strServer & "; " & _
                                   "Database=" & strDatabase & ";" & _
                                   "uid=" & strUsername & ";" & _
                                   "pwd=" & strPassword
                End If
        End Select

        ' An unrecognised type code reaches this point with the initial String.Empty, and
        ' SetPropertyValue stores that empty string.
        Return strConnection
    End Function

End Class
