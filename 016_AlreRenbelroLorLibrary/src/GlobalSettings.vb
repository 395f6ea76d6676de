Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

''' <summary>
''' Process-wide store for application settings and lookup tables. Every field except oUtils is
''' Shared, so all instances read and write the same values, and a load through any instance changes
''' what every other instance sees. Values come from tbl_ApplicationSettings and the label, status
''' and tag tables; nothing here writes back to the database.
''' </summary>
Public Class GlobalSettings

#Region " Private Variables "
    ''' <summary>
    ''' Must be set through ConnectionString before any load, because each loader builds a new
    ''' SqlDatabase from it.
    ''' </summary>
    Private Shared strConnectionString As String
    ''' <summary>
    ''' Shared, so a LoadSysSettings run through any instance zeroes it and then counts for every
    ''' instance. Only SetPropertyValue adds to it, one for each row whose conversion or assignment
    ''' throws. A row skipped for a NULL Name never counts. A row whose name matches no setting can
    ''' still count one if its Value1 overflows under TypeID 1 or 7, because the conversion runs
    ''' before the name is looked at.
    ''' </summary>
    Private Shared intLoadErrors As Integer

    ''' <summary>
    ''' Per instance, unlike every other field. Only an instance whose LoadGlobalSettings has run
    ''' has passed it the connection string.
    ''' </summary>
    Private oUtils As New utils1
    ''' <summary>
    ''' Written only by SetUserDetails, from the UserID of the object it is given. No settings row
    ''' names it, so reloading the table never changes or clears it.
    ''' </summary>
    Private Shared intUserID As Integer
    ''' <summary>
    ''' Nothing until SetUserDetails runs. Every instance reads this same object, so a later call
    ''' with another user replaces it for all of them at once.
    ''' </summary>
    Private Shared oUserDetails As UserDetails
    ''' <summary>
    ''' Comes from the "siteid" settings row, not from SetUserDetails, so it can be nonzero before
    ''' any user is set. It is an Integer, so only a row whose Value1 is numeric under TypeID 1 or 7
    ''' gives it a value other than 0.
    ''' </summary>
    Private Shared intSiteID As Integer
    ''' <summary>
    ''' Set by the "apptitle" row. With no such row it stays Nothing, so AppTitle can return
    ''' Nothing, and callers that call String methods on it must allow for that.
    ''' </summary>
    Private Shared strAppTitle As String
    ''' <summary>
    ''' Starts at 0. BuildConnectionString treats 0 like any value other than 1 or 2 and uses the
    ''' stored username and password as they are. Because the field is Shared and never reset, a
    ''' reload whose table lacks this row keeps the previous load's value for every connection row.
    ''' </summary>
    Private Shared intUNPWDEncryption As Integer
    ''' <summary>
    ''' A Boolean, so its row needs TypeID 3. Example: a TypeID 1 row with Value1 "1" puts 1 in
    ''' intValue and leaves blnValue False, so this field is set to False.
    ''' </summary>
    Private Shared blnRemoveDomainFromUsername As Boolean
    ''' <summary>
    ''' An Integer filled from the "crmmodule" row. Example: a TypeID 3 row with "TRUE" puts True in
    ''' blnValue, but this field receives intValue and becomes 0.
    ''' </summary>
    Private Shared intCRMModule As Integer
    ''' <summary>
    ''' Stored exactly as its row converts. Nothing here gives 0 a special meaning, and a missing or
    ''' non-numeric row also leaves 0, so a caller cannot tell those cases from a configured 0.
    ''' </summary>
    Private Shared intMaxContactsPerSearch As Integer
    Private Shared strCRMDSN As String
    Private Shared strVersaCRMContactLookupQuery As String
    Private Shared blnFormsModule As Boolean
    Private Shared strFCTDSN As String
    Private Shared blnAutoGenerateID As Boolean
    Private Shared blnUseGUID As Boolean
    Private Shared blnApplyCheckSum As Boolean
    Private Shared strOverrideKey As String
    ''' <summary>
    ''' Like the other DSN strings, this takes the built connection string from a TypeID 5 or 6 row
    ''' and the trimmed text from a TypeID 2 row. Under TypeID 7, a purely numeric Value1 goes to
    ''' intValue, so this field becomes "".
    ''' </summary>
    Private Shared strCheckListDSN As String
    Private Shared intOptionNum As Integer
    Private Shared intNumColumns As Integer
    Private Shared blnVersaAssets As Boolean
    Private Shared strVersaAssetsDSN As String
    Private Shared blnEnableMSSMS As Boolean
    ''' <summary>
    ''' Held as the trimmed text of its row. Its format is not checked when it loads, so any text,
    ''' including "", is accepted and replaces the earlier value.
    ''' </summary>
    Private Shared strVersaMenuLicenseKey As String
    Private Shared strWebMailURL As String
    Private Shared strSysAdminEmail As String
    Private Shared intAlertUnits As Integer
    ''' <summary>
    ''' Filled by the "refresh1" row. The digit is part of the name, so a row named "refresh"
    ''' matches no case and is ignored without counting an error.
    ''' </summary>
    Private Shared intRefresh1 As Integer
    Private Shared intRegion As Integer
    ''' <summary>
    ''' Holds only the "pagesize" row. SearchPageSize and CRMPageSize have rows of their own, so a
    ''' value here is not copied to them, and each stays 0 until its own row loads.
    ''' </summary>
    Private Shared intPageSize As Integer
    Private Shared blnFullScreen As Boolean
    Private Shared blnNotifyOnOpen As Boolean
    Private Shared blnNotifyOnClose As Boolean
    Private Shared intCallDefaultTab As Integer
    Private Shared intPreviewPane As Integer
    Private Shared blnReadingPane As Boolean
    Private Shared intDefaultSignature As Integer
    Private Shared intDefaultUpdateType As Integer
    Private Shared blnUpdateBodyCRTOBR As Boolean
    ''' <summary>
    ''' EmailResolveAndClose and EmailRequestors are Integers, so their rows need numeric text under
    ''' TypeID 1 or 7. A TypeID 3 row with "TRUE" sets them to 0.
    ''' </summary>
    Private Shared intEmailResolveAndClose As Integer
    Private Shared intEmailRequestors As Integer
    Private Shared blnEnableFax As Boolean
    Private Shared blnShowCallComments As Boolean
    Private Shared blnShowCorrespondenceHistory As Boolean
    Private Shared blnExpandGroups As Boolean
    Private Shared blnCurrentUserCalls As Boolean
    Private Shared intManualClientDetails As Integer
    Private Shared intUpdateContactModule As Integer
    Private Shared blnEnableDead As Boolean
    Private Shared blnSLALookup As Boolean
    Private Shared intBillingModule As Integer
    Private Shared intBillingPrompt As Integer
    ''' <summary>
    ''' Neighbouring settings differ in type: ForceCallDependencies is an Integer and
    ''' ForceCommentsOnClose a Boolean. If a row for one is given the other's TypeID, that field is
    ''' set to 0 or False.
    ''' </summary>
    Private Shared intForceCallDependencies As Integer
    Private Shared blnForceCommentsOnClose As Boolean
    Private Shared intShowPriorityLabel As Integer
    ''' <summary>
    ''' This and the child-override flag come from two distinct rows. Select Case compares whole
    ''' strings, so "priorityduedatechangedprompt" never matches the longer
    ''' "priorityduedatechangedpromptchildoverride" row, and each needs its own TypeID 3 entry.
    ''' </summary>
    Private Shared blnPriorityDueDateChangedPrompt As Boolean
    Private Shared blnPriorityDueDateChangedPromptChildOverride As Boolean
    Private Shared strCustomButtonBarXML As String
    Private Shared blnShowCustomButtonBar As Boolean
    Private Shared blnShowCallTools As Boolean
    Private Shared blnShowProblemTools As Boolean
    Private Shared intSearchModule As Integer
    Private Shared intKBSearchModule As Integer
    ''' <summary>
    ''' Each month count is an Integer from its own row. Nothing here checks its sign or range, so a
    ''' negative value such as "-3" is stored as read.
    ''' </summary>
    Private Shared intSearchPreMonth As Integer
    Private Shared intSearchPostMonth As Integer
    Private Shared intAssetSearchWithin As Integer
    ''' <summary>
    ''' Template IDs are plain Integers. Nothing here checks that a template with that ID exists,
    ''' and a missing or non-numeric row leaves 0.
    ''' </summary>
    Private Shared intWarrantyNotificationTemplateID As Integer
    Private Shared intWarrantyNotification As Integer
    Private Shared intContractNotificationTemplateID As Integer
    Private Shared intReminderUpdateTemplateID As Integer
    Private Shared intAddCommentsToSolution As Integer
    Private Shared strChartBaseURL As String
    Private Shared strCorporateLogo1 As String
    Private Shared strLexiconFile As String
    ''' <summary>
    ''' The three menu buttons are nine independent fields, each filled by its own row, such as
    ''' "menubutton1", "menubuttonlink1" and "menubuttontooltip1". Nothing checks that a button's
    ''' caption, link and tool tip load together, so any of them can be Nothing while the others
    ''' have values.
    ''' </summary>
    Private Shared strMenuButton1 As String
    Private Shared strMenuButtonLink1 As String
    Private Shared strMenuButtonToolTip1 As String
    Private Shared strMenuButton2 As String
    Private Shared strMenuButtonLink2 As String
    Private Shared strMenuButtonToolTip2 As String
    Private Shared strMenuButton3 As String
    Private Shared strMenuButtonLink3 As String
    Private Shared strMenuButtonToolTip3 As String
    Private Shared strContactModuleURL As String
    Private Shared strKBBaseURL As String
    Private Shared strKBArticlePrefix As String
    Private Shared blnMyHome As Boolean
    Private Shared strMyHomeNavigation As String
    Private Shared strMyHomeMain As String
    Private Shared strVIPTag As String
    ''' <summary>
    ''' VIPColor is stored as text and is not checked against any colour format when it loads.
    ''' </summary>
    Private Shared strVIPColor As String
    ''' <summary>
    ''' The CRM web service URL, user name, password and domain come from four separate rows. A
    ''' missing row leaves only its own field Nothing, and the others load normally.
    ''' </summary>
    Private Shared strCRMWebServiceURL As String
    Private Shared strCRMUserName As String
    Private Shared strCRMPassword As String
    Private Shared strCRMDomain As String
    ''' <summary>
    ''' The five proxy values come from five separate rows with no cross-check. A missing row leaves
    ''' its field Nothing while the others load normally.
    ''' </summary>
    Private Shared strProxyURL As String
    Private Shared strProxyPort As String
    Private Shared strProxyUsername As String
    Private Shared strProxyPassword As String
    Private Shared strProxyDomain As String
    Private Shared strSysServiceURL As String
    Private Shared strSysServiceUserName As String
    Private Shared strSysServicePassword As String
    Private Shared strSysServiceDomain As String
    ''' <summary>
    ''' Row names follow the property names, not the field names, and are matched in lower case.
    ''' This field is filled by the "sysservicetimeout" row.
    ''' </summary>
    Private Shared intSysServiceTimeOut As Integer
    Private Shared blnAppendTask As Boolean
    Private Shared blnApplyDefaultQueue As Boolean
    Private Shared strBCCAddress As String
    Private Shared blnCallEscalation As Boolean
    Private Shared blnTaskEscalation As Boolean
    Private Shared intCodeBase As Integer
    Private Shared intDefaultQueue As Integer
    Private Shared strErrorEmail As String
    Private Shared intMailFormat As Integer
    Private Shared blnMultiMailbox As Boolean
    Private Shared blnNotifyOwnerOnEmailUpdateFromRequestor As Boolean
    Private Shared blnOwnerIsCallWatcher As Boolean
    ''' <summary>
    ''' Stored as trimmed text. UNPWDEncryption is read only inside BuildConnectionString, so
    ''' mailbox, SMTP, fax, CRM and proxy passwords are kept exactly as their rows hold them and are
    ''' never passed through DecryptString.
    ''' </summary>
    Private Shared strMailboxPassword As String
    Private Shared strMailboxProfile As String
    Private Shared strMailServer As String
    Private Shared intMailServerTimeout As Integer
    Private Shared intMailboxPort As Integer
    Private Shared blnMailboxSSL As Boolean
    Private Shared intProcessMailBody As Integer
    Private Shared intRedirectQueue As Integer
    Private Shared strRedirectTag As String
    Private Shared intServiceRefresh As Integer
    Private Shared blnReOpenClosed As Boolean
    Private Shared intReplicationFrequency As Integer
    Private Shared strSMTPAccount As String
    Private Shared intSMTPAuthentication As Integer
    Private Shared blnSMTPLog As Boolean
    Private Shared strSMTPPassword As String
    ''' <summary>
    ''' 0 is also what a missing row, a non-numeric value or a row with the wrong TypeID gives. A
    ''' reader of SMTPRetries therefore cannot tell a configured 0 from an absent setting by this
    ''' value alone.
    ''' </summary>
    Private Shared intSMTPRetries As Integer
    Private Shared strSMTPServer As String
    ''' <summary>
    ''' Filled only by the "smtpserver2" row. It is a separate case from "smtpserver", so loading
    ''' one never fills the other.
    ''' </summary>
    Private Shared strSMTPServer2 As String
    Private Shared intSMTPPort As Integer
    ''' <summary>
    ''' 30 applies only until a "sqlcommandtimeout" row is read. A non-numeric value in that row
    ''' sets it to 0, not back to 30.
    ''' </summary>
    Private Shared intSQLCommandTimeout As Integer = 30
    ''' <summary>
    ''' Filled by the "tablerefresh" row. The name switch lowercases each row name, so the row can
    ''' be stored as "TableRefresh" or "TABLEREFRESH"; the capitals in the field and property names
    ''' place no rule on it.
    ''' </summary>
    Private Shared intTABLEREFRESH As Integer
    ''' <summary>
    ''' Kept as text. Nothing here checks that the folder exists or can be written when the setting
    ''' loads.
    ''' </summary>
    Private Shared strTempFolder As String
    ''' <summary>
    ''' Kept as text, not as a Date, and not checked to parse as a time when it loads.
    ''' </summary>
    Private Shared strTimeToReplicate As String
    Private Shared blnUpdateDueDateOnEmailUpdate As Boolean
    Private Shared blnUseMasterCounters As Boolean
    ''' <summary>
    ''' The eight call, task, problem and change request prefixes and suffixes each have their own
    ''' row. A purely numeric affix such as "100" must be stored with TypeID 2. Under TypeID 7 it
    ''' goes to intValue, and the String field becomes "".
    ''' </summary>
    Private Shared strCallTagPrefix As String
    Private Shared strCallTagSuffix As String
    Private Shared strTaskTagPrefix As String
    Private Shared strTaskTagSuffix As String
    Private Shared strProblemTagPrefix As String
    Private Shared strProblemTagSuffix As String
    Private Shared strChangeRequestTagPrefix As String
    Private Shared strChangeRequestTagSuffix As String
    Private Shared blnVersaSurveys As Boolean
    Private Shared strVersaSurveyDSN As String
    Private Shared strVersaSurveyURL As String
    Private Shared blnCallBillingReadOnly As Boolean
    Private Shared blnApplyCustomRoutingRules As Boolean
    Private Shared blnApplySurveyChecksum As Boolean
    Private Shared strActivationURL As String
    Private Shared intMaxLogFileSize As Integer
    ''' <summary>
    ''' DefaultCallType and DefaultCallTypeForEmail come from separate rows. Neither falls back to
    ''' the other when its own row is missing; it stays 0.
    ''' </summary>
    Private Shared intDefaultCallType As Integer
    Private Shared intDefaultCallTypeForEmail As Integer
    Private Shared blnEnforceClosureType As Boolean
    Private Shared intNotifyParentCall As Integer
    Private Shared intNotifyParentProblem As Integer
    Private Shared intNotifyParentChangeRequest As Integer
    Private Shared blnRestrictQueueAssignment As Boolean
    ''' <summary>
    ''' SMTPSSLTLS is an Integer while SMTPStartTLS below is a Boolean, so their rows need different
    ''' TypeIDs: numeric text under 1 or 7 for this one, and "TRUE" or "1" under 3 for the next. The
    ''' fax and CRM pairs follow the same split.
    ''' </summary>
    Private Shared intSMTPSSLTLS As Integer
    Private Shared blnSMTPStartTLS As Boolean
    ''' <summary>
    ''' The date header format and time zone are stored as text and are not validated when they
    ''' load.
    ''' </summary>
    Private Shared strSMTPDateHeaderFormat As String
    Private Shared strSMTPDateHeaderTimeZone As String
    ''' <summary>
    ''' The fax mail settings mirror the main SMTP ones but come from separate rows. No fax field
    ''' falls back to its SMTP counterpart when its own row is missing; it keeps 0, False or
    ''' Nothing.
    ''' </summary>
    Private Shared intFaxCodeBase As Integer
    Private Shared strFaxSMTPServer As String
    Private Shared intFaxSMTPPort As Integer
    Private Shared intFaxSMTPAuthentication As Integer
    Private Shared strFaxSMTPAccount As String
    Private Shared strFaxSMTPPassword As String
    Private Shared strFaxSMTPFrom As String
    Private Shared strFaxAddressPrefix As String
    Private Shared strFaxAddressSuffix As String
    Private Shared intFaxFormat As Integer
    Private Shared intFaxEncoding As Integer
    Private Shared blnFaxSendAsAttachment As Boolean
    Private Shared intFaxSMTPSSLTLS As Integer
    Private Shared blnFaxSMTPStartTLS As Boolean
    Private Shared intMailOutProtocol As Integer
    Private Shared intMailBoxProtocol As Integer
    Private Shared intMailboxAuthMode As Integer
    Private Shared blnContactLookup As Boolean
    Private Shared strContactLookupDSN As String
    ''' <summary>
    ''' The lookup queries are stored as trimmed text. They are not checked or run when they load,
    ''' so a malformed query shows up only where a caller uses it.
    ''' </summary>
    Private Shared strContactLookupQuery As String
    Private Shared strDomainLookupQuery As String
    Private Shared blnEmailEmbeddedObjects As Boolean
    Private Shared blnCheckEmailXML As Boolean
    Private Shared intMaxDownloadRetries As Integer
    Private Shared blnEnableDefaultTags As Boolean
    Private Shared strCustomCallTagPrefix As String
    Private Shared strCustomCallTagSuffix As String
    Private Shared strCustomTaskTagPrefix As String
    Private Shared strCustomTaskTagSuffix As String
    Private Shared intAttMode As Integer
    Private Shared strDefaultInvalidSubject As String
    Private Shared blnRouteCcAsTo As Boolean
    Private Shared blnCheckUpdatesOnStartup As Boolean
    Private Shared strVersaSRSURL As String
    Private Shared strVersaSRSImageViewerURL As String
    Private Shared blnVersaChat As Boolean
    Private Shared blnVersaChatLogCallOnClosure As Boolean
    Private Shared blnDeadNoPrompt As Boolean
    Private Shared intMapAPIMethod As Integer
    Private Shared strMapAPIKey As String
    Private Shared strFacebookAuthAPIKey As String
    Private Shared strGoogleAuthAPIKey As String
    Private Shared intPasswordResetTemplateID As Integer
    Private Shared intSplashDuration As Integer
    Private Shared intSearchPageSize As Integer
    Private Shared strDefaultStateName As String
    Private Shared strDefaultCountryName As String
    Private Shared intDefaultCRMSecurityProfileID As Integer
    Private Shared intDefaultCRMView As Integer
    Private Shared intCRMPageSize As Integer
    Private Shared intNumClassificationLevel As Integer
    Private Shared blnEnableCustomControls As Boolean
    ''' <summary>
    ''' The CRM mail settings are a third independent set beside the main and fax ones. Each is
    ''' filled by a row whose name starts with "crm", such as "crmsmtpport" or "crmmailssl".
    ''' </summary>
    Private Shared strCRMSMTPAddress As String
    Private Shared strCRMSMTPServer As String
    Private Shared intCRMSMTPPort As Integer
    Private Shared intCRMSMTPSSLTLS As Integer
    Private Shared blnCRMSMTPStartTLS As Boolean
    Private Shared intCRMSMTPTimeout As Integer
    Private Shared intCRMSMTPAuthentication As Integer
    Private Shared strCRMSMTPAccount As String
    Private Shared strCRMSMTPPassword As String
    Private Shared intCRMSMTPRetries As Integer
    Private Shared strCRMMailServer As String
    Private Shared intCRMMailPort As Integer
    Private Shared blnCRMMailSSL As Boolean
    Private Shared intCRMMailTimeout As Integer
    Private Shared intCRMMailAuthentication As Integer
    Private Shared strCRMMailboxAccount As String
    Private Shared strCRMMailboxPassword As String
    Private Shared intCRMContactSearchWithin As Integer
    Private Shared intCRMOrganizationSearchWithin As Integer
    Private Shared blnEnableTagRoutingRules As Boolean
    Private Shared blnShowTutorialOnStartup As Boolean
    Private Shared intDefaultTutorial As Integer
    ''' <summary>
    ''' Fiscal start and end are kept as text, not Dates. Any text is accepted, and nothing here
    ''' checks that either value parses or that the start comes before the end.
    ''' </summary>
    Private Shared strFiscalStart As String
    Private Shared strFiscalEnd As String
    Private Shared intLogFilesRetentionDays As Integer
    Private Shared blnEnableCustomViews As Boolean
    Private Shared blnPriorityEscalation As Boolean
    Private Shared blnUserAccessAudit As Boolean
    Private Shared strCustomFooterMenuXML As String
    Private Shared blnExtendedSubjectTagCheck As Boolean
    Private Shared blnEnableAnnouncements As Boolean
    Private Shared blnRenderEMLAttachments As Boolean
    ''' <summary>
    ''' The explicit False equals the default a Boolean field gets anyway. The field becomes True
    ''' only when an "enablecustomscripts" row with TypeID 3 holds "TRUE" or "1".
    ''' </summary>
    Private Shared blnEnableCustomScripts As Boolean = False
    ''' <summary>
    ''' These start as False, "" and 0. String fields declared without an initializer are Nothing
    ''' until a row sets them, so their properties can return Nothing when the table has no matching
    ''' row.
    ''' </summary>
    Private Shared strEWSTimezone As String = String.Empty
    ''' <summary>
    ''' Filled by the "databasetimezone" row, which follows the property name DatabaseTimezone
    ''' rather than this field's name.
    ''' </summary>
    Private Shared strDBTimezone As String = String.Empty
    Private Shared intEWSExchangeVersion As Integer = 0
    Private Shared intWeeksAvailableInTimesheet As Integer
    Private Shared blnTaskEmailUpdateParent As Boolean

    ''' <summary>
    ''' Set by the "applicationtheme" row and Nothing without it, unlike the timezone strings above,
    ''' which start as "".
    ''' </summary>
    Private Shared strApplicationTheme As String
    Private Shared intEnableMDI As Integer

    ''' <summary>
    ''' The five tables are created once and are only cleared and refilled, never replaced.
    ''' References taken from SysLabels and the other table properties stay valid across reloads and
    ''' show each reload's contents.
    ''' </summary>
    Private Shared hshSysLabels As New Hashtable
    ''' <summary>
    ''' Same lifetime as hshSysLabels. Only LoadSysCallStatus fills it, with each CallStatusID as
    ''' key and its CallStatusTitle as value.
    ''' </summary>
    Private Shared hshSysCallStatus As New Hashtable
    Private Shared hshSysProblemStatus As New Hashtable
    Private Shared hshSysChangeRequestStatus As New Hashtable
    ''' <summary>
    ''' Unlike the three status tables, its keys are always Integers, because LoadSysTags converts
    ''' SystemTagID with CInt before adding it.
    ''' </summary>
    Private Shared hshSysTags As New Hashtable

    ''' <summary>
    ''' The four Azure fields start as String.Empty, so AzureClientID, AzureADInstance,
    ''' AzureTenantID and AzureStorageConnectionString return "" rather than Nothing when their rows
    ''' are missing.
    ''' </summary>
    Private Shared strAzureClientID As String = String.Empty
    Private Shared strAzureADInstance As String = String.Empty
    Private Shared strAzureTenantID As String = String.Empty
    Private Shared strAzureStorageConnectionString As String = String.Empty

#End Region


#Region " Public Properties "
    ''' <summary>
    ''' The only writable property. Every other value comes from the database through the loaders,
    ''' or from SetUserDetails.
    ''' </summary>
    Public Property ConnectionString() As String
        Get
            Return GlobalSettings.strConnectionString
        End Get
        Set(ByVal value As String)
            ' Only the shared field changes. The value is not handed to oUtils here; that happens
            ' only in LoadGlobalSettings. Setting it also reloads nothing, so every setting and
            ' table keeps what the last loaders read until a loader is called again.
            GlobalSettings.strConnectionString = value
        End Set
    End Property
    Public ReadOnly Property MapAPIMethod() As Integer
        Get
            Return GlobalSettings.intMapAPIMethod
        End Get
    End Property
    Public ReadOnly Property MapAPIKey() As String
        Get
            Return GlobalSettings.strMapAPIKey
        End Get
    End Property
    Public ReadOnly Property FacebookAuthenticationAPIKey() As String
        Get
            Return GlobalSettings.strFacebookAuthAPIKey
        End Get
    End Property
    Public ReadOnly Property GoogleAuthenticationAPIKey() As String
        Get
            Return GlobalSettings.strGoogleAuthAPIKey
        End Get
    End Property
    Public ReadOnly Property PasswordResetTemplateID() As Integer
        Get
            Return GlobalSettings.intPasswordResetTemplateID
        End Get
    End Property
    Public ReadOnly Property DatabaseTimezone() As String
        Get
            Return GlobalSettings.strDBTimezone
        End Get
    End Property
    Public ReadOnly Property EnableCustomScripts() As Boolean
        Get
            Return GlobalSettings.blnEnableCustomScripts
        End Get
    End Property
    ''' <summary>
    ''' Counts rows that threw during conversion or assignment in the most recent LoadSysSettings. A
    ''' value of 0 does not prove the query itself succeeded.
    ''' </summary>
    Public ReadOnly Property LoadErrors() As Integer
        Get
            Return GlobalSettings.intLoadErrors
        End Get
    End Property
    ''' <summary>
    ''' Stays 0 until SetUserDetails is called.
    ''' </summary>
    Public ReadOnly Property UserID() As Integer
        Get
            Return GlobalSettings.intUserID
        End Get
    End Property
    ''' <summary>
    ''' Nothing until SetUserDetails has run, so reading a member through it before then throws
    ''' NullReferenceException.
    ''' </summary>
    Public ReadOnly Property UserDetails() As UserDetails
        Get
            Return GlobalSettings.oUserDetails
        End Get
    End Property
    Public ReadOnly Property SiteID() As Integer
        Get
            Return GlobalSettings.intSiteID
        End Get
    End Property
    Public ReadOnly Property AppTitle() As String
        Get
            Return GlobalSettings.strAppTitle
        End Get
    End Property
    ''' <summary>
    ''' Also decides, in BuildConnectionString, which parts of a stored connection row are
    ''' decrypted.
    ''' </summary>
    Public ReadOnly Property UNPWDEncryption() As Integer
        Get
            Return GlobalSettings.intUNPWDEncryption
        End Get
    End Property
    Public ReadOnly Property RemoveDomainFromUsername() As Boolean
        Get
            Return GlobalSettings.blnRemoveDomainFromUsername
        End Get
    End Property
    Public ReadOnly Property CRMModule() As Integer
        Get
            Return GlobalSettings.intCRMModule
        End Get
    End Property
    Public ReadOnly Property MaxContactsPerSearch() As Integer
        Get
            Return GlobalSettings.intMaxContactsPerSearch
        End Get
    End Property
    ''' <summary>
    ''' For a TypeID 5 or 6 row this is the string built by BuildConnectionString. For TypeID 2 it
    ''' is Value1 as stored, after trimming.
    ''' </summary>
    Public ReadOnly Property CRMDSN() As String
        Get
            Return GlobalSettings.strCRMDSN
        End Get
    End Property
    Public ReadOnly Property VersaCRMContactLookupQuery() As String
        Get
            Return GlobalSettings.strVersaCRMContactLookupQuery
        End Get
    End Property
    Public ReadOnly Property FormsModule() As Boolean
        Get
            Return GlobalSettings.blnFormsModule
        End Get
    End Property
    Public ReadOnly Property FCTDSN() As String
        Get
            Return GlobalSettings.strFCTDSN
        End Get
    End Property
    Public ReadOnly Property AutoGenerateID() As Boolean
        Get
            Return GlobalSettings.blnAutoGenerateID
        End Get
    End Property
    Public ReadOnly Property UseGUID() As Boolean
        Get
            Return GlobalSettings.blnUseGUID
        End Get
    End Property
    Public ReadOnly Property ApplyCheckSum() As Boolean
        Get
            Return GlobalSettings.blnApplyCheckSum
        End Get
    End Property
    Public ReadOnly Property OverrideKey() As String
        Get
            Return GlobalSettings.strOverrideKey
        End Get
    End Property
    Public ReadOnly Property CheckListDSN() As String
        Get
            Return GlobalSettings.strCheckListDSN
        End Get
    End Property
    Public ReadOnly Property OptionNum() As Integer
        Get
            Return GlobalSettings.intOptionNum
        End Get
    End Property
    Public ReadOnly Property NumColumns() As Integer
        Get
            Return GlobalSettings.intNumColumns
        End Get
    End Property
    Public ReadOnly Property VersaAssets() As Boolean
        Get
            Return GlobalSettings.blnVersaAssets
        End Get
    End Property
    Public ReadOnly Property VersaAssetsDSN() As String
        Get
            Return GlobalSettings.strVersaAssetsDSN
        End Get
    End Property
    Public ReadOnly Property EnableMSSMS() As Boolean
        Get
            Return GlobalSettings.blnEnableMSSMS
        End Get
    End Property
    Public ReadOnly Property VersaMenuLicenseKey() As String
        Get
            Return GlobalSettings.strVersaMenuLicenseKey
        End Get
    End Property
    Public ReadOnly Property WebMailURL() As String
        Get
            Return GlobalSettings.strWebMailURL
        End Get
    End Property
    Public ReadOnly Property SysAdminEmail() As String
        Get
            Return GlobalSettings.strSysAdminEmail
        End Get
    End Property
    Public ReadOnly Property AlertUnits() As Integer
        Get
            Return GlobalSettings.intAlertUnits
        End Get
    End Property
    Public ReadOnly Property Refresh1() As Integer
        Get
            Return GlobalSettings.intRefresh1
        End Get
    End Property
    Public ReadOnly Property Region() As Integer
        Get
            Return GlobalSettings.intRegion
        End Get
    End Property
    Public ReadOnly Property PageSize() As Integer
        Get
            Return GlobalSettings.intPageSize
        End Get
    End Property
    Public ReadOnly Property FullScreen() As Boolean
        Get
            Return GlobalSettings.blnFullScreen
        End Get
    End Property
    Public ReadOnly Property NotifyOnOpen() As Boolean
        Get
            Return GlobalSettings.blnNotifyOnOpen
        End Get
    End Property
    Public ReadOnly Property NotifyOnClose() As Boolean
        Get
            Return GlobalSettings.blnNotifyOnClose
        End Get
    End Property
    Public ReadOnly Property CallDefaultTab() As Integer
        Get
            Return GlobalSettings.intCallDefaultTab
        End Get
    End Property
    Public ReadOnly Property PreviewPane() As Integer
        Get
            Return GlobalSettings.intPreviewPane
        End Get
    End Property
    Public ReadOnly Property ReadingPane() As Boolean
        Get
            Return GlobalSettings.blnReadingPane
        End Get
    End Property
    Public ReadOnly Property DefaultSignature() As Integer
        Get
            Return GlobalSettings.intDefaultSignature
        End Get
    End Property
    Public ReadOnly Property DefaultUpdateType() As Integer
        Get
            Return GlobalSettings.intDefaultUpdateType
        End Get
    End Property
    Public ReadOnly Property UpdateBodyCRTOBR() As Boolean
        Get
            Return GlobalSettings.blnUpdateBodyCRTOBR
        End Get
    End Property
    Public ReadOnly Property EmailResolveAndClose() As Integer
        Get
            Return GlobalSettings.intEmailResolveAndClose
        End Get
    End Property
    Public ReadOnly Property EmailRequestors() As Integer
        Get
            Return GlobalSettings.intEmailRequestors
        End Get
    End Property
    Public ReadOnly Property EnableFax() As Boolean
        Get
            Return GlobalSettings.blnEnableFax
        End Get
    End Property
    Public ReadOnly Property ShowCallComments() As Boolean
        Get
            Return GlobalSettings.blnShowCallComments
        End Get
    End Property
    Public ReadOnly Property ShowCorrespondenceHistory() As Boolean
        Get
            Return GlobalSettings.blnShowCorrespondenceHistory
        End Get
    End Property
    Public ReadOnly Property ExpandGroups() As Boolean
        Get
            Return GlobalSettings.blnExpandGroups
        End Get
    End Property
    Public ReadOnly Property CurrentUserCalls() As Boolean
        Get
            Return GlobalSettings.blnCurrentUserCalls
        End Get
    End Property
    Public ReadOnly Property ManualClientDetails() As Integer
        Get
            Return GlobalSettings.intManualClientDetails
        End Get
    End Property
    Public ReadOnly Property UpdateContactModule() As Integer
        Get
            Return GlobalSettings.intUpdateContactModule
        End Get
    End Property
    Public ReadOnly Property EnableDead() As Boolean
        Get
            Return GlobalSettings.blnEnableDead
        End Get
    End Property
    Public ReadOnly Property SLALookup() As Boolean
        Get
            Return GlobalSettings.blnSLALookup
        End Get
    End Property
    Public ReadOnly Property BillingModule() As Integer
        Get
            Return GlobalSettings.intBillingModule
        End Get
    End Property
    Public ReadOnly Property BillingPrompt() As Integer
        Get
            Return GlobalSettings.intBillingPrompt
        End Get
    End Property
    Public ReadOnly Property ForceCallDependencies() As Integer
        Get
            Return GlobalSettings.intForceCallDependencies
        End Get
    End Property
    Public ReadOnly Property ForceCommentsOnClose() As Boolean
        Get
            Return GlobalSettings.blnForceCommentsOnClose
        End Get
    End Property
    Public ReadOnly Property ShowPriorityLabel() As Integer
        Get
            Return GlobalSettings.intShowPriorityLabel
        End Get
    End Property
    Public ReadOnly Property PriorityDueDateChangedPrompt() As Boolean
        Get
            Return GlobalSettings.blnPriorityDueDateChangedPrompt
        End Get
    End Property
    Public ReadOnly Property PriorityDueDateChangedPromptChildOverride() As Boolean
        Get
            Return GlobalSettings.blnPriorityDueDateChangedPromptChildOverride
        End Get
    End Property
    ''' <summary>
    ''' Only a TypeID 8 row guarantees this parsed as XML. With TypeID 2, any text is stored without
    ''' a check.
    ''' </summary>
    Public ReadOnly Property CustomButtonBarXML() As String
        Get
            Return GlobalSettings.strCustomButtonBarXML
        End Get
    End Property
    ''' <summary>
    ''' Only a TypeID 8 row guarantees this parsed as XML. With TypeID 2, any text is stored without
    ''' a check.
    ''' </summary>
    Public ReadOnly Property CustomFooterMenuXML() As String
        Get
            Return GlobalSettings.strCustomFooterMenuXML
        End Get
    End Property
    Public ReadOnly Property ShowCustomButtonBar() As Boolean
        Get
            Return GlobalSettings.blnShowCustomButtonBar
        End Get
    End Property
    Public ReadOnly Property ShowCallTools() As Boolean
        Get
            Return GlobalSettings.blnShowCallTools
        End Get
    End Property
    Public ReadOnly Property ShowProblemTools() As Boolean
        Get
            Return GlobalSettings.blnShowProblemTools
        End Get
    End Property
    Public ReadOnly Property SearchModule() As Integer
        Get
            Return GlobalSettings.intSearchModule
        End Get
    End Property
    Public ReadOnly Property KBSearchModule() As Integer
        Get
            Return GlobalSettings.intKBSearchModule
        End Get
    End Property
    Public ReadOnly Property SearchPreMonth() As Integer
        Get
            Return GlobalSettings.intSearchPreMonth
        End Get
    End Property
    Public ReadOnly Property SearchPostMonth() As Integer
        Get
            Return GlobalSettings.intSearchPostMonth
        End Get
    End Property
    Public ReadOnly Property AssetSearchWithin() As Integer
        Get
            Return GlobalSettings.intAssetSearchWithin
        End Get
    End Property
    Public ReadOnly Property WarrantyNotificationTemplateID() As Integer
        Get
            Return GlobalSettings.intWarrantyNotificationTemplateID
        End Get
    End Property
    Public ReadOnly Property WarrantyNotification() As Integer
        Get
            Return GlobalSettings.intWarrantyNotification
        End Get
    End Property
    Public ReadOnly Property ContractNotificationTemplateID() As Integer
        Get
            Return GlobalSettings.intContractNotificationTemplateID
        End Get
    End Property
    Public ReadOnly Property ReminderUpdateTemplateID() As Integer
        Get
            Return GlobalSettings.intReminderUpdateTemplateID
        End Get
    End Property
    Public ReadOnly Property AddCommentsToSolution() As Integer
        Get
            Return GlobalSettings.intAddCommentsToSolution
        End Get
    End Property
    Public ReadOnly Property ChartBaseURL() As String
        Get
            Return GlobalSettings.strChartBaseURL
        End Get
    End Property
    Public ReadOnly Property CorporateLogo1() As String
        Get
            Return GlobalSettings.strCorporateLogo1
        End Get
    End Property
    Public ReadOnly Property LexiconFile() As String
        Get
            Return GlobalSettings.strLexiconFile
        End Get
    End Property
    Public ReadOnly Property MenuButton1() As String
        Get
            Return GlobalSettings.strMenuButton1
        End Get
    End Property
    Public ReadOnly Property MenuButtonLink1() As String
        Get
            Return GlobalSettings.strMenuButtonLink1
        End Get
    End Property
    Public ReadOnly Property MenuButtonToolTip1() As String
        Get
            Return GlobalSettings.strMenuButtonToolTip1
        End Get
    End Property
    Public ReadOnly Property MenuButton2() As String
        Get
            Return GlobalSettings.strMenuButton2
        End Get
    End Property
    Public ReadOnly Property MenuButtonLink2() As String
        Get
            Return GlobalSettings.strMenuButtonLink2
        End Get
    End Property
    Public ReadOnly Property MenuButtonToolTip2() As String
        Get
            Return GlobalSettings.strMenuButtonToolTip2
        End Get
    End Property
    Public ReadOnly Property MenuButton3() As String
        Get
            Return GlobalSettings.strMenuButton3
        End Get
    End Property
    Public ReadOnly Property MenuButtonLink3() As String
        Get
            Return GlobalSettings.strMenuButtonLink3
        End Get
    End Property
    Public ReadOnly Property MenuButtonToolTip3() As String
        Get
            Return GlobalSettings.strMenuButtonToolTip3
        End Get
    End Property
    Public ReadOnly Property ContactModuleURL() As String
        Get
            Return GlobalSettings.strContactModuleURL
        End Get
    End Property
    Public ReadOnly Property KBBaseURL() As String
        Get
            Return GlobalSettings.strKBBaseURL
        End Get
    End Property
    Public ReadOnly Property KBArticlePrefix() As String
        Get
            Return GlobalSettings.strKBArticlePrefix
        End Get
    End Property
    Public ReadOnly Property MyHome() As Boolean
        Get
            Return GlobalSettings.blnMyHome
        End Get
    End Property
    Public ReadOnly Property MyHomeNavigation() As String
        Get
            Return GlobalSettings.strMyHomeNavigation
        End Get
    End Property
    Public ReadOnly Property MyHomeMain() As String
        Get
            Return GlobalSettings.strMyHomeMain
        End Get
    End Property
    Public ReadOnly Property VIPTag() As String
        Get
            Return GlobalSettings.strVIPTag
        End Get
    End Property
    Public ReadOnly Property VIPColor() As String
        Get
            Return GlobalSettings.strVIPColor
        End Get
    End Property
    Public ReadOnly Property CRMWebServiceURL() As String
        Get
            Return GlobalSettings.strCRMWebServiceURL
        End Get
    End Property
    Public ReadOnly Property CRMUserName() As String
        Get
            Return GlobalSettings.strCRMUserName
        End Get
    End Property
    Public ReadOnly Property CRMPassword() As String
        Get
            Return GlobalSettings.strCRMPassword
        End Get
    End Property
    Public ReadOnly Property CRMDomain() As String
        Get
            Return GlobalSettings.strCRMDomain
        End Get
    End Property
    Public ReadOnly Property ProxyURL() As String
        Get
            Return GlobalSettings.strProxyURL
        End Get
    End Property
    ''' <summary>
    ''' A String, unlike the other port settings, so its row needs a text type such as 2. With
    ''' TypeID 1 or 7, a numeric port goes to intValue and this becomes "".
    ''' </summary>
    Public ReadOnly Property ProxyPort() As String
        Get
            Return GlobalSettings.strProxyPort
        End Get
    End Property
    Public ReadOnly Property ProxyUsername() As String
        Get
            Return GlobalSettings.strProxyUsername
        End Get
    End Property
    Public ReadOnly Property ProxyPassword() As String
        Get
            Return GlobalSettings.strProxyPassword
        End Get
    End Property
    Public ReadOnly Property ProxyDomain() As String
        Get
            Return GlobalSettings.strProxyDomain
        End Get
    End Property
    Public ReadOnly Property SysServiceURL() As String
        Get
            Return GlobalSettings.strSysServiceURL
        End Get
    End Property
    Public ReadOnly Property SysServiceUserName() As String
        Get
            Return GlobalSettings.strSysServiceUserName
        End Get
    End Property
    Public ReadOnly Property SysServicePassword() As String
        Get
            Return GlobalSettings.strSysServicePassword
        End Get
    End Property
    Public ReadOnly Property SysServiceDomain() As String
        Get
            Return GlobalSettings.strSysServiceDomain
        End Get
    End Property
    Public ReadOnly Property SysServiceTimeout() As Integer
        Get
            Return GlobalSettings.intSysServiceTimeOut
        End Get
    End Property
    Public ReadOnly Property AppendTask() As Boolean
        Get
            Return GlobalSettings.blnAppendTask
        End Get
    End Property
    Public ReadOnly Property ApplyDefaultQueue() As Boolean
        Get
            Return GlobalSettings.blnApplyDefaultQueue
        End Get
    End Property
    Public ReadOnly Property BccAddress() As String
        Get
            Return GlobalSettings.strBCCAddress
        End Get
    End Property
    Public ReadOnly Property CallEscalation() As Boolean
        Get
            Return GlobalSettings.blnCallEscalation
        End Get
    End Property
    Public ReadOnly Property TaskEscalation() As Boolean
        Get
            Return GlobalSettings.blnTaskEscalation
        End Get
    End Property
    Public ReadOnly Property CodeBase() As Integer
        Get
            Return GlobalSettings.intCodeBase
        End Get
    End Property
    Public ReadOnly Property DefaultQueue() As Integer
        Get
            Return GlobalSettings.intDefaultQueue
        End Get
    End Property
    Public ReadOnly Property ErrorEmail() As String
        Get
            Return GlobalSettings.strErrorEmail
        End Get
    End Property
    Public ReadOnly Property MailFormat() As Integer
        Get
            Return GlobalSettings.intMailFormat
        End Get
    End Property
    Public ReadOnly Property MultiMailbox() As Boolean
        Get
            Return GlobalSettings.blnMultiMailbox
        End Get
    End Property
    Public ReadOnly Property NotifyOwnerOnEmailUpdateFromRequestor() As Boolean
        Get
            Return GlobalSettings.blnNotifyOwnerOnEmailUpdateFromRequestor
        End Get
    End Property
    Public ReadOnly Property OwnerIsCallWatcher() As Boolean
        Get
            Return GlobalSettings.blnOwnerIsCallWatcher
        End Get
    End Property
    Public ReadOnly Property MailboxPassword() As String
        Get
            Return GlobalSettings.strMailboxPassword
        End Get
    End Property
    Public ReadOnly Property MailboxProfile() As String
        Get
            Return GlobalSettings.strMailboxProfile
        End Get
    End Property
    Public ReadOnly Property MailServer() As String
        Get
            Return GlobalSettings.strMailServer
        End Get
    End Property
    Public ReadOnly Property MailServerTimeout() As Integer
        Get
            Return GlobalSettings.intMailServerTimeout
        End Get
    End Property
    Public ReadOnly Property MailboxPort() As Integer
        Get
            Return GlobalSettings.intMailboxPort
        End Get
    End Property
    Public ReadOnly Property MailboxSSL() As Boolean
        Get
            Return GlobalSettings.blnMailboxSSL
        End Get
    End Property
    Public ReadOnly Property ProcessMailBody() As Integer
        Get
            Return GlobalSettings.intProcessMailBody
        End Get
    End Property
    Public ReadOnly Property RedirectQueue() As Integer
        Get
            Return GlobalSettings.intRedirectQueue
        End Get
    End Property
    Public ReadOnly Property RedirectTag() As String
        Get
            Return GlobalSettings.strRedirectTag
        End Get
    End Property
    Public ReadOnly Property ServiceRefresh() As Integer
        Get
            Return GlobalSettings.intServiceRefresh
        End Get
    End Property
    Public ReadOnly Property ReOpenClosed() As Boolean
        Get
            Return GlobalSettings.blnReOpenClosed
        End Get
    End Property
    Public ReadOnly Property ReplicationFrequency() As Integer
        Get
            Return GlobalSettings.intReplicationFrequency
        End Get
    End Property
    Public ReadOnly Property SMTPAccount() As String
        Get
            Return GlobalSettings.strSMTPAccount
        End Get
    End Property
    Public ReadOnly Property SMTPAuthentication() As Integer
        Get
            Return GlobalSettings.intSMTPAuthentication
        End Get
    End Property
    Public ReadOnly Property SMTPLog() As Boolean
        Get
            Return GlobalSettings.blnSMTPLog
        End Get
    End Property
    Public ReadOnly Property SMTPPassword() As String
        Get
            Return GlobalSettings.strSMTPPassword
        End Get
    End Property
    Public ReadOnly Property SMTPRetries() As Integer
        Get
            Return GlobalSettings.intSMTPRetries
        End Get
    End Property
    Public ReadOnly Property SMTPServer() As String
        Get
            Return GlobalSettings.strSMTPServer
        End Get
    End Property
    Public ReadOnly Property SMTPServer2() As String
        Get
            Return GlobalSettings.strSMTPServer2
        End Get
    End Property
    Public ReadOnly Property SMTPPort() As Integer
        Get
            ' 0 until an "smtpport" row with numeric Value1 under TypeID 1 or 7 loads. It is an
            ' Integer, unlike ProxyPort, so a port stored as "587" with TypeID 2 gives 0 here.
            Return GlobalSettings.intSMTPPort
        End Get
    End Property
    ''' <summary>
    ''' 30 until a "sqlcommandtimeout" row is loaded.
    ''' </summary>
    Public ReadOnly Property SQLCommandTimeout() As Integer
        Get
            Return GlobalSettings.intSQLCommandTimeout
        End Get
    End Property
    Public ReadOnly Property TABLEREFRESH() As Integer
        Get
            Return GlobalSettings.intTABLEREFRESH
        End Get
    End Property
    Public ReadOnly Property TempFolder() As String
        Get
            Return GlobalSettings.strTempFolder
        End Get
    End Property
    Public ReadOnly Property TimeToReplicate() As String
        Get
            Return GlobalSettings.strTimeToReplicate
        End Get
    End Property
    Public ReadOnly Property UpdateDueDateOnEmailUpdate() As Boolean
        Get
            Return GlobalSettings.blnUpdateDueDateOnEmailUpdate
        End Get
    End Property
    Public ReadOnly Property UseMasterCounters() As Boolean
        Get
            Return GlobalSettings.blnUseMasterCounters
        End Get
    End Property
    Public ReadOnly Property CallTagPrefix() As String
        Get
            Return GlobalSettings.strCallTagPrefix
        End Get
    End Property
    Public ReadOnly Property CallTagSuffix() As String
        Get
            Return GlobalSettings.strCallTagSuffix
        End Get
    End Property
    Public ReadOnly Property TaskTagPrefix() As String
        Get
            Return GlobalSettings.strTaskTagPrefix
        End Get
    End Property
    Public ReadOnly Property TaskTagSuffix() As String
        Get
            Return GlobalSettings.strTaskTagSuffix
        End Get
    End Property
    Public ReadOnly Property ProblemTagPrefix() As String
        Get
            Return GlobalSettings.strProblemTagPrefix
        End Get
    End Property
    Public ReadOnly Property ProblemTagSuffix() As String
        Get
            Return GlobalSettings.strProblemTagSuffix
        End Get
    End Property
    Public ReadOnly Property ChangeRequestTagPrefix() As String
        Get
            Return GlobalSettings.strChangeRequestTagPrefix
        End Get
    End Property
    Public ReadOnly Property ChangeRequestTagSuffix() As String
        Get
            Return GlobalSettings.strChangeRequestTagSuffix
        End Get
    End Property
    Public ReadOnly Property VersaSurveys() As Boolean
        Get
            Return GlobalSettings.blnVersaSurveys
        End Get
    End Property
    Public ReadOnly Property VersaSurveyDSN() As String
        Get
            Return GlobalSettings.strVersaSurveyDSN
        End Get
    End Property
    Public ReadOnly Property VersaSurveyURL() As String
        Get
            Return GlobalSettings.strVersaSurveyURL
        End Get
    End Property
    Public ReadOnly Property CallBillingReadOnly() As Boolean
        Get
            Return GlobalSettings.blnCallBillingReadOnly
        End Get
    End Property
    Public ReadOnly Property ApplyCustomRoutingRules() As Boolean
        Get
            Return GlobalSettings.blnApplyCustomRoutingRules
        End Get
    End Property
    Public ReadOnly Property ApplySurveyChecksum() As Boolean
        Get
            Return GlobalSettings.blnApplySurveyChecksum
        End Get
    End Property
    Public ReadOnly Property MaxLogFileSize() As Integer
        Get
            Return GlobalSettings.intMaxLogFileSize
        End Get
    End Property
    Public ReadOnly Property DefaultCallType() As Integer
        Get
            Return GlobalSettings.intDefaultCallType
        End Get
    End Property
    Public ReadOnly Property DefaultCallTypeForEmail() As Integer
        Get
            Return GlobalSettings.intDefaultCallTypeForEmail
        End Get
    End Property
    Public ReadOnly Property EnforceClosureType() As Boolean
        Get
            Return GlobalSettings.blnEnforceClosureType
        End Get
    End Property
    Public ReadOnly Property ActivationURL() As String
        Get
            Return GlobalSettings.strActivationURL
        End Get
    End Property
    Public ReadOnly Property NotifyParentCall() As Integer
        Get
            Return GlobalSettings.intNotifyParentCall
        End Get
    End Property
    Public ReadOnly Property NotifyParentProblem() As Integer
        Get
            Return GlobalSettings.intNotifyParentProblem
        End Get
    End Property
    Public ReadOnly Property NotifyParentChangeRequest() As Integer
        Get
            Return GlobalSettings.intNotifyParentChangeRequest
        End Get
    End Property
    Public ReadOnly Property RestrictQueueAssignment() As Boolean
        Get
            Return GlobalSettings.blnRestrictQueueAssignment
        End Get
    End Property
    Public ReadOnly Property SMTPSSLTLS() As Integer
        Get
            Return GlobalSettings.intSMTPSSLTLS
        End Get
    End Property
    Public ReadOnly Property SMTPStartTLS() As Boolean
        Get
            Return GlobalSettings.blnSMTPStartTLS
        End Get
    End Property
    Public ReadOnly Property SMTPDateHeaderFormat() As String
        Get
            Return GlobalSettings.strSMTPDateHeaderFormat
        End Get
    End Property
    Public ReadOnly Property SMTPDateHeaderTimeZone() As String
        Get
            Return GlobalSettings.strSMTPDateHeaderTimeZone
        End Get
    End Property
    Public ReadOnly Property FaxCodeBase() As Integer
        Get
            Return GlobalSettings.intFaxCodeBase
        End Get
    End Property
    Public ReadOnly Property FaxSMTPServer() As String
        Get
            Return GlobalSettings.strFaxSMTPServer
        End Get
    End Property
    Public ReadOnly Property FaxSMTPPort() As Integer
        Get
            Return GlobalSettings.intFaxSMTPPort
        End Get
    End Property
    Public ReadOnly Property FaxSMTPAuthentication() As Integer
        Get
            Return GlobalSettings.intFaxSMTPAuthentication
        End Get
    End Property
    Public ReadOnly Property FaxSMTPAccount() As String
        Get
            Return GlobalSettings.strFaxSMTPAccount
        End Get
    End Property
    Public ReadOnly Property FaxSMTPPassword() As String
        Get
            Return GlobalSettings.strFaxSMTPPassword
        End Get
    End Property
    Public ReadOnly Property FaxSMTPFrom() As String
        Get
            Return GlobalSettings.strFaxSMTPFrom
        End Get
    End Property
    Public ReadOnly Property FaxAddressPrefix() As String
        Get
            Return GlobalSettings.strFaxAddressPrefix
        End Get
    End Property
    Public ReadOnly Property FaxAddressSuffix() As String
        Get
            Return GlobalSettings.strFaxAddressSuffix
        End Get
    End Property
    Public ReadOnly Property FaxFormat() As Integer
        Get
            Return GlobalSettings.intFaxFormat
        End Get
    End Property
    Public ReadOnly Property FaxEncoding() As Integer
        Get
            Return GlobalSettings.intFaxEncoding
        End Get
    End Property
    Public ReadOnly Property FaxSendAsAttachment() As Boolean
        Get
            Return GlobalSettings.blnFaxSendAsAttachment
        End Get
    End Property
    Public ReadOnly Property FaxSMTPSSLTLS() As Integer
        Get
            Return GlobalSettings.intFaxSMTPSSLTLS
        End Get
    End Property
    Public ReadOnly Property FaxSMTPStartTLS() As Boolean
        Get
            Return GlobalSettings.blnFaxSMTPStartTLS
        End Get
    End Property
    Public ReadOnly Property MailboxProtocol() As Integer
        Get
            Return GlobalSettings.intMailBoxProtocol
        End Get
    End Property
    Public ReadOnly Property MailboxAuthMode() As Integer
        Get
            Return GlobalSettings.intMailboxAuthMode
        End Get
    End Property
    Public ReadOnly Property MailOutProtocol() As Integer
        Get
            Return GlobalSettings.intMailOutProtocol
        End Get
    End Property
    Public ReadOnly Property ContactLookup() As Boolean
        Get
            Return GlobalSettings.blnContactLookup
        End Get
    End Property
    Public ReadOnly Property ContactLookupDSN() As String
        Get
            Return GlobalSettings.strContactLookupDSN
        End Get
    End Property
    Public ReadOnly Property ContactLookupQuery() As String
        Get
            Return GlobalSettings.strContactLookupQuery
        End Get
    End Property
    Public ReadOnly Property DomainLookupQuery() As String
        Get
            Return GlobalSettings.strDomainLookupQuery
        End Get
    End Property
    Public ReadOnly Property EmailEmbeddedObjects() As Boolean
        Get
            Return GlobalSettings.blnEmailEmbeddedObjects
        End Get
    End Property
    Public ReadOnly Property CheckEmailXML() As Boolean
        Get
            Return GlobalSettings.blnCheckEmailXML
        End Get
    End Property
    Public ReadOnly Property MaxDownloadRetries() As Integer
        Get
            Return GlobalSettings.intMaxDownloadRetries
        End Get
    End Property
    Public ReadOnly Property EnableDefaultTags() As Boolean
        Get
            Return GlobalSettings.blnEnableDefaultTags
        End Get
    End Property
    Public ReadOnly Property CustomCallTagPrefix() As String
        Get
            Return GlobalSettings.strCustomCallTagPrefix
        End Get
    End Property
    Public ReadOnly Property CustomCallTagSuffix() As String
        Get
            Return GlobalSettings.strCustomCallTagSuffix
        End Get
    End Property
    Public ReadOnly Property CustomTaskTagPrefix() As String
        Get
            Return GlobalSettings.strCustomTaskTagPrefix
        End Get
    End Property
    Public ReadOnly Property CustomTaskTagSuffix() As String
        Get
            Return GlobalSettings.strCustomTaskTagSuffix
        End Get
    End Property
    Public ReadOnly Property AttMode() As Integer
        Get
            Return GlobalSettings.intAttMode
        End Get
    End Property
    Public ReadOnly Property DefaultInvalidSubject() As String
        Get
            Return GlobalSettings.strDefaultInvalidSubject
        End Get
    End Property
    Public ReadOnly Property RouteCcAsTo() As Boolean
        Get
            Return GlobalSettings.blnRouteCcAsTo
        End Get
    End Property
    Public ReadOnly Property CheckUpdatesOnStartup() As Boolean
        Get
            Return GlobalSettings.blnCheckUpdatesOnStartup
        End Get
    End Property
    Public ReadOnly Property versaSRSURL() As String
        Get
            ' Despite the lower-case first letter of this property's name, the row it reads from
            ' is "versasrsurl", matched after lowercasing, so the stored row name's case does not
            ' matter.
            Return GlobalSettings.strVersaSRSURL
        End Get
    End Property
    Public ReadOnly Property VersaSRSImageViewerURL() As String
        Get
            Return GlobalSettings.strVersaSRSImageViewerURL
        End Get
    End Property
    ''' <summary>
    ''' Returns the live shared table, not a copy. A caller's changes are seen by every user of
    ''' GlobalSettings and are lost on the next LoadSysLabels.
    ''' </summary>
    Public ReadOnly Property SysLabels() As Hashtable
        Get
            Return GlobalSettings.hshSysLabels
        End Get
    End Property
    Public ReadOnly Property SysCallStatus() As Hashtable
        Get
            Return GlobalSettings.hshSysCallStatus
        End Get
    End Property
    Public ReadOnly Property SysProblemStatus() As Hashtable
        Get
            Return GlobalSettings.hshSysProblemStatus
        End Get
    End Property
    Public ReadOnly Property SysChangeRequestStatus() As Hashtable
        Get
            Return GlobalSettings.hshSysChangeRequestStatus
        End Get
    End Property
    ''' <summary>
    ''' Live shared table keyed by Integer. Changes by callers are lost on the next LoadSysTags.
    ''' </summary>
    Public ReadOnly Property SysTags() As Hashtable
        Get
            Return GlobalSettings.hshSysTags
        End Get
    End Property
    Public ReadOnly Property SplashDuration() As Integer
        Get
            Return GlobalSettings.intSplashDuration
        End Get
    End Property
    Public ReadOnly Property SearchPageSize() As Integer
        Get
            Return GlobalSettings.intSearchPageSize
        End Get
    End Property
    Public ReadOnly Property DefaultCRMSecurityProfileID() As Integer
        Get
            Return GlobalSettings.intDefaultCRMSecurityProfileID
        End Get
    End Property
    Public ReadOnly Property DefaultStateName() As String
        Get
            Return GlobalSettings.strDefaultStateName
        End Get
    End Property
    Public ReadOnly Property DefaultCountryName() As String
        Get
            Return GlobalSettings.strDefaultCountryName
        End Get
    End Property
    Public ReadOnly Property DefaultCRMView() As Integer
        Get
            Return GlobalSettings.intDefaultCRMView
        End Get
    End Property
    Public ReadOnly Property CRMPageSize() As Integer
        Get
            Return GlobalSettings.intCRMPageSize
        End Get
    End Property
    Public ReadOnly Property NumClassificationLevel() As Integer
        Get
            Return GlobalSettings.intNumClassificationLevel
        End Get
    End Property
    Public ReadOnly Property EnableCustomControls() As Boolean
        Get
            Return GlobalSettings.blnEnableCustomControls
        End Get
    End Property
    Public ReadOnly Property CRMSMTPAddress() As String
        Get
            Return GlobalSettings.strCRMSMTPAddress
        End Get
    End Property
    Public ReadOnly Property CRMSMTPServer() As String
        Get
            Return GlobalSettings.strCRMSMTPServer
        End Get
    End Property
    Public ReadOnly Property CRMSMTPPort() As Integer
        Get
            Return GlobalSettings.intCRMSMTPPort
        End Get
    End Property
    Public ReadOnly Property CRMSMTPAccount() As String
        Get
            Return GlobalSettings.strCRMSMTPAccount
        End Get
    End Property
    Public ReadOnly Property CRMSMTPPassword() As String
        Get
            Return GlobalSettings.strCRMSMTPPassword
        End Get
    End Property
    Public ReadOnly Property CRMSMTPSSLTLS() As Integer
        Get
            Return GlobalSettings.intCRMSMTPSSLTLS
        End Get
    End Property
    Public ReadOnly Property CRMSMTPStartTLS() As Boolean
        Get
            Return GlobalSettings.blnCRMSMTPStartTLS
        End Get
    End Property
    Public ReadOnly Property CRMSMTPRetries() As Integer
        Get
            Return GlobalSettings.intCRMSMTPRetries
        End Get
    End Property
    Public ReadOnly Property CRMSMTPTimeout() As Integer
        Get
            Return GlobalSettings.intCRMSMTPTimeout
        End Get
    End Property
    Public ReadOnly Property CRMSMTPAuthentication() As Integer
        Get
            Return GlobalSettings.intCRMSMTPAuthentication
        End Get
    End Property
    Public ReadOnly Property CRMMailServer() As String
        Get
            Return GlobalSettings.strCRMMailServer
        End Get
    End Property
    Public ReadOnly Property CRMMailPort() As Integer
        Get
            Return GlobalSettings.intCRMMailPort
        End Get
    End Property
    Public ReadOnly Property CRMMailboxAccount() As String
        Get
            Return GlobalSettings.strCRMMailboxAccount
        End Get
    End Property
    Public ReadOnly Property CRMMailboxPassword() As String
        Get
            Return GlobalSettings.strCRMMailboxPassword
        End Get
    End Property
    Public ReadOnly Property CRMMailSSL() As Boolean
        Get
            Return GlobalSettings.blnCRMMailSSL
        End Get
    End Property
    Public ReadOnly Property CRMMailAuthentication() As Integer
        Get
            Return GlobalSettings.intCRMMailAuthentication
        End Get
    End Property
    Public ReadOnly Property CRMMailTimeout() As Integer
        Get
            Return GlobalSettings.intCRMMailTimeout
        End Get
    End Property
    Public ReadOnly Property CRMContactSearchWithin() As Integer
        Get
            Return GlobalSettings.intCRMContactSearchWithin
        End Get
    End Property
    Public ReadOnly Property CRMOrganizationSearchWithin() As Integer
        Get
            Return GlobalSettings.intCRMOrganizationSearchWithin
        End Get
    End Property
    Public ReadOnly Property versaChat() As Boolean
        Get
            Return GlobalSettings.blnVersaChat
        End Get
    End Property
    Public ReadOnly Property versaChatLogCallOnClosure() As Boolean
        Get
            Return GlobalSettings.blnVersaChatLogCallOnClosure
        End Get
    End Property
    Public ReadOnly Property EnableTagRoutingRules() As Boolean
        Get
            Return GlobalSettings.blnEnableTagRoutingRules
        End Get
    End Property
    Public ReadOnly Property ShowTutorialOnStartup() As Boolean
        Get
            Return GlobalSettings.blnShowTutorialOnStartup
        End Get
    End Property
    Public ReadOnly Property DefaultTutorial() As Integer
        Get
            Return GlobalSettings.intDefaultTutorial
        End Get
    End Property
    Public ReadOnly Property FiscalStart() As String
        Get
            Return GlobalSettings.strFiscalStart
        End Get
    End Property
    Public ReadOnly Property FiscalEnd() As String
        Get
            Return GlobalSettings.strFiscalEnd
        End Get
    End Property
    Public ReadOnly Property DeadNoPrompt() As Boolean
        Get
            Return GlobalSettings.blnDeadNoPrompt
        End Get
    End Property
    Public ReadOnly Property LogFilesRetentionDays() As Integer
        Get
            Return GlobalSettings.intLogFilesRetentionDays
        End Get
    End Property
    Public ReadOnly Property EnableCustomViews() As Boolean
        Get
            Return GlobalSettings.blnEnableCustomViews
        End Get
    End Property
    Public ReadOnly Property PriorityEscalation() As Boolean
        Get
            Return GlobalSettings.blnPriorityEscalation
        End Get
    End Property
    Public ReadOnly Property UserAccessAudit() As Boolean
        Get
            Return GlobalSettings.blnUserAccessAudit
        End Get
    End Property
    Public ReadOnly Property ExtendedSubjectTagCheck() As Boolean
        Get
            Return GlobalSettings.blnExtendedSubjectTagCheck
        End Get
    End Property
    Public ReadOnly Property EnableAnnouncements() As Boolean
        Get
            Return GlobalSettings.blnEnableAnnouncements
        End Get
    End Property
    Public ReadOnly Property RenderEMLAttachments() As Boolean
        Get
            Return GlobalSettings.blnRenderEMLAttachments
        End Get
    End Property
    Public ReadOnly Property EWSExchangeVersion() As Integer
        Get
            ' Starts at 0 explicitly, which is also what a missing, non-numeric or wrongly typed
            ' "ewsexchangeversion" row gives.
            Return GlobalSettings.intEWSExchangeVersion
        End Get
    End Property
    Public ReadOnly Property EWSTimezone() As String
        Get
            Return GlobalSettings.strEWSTimezone
        End Get
    End Property
    Public ReadOnly Property WeeksAvailableInTimesheet() As Integer
        Get
            Return GlobalSettings.intWeeksAvailableInTimesheet
        End Get
    End Property
    Public ReadOnly Property TaskEmailUpdateParent() As Boolean
        Get
            Return GlobalSettings.blnTaskEmailUpdateParent
        End Get
    End Property
    Public ReadOnly Property ApplicationTheme() As String
        Get
            Return GlobalSettings.strApplicationTheme
        End Get
    End Property
    ''' <summary>
    ''' An Integer, so its row must carry a number with TypeID 1 or 7. Text such as "TRUE" gives 0.
    ''' </summary>
    Public ReadOnly Property EnableMDI() As Integer
        Get
            Return GlobalSettings.intEnableMDI
        End Get
    End Property
    Public ReadOnly Property AzureClientID() As String
        Get
            Return GlobalSettings.strAzureClientID
        End Get
    End Property
    Public ReadOnly Property AzureADInstance() As String
        Get
            Return GlobalSettings.strAzureADInstance
        End Get
    End Property
    Public ReadOnly Property AzureTenantID() As String
        Get
            Return GlobalSettings.strAzureTenantID
        End Get
    End Property
    ''' <summary>
    ''' Kept as the row's text. Only a TypeID 5 or 6 row is passed through BuildConnectionString.
    ''' </summary>
    Public ReadOnly Property AzureStorageConnectionString() As String
        Get
            Return GlobalSettings.strAzureStorageConnectionString
        End Get
    End Property
#End Region

#Region " Public Methods "
    ''' <summary>
    ''' Loads every setting and lookup table from the database named by ConnectionString, which must
    ''' be set first. Each loader opens its own connection from it, and the loaders do not depend on
    ''' each other. Their results are not checked, and True is always returned. To detect a failure,
    ''' call the loaders directly or read LoadErrors.
    ''' </summary>
    Public Function LoadGlobalSettings() As Boolean
        ' oUtils is the one per-instance field. This hands it the shared connection string before
        ' BuildConnectionString calls it during LoadSysSettings. Another instance's oUtils does
        ' not receive it.
        Me.oUtils.ConnectionString() = Me.strConnectionString
        ' While this runs, the five tables still hold the previous load's contents. Each is
        ' cleared only when its own loader below starts, so readers can briefly see new settings
        ' beside old labels or statuses.
        Me.LoadSysSettings()
        Me.LoadSysLabels()
        Me.LoadSysCallStatus()
        Me.LoadSysProblemStatus()
        Me.LoadSysChangeRequestStatus()
        Me.LoadSysTags()
        ' Also returned when ConnectionString is empty and every loader failed. In that case the
        ' five tables have been cleared and left empty, and every setting keeps its earlier value.
        Return True
    End Function
    ''' <summary>
    ''' Refills SysLabels from tbl_SystemLabels, with SystemLabel as key and CustomLabel as value,
    ''' each as the reader returns it. It is public and needs only ConnectionString, so it can
    ''' refresh the labels on their own without touching the settings or the other tables.
    ''' </summary>
    Public Function LoadSysLabels() As Boolean
        ' True means every row was read. False means an exception was caught and the table holds
        ' only what was added before it.
        Dim blnSuccess As Boolean = True
        Dim strSQL As String = ""
        ' Starts as Nothing so the Catch can tell whether a reader was opened. If the SqlDatabase
        ' constructor or ExecuteReader throws, there is nothing to close.
        Dim dtrSysLabels As SqlClient.SqlDataReader = Nothing
        ' The table is cleared before the query runs. After a failure it is therefore empty or
        ' partly filled, and the previous contents are gone. This is the same object SysLabels
        ' returns, so a caller reading during a reload can find it empty.
        Me.hshSysLabels.Clear()
        ' There is no WHERE clause, so every row of tbl_SystemLabels is read. The only rows left
        ' out are those with a NULL on either side.
        strSQL = "SELECT SystemLabel, CustomLabel FROM tbl_SystemLabels"
        Try
            ' A new SqlDatabase is built on each call from the shared connection string. An empty
            ' or invalid ConnectionString makes this step or the query throw, which lands in the
            ' Catch with the table already cleared.
            Dim objDB As Database = New SqlDatabase(Me.strConnectionString)
            dtrSysLabels = objDB.ExecuteReader(CommandType.Text, strSQL)
            ' Rows are read one at a time while the reader stays open, so the table grows row by
            ' row, and an exception partway leaves exactly the rows before it.
            Do While dtrSysLabels.Read
                ' Rows with NULL on either side are skipped. Hashtable.Add throws on a duplicate
                ' SystemLabel; that ends the loop, keeps the rows added so far, and makes the
                ' method return False.
                If Not IsDBNull(dtrSysLabels("SystemLabel")) AndAlso Not IsDBNull(dtrSysLabels("CustomLabel")) Then
                    ' The key keeps whatever type the reader returns for SystemLabel. The
                    ' Hashtable uses its default comparer, so text keys are case-sensitive and a
                    ' lookup must use the stored spelling exactly.
                    Me.hshSysLabels.Add(dtrSysLabels("SystemLabel"), dtrSysLabels("CustomLabel"))
                End If
            Loop
            ' On success the reader is closed here. The Catch closes it only when an exception
            ' interrupted the read.
            dtrSysLabels.Close()
            dtrSysLabels = Nothing
        Catch ex As Exception
            blnSuccess = False
            ' The exception itself is discarded. The caller learns only False, and nothing records
            ' which row or step failed.
            If dtrSysLabels IsNot Nothing Then dtrSysLabels.Close()
        End Try
        Return blnSuccess
    End Function
    ''' <summary>
    ''' Refills SysTags from tbl_SystemTags, with SystemTagID converted to Integer as key and
    ''' SystemTag as value. It needs only ConnectionString and can be called on its own to refresh
    ''' tags without reloading settings.
    ''' </summary>
    Public Function LoadSysTags() As Boolean
        ' True means every row was read. False means an exception was caught and the table holds
        ' only what was added before it.
        Dim blnSuccess As Boolean = True
        Dim strSQL As String = ""
        ' Nothing until ExecuteReader returns, so the Catch closes a reader only if one was
        ' actually opened.
        Dim dtrSysTags As SqlClient.SqlDataReader = Nothing
        Me.hshSysTags.Clear()
        ' The Hashtable does not keep this ORDER BY; its enumeration order is unspecified. Callers
        ' that need tags sorted by name must sort them themselves.
        strSQL = "SELECT SystemTagID, SystemTag FROM tbl_SystemTags ORDER BY SystemTag"
        Try
            ' Each call opens its own connection from the shared string, and nothing is kept
            ' between calls.
            Dim objDB As Database = New SqlDatabase(Me.strConnectionString)
            dtrSysTags = objDB.ExecuteReader(CommandType.Text, strSQL)
            Do While dtrSysTags.Read
                ' Rows with a NULL ID or NULL tag text are skipped. A duplicate SystemTagID makes
                ' Add throw, which ends the loop, keeps the tags already added and returns False.
                If Not IsDBNull(dtrSysTags("SystemTagID")) AndAlso Not IsDBNull(dtrSysTags("SystemTag")) Then
                    ' Unlike the status tables, this key is converted to Integer, so SysTags
                    ' lookups must pass an Integer. A Long or Short with the same number does not
                    ' match a boxed Integer in a Hashtable. A SystemTagID outside Integer range
                    ' throws and ends the load.
                    Me.hshSysTags.Add(CInt(dtrSysTags("SystemTagID")), dtrSysTags("SystemTag"))
                End If
            Loop
            ' On success the reader is closed here. The Catch below closes only one that an
            ' exception left open.
            dtrSysTags.Close()
            dtrSysTags = Nothing
        Catch ex As Exception
            blnSuccess = False
            ' The exception is discarded, and only the False return reports it.
            If dtrSysTags IsNot Nothing Then dtrSysTags.Close()
        End Try
        Return blnSuccess
    End Function
    ''' <summary>
    ''' Refills SysCallStatus from tbl_CallStatus, with CallStatusID as key and CallStatusTitle as
    ''' value. It returns True when every row was read and False when an exception stopped the read,
    ''' in which case the table keeps only the rows added before it.
    ''' </summary>
    Public Function LoadSysCallStatus() As Boolean
        Dim blnSuccess As Boolean = True
        Dim strSQL As String = String.Empty
        ' Nothing until ExecuteReader returns a reader, so the Catch closes one only when it
        ' exists.
        Dim dtrSysCallStatus As SqlClient.SqlDataReader = Nothing
        ' Cleared before the query, so after a failure the table is empty or partial, and callers
        ' holding it see that.
        Me.hshSysCallStatus.Clear()
        ' Enumerating the Hashtable does not follow this ORDER BY.
        strSQL = "SELECT tbl_CallStatus.CallStatusID, tbl_CallStatus.CallStatusTitle FROM tbl_CallStatus ORDER BY CallStatusID"
        Try
            ' Needs a usable ConnectionString. An empty or invalid one throws here or at the
            ' query, giving False with the table already cleared.
            Dim objDB As Database = New SqlDatabase(Me.strConnectionString)
            dtrSysCallStatus = objDB.ExecuteReader(CommandType.Text, strSQL)
            Do While dtrSysCallStatus.Read
                ' Rows with a NULL ID or NULL title are skipped and do not count as a failure.
                If Not IsDBNull(dtrSysCallStatus("CallStatusID")) AndAlso Not IsDBNull(dtrSysCallStatus("CallStatusTitle")) Then
                    ' The key is the boxed value the reader returns for CallStatusID, with no
                    ' conversion. Lookups must use that same .NET type, because a Hashtable treats
                    ' an Integer 3 and a Long 3 as different keys. A duplicate ID throws from Add,
                    ' ends the loop and gives False.
                    Me.hshSysCallStatus.Add(dtrSysCallStatus("CallStatusID"), dtrSysCallStatus("CallStatusTitle"))
                End If
            Loop
            ' This is the normal-path close. The Catch handles a reader that an exception left
            ' open.
            dtrSysCallStatus.Close()
            dtrSysCallStatus = Nothing
        Catch ex As Exception
            ' Any exception, whether from the query, a read or a duplicate key, ends up here and
            ' becomes the same False.
            blnSuccess = False
            If dtrSysCallStatus IsNot Nothing Then dtrSysCallStatus.Close()
        End Try
        Return blnSuccess
    End Function
    ''' <summary>
    ''' Refills SysProblemStatus from tbl_ProblemStatus, with ProblemStatusID as key and
    ''' ProblemStatusTitle as value. True and False mean the same as in LoadSysCallStatus.
    ''' </summary>
    Public Function LoadSysProblemStatus() As Boolean
        Dim blnSuccess As Boolean = True
        Dim strSQL As String = String.Empty
        Dim dtrSysProblemStatus As SqlClient.SqlDataReader = Nothing
        ' Cleared before the query, so after a failure the table is empty or partial, and callers
        ' holding it see that.
        Me.hshSysProblemStatus.Clear()
        ' The ORDER BY gives the rows in ID order while reading, but the Hashtable keeps no order,
        ' so enumerating SysProblemStatus may yield them in any order.
        strSQL = "SELECT tbl_ProblemStatus.ProblemStatusID, tbl_ProblemStatus.ProblemStatusTitle FROM tbl_ProblemStatus ORDER BY ProblemStatusID"
        Try
            Dim objDB As Database = New SqlDatabase(Me.strConnectionString)
            dtrSysProblemStatus = objDB.ExecuteReader(CommandType.Text, strSQL)
            ' Rows are read one at a time. An exception partway keeps the statuses added before it
            ' and drops the rest.
            Do While dtrSysProblemStatus.Read
                ' Rows with a NULL ID or NULL title are skipped silently and do not turn the
                ' result into False.
                If Not IsDBNull(dtrSysProblemStatus("ProblemStatusID")) AndAlso Not IsDBNull(dtrSysProblemStatus("ProblemStatusTitle")) Then
                    ' The key keeps the reader's type for ProblemStatusID, so lookups must use the
                    ' same numeric type. A duplicate ID throws from Add, ends the loop and gives
                    ' False.
                    Me.hshSysProblemStatus.Add(dtrSysProblemStatus("ProblemStatusID"), dtrSysProblemStatus("ProblemStatusTitle"))
                End If
            Loop
            ' On success the reader is closed here. The Catch closes one only after an exception.
            dtrSysProblemStatus.Close()
            dtrSysProblemStatus = Nothing
        Catch ex As Exception
            blnSuccess = False
            ' The exception is discarded, and False is the only trace of it.
            If dtrSysProblemStatus IsNot Nothing Then dtrSysProblemStatus.Close()
        End Try
        Return blnSuccess
    End Function
    ''' <summary>
    ''' Refills SysChangeRequestStatus from tbl_ChangeRequestStatus, with ChangeRequestStatusID as
    ''' key and ChangeRequestStatusTitle as value. It returns True when every row was read and False
    ''' when an exception stopped it, leaving only the rows added before that point.
    ''' </summary>
    Public Function LoadSysChangeRequestStatus() As Boolean
        Dim blnSuccess As Boolean = True
        Dim strSQL As String = String.Empty
        Dim dtrSysChangeRequestStatus As SqlClient.SqlDataReader = Nothing
        ' Cleared before the query, so after a failure the table is empty or partial, and callers
        ' holding it see that.
        Me.hshSysChangeRequestStatus.Clear()
        ' As with the other status queries, the ORDER BY does not carry over into the Hashtable's
        ' enumeration.
        strSQL = "SELECT tbl_ChangeRequestStatus.ChangeRequestStatusID, tbl_ChangeRequestStatus.ChangeRequestStatusTitle FROM tbl_ChangeRequestStatus ORDER BY ChangeRequestStatusID"
        Try
            Dim objDB As Database = New SqlDatabase(Me.strConnectionString)
            dtrSysChangeRequestStatus = objDB.ExecuteReader(CommandType.Text, strSQL)
            Do While dtrSysChangeRequestStatus.Read
                ' Rows with a NULL ID or title are skipped, and such rows never make the method
                ' return False.
                If Not IsDBNull(dtrSysChangeRequestStatus("ChangeRequestStatusID")) AndAlso Not IsDBNull(dtrSysChangeRequestStatus("ChangeRequestStatusTitle")) Then
                    ' The key keeps the reader's type for ChangeRequestStatusID, so lookups must
                    ' use the same numeric type. A duplicate ID throws from Add, ends the loop and
                    ' gives False.
                    Me.hshSysChangeRequestStatus.Add(dtrSysChangeRequestStatus("ChangeRequestStatusID"), dtrSysChangeRequestStatus("ChangeRequestStatusTitle"))
                End If
            Loop
            dtrSysChangeRequestStatus.Close()
            dtrSysChangeRequestStatus = Nothing
        Catch ex As Exception
            blnSuccess = False
            ' Closes a reader that an exception left open. The False return is the only trace of
            ' the failure.
            If dtrSysChangeRequestStatus IsNot Nothing Then dtrSysChangeRequestStatus.Close()
        End Try
        Return blnSuccess
    End Function
    ''' <summary>
    ''' Reads every active row of tbl_ApplicationSettings, turns each into a name, a TypeID and four
    ''' value strings, and hands them to SetPropertyValue, which converts them and writes the
    ''' matching shared field. It returns False only when the query or the reading of a row throws;
    ''' a row that fails inside SetPropertyValue is counted in LoadErrors instead. The tables are
    ''' loaded elsewhere, so this refreshes settings only.
    ''' </summary>
    Public Function LoadSysSettings() As Boolean
        Dim blnSuccess As Boolean = True

        ' Created here so that dtsSettings is never Nothing at the Dispose below, even if
        ' ExecuteDataSet throws before replacing it.
        Dim dtsSettings As New DataSet
        Dim strSQL As String = ""
        ' These locals are reused for every row. Each row assigns all of them in both branches of
        ' its NULL checks, so no value carries over from the previous row.
        Dim strName As String = ""
        Dim strValue1 As String = ""
        Dim strValue2 As String = ""
        Dim strValue3 As String = ""
        Dim strValue4 As String = ""
        Dim intTypeID As Integer = 0
        Dim intCount As Integer = 0

        ' LoadErrors starts again at 0 on every load. It counts only rows whose conversion or
        ' assignment threw; a failed query shows up as a False return instead.
        Me.intLoadErrors = 0
        ' Fields are only ever overwritten, never reset. A setting whose row is deleted or given a
        ' Status other than 1 keeps the value from the previous load for the life of the process.
        ' An exception while reading a row ends the loop: rows already applied stay applied, and
        ' the method returns False.
        Try
            ' No command timeout is set on this query, so SQLCommandTimeout, even once loaded,
            ' does not govern it.
            Dim objDB As New SqlDatabase(Me.strConnectionString)
            ' Only rows with Status = 1 are read, and they are applied in ascending ID order.
            ' Order matters: a connection-string row (TypeID 5 or 6) is built from whatever
            ' UNPWDEncryption holds when that row is reached. The "unpwdencryption" row therefore
            ' needs a lower ID than any connection-string row that depends on it. Otherwise the
            ' first load uses 0, and a reload uses the value left by the previous load.
            strSQL = "SELECT ID, Name, Description, TypeID, Value1, Value2, Value3, Value4 FROM tbl_ApplicationSettings WHERE Status = 1 ORDER BY ID"
            ' ExecuteDataSet reads the whole result into memory before the loop begins, so every
            ' row below is applied from that in-memory table.
            dtsSettings = objDB.ExecuteDataSet(CommandType.Text, strSQL)
            ' The single SELECT gives one table. With no active rows the range is 0 To -1, so the
            ' loop does not run, no field changes and True is returned.
            For intCount = 0 To dtsSettings.Tables(0).Rows.Count - 1
                ' Rows with a NULL Name are skipped entirely. Each NULL value column becomes "",
                ' and a NULL TypeID becomes 0.
                If Not IsDBNull(dtsSettings.Tables(0).Rows(intCount).Item("Name")) Then
                    ' The name is taken as stored and is not trimmed. A name with a trailing
                    ' space, such as "smtpport ", matches no case later, and the row is silently
                    ' ignored.
                    strName = CType(dtsSettings.Tables(0).Rows(intCount).Item("Name"), String)

                    If Not IsDBNull(dtsSettings.Tables(0).Rows(intCount).Item("TypeID")) Then
                        ' A TypeID value that cannot convert to Integer throws here, which ends
                        ' the whole load through the Catch below.
                        intTypeID = CType(dtsSettings.Tables(0).Rows(intCount).Item("TypeID"), Integer)
                    Else
                        intTypeID = 0
                    End If

                    If Not IsDBNull(dtsSettings.Tables(0).Rows(intCount).Item("Value1")) Then
                        ' CType turns a non-text column value into its text form before it reaches
                        ' SetPropertyValue.
                        strValue1 = CType(dtsSettings.Tables(0).Rows(intCount).Item("Value1"), String)
                    Else
                        strValue1 = ""
                    End If

                    If Not IsDBNull(dtsSettings.Tables(0).Rows(intCount).Item("Value2")) Then
                        strValue2 = CType(dtsSettings.Tables(0).Rows(intCount).Item("Value2"), String)
                    Else
                        strValue2 = ""
                    End If

                    If Not IsDBNull(dtsSettings.Tables(0).Rows(intCount).Item("Value3")) Then
                        strValue3 = CType(dtsSettings.Tables(0).Rows(intCount).Item("Value3"), String)
                    Else
                        strValue3 = ""
                    End If

                    If Not IsDBNull(dtsSettings.Tables(0).Rows(intCount).Item("Value4")) Then
                        strValue4 = CType(dtsSettings.Tables(0).Rows(intCount).Item("Value4"), String)
                    Else
                        strValue4 = ""
                    End If

                    ' Its return value is always True, so only LoadErrors shows a row that failed
                    ' to apply.
                    Me.SetPropertyValue(strName, intTypeID, strValue1, strValue2, strValue3, strValue4)
                End If
            Next
        Catch ex As Exception
            ' The exception is discarded. Rows before the failing one stay applied, and LoadErrors
            ' keeps the count reached so far.
            blnSuccess = False
        End Try
        ' Runs after a failure too, because the Catch does not rethrow.
        dtsSettings.Dispose()
        dtsSettings = Nothing
        ' True means the query ran and every row was handed on. It does not mean every row
        ' applied; LoadErrors shows that.
        Return blnSuccess
    End Function
    ''' <summary>
    ''' Applies one settings row in two steps. The first Select converts Value1, or all four values
    ''' for connection rows, into one of three typed slots chosen by TypeID. The second picks the
    ''' field by the lowercased name and copies the slot that matches the field's type. It is called
    ''' only from LoadSysSettings, once for each row with a non-NULL Name.
    ''' </summary>
    Private Function SetPropertyValue(ByVal strName As String, _
            ByVal intTypeID As Integer, _
            ByVal strValue1 As String, _
            ByVal strValue2 As String, _
            ByVal strValue3 As String, _
            ByVal strValue4 As String) As Boolean

        Dim dtmValue As New Date
        ' These slots are fresh on each call, so nothing from the previous row can reach this one.
        ' Any slot a TypeID does not fill keeps exactly this default.
        Dim blnValue As Boolean = False
        Dim strValue As String = ""
        Dim intValue As Integer = 0

        ' NULL columns arrive as "", never Nothing, so Trim cannot fail here. Because of the trim,
        ' leading and trailing spaces are never kept in any setting, including passwords and the
        ' parts of a built connection string.
        strValue1 = strValue1.Trim
        strValue2 = strValue2.Trim
        strValue3 = strValue3.Trim
        strValue4 = strValue4.Trim

        ' Any exception in conversion or assignment counts one load error for this row and leaves
        ' that field as it was. The method still returns True, so LoadErrors is the only sign of a
        ' bad row.
        Try

            ' Each case fills just one of intValue, strValue or blnValue. The name switch below
            ' reads only the one its field needs, and the others stay at 0, "" or False. So a
            ' row's TypeID must agree with the field's type. An "smtpport" row with TypeID 2 sets
            ' SMTPPort to 0. A "proxyport" row with TypeID 7 and value "8080" sets ProxyPort to
            ' "", because the number went to intValue. A TypeID outside 1 to 8 resets the named
            ' field the same way, and that includes the 0 given for a NULL TypeID.
            Select Case intTypeID
                Case 1 'Integer
                    ' IsNumeric accepts decimals and values beyond Integer range. The conversion
                    ' rounds a decimal to even, so "2.5" gives 2 and "3.5" gives 4. A value such
                    ' as "3000000000" overflows and throws; it is counted in LoadErrors and the
                    ' field is left unchanged. Empty or non-numeric text leaves intValue at 0.
                    If IsNumeric(strValue1) = True Then
                        intValue = CType(strValue1, Integer)
                    End If
                ' Any text is accepted, including numeric text, so TypeID 2 is the type to use for
                ' String settings whose values look like numbers. An empty Value1 stores "", which
                ' replaces any earlier value.
                Case 2 'String
                    strValue = strValue1
                Case 3 'Boolean
                    ' Only "TRUE" and "1" give True. Under the default binary string comparison,
                    ' "True", "true", "yes" and "-1" all give False. Values were trimmed above, so
                    ' " 1 " still counts as true.
                    If strValue1 = "TRUE" Then
                        blnValue = True
                    End If
                    If strValue1 = "1" Then
                        blnValue = True
                    End If
                Case 4 'Date
                    If IsDate(strValue1) = True Then
                        dtmValue = CType(strValue1, Date)
                    End If
                Case 5 'SQL Connection String
                    ' The TypeID is passed as the text "5" or "6", and BuildConnectionString
                    ' compares it numerically with 5 and 6. Value1 to Value4 carry the server,
                    ' database, username and password, in that order. These are the only types
                    ' that use Value2 to Value4.
                    strValue = BuildConnectionString(CType(intTypeID, String), strValue1, strValue2, strValue3, strValue4)
                ' Receives the same four values as TypeID 5. The only difference is the string
                ' format BuildConnectionString produces for 6.
                Case 6 'Oracle Connection String
                    strValue = BuildConnectionString(CType(intTypeID, String), strValue1, strValue2, strValue3, strValue4)
                ' Numeric text goes only to intValue, and anything else goes only to strValue. A
                ' TypeID 7 row therefore sets an Integer field only when its value is numeric, and
                ' sets a String field only when it is not. The unused side gives 0 or "".
                Case 7 'Integer or String
                    ' Example: "25" gives intValue 25 and strValue "", while "mail01" gives
                    ' strValue "mail01" and intValue 0. Decimal text such as "2.5" counts as
                    ' numeric and is rounded as under TypeID 1, and a value beyond Integer range
                    ' throws the same way.
                    If IsNumeric(strValue1) = True Then
                        intValue = CType(strValue1, Integer)
                    Else
                        strValue = strValue1
                    End If
                Case 8 'XML
                    Try
                        'Just to test if value is proper XML
                        Dim input As New Xml.XmlDocument()
                        ' With no resolver, parsing does not fetch external DTDs or entities named
                        ' in the stored text. The document is parsed only as a check, and the
                        ' original text is what gets stored.
                        input.XmlResolver = Nothing
                        ' An empty Value1 also fails to parse, because a document needs a root
                        ' element. An empty XML row therefore stores "" here, just as it would
                        ' under TypeID 2.
                        input.LoadXml(strValue1)
                        strValue = strValue1
                    Catch ex As Exception
                        ' Malformed XML stores "" instead of throwing. It never counts in
                        ' LoadErrors, and it replaces any value kept from an earlier load.
                        strValue = ""
                    End Try
            End Select

            ' Each row name is lowercased before matching, so "SMTPPort" and "smtpport" select the
            ' same field, but it is not trimmed. A name that matches no label leaves every field
            ' unchanged and counts no error, unless the conversion above threw. Select Case runs
            ' only the first matching label, so each label must appear once.
            Select Case strName.ToLower
                Case "activationurl"
                    Me.strActivationURL = strValue
                Case "addcommentstosolution"
                    Me.intAddCommentsToSolution = intValue
                Case "alertunits"
                    Me.intAlertUnits = intValue
                Case "appendtask"
                    Me.blnAppendTask = blnValue
                Case "applicationtheme"
                    Me.strApplicationTheme = strValue
                Case "applychecksum"
                    Me.blnApplyCheckSum = blnValue
                Case "applycustomroutingrules"
                    Me.blnApplyCustomRoutingRules = blnValue
                Case "applydefaultqueue"
                    Me.blnApplyDefaultQueue = blnValue
                Case "applysurveychecksum"
                    Me.blnApplySurveyChecksum = blnValue
                Case "apptitle"
                    Me.strAppTitle = strValue
                Case "attmode"
                    Me.intAttMode = intValue
                Case "assetsearchwithin"
                    Me.intAssetSearchWithin = intValue
                Case "autogenerateid"
                    Me.blnAutoGenerateID = blnValue
                Case "azureadinstance"
                    Me.strAzureADInstance = strValue
                Case "azureclientid"
                    Me.strAzureClientID = strValue
                Case "azuretenantid"
                    Me.strAzureTenantID = strValue
                Case "azurestorageconnectionstring"
                    Me.strAzureStorageConnectionString = strValue
                Case "bccaddress"
                    Me.strBCCAddress = strValue
                Case "billingmodule"
                    Me.intBillingModule = intValue
                Case "billingprompt"
                    Me.intBillingPrompt = intValue
                Case "callbillingreadonly"
                    Me.blnCallBillingReadOnly = blnValue
                Case "calldefaulttab"
                    Me.intCallDefaultTab = intValue
                Case "callescalation"
                    Me.blnCallEscalation = blnValue
                Case "chartbaseurl"
                    Me.strChartBaseURL = strValue
                Case "checkemailxml"
                    Me.blnCheckEmailXML = blnValue
                Case "checklistdsn"
                    Me.strCheckListDSN = strValue
                Case "codebase"
                    Me.intCodeBase = intValue
                Case "contactlookup"
                    Me.blnContactLookup = blnValue
                Case "contactlookupdsn"
                    Me.strContactLookupDSN = strValue
                Case "contactlookupquery"
                    Me.strContactLookupQuery = strValue
                Case "contactmoduleurl"
                    Me.strContactModuleURL = strValue
                Case "corporatelogo1"
                    Me.strCorporateLogo1 = strValue
                Case "crmcontactsearchwithin"
                    Me.intCRMContactSearchWithin = intValue
                Case "crmdomain"
                    Me.strCRMDomain = strValue
                Case "crmdsn"
                    Me.strCRMDSN = strValue
                Case "crmmodule"
                    Me.intCRMModule = intValue
                Case "crmorganizationsearchwithin"
                    Me.intCRMOrganizationSearchWithin = intValue
                Case "crmpassword"
                    Me.strCRMPassword = strValue
                Case "crmusername"
                    Me.strCRMUserName = strValue
                Case "crmwebserviceurl"
                    Me.strCRMWebServiceURL = strValue
                Case "currentusercalls"
                    Me.blnCurrentUserCalls = blnValue
                Case "custombuttonbarxml"
                    Me.strCustomButtonBarXML = strValue
                Case "customcalltagprefix"
                    Me.strCustomCallTagPrefix = strValue
                Case "customcalltagsuffix"
                    Me.strCustomCallTagSuffix = strValue
                Case "customtasktagprefix"
                    Me.strCustomTaskTagPrefix = strValue
                Case "customtasktagsuffix"
                    Me.strCustomTaskTagSuffix = strValue
                Case "customfootermenuxml"
                    Me.strCustomFooterMenuXML = strValue
                Case "databasetimezone"
                    Me.strDBTimezone = strValue
                Case "deadnoprompt"
                    Me.blnDeadNoPrompt = blnValue
                Case "defaultcalltype"
                    Me.intDefaultCallType = intValue
                Case "defaultcalltypeforemail"
                    Me.intDefaultCallTypeForEmail = intValue
                Case "defaultinvalidsubject"
                    Me.strDefaultInvalidSubject = strValue
                Case "defaultqueue"
                    Me.intDefaultQueue = intValue
                Case "defaultsignature"
                    Me.intDefaultSignature = intValue
                Case "defaulttutorial"
                    Me.intDefaultTutorial = intValue
                Case "defaultupdatetype"
                    Me.intDefaultUpdateType = intValue
                Case "domainlookupquery"
                    Me.strDomainLookupQuery = strValue
                Case "enableannouncements"
                    Me.blnEnableAnnouncements = blnValue
                Case "enablecustomscripts"
                    Me.blnEnableCustomScripts = blnValue
                Case "emailembeddedobjects"
                    Me.blnEmailEmbeddedObjects = blnValue
                Case "emailrequestors"
                    Me.intEmailRequestors = intValue
                Case "emailresolveandclose"
                    Me.intEmailResolveAndClose = intValue
                Case "enablemdi"
                    Me.intEnableMDI = intValue
                Case "enablecustomviews"
                    Me.blnEnableCustomViews = blnValue
                Case "enabledead"
                    Me.blnEnableDead = blnValue
                Case "enabledefaulttags"
                    Me.blnEnableDefaultTags = blnValue
                Case "enablefax"
                    Me.blnEnableFax = blnValue
                Case "enablemssms"
                    Me.blnEnableMSSMS = blnValue
                Case "enabletagroutingrules"
                    Me.blnEnableTagRoutingRules = blnValue
                Case "enforceclosuretype"
                    Me.blnEnforceClosureType = blnValue
                Case "erroremail"
                    Me.strErrorEmail = strValue
                Case "expandgroups"
                    Me.blnExpandGroups = blnValue
                Case "extendedsubjecttagcheck"
                    Me.blnExtendedSubjectTagCheck = blnValue
                Case "ewsexchangeversion"
                    Me.intEWSExchangeVersion = intValue
                Case "ewstimezone"
                    Me.strEWSTimezone = strValue
                ' Filled from the row named after the property FacebookAuthenticationAPIKey, not
                ' after the shorter field name. The Google key below follows the same rule.
                Case "facebookauthenticationapikey"
                    Me.strFacebookAuthAPIKey = strValue
                Case "faxcodebase"
                    Me.intFaxCodeBase = intValue
                Case "faxsmtpserver"
                    Me.strFaxSMTPServer = strValue
                ' Example: a TypeID 7 row with "587" fills intValue, so the fax port becomes 587.
                ' The same row under TypeID 2 leaves intValue at 0, and the fax port becomes 0.
                Case "faxsmtpport"
                    Me.intFaxSMTPPort = intValue
                Case "faxsmtpauthentication"
                    Me.intFaxSMTPAuthentication = intValue
                Case "faxsmtpaccount"
                    Me.strFaxSMTPAccount = strValue
                Case "faxsmtppassword"
                    Me.strFaxSMTPPassword = strValue
                Case "faxsmtpfrom"
                    Me.strFaxSMTPFrom = strValue
                Case "faxsmtpssltls"
                    Me.intFaxSMTPSSLTLS = intValue
                Case "faxsmtpstarttls"
                    Me.blnFaxSMTPStartTLS = blnValue
                Case "faxaddressprefix"
                    Me.strFaxAddressPrefix = strValue
                Case "faxaddresssuffix"
                    Me.strFaxAddressSuffix = strValue
                Case "faxformat"
                    Me.intFaxFormat = intValue
                Case "faxencoding"
                    Me.intFaxEncoding = intValue
                Case "faxsendasattachment"
                    Me.blnFaxSendAsAttachment = blnValue
                Case "fctdsn"
                    Me.strFCTDSN = strValue
                Case "fiscalstart"
                    Me.strFiscalStart = strValue
                Case "fiscalend"
                    Me.strFiscalEnd = strValue
                Case "forcecalldependencies"
                    Me.intForceCallDependencies = intValue
                Case "forcecommentsonclose"
                    Me.blnForceCommentsOnClose = blnValue
                Case "formsmodule"
                    Me.blnFormsModule = blnValue
                Case "fullscreen"
                    Me.blnFullScreen = blnValue
                Case "googleauthenticationapikey"
                    Me.strGoogleAuthAPIKey = strValue
                Case "kbarticleprefix"
                    Me.strKBArticlePrefix = strValue
                Case "kbbaseurl"
                    Me.strKBBaseURL = strValue
                Case "kbsearchmodule"
                    Me.intKBSearchModule = intValue
                Case "lexiconfile"
                    Me.strLexiconFile = strValue
                Case "logfilesretentiondays"
                    Me.intLogFilesRetentionDays = intValue
                Case "mailboxauthmode"
                    Me.intMailboxAuthMode = intValue
                Case "mailboxprotocol"
                    Me.intMailBoxProtocol = intValue
                Case "mailformat"
                    Me.intMailFormat = intValue
                Case "mailoutprotocol"
                    Me.intMailOutProtocol = intValue
                Case "manualclientdetails"
                    Me.intManualClientDetails = intValue
                Case "mapapimethod"
                    Me.intMapAPIMethod = intValue
                Case "mapapikey"
                    Me.strMapAPIKey = strValue
                Case "maxcontactspersearch"
                    Me.intMaxContactsPerSearch = intValue
                Case "maxdownloadretries"
                    Me.intMaxDownloadRetries = intValue
                Case "maxlogfilesize"
                    Me.intMaxLogFileSize = intValue
                Case "menubutton1"
                    Me.strMenuButton1 = strValue
                Case "menubutton2"
                    Me.strMenuButton2 = strValue
                Case "menubutton3"
                    Me.strMenuButton3 = strValue
                Case "menubuttonlink1"
                    Me.strMenuButtonLink1 = strValue
                Case "menubuttonlink2"
                    Me.strMenuButtonLink2 = strValue
                Case "menubuttonlink3"
                    Me.strMenuButtonLink3 = strValue
                Case "menubuttontooltip1"
                    Me.strMenuButtonToolTip1 = strValue
                Case "menubuttontooltip2"
                    Me.strMenuButtonToolTip2 = strValue
                Case "menubuttontooltip3"
                    Me.strMenuButtonToolTip3 = strValue
                Case "multimailbox"
                    Me.blnMultiMailbox = blnValue
                Case "myhome"
                    Me.blnMyHome = blnValue
                Case "myhomemain"
                    Me.strMyHomeMain = strValue
                Case "myhomenavigation"
                    Me.strMyHomeNavigation = strValue
                Case "notifyonclose"
                    Me.blnNotifyOnClose = blnValue
                Case "notifyonopen"
                    Me.blnNotifyOnOpen = blnValue
                Case "notifyowneronemailupdatefromrequestor"
                    Me.blnNotifyOwnerOnEmailUpdateFromRequestor = blnValue
                Case "numcolumns"
                    Me.intNumColumns = intValue
                Case "optionnum"
                    Me.intOptionNum = intValue
                Case "overridekey"
                    Me.strOverrideKey = strValue
                Case "owneriscallwatcher"
                    Me.blnOwnerIsCallWatcher = blnValue
                Case "pagesize"
                    Me.intPageSize = intValue
                Case "passwordresettemplateid"
                    Me.intPasswordResetTemplateID = intValue
                Case "mailboxpassword"
                    Me.strMailboxPassword = strValue
                Case "mailboxport"
                    Me.intMailboxPort = intValue
                Case "mailboxprofile"
                    Me.strMailboxProfile = strValue
                Case "mailserver"
                    Me.strMailServer = strValue
                Case "mailboxssl"
                    Me.blnMailboxSSL = blnValue
                Case "mailservertimeout"
                    Me.intMailServerTimeout = intValue
                Case "notifyparentcall"
                    Me.intNotifyParentCall = intValue
                Case "notifyparentchangerequest"
                    Me.intNotifyParentChangeRequest = intValue
                Case "notifyparentproblem"
                    Me.intNotifyParentProblem = intValue
                Case "previewpane"
                    Me.intPreviewPane = intValue
                Case "priorityduedatechangedprompt"
                    Me.blnPriorityDueDateChangedPrompt = blnValue
                Case "priorityduedatechangedpromptchildoverride"
                    Me.blnPriorityDueDateChangedPromptChildOverride = blnValue
                Case "priorityescalation"
                    Me.blnPriorityEscalation = blnValue
                Case "processmailbody"
                    Me.intProcessMailBody = intValue
                Case "proxydomain"
                    Me.strProxyDomain = strValue
                Case "proxypassword"
                    Me.strProxyPassword = strValue
                Case "proxyport"
                    Me.strProxyPort = strValue
                Case "proxyurl"
                    Me.strProxyURL = strValue
                Case "proxyusername"
                    Me.strProxyUsername = strValue
                Case "readingpane"
                    Me.blnReadingPane = blnValue
                Case "redirectqueue"
                    Me.intRedirectQueue = intValue
                Case "redirecttag"
                    Me.strRedirectTag = strValue
                Case "refresh1"
                    Me.intRefresh1 = intValue
                Case "region"
                    Me.intRegion = intValue
                Case "reminderupdatetemplateid"
                    Me.intReminderUpdateTemplateID = intValue
                Case "removedomainfromusername"
                    Me.blnRemoveDomainFromUsername = blnValue
                Case "renderemlattachments"
                    Me.blnRenderEMLAttachments = blnValue
                Case "reopenclosed"
                    Me.blnReOpenClosed = blnValue
                Case "replicationfrequency"
                    Me.intReplicationFrequency = intValue
                Case "restrictqueueassignment"
                    Me.blnRestrictQueueAssignment = blnValue
                Case "routeccasto"
                    Me.blnRouteCcAsTo = blnValue
                Case "searchmodule"
                    Me.intSearchModule = intValue
                Case "searchpostmonth"
                    Me.intSearchPostMonth = intValue
                Case "searchpremonth"
                    Me.intSearchPreMonth = intValue
                Case "servicerefresh"
                    Me.intServiceRefresh = intValue
                Case "showcallcomments"
                    Me.blnShowCallComments = blnValue
                Case "showcalltools"
                    Me.blnShowCallTools = blnValue
                Case "showcorrespondencehistory"
                    Me.blnShowCorrespondenceHistory = blnValue
                Case "showcustombuttonbar"
                    Me.blnShowCustomButtonBar = blnValue
                Case "showprioritylabel"
                    Me.intShowPriorityLabel = intValue
                Case "showproblemtools"
                    Me.blnShowProblemTools = blnValue
                Case "showtutorialonstartup"
                    Me.blnShowTutorialOnStartup = blnValue
                Case "siteid"
                    Me.intSiteID = intValue
                Case "slalookup"
                    Me.blnSLALookup = blnValue
                Case "smtpaccount"
                    Me.strSMTPAccount = strValue
                Case "smtpauthentication"
                    Me.intSMTPAuthentication = intValue
                Case "smtpdateheaderformat"
                    Me.strSMTPDateHeaderFormat = strValue
                Case "smtpdateheadertimezone"
                    Me.strSMTPDateHeaderTimeZone = strValue
                Case "smtplog"
                    Me.blnSMTPLog = blnValue
                Case "smtppassword"
                    Me.strSMTPPassword = strValue
                Case "smtpport"
                    Me.intSMTPPort = intValue
                Case "smtpretries"
                    Me.intSMTPRetries = intValue
                Case "smtpserver"
                    Me.strSMTPServer = strValue
                Case "smtpserver2"
                    Me.strSMTPServer2 = strValue
                Case "smtpssltls"
                    Me.intSMTPSSLTLS = intValue
                Case "smtpstarttls"
                    Me.blnSMTPStartTLS = blnValue
                Case "sqlcommandtimeout"
                    Me.intSQLCommandTimeout = intValue
                Case "sysadminemail"
                    Me.strSysAdminEmail = strValue
                Case "sysservicedomain"
                    Me.strSysServiceDomain = strValue
                Case "sysservicepassword"
                    Me.strSysServicePassword = strValue
                Case "sysservicetimeout"
                    Me.intSysServiceTimeOut = intValue
                Case "sysserviceurl"
                    Me.strSysServiceURL = strValue
                Case "sysserviceusername"
                    Me.strSysServiceUserName = strValue
                Case "taskemailupdateparent"
                    Me.blnTaskEmailUpdateParent = blnValue
                Case "tablerefresh"
                    Me.intTABLEREFRESH = intValue
                Case "taskescalation"
                    Me.blnTaskEscalation = blnValue
                Case "tempfolder"
                    Me.strTempFolder = strValue
                Case "timetoreplicate"
                    Me.strTimeToReplicate = strValue
                Case "unpwdencryption"
                    Me.intUNPWDEncryption = intValue
                Case "updatebodycrtobr"
                    Me.blnUpdateBodyCRTOBR = blnValue
                Case "updatecontactmodule"
                    Me.intUpdateContactModule = intValue
                Case "updateduedateonemailupdate"
                    Me.blnUpdateDueDateOnEmailUpdate = blnValue
                Case "useguid"
                    Me.blnUseGUID = blnValue
                Case "usemastercounters"
                    Me.blnUseMasterCounters = blnValue
                Case "useraccessaudit"
                    Me.blnUserAccessAudit = blnValue
                Case "versaassets"
                    Me.blnVersaAssets = blnValue
                Case "versaassetsdsn"
                    Me.strVersaAssetsDSN = strValue
                Case "versacrmcontactlookupquery"
                    Me.strVersaCRMContactLookupQuery = strValue
                Case "versamenulicensekey"
                    Me.strVersaMenuLicenseKey = strValue
                Case "versasrsurl"
                    Me.strVersaSRSURL = strValue
                Case "versasurveydsn"
                    Me.strVersaSurveyDSN = strValue
                Case "versasurveys"
                    Me.blnVersaSurveys = blnValue
                Case "versasurveyurl"
                    Me.strVersaSurveyURL = strValue
                Case "vipcolor"
                    Me.strVIPColor = strValue
                Case "viptag"
                    Me.strVIPTag = strValue
                Case "warrantynotification"
                    Me.intWarrantyNotification = intValue
                Case "warrantynotificationtemplateid"
                    Me.intWarrantyNotificationTemplateID = intValue
                ' The labels are not all in alphabetical order, as with this one. Order does not
                ' change the result, since the labels are distinct and only an exact match runs.
                Case "contractnotificationtemplateid"
                    Me.intContractNotificationTemplateID = intValue
                Case "webmailurl"
                    Me.strWebMailURL = strValue
                Case "calltagprefix"
                    Me.strCallTagPrefix = strValue
                Case "calltagsuffix"
                    Me.strCallTagSuffix = strValue
                Case "tasktagprefix"
                    Me.strTaskTagPrefix = strValue
                Case "tasktagsuffix"
                    Me.strTaskTagSuffix = strValue
                Case "problemtagprefix"
                    Me.strProblemTagPrefix = strValue
                Case "problemtagsuffix"
                    Me.strProblemTagSuffix = strValue
                Case "changerequesttagprefix"
                    Me.strChangeRequestTagPrefix = strValue
                Case "changerequesttagsuffix"
                    Me.strChangeRequestTagSuffix = strValue
                Case "defaultcountryname"
                    Me.strDefaultCountryName = strValue
                Case "defaultcrmsecurityprofileid"
                    Me.intDefaultCRMSecurityProfileID = intValue
                Case "defaultstatename"
                    Me.strDefaultStateName = strValue
                Case "defaultcrmview"
                    Me.intDefaultCRMView = intValue
                Case "enablecustomcontrols"
                    Me.blnEnableCustomControls = blnValue
                Case "numclassificationlevel"
                    Me.intNumClassificationLevel = intValue
                Case "crmpagesize"
                    Me.intCRMPageSize = intValue
                Case "crmsmtpaddress"
                    Me.strCRMSMTPAddress = strValue
                Case "crmsmtpserver"
                    Me.strCRMSMTPServer = strValue
                Case "crmsmtpaccount"
                    Me.strCRMSMTPAccount = strValue
                Case "crmsmtppassword"
                    Me.strCRMSMTPPassword = strValue
                Case "crmsmtpssltls"
                    Me.intCRMSMTPSSLTLS = intValue
                Case "crmsmtpstarttls"
                    Me.blnCRMSMTPStartTLS = blnValue
                Case "crmsmtpport"
                    Me.intCRMSMTPPort = intValue
                Case "crmsmtptimeout"
                    Me.intCRMSMTPTimeout = intValue
                Case "crmsmtpretries"
                    Me.intCRMSMTPRetries = intValue
                Case "crmsmtpauthentication"
                    Me.intCRMSMTPAuthentication = intValue
                Case "crmmailserver"
                    Me.strCRMMailServer = strValue
                Case "crmmailboxaccount"
                    Me.strCRMMailboxAccount = strValue
                Case "crmmailboxpassword"
                    Me.strCRMMailboxPassword = strValue
                Case "crmmailport"
                    Me.intCRMMailPort = intValue
                Case "crmmailssl"
                    Me.blnCRMMailSSL = blnValue
                Case "crmmailtimeout"
                    Me.intCRMMailTimeout = intValue
                Case "crmmailauthentication"
                    Me.intCRMMailAuthentication = intValue
                Case "searchpagesize"
                    Me.intSearchPageSize = intValue
                Case "splashduration"
                    Me.intSplashDuration = intValue
                Case "checkupdatesonstartup"
                    Me.blnCheckUpdatesOnStartup = blnValue
                Case "versasrsimageviewerurl"
                    Me.strVersaSRSImageViewerURL = strValue
                Case "versachat"
                    Me.blnVersaChat = blnValue
                Case "versachatlogcallonclosure"
                    Me.blnVersaChatLogCallOnClosure = blnValue
                Case "weeksavailableintimesheet"
                    Me.intWeeksAvailableInTimesheet = intValue
            End Select
        Catch ex As Exception
            ' One increment for each failing row, shared across instances. The field named by that
            ' row keeps whatever it held before.
            Me.intLoadErrors += 1
        End Try

        Return True
    End Function
    ''' <summary>
    ''' Stores the user for every instance at once. A Nothing argument throws NullReferenceException
    ''' before either field changes. UserID and UserDetails are set only here and never from the
    ''' settings table.
    ''' </summary>
    Public Function SetUserDetails(ByVal objUserDetails As UserDetails) As Boolean
        ' Me.intUserID addresses the Shared field through the instance, so this writes the same
        ' value that every instance reads.
        Me.intUserID = objUserDetails.UserID
        GlobalSettings.oUserDetails = objUserDetails
        ' Always True. The only failure path is the exception for a Nothing argument.
        Return True
    End Function
    ''' <summary>
    ''' For TypeID 5 this builds an OLE DB style string, and for TypeID 6 a Server/Database string;
    ''' any other TypeID returns "". strTypeID is a String, and Select Case
    ''' compares it numerically, so "5" and "5.0" both select case 5.
    ''' </summary>
    Public Function BuildConnectionString(ByVal strTypeID As String, _
            ByVal strServer As String, _
            ByVal strDatabase As String, _
            ByVal strUsername As String, _
            ByVal strPassword As String) As String

        ' Returned unchanged when the TypeID is neither 5 nor 6.
        Dim strResult As String = ""
        ' The comparison converts strTypeID to a number, so it must be numeric text.
        ' SetPropertyValue always passes "5" or "6", produced by CType on its Integer TypeID.
        Select Case strTypeID
            ' The SSPI test compares the stored text before any decryption and ignores
            ' UNPWDEncryption, so under encryption 1 the pair must be stored as plain "SSPI" to
            ' select integrated security. Case does not matter, so "sspi" and "Sspi" also match.
            ' Neither argument may be Nothing, since ToUpper is called on both.
            Case 5 'SQL Connection String
                'Check if integrated security was specified
                If strUsername.ToUpper = "SSPI" And strPassword.ToUpper = "SSPI" Then
                    ' Example: server "db1", database "desk", username "sspi" and password "SSPI"
                    ' give "provider=SQLOLEDB.1;data source=db1; initial catalog=desk;Integrated
                    ' Security=SSPI;". Values are inserted unquoted, so any part containing ";"
                    ' changes how the result is read.
                    strResult = "provider=SQLOLEDB.1;data source=" & strServer & "; initial catalog=" & strDatabase & ";Integrated Security=SSPI;"
                Else
                    ' UNPWDEncryption says which stored values are encrypted. With 1 both username
                    ' and password are decrypted, with 2 only the password is, and with any other
                    ' value both are used as stored. The shared value is read at call time, so
                    ' during LoadSysSettings it depends on row order.
                    Select Case Me.intUNPWDEncryption
                        ' With 1, the uid and pwd parts are whatever DecryptString returns for
                        ' Value3 and Value4. The server and database parts are never passed
                        ' through it.
                        Case 1
                            strResult = "provider=SQLOLEDB.1;data source=" & strServer & "; initial catalog=" & strDatabase & ";uid=" & Me.oUtils.DecryptString(strUsername, "") & ";pwd=" & Me.oUtils.DecryptString(strPassword, "")
                        ' With 2, uid is the stored username, and only pwd comes from
                        ' DecryptString.
                        Case 2
                            strResult = "provider=SQLOLEDB.1;data source=" & strServer & "; initial catalog=" & strDatabase & ";uid=" & strUsername & ";pwd=" & Me.oUtils.DecryptString(strPassword, "")
                        Case Else
                            ' Example: server "db1", database "desk", user "app", password "pw"
                            ' and UNPWDEncryption 0 give "provider=SQLOLEDB.1;data source=db1;
                            ' initial catalog=desk;uid=app;pwd=pw". Unlike the integrated form, it
                            ' has no trailing semicolon.
                            strResult = "provider=SQLOLEDB.1;data source=" & strServer & "; initial catalog=" & strDatabase & ";uid=" & strUsername & ";pwd=" & strPassword
                    End Select
                End If
            ' Example: server "db1", database "desk" and "SSPI" for both credentials give
            ' "Server=db1; Database=desk;Integrated Security=SSPI;". Unlike TypeID 5, there is no
            ' provider part. The SSPI test works the same way as in the SQL branch.
            Case 6 'Oracle Connection String
                'Check if integrated security was specified
                If strUsername.ToUpper = "SSPI" And strPassword.ToUpper = "SSPI" Then
                    strResult = "Server=" & strServer & "; Database=" & strDatabase & ";Integrated Security=SSPI;"
                Else
                    ' Same encryption rule as the SQL branch: 1 decrypts both values, 2 only the
                    ' password, anything else uses both as stored.
                    Select Case Me.intUNPWDEncryption
                        ' As in the SQL branch, 1 sends both credentials through DecryptString on
                        ' this instance's oUtils, while server and database are inserted as
                        ' stored.
                        Case 1
                            strResult = "Server=" & strServer & "; Database=" & strDatabase & ";uid=" & Me.oUtils.DecryptString(strUsername, "") & ";pwd=" & Me.oUtils.DecryptString(strPassword, "")
                        Case 2
                            strResult = "Server=" & strServer & "; Database=" & strDatabase & ";uid=" & strUsername & ";pwd=" & Me.oUtils.DecryptString(strPassword, "")
                        Case Else
                            ' Example: the same inputs give "Server=db1;
                            ' Database=desk;uid=app;pwd=pw".
                            strResult = "Server=" & strServer & "; Database=" & strDatabase & ";uid=" & strUsername & ";pwd=" & strPassword
                    End Select
                End If
        End Select
        ' This is "" only when strTypeID is a number other than 5 or 6. That cannot happen when it
        ' is called from SetPropertyValue, because only that method's cases 5 and 6 call it.
        Return strResult
    End Function
#End Region

End Class
