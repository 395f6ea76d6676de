-- Structure: every table the suite reads or writes, in its plainest form.
-- Names and types come from the SQL in the code and from how each field is read.
CREATE TABLE [dbo].[tbl_ActionAudit] (
    [TaskID] int NULL,
    [ActionCount] int NULL,
    [IsUnRead] bit NULL DEFAULT 0,
    [SysReplication] int NULL,
    [SendMail] int NULL,
    [RecordID] int NULL,
    [RecordTypeID] int NULL,
    [SiteID] int NULL,
    [ActionID] int NULL,
    [ActionDate] datetime NULL,
    [UserID] int NULL,
    [Description] nvarchar(max) NULL,
    [MailFrom] nvarchar(4000) NULL,
    [MailTo] nvarchar(max) NULL,
    [MailCc] nvarchar(max) NULL,
    [MailBcc] nvarchar(max) NULL,
    [Subject] nvarchar(4000) NULL,
    [Notes] nvarchar(max) NULL,
    [PerformedOn] datetime NULL,
    [TimeWorked] int NULL,
    [ResUserID] int NULL,
    [GeoLocation] nvarchar(4000) NULL,
    [Flag] int NULL,
    [Headers] nvarchar(max) NULL
)
GO
CREATE TABLE [dbo].[tbl_ActionAuditAttach] (
    [TaskID] int NULL,
    [ActionCount] int NULL,
    [SeqNum] int NULL,
    [FileName] nvarchar(4000) NULL,
    [FileSize] int NULL,
    [SiteID] int NULL,
    [UpdateGUID] uniqueidentifier NULL,
    [FileObject] varbinary(max) NULL,
    [SysReplication] int NULL
)
GO
CREATE TABLE [dbo].[tbl_ActionBilling] (
    [SiteID] int NULL,
    [SysReplication] int NULL,
    [NumTransactions] int NULL,
    [CumulativeTime] int NULL,
    [EstimatedTime] int NULL,
    [Charge] money NULL,
    [ChargeType] int NULL,
    [ChargeCompany] nvarchar(4000) NULL,
    [BilledTo] int NULL,
    [SLA] nvarchar(4000) NULL,
    [Quote] money NULL,
    [RefNum] nvarchar(4000) NULL,
    [Notes] nvarchar(max) NULL,
    [CallActionID] int NULL,
    [TaskID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_ActionBillingAudit] (
    [ActionCount] int NULL,
    [SiteID] int NULL,
    [NumTransactions] int NULL,
    [BilledTime] int NULL,
    [CumulativeTime] int NULL,
    [EstimatedTime] int NULL,
    [Charge] money NULL,
    [ChargeType] int NULL,
    [ChargeCompany] nvarchar(4000) NULL,
    [BilledTo] int NULL,
    [SLA] nvarchar(4000) NULL,
    [Quote] money NULL,
    [RefNum] nvarchar(4000) NULL,
    [Notes] nvarchar(max) NULL,
    [SysReplication] int NULL
)
GO
CREATE TABLE [dbo].[tbl_ActionCustom1] (
    [ActionCustom1] nvarchar(4000) NULL,
    [ActionCustom1ID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_ActionCustom2] (
    [ActionCustom2] nvarchar(4000) NULL,
    [ActionCustom2ID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_ActionCustom3] (
    [ActionCustom3] nvarchar(4000) NULL,
    [ActionCustom3ID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_ActionEscalations] (
    [SiteID] int NULL,
    [SysReplication] int NULL,
    [Trigger1] datetime NULL,
    [Recipients1] nvarchar(max) NULL,
    [TriggerStatus1] int NULL,
    [Trigger2] datetime NULL,
    [Recipients2] nvarchar(max) NULL,
    [TriggerStatus2] int NULL,
    [Trigger3] datetime NULL,
    [Recipients3] nvarchar(max) NULL,
    [TriggerStatus3] int NULL,
    [Trigger4] datetime NULL,
    [Recipients4] nvarchar(max) NULL,
    [TriggerStatus4] int NULL,
    [Trigger5] datetime NULL,
    [Recipients5] nvarchar(max) NULL,
    [TriggerStatus5] int NULL,
    [CallActionID] int NULL,
    [TaskID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_ActionRisk] (
    [RiskID] int NULL,
    [Risk] nvarchar(4000) NULL
)
GO
CREATE TABLE [dbo].[tbl_Actions] (
    [ActionStatusID] int NULL,
    [AssignedToEmail] nvarchar(4000) NULL,
    [DistributionGroupID] int NULL,
    [TaskID] int NULL,
    [DueDate] datetime NULL,
    [HDUserID] int NULL,
    [ActionTypeID] int NULL,
    [RiskID] int NULL,
    [ActionCustom1ID] int NULL,
    [ActionCustom2ID] int NULL,
    [ActionCustom3ID] int NULL,
    [CallID] int NULL,
    [SiteID] int NULL,
    [ActionTitle] nvarchar(4000) NULL,
    [ActionDescription] nvarchar(max) NULL,
    [Notes] nvarchar(max) NULL,
    [PercentComplete] int NULL,
    [DateEntered] datetime NULL,
    [LastUpdated] datetime NULL,
    [DateStarted] datetime NULL,
    [DateCompleted] datetime NULL,
    [ActionCheck1] bit NULL DEFAULT 0,
    [Resolution] nvarchar(max) NULL,
    [SysReplication] int NULL,
    [AssignedToCompanyName] nvarchar(4000) NULL,
    [AssignedToCompanyID] int NULL,
    [AssignedToContactID] int NULL,
    [AssignedToCompanyIDGUID] nvarchar(50) NULL,
    [AssignedToContactIDGUID] nvarchar(50) NULL,
    [AssignedToFirstName] nvarchar(4000) NULL,
    [AssignedToLastName] nvarchar(4000) NULL,
    [AssignedToUsername] nvarchar(4000) NULL,
    [AssignedToPhone] nvarchar(4000) NULL,
    [AssignedToDivision] nvarchar(4000) NULL,
    [AssignedToDepartment] nvarchar(4000) NULL,
    [AssignedToLocation] nvarchar(4000) NULL,
    [AssignedToComputer] nvarchar(4000) NULL,
    [CallActionID] int NULL,
    [RecordID] int NULL,
    [RecordTypeID] int NULL,
    [AssignedToJobTitle] nvarchar(4000) NULL,
    [NotificationWhenLogged] int NULL
)
GO
CREATE TABLE [dbo].[tbl_ActionStatus] (
    [ActionStatusID] int NULL,
    [ActionStatus] nvarchar(4000) NULL
)
GO
CREATE TABLE [dbo].[tbl_ActionTemplates] (
    [TemplateID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [TemplateName] nvarchar(4000) NULL,
    [HDUserID] int NULL,
    [DateEntered] datetime NULL,
    [LastUpdated] datetime NULL,
    [ActionTitle] nvarchar(4000) NULL,
    [ActionDescription] nvarchar(max) NULL,
    [ActionTypeID] int NULL,
    [ActionCustom1ID] int NULL,
    [ActionCustom2ID] int NULL,
    [ActionCustom3ID] int NULL,
    [Notes] nvarchar(max) NULL,
    [ActionStatusID] int NULL,
    [PercentComplete] int NULL,
    [DueDate] datetime NULL,
    [RiskID] int NULL,
    [ActionCheck1] bit NULL DEFAULT 0,
    [SendNotification] bit NULL DEFAULT 0,
    [IncludeAttachments] bit NULL DEFAULT 0,
    [Resolution] nvarchar(max) NULL,
    [DistributionGroupID] int NULL,
    [AssignedToCompanyName] nvarchar(4000) NULL,
    [AssignedToJobTitle] nvarchar(4000) NULL,
    [AssignedToCompanyID] int NULL,
    [AssignedToContactID] int NULL,
    [AssignedToCompanyIDGUID] nvarchar(50) NULL,
    [AssignedToContactIDGUID] nvarchar(50) NULL,
    [AssignedToFirstName] nvarchar(4000) NULL,
    [AssignedToLastName] nvarchar(4000) NULL,
    [AssignedToEmail] nvarchar(4000) NULL,
    [AssignedToUsername] nvarchar(4000) NULL,
    [AssignedToPhone] nvarchar(4000) NULL,
    [AssignedToDivision] nvarchar(4000) NULL,
    [AssignedToDepartment] nvarchar(4000) NULL,
    [AssignedToLocation] nvarchar(4000) NULL,
    [AssignedToComputer] nvarchar(4000) NULL
)
GO
CREATE TABLE [dbo].[tbl_ActionTemplatesEscalations] (
    [Trigger1RelativeTo] int NULL,
    [Trigger1RelativeTime] int NULL,
    [Recipients1] nvarchar(max) NULL,
    [Trigger2RelativeTo] int NULL,
    [Trigger2RelativeTime] int NULL,
    [Recipients2] nvarchar(max) NULL,
    [Trigger3RelativeTo] int NULL,
    [Trigger3RelativeTime] int NULL,
    [Recipients3] nvarchar(max) NULL,
    [Trigger4RelativeTo] int NULL,
    [Trigger4RelativeTime] int NULL,
    [Recipients4] nvarchar(max) NULL,
    [Trigger5RelativeTo] int NULL,
    [Trigger5RelativeTime] int NULL,
    [Recipients5] nvarchar(max) NULL,
    [TemplateID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_ActionTypes] (
    [ActionType] nvarchar(4000) NULL,
    [ActionTypeID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_ActionWorkflows] (
    [PredecessorID] int NULL,
    [SuccessorID] int NULL,
    [TaskID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_ApplicationSettings] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Value1] nvarchar(max) NULL,
    [Value2] nvarchar(max) NULL,
    [Value3] nvarchar(max) NULL,
    [Value4] nvarchar(max) NULL,
    [TypeID] int NULL,
    [Name] nvarchar(4000) NULL,
    [Description] nvarchar(max) NULL,
    [Status] bit NULL DEFAULT 0
)
GO
CREATE TABLE [dbo].[tbl_ApplicationUpdateHistory] (
    [PerformedOn] datetime NULL,
    [PreVersion] nvarchar(4000) NULL,
    [NextVersion] nvarchar(4000) NULL,
    [UpdateSuccess] nvarchar(4000) NULL,
    [ErrorMessage] nvarchar(max) NULL,
    [ReleaseNotes] nvarchar(max) NULL
)
GO
CREATE TABLE [dbo].[tbl_Billing] (
    [SiteID] int NULL,
    [SysReplication] int NULL,
    [NumTransactions] int NULL,
    [CumulativeTime] int NULL,
    [EstimatedTime] int NULL,
    [Charge] money NULL,
    [ChargeType] int NULL,
    [ChargeCompany] nvarchar(4000) NULL,
    [BilledTo] int NULL,
    [SLA] nvarchar(4000) NULL,
    [Quote] money NULL,
    [RefNum] nvarchar(4000) NULL,
    [Notes] nvarchar(max) NULL,
    [CallID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_BillingAudit] (
    [ActionCount] int NULL,
    [SiteID] int NULL,
    [NumTransactions] int NULL,
    [BilledTime] int NULL,
    [CumulativeTime] int NULL,
    [EstimatedTime] int NULL,
    [Charge] money NULL,
    [ChargeType] int NULL,
    [ChargeCompany] nvarchar(4000) NULL,
    [BilledTo] int NULL,
    [SLA] nvarchar(4000) NULL,
    [Quote] money NULL,
    [RefNum] nvarchar(4000) NULL,
    [Notes] nvarchar(max) NULL,
    [SysReplication] int NULL
)
GO
CREATE TABLE [dbo].[tbl_CallAssets] (
    [AssetID] int NULL,
    [CallID] int NULL,
    [SiteID] int NULL,
    [Removed] int NULL,
    [SysReplication] int NULL
)
GO
CREATE TABLE [dbo].[tbl_CallAudit] (
    [ActionCount] int NULL,
    [ActionID] int NULL,
    [ActionDate] datetime NULL,
    [Notes] nvarchar(max) NULL,
    [Subject] nvarchar(4000) NULL,
    [CallID] int NULL,
    [IsUnread] bit NULL DEFAULT 0,
    [SysReplication] int NULL,
    [SendMail] int NULL,
    [LinkID] int NULL,
    [SiteID] int NULL,
    [UserID] int NULL,
    [Description] nvarchar(max) NULL,
    [MailFrom] nvarchar(4000) NULL,
    [MailTo] nvarchar(max) NULL,
    [MailCc] nvarchar(max) NULL,
    [MailBcc] nvarchar(max) NULL,
    [PerformedOn] datetime NULL,
    [TimeWorked] int NULL,
    [ResUserID] int NULL,
    [GeoLocation] nvarchar(4000) NULL,
    [Flag] int NULL,
    [Headers] nvarchar(max) NULL
)
GO
CREATE TABLE [dbo].[tbl_CallAuditAttach] (
    [SeqNum] int NULL,
    [FileName] nvarchar(4000) NULL,
    [FileSize] int NULL,
    [SiteID] int NULL,
    [ActionCount] int NULL,
    [CallID] int NULL,
    [UpdateGUID] uniqueidentifier NULL,
    [FileObject] varbinary(max) NULL,
    [SysReplication] int NULL
)
GO
CREATE TABLE [dbo].[tbl_CallEscalations] (
    [Trigger1] int NULL,
    [Trigger2] int NULL,
    [Trigger3] int NULL,
    [Trigger4] int NULL,
    [Trigger5] int NULL,
    [Trigger6] int NULL,
    [Trigger7] int NULL,
    [Trigger8] int NULL,
    [Trigger9] int NULL,
    [Trigger10] int NULL,
    [SysReplication] int NULL,
    [CallID] int NULL,
    [SiteID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_Calls] (
    [CallLocked] int NULL,
    [QueueID] int NULL,
    [Email] nvarchar(4000) NULL,
    [CallStatusID] int NULL,
    [DueDate] datetime NULL,
    [RecordLocked] int NULL,
    [CallID] int NULL,
    [DueDateNotification] bit NULL DEFAULT 0,
    [SysReplication] int NULL,
    [LastUpdated] datetime NULL,
    [HDUserID] int NULL,
    [SolutionTypeID] int NULL,
    [CallType] int NULL,
    [ReceivedBy] int NULL,
    [GroupID] int NULL,
    [UserID] int NULL,
    [ClosureTypeID] int NULL,
    [Key1] int NULL,
    [Key2] int NULL,
    [Key3] int NULL,
    [RiskID] int NULL,
    [ProductTypeID] int NULL,
    [ProductID] int NULL,
    [ImpactID] int NULL,
    [UrgencyID] int NULL,
    [ServiceAreaID] int NULL,
    [SymptomCodeID] int NULL,
    [CauseCodeID] int NULL,
    [CallPID] int NULL,
    [SiteID] int NULL,
    [DateEntered] datetime NULL,
    [Closed] datetime NULL,
    [PerformedOn] datetime NULL,
    [DateStarted] datetime NULL,
    [ResUserID] int NULL,
    [ElapsedTime] int NULL,
    [Subject] nvarchar(4000) NULL,
    [Description] nvarchar(max) NULL,
    [HotNewsID] int NULL,
    [Solution] nvarchar(max) NULL,
    [PriorityID] int NULL,
    [EstSolDate] datetime NULL,
    [Notification] int NULL,
    [EmailNotification] bit NULL DEFAULT 0,
    [ClosedOnCall] bit NULL DEFAULT 0,
    [EstSolDateNotification] bit NULL DEFAULT 0,
    [OpenNotificationOnLog] bit NULL DEFAULT 0,
    [CloseNotificationOnLog] bit NULL DEFAULT 0,
    [CompanyName] nvarchar(4000) NULL,
    [JobTitle] nvarchar(4000) NULL,
    [CompanyID] int NULL,
    [ContactID] int NULL,
    [CompanyIDGUID] nvarchar(50) NULL,
    [ContactIDGUID] nvarchar(50) NULL,
    [FirstName] nvarchar(4000) NULL,
    [LastName] nvarchar(4000) NULL,
    [Username] nvarchar(4000) NULL,
    [Phone] nvarchar(4000) NULL,
    [Division] nvarchar(4000) NULL,
    [Department] nvarchar(4000) NULL,
    [Location] nvarchar(4000) NULL,
    [Computer] nvarchar(4000) NULL,
    [ReqCompanyName] nvarchar(4000) NULL,
    [ReqJobTitle] nvarchar(4000) NULL,
    [ReqCompanyID] int NULL,
    [ReqContactID] int NULL,
    [ReqCompanyIDGUID] nvarchar(50) NULL,
    [ReqContactIDGUID] nvarchar(50) NULL,
    [ReqFirstName] nvarchar(4000) NULL,
    [ReqLastName] nvarchar(4000) NULL,
    [ReqEmail] nvarchar(4000) NULL,
    [ReqUsername] nvarchar(4000) NULL,
    [ReqPhone] nvarchar(4000) NULL,
    [ReqDivision] nvarchar(4000) NULL,
    [ReqDepartment] nvarchar(4000) NULL,
    [ReqLocation] nvarchar(4000) NULL,
    [ReqComputer] nvarchar(4000) NULL
)
GO
CREATE TABLE [dbo].[tbl_CallSchedules] (
    [ScheduleName] nvarchar(4000) NULL,
    [TemplateID] int NULL,
    [DateEntered] datetime NULL,
    [ScheduleStatus] bit NULL DEFAULT 0,
    [StartDate] datetime NULL,
    [EndDate] datetime NULL,
    [EndDateStatus] int NULL,
    [NextDate] datetime NULL,
    [Repeat] int NULL,
    [RepeatStatus] bit NULL DEFAULT 0,
    [RepeatCount] int NULL,
    [Frequency] int NULL,
    [Every] int NULL,
    [Weekdays] bit NULL DEFAULT 0,
    [Mon] bit NULL DEFAULT 0,
    [Tue] bit NULL DEFAULT 0,
    [Wed] bit NULL DEFAULT 0,
    [Thu] bit NULL DEFAULT 0,
    [Fri] bit NULL DEFAULT 0,
    [Sat] bit NULL DEFAULT 0,
    [Sun] bit NULL DEFAULT 0,
    [DayNum] int NULL,
    [WeekOfMonth] int NULL,
    [DayOfWeek] int NULL,
    [ScheduleID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_CallStatus] (
    [CallStatusID] int NULL,
    [CallStatusTitle] nvarchar(4000) NULL
)
GO
CREATE TABLE [dbo].[tbl_CallTemplates] (
    [TemplateID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [TemplateName] nvarchar(4000) NULL,
    [HDUserID] int NULL,
    [DateEntered] datetime NULL,
    [LastUpdated] datetime NULL,
    [CallType] int NULL,
    [ReceivedBy] int NULL,
    [CallStatusID] int NULL,
    [Subject] nvarchar(4000) NULL,
    [Description] nvarchar(max) NULL,
    [SolutionTypeID] int NULL,
    [Solution] nvarchar(max) NULL,
    [PriorityID] int NULL,
    [Key1] int NULL,
    [Key2] int NULL,
    [Key3] int NULL,
    [RiskID] int NULL,
    [ProductTypeID] int NULL,
    [ProductID] int NULL,
    [ImpactID] int NULL,
    [UrgencyID] int NULL,
    [ServiceAreaID] int NULL,
    [SymptomCodeID] int NULL,
    [CauseCodeID] int NULL,
    [QueueID] int NULL,
    [GroupID] int NULL,
    [UserID] int NULL,
    [CompanyName] nvarchar(4000) NULL,
    [JobTitle] nvarchar(4000) NULL,
    [CompanyID] int NULL,
    [ContactID] int NULL,
    [CompanyIDGUID] nvarchar(50) NULL,
    [ContactIDGUID] nvarchar(50) NULL,
    [FirstName] nvarchar(4000) NULL,
    [LastName] nvarchar(4000) NULL,
    [Email] nvarchar(4000) NULL,
    [Username] nvarchar(4000) NULL,
    [Phone] nvarchar(4000) NULL,
    [Division] nvarchar(4000) NULL,
    [Department] nvarchar(4000) NULL,
    [Location] nvarchar(4000) NULL,
    [Computer] nvarchar(4000) NULL,
    [ReqCompanyName] nvarchar(4000) NULL,
    [ReqJobTitle] nvarchar(4000) NULL,
    [ReqCompanyID] int NULL,
    [ReqContactID] int NULL,
    [ReqCompanyIDGUID] nvarchar(50) NULL,
    [ReqContactIDGUID] nvarchar(50) NULL,
    [ReqFirstName] nvarchar(4000) NULL,
    [ReqLastName] nvarchar(4000) NULL,
    [ReqEmail] nvarchar(4000) NULL,
    [ReqUsername] nvarchar(4000) NULL,
    [ReqPhone] nvarchar(4000) NULL,
    [ReqDivision] nvarchar(4000) NULL,
    [ReqDepartment] nvarchar(4000) NULL,
    [ReqLocation] nvarchar(4000) NULL,
    [ReqComputer] nvarchar(4000) NULL
)
GO
CREATE TABLE [dbo].[tbl_CallType] (
    [CallTypeTitle] nvarchar(4000) NULL,
    [CallTypeID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_CallUpdateTemplates] (
    [TemplateID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [TemplateName] nvarchar(4000) NULL,
    [DateEntered] datetime NULL,
    [LastUpdated] datetime NULL,
    [UpdateTypeID] int NULL,
    [CallStatusID] int NULL,
    [MailTo] nvarchar(max) NULL,
    [MailCc] nvarchar(max) NULL,
    [MailBcc] nvarchar(max) NULL,
    [Subject] nvarchar(4000) NULL,
    [Body] nvarchar(max) NULL,
    [SignatureID] int NULL,
    [CommentsToSolution] int NULL,
    [ClosedConfirmation] bit NULL DEFAULT 0,
    [ClosureTypeID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_CallWatchers] (
    [Email] nvarchar(4000) NULL,
    [CallID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_CauseCode] (
    [CauseCode] nvarchar(4000) NULL,
    [CauseCodeID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_ChangeRequestApprovalLog] (
    [ApprovalLogID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [LastUpdated] datetime NULL,
    [ApprovalStatusID] int NULL,
    [ChangeRequestID] int NULL,
    [Email] nvarchar(4000) NULL,
    [DateEntered] datetime NULL,
    [SeqNum] int NULL,
    [ContactID] uniqueidentifier NULL,
    [FirstName] nvarchar(4000) NULL,
    [LastName] nvarchar(4000) NULL,
    [IsMandatory] bit NULL DEFAULT 0
)
GO
CREATE TABLE [dbo].[tbl_ChangeRequestApprovalStatus] (
    [ChangeRequestApprovalStatusID] int NULL,
    [ChangeRequestApprovalStatus] nvarchar(4000) NULL
)
GO
CREATE TABLE [dbo].[tbl_ChangeRequestApproverStatus] (
    [ApprovalStatusID] int NULL,
    [ApprovalStatus] nvarchar(4000) NULL
)
GO
CREATE TABLE [dbo].[tbl_ChangeRequestAudit] (
    [ActionCount] int NULL,
    [ActionID] int NULL,
    [ActionDate] datetime NULL,
    [Notes] nvarchar(max) NULL,
    [Subject] nvarchar(4000) NULL,
    [ChangeRequestID] int NULL,
    [MailFrom] nvarchar(4000) NULL,
    [MailTo] nvarchar(max) NULL,
    [MailCc] nvarchar(max) NULL,
    [IsUnRead] bit NULL DEFAULT 0,
    [SysReplication] int NULL,
    [SendMail] int NULL,
    [LinkID] int NULL,
    [SiteID] int NULL,
    [UserID] int NULL,
    [Description] nvarchar(max) NULL,
    [MailBcc] nvarchar(max) NULL,
    [PerformedOn] datetime NULL,
    [TimeWorked] int NULL,
    [ResUserID] int NULL,
    [GeoLocation] nvarchar(4000) NULL,
    [Flag] int NULL,
    [Headers] nvarchar(max) NULL
)
GO
CREATE TABLE [dbo].[tbl_ChangeRequestAuditAttach] (
    [SeqNum] int NULL,
    [FileName] nvarchar(4000) NULL,
    [FileSize] int NULL,
    [SiteID] int NULL,
    [ActionCount] int NULL,
    [FileObject] varbinary(max) NULL,
    [UpdateGUID] uniqueidentifier NULL,
    [ChangeRequestID] int NULL,
    [SysReplication] int NULL
)
GO
CREATE TABLE [dbo].[tbl_ChangeRequestBilling] (
    [SiteID] int NULL,
    [SysReplication] int NULL,
    [NumTransactions] int NULL,
    [CumulativeTime] int NULL,
    [EstimatedTime] int NULL,
    [Charge] money NULL,
    [ChargeType] int NULL,
    [ChargeCompany] nvarchar(4000) NULL,
    [BilledTo] int NULL,
    [SLA] nvarchar(4000) NULL,
    [Quote] money NULL,
    [RefNum] nvarchar(4000) NULL,
    [Notes] nvarchar(max) NULL,
    [ChangeRequestID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_ChangeRequestBillingAudit] (
    [ActionCount] int NULL,
    [SiteID] int NULL,
    [NumTransactions] int NULL,
    [BilledTime] int NULL,
    [CumulativeTime] int NULL,
    [EstimatedTime] int NULL,
    [Charge] money NULL,
    [ChargeType] int NULL,
    [ChargeCompany] nvarchar(4000) NULL,
    [BilledTo] int NULL,
    [SLA] nvarchar(4000) NULL,
    [Quote] money NULL,
    [RefNum] nvarchar(4000) NULL,
    [Notes] nvarchar(max) NULL,
    [SysReplication] int NULL
)
GO
CREATE TABLE [dbo].[tbl_ChangeRequestEscalations] (
    [Trigger1] int NULL,
    [Trigger2] int NULL,
    [Trigger3] int NULL,
    [Trigger4] int NULL,
    [Trigger5] int NULL,
    [Trigger6] int NULL,
    [Trigger7] int NULL,
    [Trigger8] int NULL,
    [Trigger9] int NULL,
    [Trigger10] int NULL,
    [SysReplication] int NULL,
    [ChangeRequestID] int NULL,
    [SiteID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_ChangeRequestJustificationCode] (
    [ChangeRequestJustificationCode] nvarchar(max) NULL,
    [ChangeRequestJustificationCodeID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_ChangeRequestPolicies] (
    [PolicyName] nvarchar(4000) NULL,
    [PolicyDetails] nvarchar(max) NULL,
    [PolicyID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_ChangeRequests] (
    [DueDateNotification] bit NULL DEFAULT 0,
    [DueDate] datetime NULL,
    [SysReplication] int NULL,
    [LastUpdated] datetime NULL,
    [ChangeRequestID] int NULL,
    [ChangeRequestStatusID] int NULL,
    [HDUserID] int NULL,
    [ChangeRequestTypeID] int NULL,
    [ReceivedByID] int NULL,
    [QueueID] int NULL,
    [GroupID] int NULL,
    [UserID] int NULL,
    [ClosureTypeID] int NULL,
    [Key1] int NULL,
    [Key2] int NULL,
    [Key3] int NULL,
    [RiskID] int NULL,
    [ProductTypeID] int NULL,
    [ProductID] int NULL,
    [ImpactID] int NULL,
    [UrgencyID] int NULL,
    [ServiceAreaID] int NULL,
    [SymptomCodeID] int NULL,
    [CauseCodeID] int NULL,
    [StageID] int NULL,
    [ApprovalStatusID] int NULL,
    [JustificationCodeID] int NULL,
    [ChangeRequestPID] int NULL,
    [SiteID] int NULL,
    [DateEntered] datetime NULL,
    [Closed] datetime NULL,
    [PerformedOn] datetime NULL,
    [DateStarted] datetime NULL,
    [ResUserID] int NULL,
    [ElapsedTime] int NULL,
    [Subject] nvarchar(4000) NULL,
    [Description] nvarchar(max) NULL,
    [HotNewsID] int NULL,
    [PostImplementationReview] nvarchar(max) NULL,
    [PriorityID] int NULL,
    [EstSolDate] datetime NULL,
    [Notification] int NULL,
    [EmailNotification] bit NULL DEFAULT 0,
    [EstSolDateNotification] bit NULL DEFAULT 0,
    [OpenNotificationOnLog] bit NULL DEFAULT 0,
    [ChangeRequestLocked] int NULL,
    [CompanyName] nvarchar(4000) NULL,
    [JobTitle] nvarchar(4000) NULL,
    [CompanyID] int NULL,
    [ContactID] int NULL,
    [CompanyIDGUID] nvarchar(50) NULL,
    [ContactIDGUID] nvarchar(50) NULL,
    [FirstName] nvarchar(4000) NULL,
    [LastName] nvarchar(4000) NULL,
    [Email] nvarchar(4000) NULL,
    [Username] nvarchar(4000) NULL,
    [Phone] nvarchar(4000) NULL,
    [Division] nvarchar(4000) NULL,
    [Department] nvarchar(4000) NULL,
    [Location] nvarchar(4000) NULL,
    [Computer] nvarchar(4000) NULL,
    [ReqCompanyName] nvarchar(4000) NULL,
    [ReqJobTitle] nvarchar(4000) NULL,
    [ReqCompanyID] int NULL,
    [ReqContactID] int NULL,
    [ReqCompanyIDGUID] nvarchar(50) NULL,
    [ReqContactIDGUID] nvarchar(50) NULL,
    [ReqFirstName] nvarchar(4000) NULL,
    [ReqLastName] nvarchar(4000) NULL,
    [ReqEmail] nvarchar(4000) NULL,
    [ReqUsername] nvarchar(4000) NULL,
    [ReqPhone] nvarchar(4000) NULL,
    [ReqDivision] nvarchar(4000) NULL,
    [ReqDepartment] nvarchar(4000) NULL,
    [ReqLocation] nvarchar(4000) NULL,
    [ReqComputer] nvarchar(4000) NULL,
    [PlanStart] datetime NULL,
    [PlanEnd] datetime NULL,
    [ActualStart] datetime NULL,
    [ActualEnd] datetime NULL,
    [EstimatedTime] int NULL,
    [ActualTime] int NULL,
    [EstimatedCost] money NULL,
    [ActualCost] money NULL,
    [BusinessImpactAnalysis] nvarchar(max) NULL,
    [BusinessProductivityLoss] nvarchar(4000) NULL,
    [TechnicalResources] nvarchar(4000) NULL,
    [Justification] nvarchar(max) NULL,
    [PolicyID] int NULL,
    [PolicyName] nvarchar(4000) NULL,
    [PolicyType] int NULL,
    [PolicyDecisionDueDate] datetime NULL,
    [PolicyDecisionCompletedDate] datetime NULL,
    [MinNumApprovers] int NULL
)
GO
CREATE TABLE [dbo].[tbl_ChangeRequestStage] (
    [ChangeRequestStage] nvarchar(4000) NULL,
    [ChangeRequestStageID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_ChangeRequestStatus] (
    [ChangeRequestStatusTitle] nvarchar(4000) NULL,
    [ChangeRequestStatusID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_ChangeRequestType] (
    [ChangeRequestTypeTitle] nvarchar(4000) NULL,
    [ChangeRequestTypeID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_ChangeRequestWatchers] (
    [Email] nvarchar(4000) NULL,
    [ChangeRequestID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_ClientAccess] (
    [CID] int NULL,
    [DateEntered] datetime NULL,
    [LastUpdated] datetime NULL,
    [Username] nvarchar(4000) NULL,
    [Password] nvarchar(4000) NULL,
    [Title] nvarchar(4000) NULL,
    [FirstName] nvarchar(4000) NULL,
    [MiddleName] nvarchar(4000) NULL,
    [Surname] nvarchar(4000) NULL,
    [KnownAs] nvarchar(4000) NULL,
    [JobTitle] nvarchar(4000) NULL,
    [Company] nvarchar(4000) NULL,
    [Site] nvarchar(4000) NULL,
    [CostCentre] nvarchar(4000) NULL,
    [EmployeeNumber] nvarchar(4000) NULL,
    [BOrg1] nvarchar(4000) NULL,
    [BOrg2] nvarchar(4000) NULL,
    [BOrg3] nvarchar(4000) NULL,
    [BOrg4] nvarchar(4000) NULL,
    [BComputerNum] nvarchar(4000) NULL,
    [BPhone] nvarchar(4000) NULL,
    [BFax] nvarchar(4000) NULL,
    [BMobile] nvarchar(4000) NULL,
    [BEmail] nvarchar(4000) NULL,
    [BWeb] nvarchar(4000) NULL,
    [BStreet] nvarchar(4000) NULL,
    [BCity] nvarchar(4000) NULL,
    [BState] nvarchar(4000) NULL,
    [BZip] nvarchar(4000) NULL,
    [BCountry] nvarchar(4000) NULL,
    [HPhone] nvarchar(4000) NULL,
    [HFax] nvarchar(4000) NULL,
    [HMobile] nvarchar(4000) NULL,
    [HEmail] nvarchar(4000) NULL,
    [HWeb] nvarchar(4000) NULL,
    [HStreet] nvarchar(4000) NULL,
    [HCity] nvarchar(4000) NULL,
    [HState] nvarchar(4000) NULL,
    [HZip] nvarchar(4000) NULL,
    [HCountry] nvarchar(4000) NULL,
    [Notes] nvarchar(max) NULL,
    [Status] bit NULL DEFAULT 0,
    [bCustom1] bit NULL DEFAULT 0,
    [bCustom2] bit NULL DEFAULT 0,
    [bCustom3] bit NULL DEFAULT 0,
    [tCustom1] nvarchar(4000) NULL,
    [tCustom2] nvarchar(4000) NULL,
    [tCustom3] nvarchar(4000) NULL,
    [RecNum] int NULL
)
GO
CREATE TABLE [dbo].[tbl_CloseConfirmation] (
    [QueueID] int NULL,
    [Subject] nvarchar(4000) NULL,
    [Message] nvarchar(max) NULL
)
GO
CREATE TABLE [dbo].[tbl_ClosureType] (
    [ClosureType] nvarchar(4000) NULL,
    [ClosureTypeID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_Contacts] (
    [RecNum] int NULL,
    [FirstName] nvarchar(4000) NULL,
    [Surname] nvarchar(4000) NULL,
    [Company] nvarchar(4000) NULL,
    [KnownAs] nvarchar(4000) NULL,
    [BEmail] nvarchar(4000) NULL,
    [CID] int NULL,
    [DateEntered] datetime NULL,
    [LastUpdated] datetime NULL,
    [Username] nvarchar(4000) NULL,
    [Title] nvarchar(4000) NULL,
    [MiddleName] nvarchar(4000) NULL,
    [JobTitle] nvarchar(4000) NULL,
    [Site] nvarchar(4000) NULL,
    [CostCentre] nvarchar(4000) NULL,
    [BDivision] nvarchar(4000) NULL,
    [BDepartment] nvarchar(4000) NULL,
    [BLocation] nvarchar(4000) NULL,
    [BComputerNum] nvarchar(4000) NULL,
    [BPhone] nvarchar(4000) NULL,
    [BFax] nvarchar(4000) NULL,
    [BMobile] nvarchar(4000) NULL,
    [BWeb] nvarchar(4000) NULL,
    [BStreet] nvarchar(4000) NULL,
    [BCity] nvarchar(4000) NULL,
    [BState] nvarchar(4000) NULL,
    [BZip] nvarchar(4000) NULL,
    [BCountry] nvarchar(4000) NULL,
    [HPhone] nvarchar(4000) NULL,
    [HFax] nvarchar(4000) NULL,
    [HMobile] nvarchar(4000) NULL,
    [HEmail] nvarchar(4000) NULL,
    [HWeb] nvarchar(4000) NULL,
    [HStreet] nvarchar(4000) NULL,
    [HCity] nvarchar(4000) NULL,
    [HState] nvarchar(4000) NULL,
    [HZip] nvarchar(4000) NULL,
    [HCountry] nvarchar(4000) NULL,
    [Notes] nvarchar(max) NULL,
    [Status] bit NULL DEFAULT 0,
    [bCustom1] bit NULL DEFAULT 0,
    [bCustom2] bit NULL DEFAULT 0,
    [bCustom3] bit NULL DEFAULT 0,
    [tCustom1] nvarchar(4000) NULL,
    [tCustom2] nvarchar(4000) NULL,
    [tCustom3] nvarchar(4000) NULL
)
GO
CREATE TABLE [dbo].[tbl_Counters] (
    [UnmanagedContacts] int NULL,
    [RecID] int NULL,
    [CallID] int NULL,
    [TaskID] int NULL,
    [ProblemID] int NULL,
    [ChangeRequestID] int NULL,
    [ActionCount] int NULL,
    [AssetID] int NULL,
    [TempAttachmentCount] int NULL
)
GO
CREATE TABLE [dbo].[tbl_CountersMasterSite] (
    [UnmanagedContacts] int NULL,
    [RecID] int NULL,
    [CallID] int NULL,
    [TaskID] int NULL,
    [ProblemID] int NULL,
    [ChangeRequestID] int NULL,
    [ActionCount] int NULL,
    [AssetID] int NULL,
    [TempAttachmentCount] int NULL
)
GO
CREATE TABLE [dbo].[tbl_CultureInfo] (
    [Name] nvarchar(4000) NULL,
    [DisplayName] nvarchar(4000) NULL
)
GO
CREATE TABLE [dbo].[tbl_CurrentVersion] (
    [CurrentVersion] nvarchar(4000) NULL
)
GO
CREATE TABLE [dbo].[tbl_CustomControlData] (
    [CustomData] xml NULL,
    [CustomFieldID] int NULL,
    [ParentID] uniqueidentifier NULL,
    [ParentTypeID] int NULL,
    [CustomTabID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_CustomControlFields] (
    [FieldID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [CustomTabID] int NULL,
    [ParentTypeID] int NULL,
    [FieldStatus] int NULL,
    [FieldSeqOrder] int NULL,
    [FieldType] int NULL,
    [FieldName] nvarchar(4000) NULL,
    [FieldChoices] nvarchar(max) NULL,
    [TableLookup] bit NULL DEFAULT 0,
    [LookupTable] nvarchar(4000) NULL,
    [LookupFieldID] nvarchar(4000) NULL,
    [LookupFieldName] nvarchar(4000) NULL,
    [FieldCssStyle] nvarchar(4000) NULL,
    [FieldDataType] int NULL,
    [FieldLabel] nvarchar(4000) NULL
)
GO
CREATE TABLE [dbo].[tbl_CustomControls] (
    [TabBodyName] nvarchar(4000) NULL,
    [TabBodyNumCols] int NULL,
    [TabID] int NULL,
    [ParentTypeID] int NULL,
    [Status] bit NULL DEFAULT 0,
    [ControlID] int NULL,
    [ControlPath] nvarchar(4000) NULL,
    [TabName] nvarchar(4000) NULL
)
GO
CREATE TABLE [dbo].[tbl_CustomFreeText] (
    [RecordTypeID] int NULL,
    [RecordID] int NULL,
    [CustomData] xml NULL
)
GO
CREATE TABLE [dbo].[tbl_Dictionary] (
    [WordID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Word] nvarchar(4000) NULL
)
GO
CREATE TABLE [dbo].[tbl_EventCategories] (
    [CategoryTitle] nvarchar(4000) NULL,
    [CategoryID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_Events] (
    [EventID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [CategoryID] int NULL,
    [QueueID] int NULL,
    [DateEntered] datetime NULL,
    [LastUpdated] datetime NULL,
    [EventStartDate] datetime NULL,
    [EventEndDate] datetime NULL,
    [EventTitle] nvarchar(4000) NULL,
    [EventItem] nvarchar(max) NULL,
    [EventPublish] bit NULL DEFAULT 0
)
GO
CREATE TABLE [dbo].[tbl_FileTypes] (
    [FileExtension] nvarchar(4000) NULL,
    [MimeType] nvarchar(4000) NULL,
    [SendAsAttachment] bit NULL DEFAULT 0,
    [FileTypeID] int NULL,
    [IconFile] nvarchar(4000) NULL
)
GO
CREATE TABLE [dbo].[tbl_Groups] (
    [GroupID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [GroupName] nvarchar(4000) NULL,
    [GroupStatus] bit NULL DEFAULT 0,
    [GroupDesc] nvarchar(4000) NULL
)
GO
CREATE TABLE [dbo].[tbl_HotNews] (
    [NewsID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [NewsEndDate] datetime NULL,
    [NewsTitle] nvarchar(4000) NULL,
    [CategoryID] int NULL,
    [NewsColour] int NULL,
    [NewsStartDate] datetime NULL,
    [NewsItem] nvarchar(max) NULL,
    [NewsPublish] bit NULL DEFAULT 0,
    [QueueID] int NULL,
    [DateEntered] datetime NULL,
    [LastEdit] datetime NULL,
    [EnablePublicAccess] bit NULL DEFAULT 0
)
GO
CREATE TABLE [dbo].[tbl_HotNewsCategories] (
    [CategoryTitle] nvarchar(4000) NULL,
    [CategoryID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_HotNewsQueuePublishing] (
    [QueueID] int NULL,
    [NewsID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_Images] (
    [ImageName] nvarchar(4000) NULL,
    [ImageFile] nvarchar(4000) NULL,
    [ImageID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_Impact] (
    [Impact] nvarchar(4000) NULL,
    [ImpactID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_IP2Country] (
    [CountryName] nvarchar(4000) NULL,
    [IPFrom] bigint NULL,
    [IPTo] bigint NULL
)
GO
CREATE TABLE [dbo].[tbl_kbarticles] (
    [ArticleID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ArticleTitle] nvarchar(4000) NULL,
    [ArticleDate] datetime NULL,
    [EnablePublicAccess] bit NULL DEFAULT 0,
    [ArticleNum] nvarchar(4000) NULL,
    [ArticleUpdate] datetime NULL,
    [ArticleGroup1] nvarchar(4000) NULL,
    [ArticleGroup2] nvarchar(4000) NULL,
    [ArticleGroup3] nvarchar(4000) NULL,
    [ArticleGroup4] nvarchar(4000) NULL,
    [ArticleGroup5] nvarchar(4000) NULL,
    [CategoryID] int NULL,
    [PublishSection1] bit NULL DEFAULT 0,
    [PublishSection2] bit NULL DEFAULT 0,
    [PublishSection3] bit NULL DEFAULT 0,
    [PublishSection4] bit NULL DEFAULT 0,
    [PublishSection5] bit NULL DEFAULT 0,
    [PublishSection6] bit NULL DEFAULT 0,
    [PublishSection7] bit NULL DEFAULT 0,
    [Section1] nvarchar(4000) NULL,
    [Section2] nvarchar(4000) NULL,
    [Section3] nvarchar(4000) NULL,
    [Section4] nvarchar(4000) NULL,
    [Section5] nvarchar(4000) NULL,
    [Section6] nvarchar(4000) NULL,
    [Section7] nvarchar(4000) NULL
)
GO
CREATE TABLE [dbo].[tbl_kbarticlesattach] (
    [FileName] nvarchar(4000) NULL,
    [FileSize] int NULL,
    [FileObject] varbinary(max) NULL,
    [ArticleID] int NULL,
    [SeqNum] int NULL,
    [DateEntered] datetime NULL,
    [SiteID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_kbcategory] (
    [CategoryID] int NULL,
    [CategoryTitle] nvarchar(4000) NULL,
    [KBID] int NULL,
    [CategoryDesc] nvarchar(4000) NULL,
    [RSSFeed] nvarchar(4000) NULL
)
GO
CREATE TABLE [dbo].[tbl_kbkeysets] (
    [ArticleID] int NULL,
    [QueueID] int NULL,
    [PrimaryKeyID] int NULL,
    [SecondaryKeyID] int NULL,
    [TertiaryKeyID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_kblog] (
    [ArticleID] int NULL,
    [ArticleYes] int NULL,
    [ArticleNo] int NULL,
    [ArticleMaybe] int NULL
)
GO
CREATE TABLE [dbo].[tbl_MailBoxes] (
    [MailboxID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [MailServer] nvarchar(4000) NULL,
    [MailServerTimeout] int NULL,
    [MailboxProfile] nvarchar(4000) NULL,
    [MailboxPassword] nvarchar(4000) NULL,
    [MailboxPort] int NULL,
    [MailboxSSL] bit NULL DEFAULT 0,
    [MailboxAuthMode] int NULL,
    [MailboxQueueID] int NULL,
    [MailProtocol] int NULL,
    [Status] bit NULL DEFAULT 0
)
GO
CREATE TABLE [dbo].[tbl_NewCallQueueWatchers] (
    [Email] nvarchar(4000) NULL,
    [QueueID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_OpenConfirmation] (
    [QueueID] int NULL,
    [CallNumber] bit NULL DEFAULT 0,
    [Description] nvarchar(max) NULL,
    [HDOperator] bit NULL DEFAULT 0,
    [HDQueue] bit NULL DEFAULT 0,
    [HDSkillGroup] bit NULL DEFAULT 0,
    [HDUser] bit NULL DEFAULT 0,
    [Message] nvarchar(max) NULL,
    [Priority] bit NULL DEFAULT 0,
    [Problem] bit NULL DEFAULT 0,
    [Subject] nvarchar(4000) NULL,
    [TimeLogged] bit NULL DEFAULT 0
)
GO
CREATE TABLE [dbo].[tbl_PortalSettings] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Value1] nvarchar(max) NULL,
    [InstanceID] int NULL,
    [Value2] nvarchar(max) NULL,
    [Value3] nvarchar(max) NULL,
    [Value4] nvarchar(max) NULL,
    [TypeID] int NULL,
    [Name] nvarchar(4000) NULL,
    [Description] nvarchar(max) NULL,
    [Status] bit NULL DEFAULT 0
)
GO
CREATE TABLE [dbo].[tbl_PrimaryKey] (
    [PrimaryKey] nvarchar(4000) NULL,
    [PrimaryKeyID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_PrimaryKeys] (
    [PrimaryKey] nvarchar(4000) NULL,
    [PrimaryKeyID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_Priority] (
    [PriorityID] int NULL,
    [PriorityDesc] nvarchar(4000) NULL
)
GO
CREATE TABLE [dbo].[tbl_ProblemAudit] (
    [ActionDate] datetime NULL,
    [ProblemID] int NULL,
    [ActionID] int NULL,
    [IsUnRead] bit NULL DEFAULT 0,
    [SysReplication] int NULL,
    [ActionCount] int NULL,
    [SendMail] int NULL,
    [LinkID] int NULL,
    [SiteID] int NULL,
    [UserID] int NULL,
    [Description] nvarchar(max) NULL,
    [MailFrom] nvarchar(4000) NULL,
    [MailTo] nvarchar(max) NULL,
    [MailCc] nvarchar(max) NULL,
    [MailBcc] nvarchar(max) NULL,
    [Subject] nvarchar(4000) NULL,
    [Notes] nvarchar(max) NULL,
    [PerformedOn] datetime NULL,
    [TimeWorked] int NULL,
    [ResUserID] int NULL,
    [GeoLocation] nvarchar(4000) NULL,
    [Flag] int NULL,
    [Headers] nvarchar(max) NULL
)
GO
CREATE TABLE [dbo].[tbl_ProblemAuditAttach] (
    [ActionCount] int NULL,
    [UpdateGUID] uniqueidentifier NULL,
    [ProblemID] int NULL,
    [SeqNum] int NULL,
    [FileName] nvarchar(4000) NULL,
    [FileSize] int NULL,
    [FileObject] varbinary(max) NULL,
    [SiteID] int NULL,
    [SysReplication] int NULL
)
GO
CREATE TABLE [dbo].[tbl_ProblemBilling] (
    [SiteID] int NULL,
    [SysReplication] int NULL,
    [NumTransactions] int NULL,
    [CumulativeTime] int NULL,
    [EstimatedTime] int NULL,
    [Charge] money NULL,
    [ChargeType] int NULL,
    [ChargeCompany] nvarchar(4000) NULL,
    [BilledTo] int NULL,
    [SLA] nvarchar(4000) NULL,
    [Quote] money NULL,
    [RefNum] nvarchar(4000) NULL,
    [Notes] nvarchar(max) NULL,
    [ProblemID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_ProblemBillingAudit] (
    [ActionCount] int NULL,
    [SiteID] int NULL,
    [NumTransactions] int NULL,
    [BilledTime] int NULL,
    [CumulativeTime] int NULL,
    [EstimatedTime] int NULL,
    [Charge] money NULL,
    [ChargeType] int NULL,
    [ChargeCompany] nvarchar(4000) NULL,
    [BilledTo] int NULL,
    [SLA] nvarchar(4000) NULL,
    [Quote] money NULL,
    [RefNum] nvarchar(4000) NULL,
    [Notes] nvarchar(max) NULL,
    [SysReplication] int NULL
)
GO
CREATE TABLE [dbo].[tbl_ProblemEscalations] (
    [Trigger1] int NULL,
    [Trigger2] int NULL,
    [Trigger3] int NULL,
    [Trigger4] int NULL,
    [Trigger5] int NULL,
    [Trigger6] int NULL,
    [Trigger7] int NULL,
    [Trigger8] int NULL,
    [Trigger9] int NULL,
    [Trigger10] int NULL,
    [SysReplication] int NULL,
    [ProblemID] int NULL,
    [SiteID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_Problems] (
    [DueDateNotification] bit NULL DEFAULT 0,
    [DueDate] datetime NULL,
    [SysReplication] int NULL,
    [LastUpdated] datetime NULL,
    [ProblemID] int NULL,
    [ProblemStatusID] int NULL,
    [HDUserID] int NULL,
    [SolutionTypeID] int NULL,
    [ProblemTypeID] int NULL,
    [ReceivedByID] int NULL,
    [QueueID] int NULL,
    [GroupID] int NULL,
    [UserID] int NULL,
    [ClosureTypeID] int NULL,
    [Key1] int NULL,
    [Key2] int NULL,
    [Key3] int NULL,
    [RiskID] int NULL,
    [ProductTypeID] int NULL,
    [ProductID] int NULL,
    [ImpactID] int NULL,
    [UrgencyID] int NULL,
    [ServiceAreaID] int NULL,
    [SymptomCodeID] int NULL,
    [CauseCodeID] int NULL,
    [ProblemPID] int NULL,
    [SiteID] int NULL,
    [DateEntered] datetime NULL,
    [Closed] datetime NULL,
    [PerformedOn] datetime NULL,
    [DateStarted] datetime NULL,
    [ResUserID] int NULL,
    [ElapsedTime] int NULL,
    [Subject] nvarchar(4000) NULL,
    [Description] nvarchar(max) NULL,
    [HotNewsID] int NULL,
    [Solution] nvarchar(max) NULL,
    [PriorityID] int NULL,
    [EstSolDate] datetime NULL,
    [Notification] int NULL,
    [EmailNotification] bit NULL DEFAULT 0,
    [ClosedOnCall] bit NULL DEFAULT 0,
    [EstSolDateNotification] bit NULL DEFAULT 0,
    [OpenNotificationOnLog] bit NULL DEFAULT 0,
    [CloseNotificationOnLog] bit NULL DEFAULT 0,
    [ProblemLocked] int NULL,
    [CompanyName] nvarchar(4000) NULL,
    [JobTitle] nvarchar(4000) NULL,
    [CompanyID] int NULL,
    [ContactID] int NULL,
    [CompanyIDGUID] nvarchar(50) NULL,
    [ContactIDGUID] nvarchar(50) NULL,
    [FirstName] nvarchar(4000) NULL,
    [LastName] nvarchar(4000) NULL,
    [Email] nvarchar(4000) NULL,
    [Username] nvarchar(4000) NULL,
    [Phone] nvarchar(4000) NULL,
    [Division] nvarchar(4000) NULL,
    [Department] nvarchar(4000) NULL,
    [Location] nvarchar(4000) NULL,
    [Computer] nvarchar(4000) NULL,
    [ReqCompanyName] nvarchar(4000) NULL,
    [ReqJobTitle] nvarchar(4000) NULL,
    [ReqCompanyID] int NULL,
    [ReqContactID] int NULL,
    [ReqCompanyIDGUID] nvarchar(50) NULL,
    [ReqContactIDGUID] nvarchar(50) NULL,
    [ReqFirstName] nvarchar(4000) NULL,
    [ReqLastName] nvarchar(4000) NULL,
    [ReqEmail] nvarchar(4000) NULL,
    [ReqUsername] nvarchar(4000) NULL,
    [ReqPhone] nvarchar(4000) NULL,
    [ReqDivision] nvarchar(4000) NULL,
    [ReqDepartment] nvarchar(4000) NULL,
    [ReqLocation] nvarchar(4000) NULL,
    [ReqComputer] nvarchar(4000) NULL,
    [BusinessImpactAnalysis] nvarchar(max) NULL,
    [BusinessProductivityLoss] nvarchar(4000) NULL,
    [TechnicalResources] nvarchar(4000) NULL,
    [RootCauseKnownError] bit NULL DEFAULT 0,
    [RootCauseDateDetermined] datetime NULL,
    [RootCauseDeterminedByID] int NULL,
    [RootCauseTimeSpent] int NULL,
    [RootCauseCodeID] int NULL,
    [RootCauseDetails] nvarchar(max) NULL,
    [WorkaroundDateCreated] datetime NULL,
    [WorkaroundCreatedByID] int NULL,
    [WorkaroundTimeSpent] int NULL,
    [WorkaroundCategoryID] int NULL,
    [WorkaroundTitle] nvarchar(4000) NULL,
    [WorkaroundDetails] nvarchar(max) NULL
)
GO
CREATE TABLE [dbo].[tbl_ProblemStatus] (
    [ProblemStatusTitle] nvarchar(4000) NULL,
    [ProblemStatusID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_ProblemTemplates] (
    [TemplateID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [HDUserID] int NULL,
    [SolutionTypeID] int NULL,
    [ProblemTypeID] int NULL,
    [ReceivedByID] int NULL,
    [QueueID] int NULL,
    [GroupID] int NULL,
    [UserID] int NULL,
    [ProblemStatusID] int NULL,
    [Key1] int NULL,
    [Key2] int NULL,
    [Key3] int NULL,
    [RiskID] int NULL,
    [ProductTypeID] int NULL,
    [ProductID] int NULL,
    [ImpactID] int NULL,
    [UrgencyID] int NULL,
    [ServiceAreaID] int NULL,
    [SymptomCodeID] int NULL,
    [CauseCodeID] int NULL,
    [TemplateName] nvarchar(4000) NULL,
    [DateEntered] datetime NULL,
    [LastUpdated] datetime NULL,
    [Subject] nvarchar(4000) NULL,
    [Description] nvarchar(max) NULL,
    [Solution] nvarchar(max) NULL,
    [PriorityID] int NULL,
    [CompanyName] nvarchar(4000) NULL,
    [JobTitle] nvarchar(4000) NULL,
    [CompanyID] int NULL,
    [ContactID] int NULL,
    [CompanyIDGUID] nvarchar(50) NULL,
    [ContactIDGUID] nvarchar(50) NULL,
    [FirstName] nvarchar(4000) NULL,
    [LastName] nvarchar(4000) NULL,
    [Email] nvarchar(4000) NULL,
    [Username] nvarchar(4000) NULL,
    [Phone] nvarchar(4000) NULL,
    [Division] nvarchar(4000) NULL,
    [Department] nvarchar(4000) NULL,
    [Location] nvarchar(4000) NULL,
    [Computer] nvarchar(4000) NULL,
    [ReqCompanyName] nvarchar(4000) NULL,
    [ReqJobTitle] nvarchar(4000) NULL,
    [ReqCompanyID] int NULL,
    [ReqContactID] int NULL,
    [ReqCompanyIDGUID] nvarchar(50) NULL,
    [ReqContactIDGUID] nvarchar(50) NULL,
    [ReqFirstName] nvarchar(4000) NULL,
    [ReqLastName] nvarchar(4000) NULL,
    [ReqEmail] nvarchar(4000) NULL,
    [ReqUsername] nvarchar(4000) NULL,
    [ReqPhone] nvarchar(4000) NULL,
    [ReqDivision] nvarchar(4000) NULL,
    [ReqDepartment] nvarchar(4000) NULL,
    [ReqLocation] nvarchar(4000) NULL,
    [ReqComputer] nvarchar(4000) NULL,
    [BusinessImpactAnalysis] nvarchar(max) NULL,
    [BusinessProductivityLoss] nvarchar(4000) NULL,
    [TechnicalResources] nvarchar(4000) NULL
)
GO
CREATE TABLE [dbo].[tbl_ProblemType] (
    [ProblemTypeTitle] nvarchar(4000) NULL,
    [ProblemTypeID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_ProblemWatchers] (
    [Email] nvarchar(4000) NULL,
    [ProblemID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_Product] (
    [Product] nvarchar(4000) NULL,
    [ProductID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_ProductType] (
    [ProductType] nvarchar(4000) NULL,
    [ProductTypeID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_QueueDueDates] (
    [DisplayLabel] nvarchar(4000) NULL,
    [QueueID] int NULL,
    [PriorityID] int NULL,
    [NumMins] int NULL,
    [AbsoluteMins] bit NULL DEFAULT 0
)
GO
CREATE TABLE [dbo].[tbl_QueueEscalations] (
    [EscalationLevel] int NULL,
    [AlertTime] int NULL,
    [Recipients] nvarchar(max) NULL,
    [QueueID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_QueueGroups] (
    [QueueID] int NULL,
    [GroupID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_QueueGroupUsers] (
    [QueueID] int NULL,
    [GroupID] int NULL,
    [UserID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_QueueGroupWatchers] (
    [Email] nvarchar(4000) NULL,
    [QueueID] int NULL,
    [GroupID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_QueueKeySets] (
    [PrimaryKeyID] int NULL,
    [SecondaryKeyID] int NULL,
    [TertiaryKeyID] int NULL,
    [Priority] bit NULL DEFAULT 0,
    [Message] nvarchar(max) NULL,
    [TemplateID] int NULL,
    [QueueID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_Queues] (
    [QueueID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [QueueName] nvarchar(4000) NULL,
    [QueueStatus] bit NULL DEFAULT 0,
    [EnableClientAccess] bit NULL DEFAULT 0,
    [QueueDesc] nvarchar(4000) NULL,
    [PrimaryDisplayName] nvarchar(4000) NULL,
    [PrimaryAddress] nvarchar(4000) NULL,
    [SecondaryDisplayName] nvarchar(4000) NULL,
    [SecondaryAddress] nvarchar(4000) NULL,
    [QueueSignature] nvarchar(max) NULL,
    [PriorityStart] int NULL,
    [DefaultGroupID] int NULL,
    [DefaultUserID] int NULL,
    [TimeShift] int NULL,
    [OpenConfirmationOnAutoLog] bit NULL DEFAULT 0,
    [DDAlert] int NULL,
    [ESDAlert] int NULL,
    [StartHour] int NULL,
    [StartMin] int NULL,
    [EndHour] int NULL,
    [EndMin] int NULL,
    [OnlyWeekdays] bit NULL DEFAULT 0,
    [Timezone] nvarchar(4000) NULL,
    [SMTPStatus] bit NULL DEFAULT 0,
    [SMTPProtocol] int NULL,
    [SMTPServers] nvarchar(4000) NULL,
    [SMTPAccount] nvarchar(4000) NULL,
    [SMTPPassword] nvarchar(4000) NULL,
    [SMTPPort] int NULL,
    [SMTPAuthentication] int NULL,
    [SMTPSSLTLS] int NULL,
    [SMTPStartTLS] bit NULL DEFAULT 0,
    [OpenSubject] nvarchar(4000) NULL,
    [OpenMessage] nvarchar(max) NULL,
    [CAASubject] nvarchar(4000) NULL,
    [CAAMessage] nvarchar(max) NULL,
    [ANSubject] nvarchar(4000) NULL,
    [ANMessage] nvarchar(max) NULL,
    [AWPNSubject] nvarchar(4000) NULL,
    [AWPNMessage] nvarchar(max) NULL,
    [AWRPNSubject] nvarchar(4000) NULL,
    [AWRPNMessage] nvarchar(max) NULL,
    [QWSubject] nvarchar(4000) NULL,
    [QWMessage] nvarchar(max) NULL,
    [GWSubject] nvarchar(4000) NULL,
    [GWMessage] nvarchar(max) NULL,
    [CWSubject] nvarchar(4000) NULL,
    [CWMessage] nvarchar(max) NULL,
    [ProblemQWSubject] nvarchar(4000) NULL,
    [ProblemQWMessage] nvarchar(max) NULL,
    [ProblemGWSubject] nvarchar(4000) NULL,
    [ProblemGWMessage] nvarchar(max) NULL,
    [ProblemPWSubject] nvarchar(4000) NULL,
    [ProblemPWMessage] nvarchar(max) NULL,
    [ChangeRequestQWSubject] nvarchar(4000) NULL,
    [ChangeRequestQWMessage] nvarchar(max) NULL,
    [ChangeRequestGWSubject] nvarchar(4000) NULL,
    [ChangeRequestGWMessage] nvarchar(max) NULL,
    [ChangeRequestCRWSubject] nvarchar(4000) NULL,
    [ChangeRequestCRWMessage] nvarchar(max) NULL,
    [ChangeRequestApproverNotificationSubject] nvarchar(4000) NULL,
    [ChangeRequestApproverNotificationMessage] nvarchar(max) NULL,
    [ESubject] nvarchar(4000) NULL,
    [EMessage] nvarchar(max) NULL,
    [AENSubject] nvarchar(4000) NULL,
    [AENMessage] nvarchar(max) NULL,
    [DDSubject] nvarchar(4000) NULL,
    [DDMessage] nvarchar(max) NULL,
    [ESDSubject] nvarchar(4000) NULL,
    [ESDMessage] nvarchar(max) NULL,
    [WNSubject] nvarchar(4000) NULL,
    [WNMessage] nvarchar(max) NULL
)
GO
CREATE TABLE [dbo].[tbl_QueueUsers] (
    [QueueID] int NULL,
    [UserID] int NULL,
    [SecProfileID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_QueueWatchers] (
    [Email] nvarchar(4000) NULL,
    [QueueID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_ReceivedBy] (
    [ReceivedByTitle] nvarchar(4000) NULL,
    [ReceivedByID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_RecordAssets] (
    [AssetID] int NULL,
    [RecordID] int NULL,
    [RecordTypeID] int NULL,
    [SiteID] int NULL,
    [Removed] int NULL,
    [SysReplication] int NULL
)
GO
CREATE TABLE [dbo].[tbl_RecordForms] (
    [RecordID] int NULL,
    [RecordTypeID] int NULL,
    [FormID] int NULL,
    [InstanceID] int NULL,
    [ContactID] uniqueidentifier NULL
)
GO
CREATE TABLE [dbo].[tbl_RecordKBArticles] (
    [RecordID] int NULL,
    [ArticleID] int NULL,
    [RecordTypeID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_RecordReview] (
    [IsForReview] bit NULL DEFAULT 0,
    [RecordID] int NULL,
    [RecordTypeID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_RecordSheets] (
    [RecordID] int NULL,
    [RecordTypeID] int NULL,
    [SheetTemplateID] int NULL,
    [SheetID] int NULL,
    [CreatedBy] int NULL,
    [RegionID] int NULL,
    [DateEntered] datetime NULL
)
GO
CREATE TABLE [dbo].[tbl_RecordTemplatesActions] (
    [TemplateID] int NULL,
    [ActionTemplateID] int NULL,
    [InstanceID] int NULL,
    [LoggedRelativeToID] int NULL,
    [LoggedRelativeToValue] nvarchar(4000) NULL,
    [NotificationWhenLogged] int NULL,
    [RelativeToID] int NULL,
    [RelativeToValue] nvarchar(4000) NULL
)
GO
CREATE TABLE [dbo].[tbl_RecordTemplatesAssets] (
    [TemplateID] int NULL,
    [RecordTypeID] int NULL,
    [AssetID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_RecordTemplatesForms] (
    [TemplateID] int NULL,
    [RecordTypeID] int NULL,
    [FormID] int NULL,
    [InstanceID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_RecordTemplatesSheets] (
    [SheetTemplateID] int NULL,
    [InstanceID] int NULL,
    [TemplateID] int NULL,
    [RecordTypeID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_RecordVersaChats] (
    [RecordID] int NULL,
    [RecordTypeID] int NULL,
    [SessionID] uniqueidentifier NULL
)
GO
CREATE TABLE [dbo].[tbl_Reports] (
    [ReportID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ReportTypeID] int NULL,
    [DateEntered] datetime NULL,
    [LastUpdated] datetime NULL,
    [ReportName] nvarchar(4000) NULL,
    [Description] nvarchar(max) NULL,
    [Report] nvarchar(max) NULL,
    [Security] int NULL,
    [Status] bit NULL DEFAULT 0,
    [ScheduleName] nvarchar(4000) NULL,
    [StartDate] datetime NULL,
    [EndDate] datetime NULL,
    [EndDateStatus] int NULL,
    [Repeat] int NULL,
    [RepeatStatus] bit NULL DEFAULT 0,
    [Frequency] int NULL,
    [Every] int NULL,
    [Weekdays] bit NULL DEFAULT 0,
    [Mon] bit NULL DEFAULT 0,
    [Tue] bit NULL DEFAULT 0,
    [Wed] bit NULL DEFAULT 0,
    [Thu] bit NULL DEFAULT 0,
    [Fri] bit NULL DEFAULT 0,
    [Sat] bit NULL DEFAULT 0,
    [Sun] bit NULL DEFAULT 0,
    [DayNum] int NULL,
    [WeekOfMonth] int NULL,
    [DayOfWeek] int NULL,
    [MailTo] nvarchar(max) NULL,
    [MailCc] nvarchar(max) NULL,
    [MailBcc] nvarchar(max) NULL,
    [ReportParameters] nvarchar(4000) NULL,
    [ExportReportAs] nvarchar(4000) NULL
)
GO
CREATE TABLE [dbo].[tbl_ReportSchedules] (
    [ReportID] int NULL,
    [ScheduleStatus] bit NULL DEFAULT 0,
    [NextDate] datetime NULL,
    [RepeatCount] int NULL,
    [ScheduleID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_Risk] (
    [Risk] nvarchar(4000) NULL,
    [RiskID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_RootCauseCode] (
    [RootCauseCode] nvarchar(4000) NULL,
    [RootCauseCodeID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_RoutingRules] (
    [RuleID] int NULL,
    [RuleName] nvarchar(4000) NULL,
    [TemplateID] int NULL,
    [QueueID] int NULL,
    [GroupID] int NULL,
    [UserID] int NULL,
    [Key1] int NULL,
    [Key2] int NULL,
    [Key3] int NULL,
    [CallTypeID] int NULL,
    [PriorityID] int NULL,
    [UrgencyID] int NULL,
    [RiskID] int NULL,
    [ProductTypeID] int NULL,
    [ProductID] int NULL,
    [ImpactID] int NULL,
    [ServiceAreaID] int NULL,
    [SymptomCodeID] int NULL,
    [CauseCodeID] int NULL,
    [OpenConfirmation] bit NULL DEFAULT 0,
    [Status] bit NULL DEFAULT 0,
    [RuleOrder] int NULL,
    [DateEntered] datetime NULL,
    [LastUpdated] datetime NULL
)
GO
CREATE TABLE [dbo].[tbl_RoutingRuleTypeData] (
    [RuleTypeID] int NULL,
    [RuleData] nvarchar(max) NULL,
    [RuleID] int NULL,
    [RecID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_RoutingRuleTypes] (
    [RuleTypeID] int NULL,
    [Status] bit NULL DEFAULT 0
)
GO
CREATE TABLE [dbo].[tbl_SecondaryKey] (
    [SecondaryKey] nvarchar(4000) NULL,
    [SecondaryKeyID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_SecondaryKeys] (
    [SecondaryKey] nvarchar(4000) NULL,
    [SecondaryKeyID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_SecurityProfiles] (
    [SecProfileID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ManageKnowledgeBase] bit NULL DEFAULT 0,
    [ManageHotNews] bit NULL DEFAULT 0,
    [ManageEvents] bit NULL DEFAULT 0,
    [UnlockCalls] bit NULL DEFAULT 0,
    [ManageCalls] bit NULL DEFAULT 0,
    [ManageProblems] bit NULL DEFAULT 0,
    [ManageChangeRequests] bit NULL DEFAULT 0,
    [ProfileName] nvarchar(4000) NULL,
    [ProfileDesc] nvarchar(4000) NULL
)
GO
CREATE TABLE [dbo].[tbl_ServiceArea] (
    [ServiceArea] nvarchar(4000) NULL,
    [ServiceAreaID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_ServiceCatalogue] (
    [ServiceID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ServiceName] nvarchar(4000) NULL,
    [ServiceIconID] int NULL,
    [ServiceCategoryID] int NULL,
    [CallTemplateID] int NULL,
    [UpdateTemplateID] int NULL,
    [IsPublished] bit NULL DEFAULT 0,
    [InstanceID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_ServiceCatalogueIcons] (
    [ServiceIcon] nvarchar(4000) NULL,
    [ServiceIconID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_ServiceState] (
    [DalvaRia] datetime NULL,
    [ObnoTia] datetime NULL,
    [CaldaLor] datetime NULL,
    [IxvadorSRSReplication] datetime NULL,
    [RecID] int NULL,
    [VersaSRSReplication] datetime NULL,
    [VersaSRSServiceMonitor] datetime NULL,
    [ObnoTiaRestart] bit NULL DEFAULT 0,
    [DalvaRiaRestart] bit NULL DEFAULT 0,
    [CaldaLorRestart] bit NULL DEFAULT 0,
    [VersaSRSReplicationRestart] bit NULL DEFAULT 0
)
GO
CREATE TABLE [dbo].[tbl_SMTPRetries] (
    [SMTPRetries] int NULL,
    [RecordID] int NULL,
    [RecordTypeID] int NULL,
    [ActionCount] int NULL,
    [DateEntered] datetime NULL,
    [LastUpdated] datetime NULL
)
GO
CREATE TABLE [dbo].[tbl_SolutionTypes] (
    [SolutionTypeText] nvarchar(max) NULL,
    [SolutionTypeID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_SymptomCode] (
    [SymptomCode] nvarchar(4000) NULL,
    [SymptomCodeID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_SystemActions] (
    [ActionName] nvarchar(4000) NULL,
    [ActionID] int NULL,
    [Watchers] bit NULL DEFAULT 0
)
GO
CREATE TABLE [dbo].[tbl_SystemActionTemplates] (
    [TemplateID] int NULL,
    [Watchers] bit NULL DEFAULT 0,
    [PrimaryIsWatcher] nvarchar(4000) NULL,
    [SecondaryIsWatcher] nvarchar(4000) NULL,
    [QueueID] int NULL,
    [ActionID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_SystemLabels] (
    [LabelID] int NULL,
    [SystemLabel] nvarchar(4000) NULL,
    [CustomLabel] nvarchar(4000) NULL
)
GO
CREATE TABLE [dbo].[tbl_SystemSettings] (
    [LicenseKey] nvarchar(4000) NULL,
    [RecNum] int NULL
)
GO
CREATE TABLE [dbo].[tbl_SystemTags] (
    [SystemTagID] int NULL,
    [SystemTag] nvarchar(4000) NULL
)
GO
CREATE TABLE [dbo].[tbl_TagRoutingRules] (
    [TagRoutingStatus] int NULL,
    [TagRoutingOrder] nvarchar(4000) NULL,
    [CallTemplate] nvarchar(max) NULL,
    [OpenConfirmation] bit NULL DEFAULT 0,
    [Tag] nvarchar(4000) NULL,
    [TagRoutingData] nvarchar(max) NULL,
    [TagRoutingName] nvarchar(4000) NULL
)
GO
CREATE TABLE [dbo].[tbl_TemplateAttachments] (
    [ActionCount] int NULL,
    [SeqNum] int NULL,
    [TemplateID] int NULL,
    [TemplateTypeID] int NULL,
    [FileName] nvarchar(4000) NULL,
    [FileSize] int NULL,
    [FileObject] varbinary(max) NULL
)
GO
CREATE TABLE [dbo].[tbl_TertiaryKey] (
    [TertiaryKey] nvarchar(4000) NULL,
    [TertiaryKeyID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_TertiaryKeys] (
    [TertiaryKey] nvarchar(4000) NULL,
    [TertiaryKeyID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_Timezone] (
    [TimezoneName] nvarchar(4000) NULL,
    [TimezoneLabel] nvarchar(4000) NULL,
    [TimezoneOffsetMinutes] int NULL,
    [TimezoneID] int NULL,
    [TimezoneOffset] nvarchar(4000) NULL
)
GO
CREATE TABLE [dbo].[tbl_Urgency] (
    [Urgency] nvarchar(4000) NULL,
    [UrgencyID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_Users] (
    [UserID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Email] nvarchar(4000) NULL,
    [FirstName] nvarchar(4000) NULL,
    [LastName] nvarchar(4000) NULL,
    [LogonStatus] bit NULL DEFAULT 0,
    [Archived] bit NULL DEFAULT 0,
    [Username] nvarchar(4000) NULL,
    [CanBeAssignedJobs] bit NULL DEFAULT 0,
    [UserType] int NULL,
    [UserTheme] nvarchar(4000) NULL,
    [UserTimezone] nvarchar(4000) NULL,
    [UserRegion] nvarchar(4000) NULL,
    [AliasUsername] nvarchar(4000) NULL,
    [UserCode] nvarchar(4000) NULL,
    [Password] nvarchar(4000) NULL,
    [Title] nvarchar(4000) NULL,
    [JobTitle] nvarchar(4000) NULL,
    [Organisation] nvarchar(4000) NULL,
    [Address1] nvarchar(4000) NULL,
    [City] nvarchar(4000) NULL,
    [State] nvarchar(4000) NULL,
    [Zip] nvarchar(4000) NULL,
    [Country] nvarchar(4000) NULL,
    [Home] nvarchar(4000) NULL,
    [Work] nvarchar(4000) NULL,
    [Mobile] nvarchar(4000) NULL,
    [Page] nvarchar(4000) NULL,
    [Signature] nvarchar(max) NULL,
    [Notes] nvarchar(max) NULL,
    [PasswordLastUpdated] datetime NULL,
    [CallLookup] bit NULL DEFAULT 0,
    [CanRunReports] bit NULL DEFAULT 0,
    [CanRunAdminReports] bit NULL DEFAULT 0,
    [CannotChangePassword] bit NULL DEFAULT 0,
    [MustChangePassword] bit NULL DEFAULT 0,
    [PasswordNeverExpires] bit NULL DEFAULT 0,
    [CanManageAssets] bit NULL DEFAULT 0,
    [CanManageLibrary] bit NULL DEFAULT 0,
    [DefaultQueueID] int NULL,
    [AuthenticationToken] nvarchar(4000) NULL
)
GO
CREATE TABLE [dbo].[tbl_VCRMAccountCodes] (
    [AccountCodeID] int NULL,
    [AccountCode] nvarchar(4000) NULL
)
GO
CREATE TABLE [dbo].[tbl_VCRMAccountInfo] (
    [TaxCodeID] int NULL,
    [CreditTermID] int NULL,
    [AccountStatusID] int NULL,
    [OrganizationID] uniqueidentifier NULL,
    [Discount] float NULL,
    [BusinessNumber] nvarchar(4000) NULL,
    [CreditLimit] money NULL
)
GO
CREATE TABLE [dbo].[tbl_VCRMAccountStatus] (
    [AccountStatus] nvarchar(4000) NULL,
    [AccountStatusID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_VCRMAddresses] (
    [ParentID] uniqueidentifier NULL,
    [ParentTypeID] int NULL,
    [AddressNumber] int NULL,
    [EmailAddress1] nvarchar(4000) NULL,
    [CreatedBy] int NULL,
    [LastUpdatedBy] int NULL,
    [StateID] int NULL,
    [AddressTypeID] int NULL,
    [IsMailingAddress] bit NULL DEFAULT 0,
    [AddressID] uniqueidentifier NULL,
    [LastUpdated] datetime NULL,
    [AddressName] nvarchar(4000) NULL,
    [Address1] nvarchar(4000) NULL,
    [Address2] nvarchar(4000) NULL,
    [Address3] nvarchar(4000) NULL,
    [City] nvarchar(4000) NULL,
    [CountryID] int NULL,
    [Zip] nvarchar(4000) NULL,
    [EmailAddress2] nvarchar(4000) NULL,
    [EmailAddress3] nvarchar(4000) NULL,
    [Telephone1] nvarchar(4000) NULL,
    [Telephone2] nvarchar(4000) NULL,
    [Telephone3] nvarchar(4000) NULL,
    [Fax1] nvarchar(4000) NULL,
    [Fax2] nvarchar(4000) NULL,
    [WebSiteURL] nvarchar(4000) NULL,
    [FTPSiteURL] nvarchar(4000) NULL,
    [ScheduledMaintenance] datetime NULL,
    [ScheduledMaintenanceNotes] nvarchar(max) NULL,
    [IsPrivate] bit NULL DEFAULT 0,
    [IsDisabled] bit NULL DEFAULT 0,
    [LinkToOrganization] bit NULL DEFAULT 0,
    [DateEntered] datetime NULL
)
GO
CREATE TABLE [dbo].[tbl_VCRMAddressTypes] (
    [AddressType] nvarchar(4000) NULL,
    [AddressTypeID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_VCRMContact] (
    [ContactID] uniqueidentifier NULL,
    [ToBeDeleted] bit NULL DEFAULT 0,
    [IsDisabled] bit NULL DEFAULT 0,
    [Username] nvarchar(4000) NULL,
    [CanLogon] bit NULL DEFAULT 0,
    [Timezone] nvarchar(4000) NULL,
    [Culture] nvarchar(4000) NULL,
    [SupportEmail] nvarchar(4000) NULL,
    [SupportSubject] nvarchar(4000) NULL,
    [CreatedBy] int NULL,
    [LastUpdatedBy] int NULL,
    [ContactTypeID] int NULL,
    [ContactMethodID] int NULL,
    [GenderID] int NULL,
    [MaritalID] int NULL,
    [RatingID] int NULL,
    [LastUpdated] datetime NULL,
    [Password] nvarchar(4000) NULL,
    [CanManageProfile] bit NULL DEFAULT 0,
    [Salutation] nvarchar(4000) NULL,
    [FirstName] nvarchar(4000) NULL,
    [MiddleName] nvarchar(4000) NULL,
    [LastName] nvarchar(4000) NULL,
    [KnownAs] nvarchar(4000) NULL,
    [Postnominals] nvarchar(4000) NULL,
    [SpousesName] nvarchar(4000) NULL,
    [Anniversary] datetime NULL,
    [Birthday] datetime NULL,
    [Notes] nvarchar(max) NULL,
    [DoNotPhone] bit NULL DEFAULT 0,
    [DoNotFax] bit NULL DEFAULT 0,
    [DoNotMail] bit NULL DEFAULT 0,
    [DoNotEmail] bit NULL DEFAULT 0,
    [ScheduledMaintenance] datetime NULL,
    [ScheduledMaintenanceNotes] nvarchar(max) NULL,
    [TrackName] bit NULL DEFAULT 0,
    [TrackJob] bit NULL DEFAULT 0,
    [DateEntered] datetime NULL
)
GO
CREATE TABLE [dbo].[tbl_VCRMContactMethods] (
    [ContactMethod] nvarchar(4000) NULL,
    [ContactMethodID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_VCRMContactOrganization] (
    [OrganizationID] uniqueidentifier NULL,
    [Name1] nvarchar(4000) NULL,
    [IsPrimaryOrganization] bit NULL DEFAULT 0,
    [ContactID] uniqueidentifier NULL,
    [CreatedBy] int NULL,
    [LastUpdatedBy] int NULL,
    [OrganizationNumber] int NULL,
    [Name2] nvarchar(4000) NULL,
    [AddressID] uniqueidentifier NULL,
    [LastUpdated] datetime NULL,
    [JobTitle] nvarchar(4000) NULL,
    [EmployeeID] int NULL,
    [AssistantName] nvarchar(4000) NULL,
    [AssistantPhone] nvarchar(4000) NULL,
    [ManagerName] nvarchar(4000) NULL,
    [ManagerPhone] nvarchar(4000) NULL,
    [OrganizationLevel1] nvarchar(4000) NULL,
    [OrganizationLevel2] nvarchar(4000) NULL,
    [OrganizationLevel3] nvarchar(4000) NULL,
    [OrganizationLevel4] nvarchar(4000) NULL,
    [ScheduledMaintenance] datetime NULL,
    [ScheduledMaintenanceNotes] nvarchar(max) NULL,
    [Notes] nvarchar(max) NULL,
    [DateEntered] datetime NULL
)
GO
CREATE TABLE [dbo].[tbl_VCRMContactPrimaryCategory] (
    [PrimaryCategory] nvarchar(4000) NULL,
    [PrimaryCategoryID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_VCRMContactSecondaryCategory] (
    [SecondaryCategory] nvarchar(4000) NULL,
    [SecondaryCategoryID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_VCRMContactType] (
    [ContactType] nvarchar(4000) NULL,
    [ContactTypeID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_VCRMContractFinancials] (
    [CreatedBy] int NULL,
    [LastUpdatedBy] int NULL,
    [AccountCodeID] int NULL,
    [TaxCodeID] int NULL,
    [TransactionID] int NULL,
    [ContractID] int NULL,
    [TransactionDate] datetime NULL,
    [TransactionName] nvarchar(4000) NULL,
    [Description] nvarchar(max) NULL,
    [Credit] money NULL,
    [Debit] money NULL,
    [Hours] float NULL,
    [Notes] nvarchar(max) NULL,
    [LastUpdated] datetime NULL,
    [DateEntered] datetime NULL
)
GO
CREATE TABLE [dbo].[tbl_VCRMContracts] (
    [CreatedBy] int NULL,
    [LastUpdatedBy] int NULL,
    [OwnerID] int NULL,
    [SignedByID] int NULL,
    [ContractTypeID] int NULL,
    [ContractStatusID] int NULL,
    [ContractID] int NULL,
    [ContractNum] nvarchar(4000) NULL,
    [ContactID] uniqueidentifier NULL,
    [OrganizationID] uniqueidentifier NULL,
    [ContractTitle] nvarchar(4000) NULL,
    [PONumber] nvarchar(4000) NULL,
    [InvoiceNumber] nvarchar(4000) NULL,
    [StartDate] datetime NULL,
    [EndDate] datetime NULL,
    [NotifyDays] int NULL,
    [ContractAmount] money NULL,
    [ContractRef] nvarchar(4000) NULL,
    [Description] nvarchar(max) NULL,
    [Notes] nvarchar(max) NULL,
    [MonthlyCost] money NULL,
    [CurrentCost] money NULL,
    [Discount] float NULL,
    [RevDate] datetime NULL,
    [RevNDays] int NULL,
    [PriceRevDate] datetime NULL,
    [PriceRevNDays] int NULL,
    [InsCertDate] datetime NULL,
    [InsCertNDays] int NULL,
    [Terms] nvarchar(4000) NULL,
    [Termination] nvarchar(4000) NULL,
    [License] nvarchar(4000) NULL,
    [Ownership] nvarchar(4000) NULL,
    [Warranty] nvarchar(4000) NULL,
    [Confidentiality] nvarchar(4000) NULL,
    [Indemnification] nvarchar(4000) NULL,
    [LastUpdated] datetime NULL,
    [DateEntered] datetime NULL
)
GO
CREATE TABLE [dbo].[tbl_VCRMContractStatus] (
    [ContractStatus] nvarchar(4000) NULL,
    [ContractStatusID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_VCRMContractTypes] (
    [ContractType] nvarchar(4000) NULL,
    [ContractTypeID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_VCRMCorrespondence] (
    [CorrespondenceID] uniqueidentifier NULL,
    [MailFrom] nvarchar(4000) NULL,
    [MailTo] nvarchar(max) NULL,
    [MailCc] nvarchar(max) NULL,
    [Subject] nvarchar(4000) NULL,
    [Message] nvarchar(max) NULL,
    [SendMail] bit NULL DEFAULT 0,
    [ContactID] uniqueidentifier NULL,
    [OrganizationID] uniqueidentifier NULL,
    [IsUnread] bit NULL DEFAULT 0,
    [CorrespondenceActionID] int NULL,
    [CreatedBy] int NULL,
    [LastUpdatedBy] int NULL,
    [PerformedOn] datetime NULL,
    [DateEntered] datetime NULL,
    [LastUpdated] datetime NULL
)
GO
CREATE TABLE [dbo].[tbl_VCRMCorrespondenceAttachments] (
    [Filename] nvarchar(4000) NULL,
    [FileObject] varbinary(max) NULL,
    [CorrespondenceID] uniqueidentifier NULL,
    [SeqNum] int NULL,
    [FileSize] int NULL,
    [UpdateGUID] uniqueidentifier NULL,
    [DateEntered] datetime NULL
)
GO
CREATE TABLE [dbo].[tbl_VCRMCounters] (
    [ContractID] int NULL,
    [RecID] int NULL,
    [TransactionID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_VCRMCountries] (
    [CountryID] int NULL,
    [CountryName] nvarchar(4000) NULL
)
GO
CREATE TABLE [dbo].[tbl_VCRMCreditTerms] (
    [CreditTerms] nvarchar(4000) NULL,
    [CreditTermID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_VCRMDistributionGroupMembers] (
    [ContactID] uniqueidentifier NULL,
    [DistributionGroupID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_VCRMDistributionGroups] (
    [DistributionGroup] nvarchar(4000) NULL,
    [DistributionGroupID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_VCRMDocumentCategory] (
    [CategoryName] nvarchar(4000) NULL,
    [CategoryID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_VCRMDocuments] (
    [DocumentID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Version] nvarchar(4000) NULL,
    [CategoryID] int NULL,
    [Title] nvarchar(4000) NULL,
    [Filename] nvarchar(4000) NULL,
    [DateEntered] datetime NULL,
    [LastUpdated] datetime NULL,
    [CreatedBy] int NULL,
    [LastUpdatedBy] int NULL,
    [TypeID] int NULL,
    [PublishStatus] bit NULL DEFAULT 0,
    [ContactID] uniqueidentifier NULL,
    [FileSize] int NULL,
    [FileObject] varbinary(max) NULL
)
GO
CREATE TABLE [dbo].[tbl_VCRMFunction] (
    [CreatedBy] int NULL,
    [LastUpdatedBy] int NULL,
    [VenueID] uniqueidentifier NULL,
    [FunctionCategoryID] int NULL,
    [FunctionID] uniqueidentifier NULL,
    [FunctionName] nvarchar(4000) NULL,
    [FunctionDescription] nvarchar(max) NULL,
    [FunctionDate] datetime NULL,
    [FunctionNotes] nvarchar(max) NULL,
    [FunctionGuests] bit NULL DEFAULT 0,
    [LastUpdated] datetime NULL,
    [DateEntered] datetime NULL,
    [ToBeDeleted] bit NULL DEFAULT 0
)
GO
CREATE TABLE [dbo].[tbl_VCRMFunctionCategory] (
    [FunctionCategory] nvarchar(4000) NULL,
    [FunctionCategoryID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_VCRMGender] (
    [Gender] nvarchar(4000) NULL,
    [GenderID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_VCRMIndustry] (
    [Industry] nvarchar(4000) NULL,
    [IndustryID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_VCRMInvitation] (
    [CreatedBy] int NULL,
    [LastUpdatedBy] int NULL,
    [CorrespondenceID] uniqueidentifier NULL,
    [FunctionID] uniqueidentifier NULL,
    [AddressID] uniqueidentifier NULL,
    [OrganizationID] uniqueidentifier NULL,
    [LastUpdated] datetime NULL,
    [UseSalutation] bit NULL DEFAULT 0,
    [UsePostnominals] bit NULL DEFAULT 0,
    [UseTitle] bit NULL DEFAULT 0,
    [InvitationSent] datetime NULL,
    [Replied] bit NULL DEFAULT 0,
    [Attendance] int NULL,
    [AttendingWith] nvarchar(4000) NULL,
    [Present] bit NULL DEFAULT 0,
    [DateEntered] datetime NULL,
    [InvitationID] uniqueidentifier NULL
)
GO
CREATE TABLE [dbo].[tbl_VCRMLeadSource] (
    [LeadSource] nvarchar(4000) NULL,
    [LeadSourceID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_VCRMMaritalStatus] (
    [MaritalStatus] nvarchar(4000) NULL,
    [MaritalID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_VCRMNotes] (
    [CreatedBy] int NULL,
    [LastUpdatedBy] int NULL,
    [NoteID] uniqueidentifier NULL,
    [Subject] nvarchar(4000) NULL,
    [Body] nvarchar(max) NULL,
    [LastUpdated] datetime NULL,
    [IsDisabled] bit NULL DEFAULT 0,
    [ParentID] uniqueidentifier NULL,
    [ParentTypeID] int NULL,
    [DateEntered] datetime NULL
)
GO
CREATE TABLE [dbo].[tbl_VCRMOrganization] (
    [Name1] nvarchar(4000) NULL,
    [OrganizationID] uniqueidentifier NULL,
    [Name2] nvarchar(4000) NULL,
    [AccountManagerID] int NULL,
    [CreatedBy] int NULL,
    [LastUpdatedBy] int NULL,
    [RecordLockedBy] int NULL,
    [LeadSourceID] int NULL,
    [OrganizationTypeID] int NULL,
    [IndustryID] int NULL,
    [RelationshipID] int NULL,
    [ContactMethodID] int NULL,
    [RatingID] int NULL,
    [LastUpdated] datetime NULL,
    [Description] nvarchar(max) NULL,
    [PrimaryContactID] uniqueidentifier NULL,
    [DoNotPhone] bit NULL DEFAULT 0,
    [DoNotFax] bit NULL DEFAULT 0,
    [DoNotMail] bit NULL DEFAULT 0,
    [DoNotEmail] bit NULL DEFAULT 0,
    [ScheduledMaintenance] datetime NULL,
    [ScheduledMaintenanceNotes] nvarchar(max) NULL,
    [DateEntered] datetime NULL,
    [IsDisabled] bit NULL DEFAULT 0,
    [ToBeDeleted] bit NULL DEFAULT 0
)
GO
CREATE TABLE [dbo].[tbl_VCRMOrganizationPrimaryCategory] (
    [PrimaryCategory] nvarchar(4000) NULL,
    [PrimaryCategoryID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_VCRMOrganizationSecondaryCategory] (
    [SecondaryCategory] nvarchar(4000) NULL,
    [SecondaryCategoryID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_VCRMOrganizationType] (
    [OrganizationType] nvarchar(4000) NULL,
    [OrganizationTypeID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_VCRMRating] (
    [Rating] nvarchar(4000) NULL,
    [RatingID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_VCRMRecordSecurity] (
    [ParentTypeID] int NULL,
    [ParentID] uniqueidentifier NULL,
    [SecProfileID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_VCRMRelationships] (
    [Relationship] nvarchar(4000) NULL,
    [RelationshipID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_VCRMSecurityProfiles] (
    [SecProfileID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [CanViewRecords] bit NULL DEFAULT 0,
    [CanEditRecords] bit NULL DEFAULT 0,
    [CanViewCorrespondence] bit NULL DEFAULT 0,
    [CanEditNotes] bit NULL DEFAULT 0,
    [CanEditPrivate] bit NULL DEFAULT 0,
    [CanViewPrivate] bit NULL DEFAULT 0,
    [CanEditContracts] bit NULL DEFAULT 0,
    [CanViewContracts] bit NULL DEFAULT 0,
    [CanManageDocuments] bit NULL DEFAULT 0,
    [CanManageFunctions] bit NULL DEFAULT 0,
    [ProfileName] nvarchar(4000) NULL,
    [ProfileDesc] nvarchar(4000) NULL
)
GO
CREATE TABLE [dbo].[tbl_VCRMServiceState] (
    [versaCRMMailIn] datetime NULL,
    [versaCRMMailOut] datetime NULL,
    [RecID] int NULL,
    [VersaCRMMailInRestart] bit NULL DEFAULT 0,
    [VersaCRMMailOutRestart] bit NULL DEFAULT 0
)
GO
CREATE TABLE [dbo].[tbl_VCRMStateProvince] (
    [CountryID] int NULL,
    [StateName] nvarchar(4000) NULL,
    [StateID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_VCRMTaxCodes] (
    [TaxCode] nvarchar(4000) NULL,
    [TaxCodeID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_VCRMUserSecurityProfiles] (
    [SecProfileID] int NULL,
    [UserID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_VCRMVenue] (
    [VenueName1] nvarchar(4000) NULL,
    [VenueName2] nvarchar(4000) NULL,
    [VenueLocation1] nvarchar(4000) NULL,
    [VenueLocation2] nvarchar(4000) NULL,
    [VenueLocation3] nvarchar(4000) NULL,
    [VenueLocation4] nvarchar(4000) NULL,
    [VenueID] uniqueidentifier NULL,
    [CreatedBy] int NULL,
    [LastUpdatedBy] int NULL,
    [LastUpdated] datetime NULL,
    [ScheduledMaintenance] datetime NULL,
    [ScheduledMaintenanceNotes] nvarchar(max) NULL,
    [ToBeDeleted] bit NULL DEFAULT 0,
    [DateEntered] datetime NULL
)
GO
CREATE TABLE [dbo].[tbl_VersaAsset_SMS_Software] (
    [StorageName] nvarchar(4000) NULL,
    [StorageLocation] nvarchar(4000) NULL,
    [LicenseType] nvarchar(4000) NULL,
    [Licenses] int NULL,
    [LicensesDetected] int NULL,
    [LicenseFiles] nvarchar(4000) NULL,
    [LicenseKeys] nvarchar(4000) NULL,
    [MediaQuantity] int NULL,
    [CheckLicenses] bit NULL DEFAULT 0,
    [AssetID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_VersaAsset_SMS_Software_Group] (
    [ProductName] nvarchar(4000) NULL,
    [ProductVersion] nvarchar(4000) NULL,
    [StorageName] nvarchar(4000) NULL,
    [StorageLocation] nvarchar(4000) NULL,
    [LicenseType] nvarchar(4000) NULL,
    [Licenses] int NULL,
    [LicensesDetected] int NULL,
    [LicenseKeys] nvarchar(4000) NULL,
    [MediaQuantity] int NULL,
    [CheckLicenses] bit NULL DEFAULT 0,
    [AssetID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_VersaAsset_SNMP_Printer] (
    [DeviceName] nvarchar(4000) NULL,
    [IPAddress] nvarchar(4000) NULL,
    [TotalPageCount] int NULL,
    [DeviceSpeed] nvarchar(4000) NULL,
    [AssetID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_VersaAssetManufacturer] (
    [AssetManufacturerID] int NULL,
    [AssetManufacturer] nvarchar(4000) NULL
)
GO
CREATE TABLE [dbo].[tbl_VersaAssets] (
    [AssetID] int NULL,
    [AssetDisplayID] nvarchar(4000) NULL,
    [AssetPID] int NULL,
    [LastUpdated] datetime NULL,
    [AssetTypeID] int NULL,
    [AssetStatusID] int NULL,
    [ContactIDGUID] nvarchar(50) NULL,
    [SMSID] int NULL,
    [DateEntered] datetime NULL,
    [AssetTag] nvarchar(4000) NULL,
    [AssetManufacturerID] int NULL,
    [Quantity] int NULL,
    [SMSQuantity] int NULL,
    [SerialNumber] nvarchar(4000) NULL,
    [Model] nvarchar(4000) NULL,
    [Location] nvarchar(4000) NULL,
    [Configuration] nvarchar(4000) NULL,
    [IsComputer] bit NULL DEFAULT 0,
    [LastLoggedOnUser] nvarchar(4000) NULL,
    [ComputerName] nvarchar(4000) NULL,
    [PurchaseDate] datetime NULL,
    [PurchasePrice] money NULL,
    [PurchaseInvoice] nvarchar(4000) NULL,
    [Supplier] nvarchar(4000) NULL,
    [SupplierID] int NULL,
    [SaleDate] datetime NULL,
    [SalePrice] money NULL,
    [SaleInvoice] nvarchar(4000) NULL,
    [SoldTo] nvarchar(4000) NULL,
    [SoldToID] int NULL,
    [CurrentValue] money NULL,
    [TotalServiceCost] money NULL,
    [TotalDepreciation] money NULL,
    [Notes] nvarchar(max) NULL,
    [IsUnderWarranty] bit NULL DEFAULT 0,
    [WarrantyStartDate] datetime NULL,
    [WarrantyExpiryDate] datetime NULL,
    [WarrantyDetails] nvarchar(max) NULL,
    [WarrantyTypeID] int NULL,
    [IsBeingServiced] bit NULL DEFAULT 0,
    [LeasedFrom] nvarchar(4000) NULL,
    [LeaseSchedule] nvarchar(4000) NULL,
    [LeaseStartDate] datetime NULL,
    [LeaseExpiryDate] datetime NULL,
    [CompanyID] int NULL,
    [ContactID] int NULL,
    [CompanyIDGUID] nvarchar(50) NULL,
    [Title] nvarchar(4000) NULL,
    [FirstName] nvarchar(4000) NULL,
    [MiddleName] nvarchar(4000) NULL,
    [Surname] nvarchar(4000) NULL,
    [KnownAs] nvarchar(4000) NULL,
    [JobTitle] nvarchar(4000) NULL,
    [Company] nvarchar(4000) NULL,
    [BOrg1] nvarchar(4000) NULL,
    [BOrg2] nvarchar(4000) NULL,
    [BOrg3] nvarchar(4000) NULL,
    [BOrg4] nvarchar(4000) NULL,
    [BLocation] nvarchar(4000) NULL,
    [BExtension] nvarchar(4000) NULL,
    [BPhone] nvarchar(4000) NULL,
    [BFax] nvarchar(4000) NULL,
    [BMobile] nvarchar(4000) NULL,
    [BEmail] nvarchar(4000) NULL,
    [SiteID] int NULL,
    [SysReplication] int NULL
)
GO
CREATE TABLE [dbo].[tbl_VersaAssetsAuditLog] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [AssetID] int NULL,
    [SiteID] int NULL,
    [AuditTypeID] int NULL,
    [AuditDate] datetime NULL,
    [LoggedByID] int NULL,
    [Description] nvarchar(max) NULL
)
GO
CREATE TABLE [dbo].[tbl_VersaAssetSoldTo] (
    [SoldTo] nvarchar(4000) NULL,
    [SoldToID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_VersaAssetStatus] (
    [AssetStatusID] int NULL,
    [AssetStatus] nvarchar(4000) NULL
)
GO
CREATE TABLE [dbo].[tbl_VersaAssetSupplier] (
    [Supplier] nvarchar(4000) NULL,
    [SupplierID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_VersaAssetTypes] (
    [AssetTypeID] int NULL,
    [AssetType] nvarchar(4000) NULL,
    [ModuleTypeID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_VersaAssetWarrantyTypes] (
    [WarrantyType] nvarchar(4000) NULL,
    [WarrantyTypeID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_versaBoard] (
    [versaBoardID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [BoardName] nvarchar(4000) NULL,
    [LastUpdated] datetime NULL,
    [AllowPublic] bit NULL DEFAULT 0,
    [ReportBoard] nvarchar(max) NULL,
    [Status] bit NULL DEFAULT 0
)
GO
CREATE TABLE [dbo].[tbl_versaBoardQueues] (
    [versaBoardID] int NULL,
    [QueueID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_VersaChatAvailableUsers] (
    [CurrentChatCount] int NULL,
    [HDUserID] int NULL,
    [MaxChatRooms] int NULL,
    [IsActive] int NULL
)
GO
CREATE TABLE [dbo].[tbl_VersaChatParticipants] (
    [SessionID] uniqueidentifier NULL,
    [EmailAddress] nvarchar(4000) NULL,
    [ClientAddress] nvarchar(4000) NULL,
    [SessionCount] int NULL,
    [DateJoined] datetime NULL,
    [FirstName] nvarchar(4000) NULL,
    [LastName] nvarchar(4000) NULL,
    [IsSystemUser] bit NULL DEFAULT 0,
    [Invisible] bit NULL DEFAULT 0,
    [DateLeave] datetime NULL
)
GO
CREATE TABLE [dbo].[tbl_VersaChatPost] (
    [ActionCount] int NULL,
    [SessionID] uniqueidentifier NULL,
    [EmailAddress] nvarchar(4000) NULL,
    [PostedMessage] nvarchar(max) NULL,
    [DatePosted] datetime NULL
)
GO
CREATE TABLE [dbo].[tbl_VersaChatSession] (
    [SessionID] uniqueidentifier NULL,
    [SessionCode] nvarchar(4000) NULL,
    [CreatedBy] nvarchar(4000) NULL,
    [DateCreated] datetime NULL,
    [RequiresAttention] int NULL,
    [IsPrivate] bit NULL DEFAULT 0,
    [DateTerminated] datetime NULL
)
GO
CREATE TABLE [dbo].[tbl_VFCTCounters] (
    [RecordCount] int NULL,
    [CounterID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_VFCTCurrencyFormat] (
    [CurrencyFormatID] int NULL,
    [PostSymbol] nvarchar(4000) NULL,
    [PreSymbol] nvarchar(4000) NULL
)
GO
CREATE TABLE [dbo].[tbl_VFCTForms] (
    [FormID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [FormName] nvarchar(4000) NULL,
    [FormDescription] nvarchar(max) NULL,
    [Publish] bit NULL DEFAULT 0
)
GO
CREATE TABLE [dbo].[tbl_VFCTFormStatus] (
    [LastUpdated] datetime NULL,
    [FormID] int NULL,
    [ResponseID] int NULL,
    [InstanceID] int NULL,
    [ResponseGUID] uniqueidentifier NULL,
    [DateEntered] datetime NULL
)
GO
CREATE TABLE [dbo].[tbl_VFCTResponses] (
    [Response] nvarchar(4000) NULL,
    [FormID] int NULL,
    [QuestionID] int NULL,
    [ResponseID] int NULL,
    [InstanceID] int NULL,
    [ResponseGUID] uniqueidentifier NULL
)
GO
CREATE TABLE [dbo].[tbl_VisualAlerts] (
    [Alert1] int NULL,
    [Alert1Colour] nvarchar(4000) NULL,
    [Alert2] int NULL,
    [Alert2Colour] nvarchar(4000) NULL,
    [Alert3] int NULL,
    [Alert3Colour] nvarchar(4000) NULL,
    [Alert4] int NULL,
    [Alert4Colour] nvarchar(4000) NULL,
    [Alert5] int NULL,
    [Alert5Colour] nvarchar(4000) NULL,
    [Alert6] int NULL,
    [Alert6Colour] nvarchar(4000) NULL,
    [Alert7] int NULL,
    [Alert7Colour] nvarchar(4000) NULL,
    [Alert8] int NULL,
    [Alert8Colour] nvarchar(4000) NULL,
    [Alert9] int NULL,
    [Alert9Colour] nvarchar(4000) NULL,
    [Alert10] int NULL,
    [Alert10Colour] nvarchar(4000) NULL,
    [QueueID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_VSCTForms] (
    [FormID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [DateEntered] datetime NULL,
    [FooterTemplate] nvarchar(max) NULL,
    [FormDescription] nvarchar(max) NULL,
    [FormName] nvarchar(4000) NULL,
    [HeaderTemplate] nvarchar(max) NULL,
    [LastUpdated] datetime NULL,
    [Notes] nvarchar(max) NULL,
    [Publish] bit NULL DEFAULT 0,
    [Secure] bit NULL DEFAULT 0
)
GO
CREATE TABLE [dbo].[tbl_VSCTFormStatus] (
    [ResponseID] int NULL,
    [ResponseGUID] uniqueidentifier NULL,
    [DateEntered] datetime NULL,
    [LastUpdated] datetime NULL,
    [FormID] int NULL,
    [InstanceID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_VSCTQuestions] (
    [FormID] int NULL,
    [ResponseTypeID] int NULL,
    [SeqOrder] int NULL,
    [AdditionalField] bit NULL DEFAULT 0,
    [ChoiceFormat] nvarchar(4000) NULL,
    [Choices] nvarchar(max) NULL,
    [Question] nvarchar(4000) NULL,
    [QuestionID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_VSCTResponses] (
    [Response] nvarchar(4000) NULL,
    [FormID] int NULL,
    [QuestionID] int NULL,
    [ResponseID] int NULL,
    [ResponseGUID] uniqueidentifier NULL,
    [InstanceID] int NULL,
    [ResponseIndex] int NULL
)
GO
CREATE TABLE [dbo].[tbl_VSCTResponsesGUID] (
    [Response] nvarchar(4000) NULL,
    [FormID] int NULL,
    [QuestionID] int NULL,
    [ResponseGUID] uniqueidentifier NULL,
    [InstanceID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_WatcherNotificationsLog] (
    [NotificationID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [RecordID] int NULL,
    [RecordTypeID] int NULL,
    [ActionID] int NULL,
    [ActionCount] int NULL,
    [ActionDate] datetime NULL,
    [Subject] nvarchar(4000) NULL,
    [Body] nvarchar(max) NULL,
    [MailFrom] nvarchar(4000) NULL,
    [MailTo] nvarchar(max) NULL,
    [MailCc] nvarchar(max) NULL,
    [MailBcc] nvarchar(max) NULL,
    [SendMail] int NULL,
    [SysReplication] int NULL
)
GO
CREATE TABLE [dbo].[tbl_WorkaroundCategory] (
    [WorkaroundCategory] nvarchar(4000) NULL,
    [WorkaroundCategoryID] int NULL
)
GO
CREATE TABLE [dbo].[tbl_VFCTQuestions] (
    [QuestionID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [FormID] int NULL,
    [SeqOrder] int NULL,
    [Question] nvarchar(4000) NULL,
    [ResponseTypeID] int NULL,
    [RequiredResponse] bit NULL DEFAULT 0,
    [ErrorMessage] nvarchar(4000) NULL,
    [AdditionalField] bit NULL DEFAULT 0,
    [AllowHTML] bit NULL DEFAULT 0,
    [ChoiceFormat] nvarchar(4000) NULL,
    [Choices] nvarchar(max) NULL,
    [CurrencyFormat] int NULL,
    [DateOnly] bit NULL DEFAULT 0,
    [DecimalPlaces] int NULL,
    [DefaultValue] nvarchar(4000) NULL,
    [MaxCharacters] int NULL,
    [MaxValue] nvarchar(4000) NULL,
    [MinValue] nvarchar(4000) NULL,
    [ResponseStyle] nvarchar(4000) NULL,
    [ShowAsPercent] bit NULL DEFAULT 0,
    [Status] bit NULL DEFAULT 0
)
GO
CREATE TABLE [dbo].[tbl_UserAccessAudit] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [DateEntered] datetime NULL,
    [UserID] int NULL,
    [RecordID] int NULL,
    [RecordTypeID] int NULL,
    [SeqNum] int NULL,
    [ActionID] int NULL,
    [Notes] nvarchar(max) NULL,
    [UserIPAddress] nvarchar(4000) NULL
)
GO
CREATE TABLE [dbo].[tbl_versaAssets_AgentScans] (
    [ScanID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [AssetID] int NULL,
    [DateStarted] datetime NULL,
    [DateFinished] datetime NULL,
    [Active] bit NULL DEFAULT 0
)
GO
CREATE TABLE [dbo].[tbl_versaAssets_Disk] (
    [AssetID] int NULL,
    [SeqNum] int NULL,
    [PNPDeviceID] nvarchar(4000) NULL,
    [Model] nvarchar(4000) NULL,
    [Description] nvarchar(4000) NULL,
    [DeviceID] nvarchar(4000) NULL,
    [Index] int NULL,
    [InterfaceType] nvarchar(4000) NULL,
    [Manufacturer] nvarchar(4000) NULL,
    [MediaType] nvarchar(4000) NULL,
    [Partitions] int NULL,
    [Size] nvarchar(4000) NULL
)
GO
CREATE TABLE [dbo].[tbl_versaAssets_LogicalDisk] (
    [AssetID] int NULL,
    [SeqNum] int NULL,
    [Name] nvarchar(4000) NULL,
    [Size] nvarchar(4000) NULL,
    [FreeSpace] nvarchar(4000) NULL
)
GO
CREATE TABLE [dbo].[tbl_versaAssets_Enclosure] (
    [AssetID] int NULL,
    [Manufacturer] nvarchar(4000) NULL,
    [SerialNumber] nvarchar(4000) NULL
)
GO
CREATE TABLE [dbo].[tbl_versaAssets_Memory] (
    [AssetID] int NULL,
    [TotalPageFileSpace] nvarchar(4000) NULL,
    [TotalPhysicalMemory] nvarchar(4000) NULL,
    [TotalVirtualMemory] nvarchar(4000) NULL
)
GO
CREATE TABLE [dbo].[tbl_versaAssets_Network] (
    [AssetID] int NULL,
    [SeqNum] int NULL,
    [DefaultIPGateway] nvarchar(4000) NULL,
    [DHCPEnabled] bit NULL DEFAULT 0,
    [Index] int NULL,
    [IPAddress] nvarchar(4000) NULL,
    [IPSubnet] nvarchar(4000) NULL,
    [MACAddress] nvarchar(4000) NULL,
    [ServiceName] nvarchar(4000) NULL,
    [DHCPServer] nvarchar(4000) NULL
)
GO
CREATE TABLE [dbo].[tbl_versaAssets_Processor] (
    [AssetID] int NULL,
    [SeqNum] int NULL,
    [CurrentClockSpeed] int NULL,
    [DeviceID] nvarchar(4000) NULL,
    [Family] int NULL,
    [Manufacturer] nvarchar(4000) NULL,
    [MaxClockSpeed] int NULL,
    [Name] nvarchar(4000) NULL,
    [Version] nvarchar(4000) NULL,
    [ProcessorID] nvarchar(4000) NULL,
    [ProcessorType] int NULL,
    [Revision] int NULL
)
GO
CREATE TABLE [dbo].[tbl_versaAssets_ComputerSystem] (
    [AssetID] int NULL,
    [Description] nvarchar(4000) NULL,
    [Domain] nvarchar(4000) NULL,
    [Model] nvarchar(4000) NULL,
    [Name] nvarchar(4000) NULL,
    [Roles] nvarchar(4000) NULL,
    [UserName] nvarchar(4000) NULL,
    [Manufacturer] nvarchar(4000) NULL,
    [NumberOfProcessors] int NULL,
    [SystemType] nvarchar(4000) NULL,
    [OSName] nvarchar(4000) NULL,
    [ChassisType] nvarchar(4000) NULL,
    [LastBootUpTime] nvarchar(4000) NULL,
    [BiosVersion] nvarchar(4000) NULL
)
GO
CREATE TABLE [dbo].[tbl_versaAssets_Video] (
    [AssetID] int NULL,
    [SeqNum] int NULL,
    [VideoProcessor] nvarchar(4000) NULL,
    [AdapterRAM] bigint NULL,
    [Description] nvarchar(4000) NULL,
    [DeviceID] nvarchar(4000) NULL,
    [DriverDate] nvarchar(4000) NULL,
    [DriverVersion] nvarchar(4000) NULL,
    [InstalledDisplayDrivers] nvarchar(4000) NULL,
    [Name] nvarchar(4000) NULL,
    [VideoModeDescription] nvarchar(4000) NULL,
    [CurrentBitsPerPixel] int NULL,
    [CurrentHorizontalResolution] int NULL,
    [CurrentVerticalResolution] int NULL,
    [CurrentRefreshRate] int NULL
)
GO
CREATE TABLE [dbo].[tbl_versaAssets_Sound] (
    [AssetID] int NULL,
    [SeqNum] int NULL,
    [Availability] nvarchar(4000) NULL,
    [Description] nvarchar(4000) NULL,
    [DeviceID] nvarchar(4000) NULL,
    [InstallDate] nvarchar(4000) NULL,
    [Manufacturer] nvarchar(4000) NULL,
    [Name] nvarchar(4000) NULL,
    [PNPDeviceID] nvarchar(4000) NULL,
    [ProductName] nvarchar(4000) NULL,
    [Status] nvarchar(4000) NULL
)
GO
CREATE TABLE [dbo].[tbl_versaAssets_AntiVirus] (
    [AssetID] int NULL,
    [SeqNum] int NULL,
    [DisplayName] nvarchar(4000) NULL,
    [IsEnabled] bit NULL DEFAULT 0,
    [IsUpToDate] bit NULL DEFAULT 0
)
GO
CREATE TABLE [dbo].[tbl_versaAssets_SoftwareProducts] (
    [FileID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [CompanyName] nvarchar(4000) NULL,
    [ProductName] nvarchar(4000) NULL,
    [ProductVersion] nvarchar(4000) NULL,
    [ProductLanguage] nvarchar(4000) NULL,
    [LicenseCount] int NULL
)
GO
CREATE TABLE [dbo].[tbl_versaAssets_SoftwareFiles] (
    [FileID] int NULL,
    [AssetID] int NULL,
    [FileName] nvarchar(4000) NULL,
    [FileDescription] nvarchar(4000) NULL,
    [FileVersion] nvarchar(4000) NULL,
    [FileSize] int NULL
)
GO
CREATE TABLE [dbo].[tbl_versaAssets_SoftwareInventory] (
    [ClientID] int NULL,
    [AssetID] int NULL,
    [FileID] int NULL,
    [FilePath] nvarchar(4000) NULL,
    [FileModifiedDate] datetime NULL
)
GO
-- Contact look-up views: a contact with its first (mailing) address and its primary organisation.
CREATE VIEW [dbo].[vew_VCRMCompanyAndContactDetails]
AS
SELECT c.ContactID, o.OrganizationID, c.Salutation, c.FirstName, c.MiddleName, c.LastName, c.KnownAs, org.Name1 AS OrgName,
    o.JobTitle, o.EmployeeID, o.OrganizationNumber, o.OrganizationLevel1, o.OrganizationLevel2, o.OrganizationLevel3, o.OrganizationLevel4,
    o.AssistantName, o.AssistantPhone, o.ManagerName, o.ManagerPhone,
    a.AddressNumber, a.AddressName, a.Address1, a.Address2, a.Address3, a.City, s.StateName, n.CountryName, a.Zip,
    a.EmailAddress1, a.EmailAddress2, a.EmailAddress3, a.Telephone1, a.Telephone2, a.Telephone3, a.Fax1, a.Fax2, a.WebSiteURL,
    c.IsDisabled, c.ToBeDeleted
FROM tbl_VCRMContact c
    LEFT OUTER JOIN tbl_VCRMAddresses a ON a.ParentID = c.ContactID AND a.ParentTypeID = 2 AND a.AddressNumber = 1
    LEFT OUTER JOIN tbl_VCRMContactOrganization o ON o.ContactID = c.ContactID AND o.IsPrimaryOrganization = 1
    LEFT OUTER JOIN tbl_VCRMOrganization org ON org.OrganizationID = o.OrganizationID
    LEFT OUTER JOIN tbl_VCRMStateProvince s ON s.StateID = a.StateID
    LEFT OUTER JOIN tbl_VCRMCountries n ON n.CountryID = a.CountryID
GO
CREATE VIEW [dbo].[vew_AlreRenMSCRMContactDetails]
AS
SELECT ContactID, OrganizationID, Salutation, FirstName, MiddleName, LastName, KnownAs, OrgName, JobTitle, EmployeeID,
    OrganizationLevel1, OrganizationLevel2, OrganizationLevel3, OrganizationLevel4, AddressName, Address1, Address2, Address3,
    City, StateName, CountryName, Zip, EmailAddress1, EmailAddress2, EmailAddress3, Telephone1, Telephone2, Telephone3, Fax1, Fax2, WebSiteURL
FROM vew_VCRMCompanyAndContactDetails
GO
-- Stored procedures, written from how their callers use them.
CREATE PROCEDURE [dbo].[sp_GenerateGuidID]
    @myid uniqueidentifier OUTPUT
AS
BEGIN
    SET @myid = NEWID()
END
GO
CREATE PROCEDURE [dbo].[sp_guidgen1]
    @myid uniqueidentifier OUTPUT
AS
BEGIN
    SET @myid = NEWID()
END
GO
CREATE PROCEDURE [dbo].[sp_Set_UserAccessAudit]
    @DateEntered datetime,
    @UserID int,
    @RecordID int,
    @RecordTypeID int,
    @SeqNum int,
    @ActionID int,
    @Notes nvarchar(max),
    @UserIPAddress nvarchar(4000),
    @Id int OUTPUT
AS
BEGIN
    SET NOCOUNT ON
    INSERT INTO tbl_UserAccessAudit (DateEntered, UserID, RecordID, RecordTypeID, SeqNum, ActionID, Notes, UserIPAddress)
    VALUES (@DateEntered, @UserID, @RecordID, @RecordTypeID, @SeqNum, @ActionID, @Notes, @UserIPAddress)
    SET @Id = SCOPE_IDENTITY()
END
GO
-- Copies one attachment (file row) from a call, or from a template (record type 13), to a
-- call (1), task (2), problem (4) or change request (8). RetVal is the number of rows copied.
CREATE PROCEDURE [dbo].[sp_CopyAttachment]
    @SourceRecordID int = NULL,
    @SourceRecordTypeID int = 1,
    @SourceCallID int = NULL,
    @SourceActionCount int,
    @SourceSeqNum int,
    @TargetRecordID int = NULL,
    @TargetRecordTypeID int = 1,
    @TargetCallID int = NULL,
    @TargetActionCount int,
    @TargetUpdateGUID nvarchar(50) = NULL,
    @TargetSysReplication int = 0,
    @RetVal int OUTPUT
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @FileName nvarchar(4000)
    DECLARE @FileSize int
    DECLARE @FileObject varbinary(max)
    DECLARE @SiteID int
    DECLARE @NewSeqNum int
    IF @SourceCallID IS NOT NULL SET @SourceRecordID = @SourceCallID
    IF @TargetCallID IS NOT NULL SET @TargetRecordID = @TargetCallID
    IF @SourceRecordTypeID = 13
        SELECT @FileName = FileName, @FileSize = FileSize, @FileObject = FileObject, @SiteID = 0
        FROM tbl_TemplateAttachments
        WHERE TemplateID = @SourceRecordID AND ActionCount = @SourceActionCount AND SeqNum = @SourceSeqNum
    ELSE
        SELECT @FileName = FileName, @FileSize = FileSize, @FileObject = FileObject, @SiteID = SiteID
        FROM tbl_CallAuditAttach
        WHERE CallID = @SourceRecordID AND ActionCount = @SourceActionCount AND SeqNum = @SourceSeqNum
    SET @RetVal = 0
    IF @FileName IS NULL RETURN
    IF @TargetRecordTypeID = 2
    BEGIN
        SELECT @NewSeqNum = ISNULL(MAX(SeqNum), 0) + 1 FROM tbl_ActionAuditAttach WHERE TaskID = @TargetRecordID AND ActionCount = @TargetActionCount
        INSERT INTO tbl_ActionAuditAttach (TaskID, ActionCount, SeqNum, FileName, FileSize, FileObject, SiteID, UpdateGUID, SysReplication)
        VALUES (@TargetRecordID, @TargetActionCount, @NewSeqNum, @FileName, @FileSize, @FileObject, @SiteID, @TargetUpdateGUID, @TargetSysReplication)
    END
    ELSE IF @TargetRecordTypeID = 4
    BEGIN
        SELECT @NewSeqNum = ISNULL(MAX(SeqNum), 0) + 1 FROM tbl_ProblemAuditAttach WHERE ProblemID = @TargetRecordID AND ActionCount = @TargetActionCount
        INSERT INTO tbl_ProblemAuditAttach (ProblemID, ActionCount, SeqNum, FileName, FileSize, FileObject, SiteID, UpdateGUID, SysReplication)
        VALUES (@TargetRecordID, @TargetActionCount, @NewSeqNum, @FileName, @FileSize, @FileObject, @SiteID, @TargetUpdateGUID, @TargetSysReplication)
    END
    ELSE IF @TargetRecordTypeID = 8
    BEGIN
        SELECT @NewSeqNum = ISNULL(MAX(SeqNum), 0) + 1 FROM tbl_ChangeRequestAuditAttach WHERE ChangeRequestID = @TargetRecordID AND ActionCount = @TargetActionCount
        INSERT INTO tbl_ChangeRequestAuditAttach (ChangeRequestID, ActionCount, SeqNum, FileName, FileSize, FileObject, SiteID, UpdateGUID, SysReplication)
        VALUES (@TargetRecordID, @TargetActionCount, @NewSeqNum, @FileName, @FileSize, @FileObject, @SiteID, @TargetUpdateGUID, @TargetSysReplication)
    END
    ELSE
    BEGIN
        SELECT @NewSeqNum = ISNULL(MAX(SeqNum), 0) + 1 FROM tbl_CallAuditAttach WHERE CallID = @TargetRecordID AND ActionCount = @TargetActionCount
        INSERT INTO tbl_CallAuditAttach (CallID, ActionCount, SeqNum, FileName, FileSize, FileObject, SiteID, UpdateGUID, SysReplication)
        VALUES (@TargetRecordID, @TargetActionCount, @NewSeqNum, @FileName, @FileSize, @FileObject, @SiteID, @TargetUpdateGUID, @TargetSysReplication)
    END
    SET @RetVal = 1
END
GO
-- Paging procedures of the portal lists. ReqStatusID 100 = current (not closed),
-- 200/201 = due today/overdue (tasks: 200 overdue, 201 due today), else one status.
-- SortOrder 1 = ascending, otherwise newest first.
CREATE PROCEDURE [dbo].[sp_Get_Client_Calls_By_Page]
    @PrimaryEmail nvarchar(4000),
    @AliasEmail nvarchar(4000) = NULL,
    @AllowSecondaryRequestor int = 0,
    @AllowedQueues nvarchar(4000) = NULL,
    @Keywords nvarchar(4000) = NULL,
    @SearchUsing int = NULL,
    @ReqStatusID int = 100,
    @SortBy int = 0,
    @SortOrder int = 0,
    @CurrentPage int = 1,
    @PageSize int = 10,
    @TotalRecords int OUTPUT
AS
BEGIN
    SET NOCOUNT ON
    SELECT @TotalRecords = COUNT(*)
    FROM tbl_Calls c LEFT OUTER JOIN tbl_Queues q ON c.QueueID = q.QueueID
    WHERE (c.Email = @PrimaryEmail OR c.Email = @AliasEmail
           OR (@AllowSecondaryRequestor = 1 AND (c.ReqEmail = @PrimaryEmail OR c.ReqEmail = @AliasEmail)))
      AND q.EnableClientAccess = 1
      AND (@AllowedQueues IS NULL OR @AllowedQueues = N'' OR N',' + @AllowedQueues + N',' LIKE N'%,' + CAST(c.QueueID AS nvarchar(20)) + N',%')
      AND (@Keywords IS NULL OR c.Subject LIKE N'%' + @Keywords + N'%' OR c.Description LIKE N'%' + @Keywords + N'%' OR CAST(c.CallID AS nvarchar(20)) = @Keywords)
      AND ((@ReqStatusID = 100 AND c.CallStatusID <> 3)
           OR (@ReqStatusID = 200 AND c.CallStatusID <> 3 AND CAST(c.DueDate AS date) = CAST(GETDATE() AS date))
           OR (@ReqStatusID = 201 AND c.CallStatusID <> 3 AND c.DueDate < GETDATE())
           OR c.CallStatusID = @ReqStatusID)

    SELECT * FROM (
        SELECT ROW_NUMBER() OVER (ORDER BY CASE WHEN @SortOrder = 1 THEN c.CallID ELSE -c.CallID END) AS RowNum,
            c.CallID, c.Subject, c.Description, c.DateEntered, c.LastUpdated, c.DueDate, c.CallStatusID, s.CallStatusTitle,
            c.QueueID, q.QueueName, c.PriorityID, p.PriorityDesc, c.FirstName, c.LastName, c.Email, c.ReqEmail,
            (SELECT COUNT(*) FROM tbl_CallAudit a WHERE a.CallID = c.CallID AND a.IsUnRead = 1) AS NumEmails
        FROM tbl_Calls c
            LEFT OUTER JOIN tbl_Queues q ON c.QueueID = q.QueueID
            LEFT OUTER JOIN tbl_CallStatus s ON c.CallStatusID = s.CallStatusID
            LEFT OUTER JOIN tbl_Priority p ON c.PriorityID = p.PriorityID
        WHERE (c.Email = @PrimaryEmail OR c.Email = @AliasEmail
               OR (@AllowSecondaryRequestor = 1 AND (c.ReqEmail = @PrimaryEmail OR c.ReqEmail = @AliasEmail)))
          AND q.EnableClientAccess = 1
          AND (@AllowedQueues IS NULL OR @AllowedQueues = N'' OR N',' + @AllowedQueues + N',' LIKE N'%,' + CAST(c.QueueID AS nvarchar(20)) + N',%')
          AND (@Keywords IS NULL OR c.Subject LIKE N'%' + @Keywords + N'%' OR c.Description LIKE N'%' + @Keywords + N'%' OR CAST(c.CallID AS nvarchar(20)) = @Keywords)
          AND ((@ReqStatusID = 100 AND c.CallStatusID <> 3)
               OR (@ReqStatusID = 200 AND c.CallStatusID <> 3 AND CAST(c.DueDate AS date) = CAST(GETDATE() AS date))
               OR (@ReqStatusID = 201 AND c.CallStatusID <> 3 AND c.DueDate < GETDATE())
               OR c.CallStatusID = @ReqStatusID)
    ) AS x
    WHERE x.RowNum > (@CurrentPage - 1) * @PageSize AND x.RowNum <= @CurrentPage * @PageSize
    ORDER BY x.RowNum
END
GO
CREATE PROCEDURE [dbo].[sp_Get_Full_Text_Calls_By_Page_Lite]
    @ReqUserID int,
    @Keywords nvarchar(4000) = NULL,
    @SearchUsing int = NULL,
    @ReqQueueIDs varchar(4000) = NULL,
    @ReqStatusID int = 100,
    @SortBy int = 0,
    @SortOrder int = 0,
    @CurrentPage int = 1,
    @PageSize int = 10,
    @TotalRecords int OUTPUT
AS
BEGIN
    SET NOCOUNT ON
    SELECT @TotalRecords = COUNT(*)
    FROM tbl_Calls c
    WHERE (c.UserID = @ReqUserID OR c.HDUserID = @ReqUserID)
      AND (@ReqQueueIDs IS NULL OR @ReqQueueIDs = '' OR @ReqQueueIDs = '0' OR ',' + @ReqQueueIDs + ',' LIKE '%,' + CAST(c.QueueID AS varchar(20)) + ',%')
      AND (@Keywords IS NULL OR c.Subject LIKE N'%' + @Keywords + N'%' OR c.Description LIKE N'%' + @Keywords + N'%' OR CAST(c.CallID AS nvarchar(20)) = @Keywords)
      AND ((@ReqStatusID = 100 AND c.CallStatusID <> 3)
           OR (@ReqStatusID = 200 AND c.CallStatusID <> 3 AND CAST(c.DueDate AS date) = CAST(GETDATE() AS date))
           OR (@ReqStatusID = 201 AND c.CallStatusID <> 3 AND c.DueDate < GETDATE())
           OR c.CallStatusID = @ReqStatusID)

    SELECT * FROM (
        SELECT ROW_NUMBER() OVER (ORDER BY CASE WHEN @SortOrder = 1 THEN c.CallID ELSE -c.CallID END) AS RowNum,
            c.CallID, c.Subject, c.Description, c.DateEntered, c.LastUpdated, c.DueDate, c.CallStatusID, s.CallStatusTitle,
            c.QueueID, q.QueueName, c.PriorityID, p.PriorityDesc, c.FirstName, c.LastName, c.Email,
            (SELECT COUNT(*) FROM tbl_CallAudit a WHERE a.CallID = c.CallID AND a.IsUnRead = 1) AS NumEmails
        FROM tbl_Calls c
            LEFT OUTER JOIN tbl_Queues q ON c.QueueID = q.QueueID
            LEFT OUTER JOIN tbl_CallStatus s ON c.CallStatusID = s.CallStatusID
            LEFT OUTER JOIN tbl_Priority p ON c.PriorityID = p.PriorityID
        WHERE (c.UserID = @ReqUserID OR c.HDUserID = @ReqUserID)
          AND (@ReqQueueIDs IS NULL OR @ReqQueueIDs = '' OR @ReqQueueIDs = '0' OR ',' + @ReqQueueIDs + ',' LIKE '%,' + CAST(c.QueueID AS varchar(20)) + ',%')
          AND (@Keywords IS NULL OR c.Subject LIKE N'%' + @Keywords + N'%' OR c.Description LIKE N'%' + @Keywords + N'%' OR CAST(c.CallID AS nvarchar(20)) = @Keywords)
          AND ((@ReqStatusID = 100 AND c.CallStatusID <> 3)
               OR (@ReqStatusID = 200 AND c.CallStatusID <> 3 AND CAST(c.DueDate AS date) = CAST(GETDATE() AS date))
               OR (@ReqStatusID = 201 AND c.CallStatusID <> 3 AND c.DueDate < GETDATE())
               OR c.CallStatusID = @ReqStatusID)
    ) AS x
    WHERE x.RowNum > (@CurrentPage - 1) * @PageSize AND x.RowNum <= @CurrentPage * @PageSize
    ORDER BY x.RowNum
END
GO
CREATE PROCEDURE [dbo].[sp_Get_Actions_By_Page]
    @Keywords nvarchar(4000) = NULL,
    @SearchUsing int = NULL,
    @ReqUserEmail nvarchar(4000),
    @ReqQueueID int = 0,
    @ReqGroupID int = 0,
    @ReqUserID int = 0,
    @ReqStatusIDs int = 100,
    @SortBy int = 0,
    @SortOrder int = 0,
    @CurrentPage int = 1,
    @PageSize int = 10,
    @TotalRecords int OUTPUT
AS
BEGIN
    SET NOCOUNT ON
    SELECT @TotalRecords = COUNT(*)
    FROM tbl_Actions a
    WHERE a.AssignedToEmail = @ReqUserEmail
      AND (@Keywords IS NULL OR a.ActionTitle LIKE N'%' + @Keywords + N'%' OR a.ActionDescription LIKE N'%' + @Keywords + N'%')
      AND ((@ReqStatusIDs = 100 AND a.ActionStatusID IN (2, 3, 4, 5, 6, 11))
           OR (@ReqStatusIDs = 200 AND a.ActionStatusID IN (2, 3, 4, 5, 6, 11) AND a.DueDate < GETDATE())
           OR (@ReqStatusIDs = 201 AND a.ActionStatusID IN (2, 3, 4, 5, 6, 11) AND CAST(a.DueDate AS date) = CAST(GETDATE() AS date))
           OR a.ActionStatusID = @ReqStatusIDs)

    SELECT * FROM (
        SELECT ROW_NUMBER() OVER (ORDER BY CASE WHEN @SortOrder = 1 THEN a.TaskID ELSE -a.TaskID END) AS RowNum,
            a.TaskID, a.RecordID, a.RecordTypeID, a.CallID, a.ActionTitle, a.ActionDescription, a.DateEntered, a.LastUpdated,
            a.DueDate AS ActionDueDate, a.ActionStatusID, s.ActionStatus, a.PercentComplete, a.AssignedToEmail
        FROM tbl_Actions a LEFT OUTER JOIN tbl_ActionStatus s ON a.ActionStatusID = s.ActionStatusID
        WHERE a.AssignedToEmail = @ReqUserEmail
          AND (@Keywords IS NULL OR a.ActionTitle LIKE N'%' + @Keywords + N'%' OR a.ActionDescription LIKE N'%' + @Keywords + N'%')
          AND ((@ReqStatusIDs = 100 AND a.ActionStatusID IN (2, 3, 4, 5, 6, 11))
               OR (@ReqStatusIDs = 200 AND a.ActionStatusID IN (2, 3, 4, 5, 6, 11) AND a.DueDate < GETDATE())
               OR (@ReqStatusIDs = 201 AND a.ActionStatusID IN (2, 3, 4, 5, 6, 11) AND CAST(a.DueDate AS date) = CAST(GETDATE() AS date))
               OR a.ActionStatusID = @ReqStatusIDs)
    ) AS x
    WHERE x.RowNum > (@CurrentPage - 1) * @PageSize AND x.RowNum <= @CurrentPage * @PageSize
    ORDER BY x.RowNum
END
GO
CREATE PROCEDURE [dbo].[sp_Get_Approvals_By_Page]
    @Keywords nvarchar(4000) = NULL,
    @SearchUsing int = NULL,
    @PrimaryEmail nvarchar(4000),
    @AliasEmail nvarchar(4000) = NULL,
    @ReqStatusID int = 100,
    @SortBy int = 0,
    @SortOrder int = 0,
    @CurrentPage int = 1,
    @PageSize int = 10,
    @TotalRecords int OUTPUT
AS
BEGIN
    SET NOCOUNT ON
    SELECT @TotalRecords = COUNT(*)
    FROM tbl_ChangeRequestApprovalLog l INNER JOIN tbl_ChangeRequests r ON l.ChangeRequestID = r.ChangeRequestID
    WHERE (l.Email = @PrimaryEmail OR l.Email = @AliasEmail)
      AND (@Keywords IS NULL OR r.Subject LIKE N'%' + @Keywords + N'%' OR r.Description LIKE N'%' + @Keywords + N'%')
      AND ((@ReqStatusID = 100 AND l.ApprovalStatusID = 2) OR l.ApprovalStatusID = @ReqStatusID)

    SELECT * FROM (
        SELECT ROW_NUMBER() OVER (ORDER BY CASE WHEN @SortOrder = 1 THEN l.ApprovalLogID ELSE -l.ApprovalLogID END) AS RowNum,
            l.ApprovalLogID, l.ChangeRequestID, l.ApprovalStatusID, st.ApprovalStatus, l.Email, l.DateEntered, l.LastUpdated,
            r.Subject, r.Description, r.PolicyDecisionDueDate, r.ChangeRequestStatusID, r.PriorityID
        FROM tbl_ChangeRequestApprovalLog l
            INNER JOIN tbl_ChangeRequests r ON l.ChangeRequestID = r.ChangeRequestID
            LEFT OUTER JOIN tbl_ChangeRequestApproverStatus st ON l.ApprovalStatusID = st.ApprovalStatusID
        WHERE (l.Email = @PrimaryEmail OR l.Email = @AliasEmail)
          AND (@Keywords IS NULL OR r.Subject LIKE N'%' + @Keywords + N'%' OR r.Description LIKE N'%' + @Keywords + N'%')
          AND ((@ReqStatusID = 100 AND l.ApprovalStatusID = 2) OR l.ApprovalStatusID = @ReqStatusID)
    ) AS x
    WHERE x.RowNum > (@CurrentPage - 1) * @PageSize AND x.RowNum <= @CurrentPage * @PageSize
    ORDER BY x.RowNum
END
GO
-- Knowledge base searches. The plain search gets a ready WHERE condition from its caller.
CREATE PROCEDURE [dbo].[sp_Search_KnowledgeBaseArticles_By_Page]
    @Filter nvarchar(max),
    @SortBy int = 0,
    @SortOrder int = 0,
    @PAOnly int = 0,
    @CurrentPage int = 1,
    @PageSize int = 10,
    @TotalRecords int OUTPUT
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @Where nvarchar(max)
    DECLARE @Sql nvarchar(max)
    SET @Where = N' WHERE (' + @Filter + N')'
    IF @PAOnly = 1 SET @Where = @Where + N' AND tbl_kbarticles.EnablePublicAccess = 1'
    SET @Sql = N'SELECT @n = COUNT(*) FROM tbl_kbarticles' + @Where
    EXEC sp_executesql @Sql, N'@n int OUTPUT', @n = @TotalRecords OUTPUT
    SET @Sql = N'SELECT * FROM (SELECT ROW_NUMBER() OVER (ORDER BY tbl_kbarticles.ArticleID' + CASE WHEN @SortOrder = 1 THEN N'' ELSE N' DESC' END + N') AS RowNum, '
        + N'tbl_kbarticles.ArticleID, tbl_kbarticles.ArticleNum, tbl_kbarticles.ArticleTitle, tbl_kbarticles.ArticleDate, tbl_kbarticles.ArticleUpdate, tbl_kbarticles.CategoryID, tbl_kbarticles.EnablePublicAccess '
        + N'FROM tbl_kbarticles' + @Where + N') AS x WHERE x.RowNum > ' + CAST((@CurrentPage - 1) * @PageSize AS nvarchar(20))
        + N' AND x.RowNum <= ' + CAST(@CurrentPage * @PageSize AS nvarchar(20)) + N' ORDER BY x.RowNum'
    EXEC (@Sql)
END
GO
CREATE PROCEDURE [dbo].[sp_Full_Text_Search_KnowledgeBaseArticles_By_Page]
    @Keywords nvarchar(4000),
    @SearchUsing int = 1,
    @CategoryID int = 0,
    @PAOnly int = 0,
    @SortBy int = 0,
    @SortOrder int = 0,
    @CurrentPage int = 1,
    @PageSize int = 10,
    @TotalRecords int OUTPUT
AS
BEGIN
    SET NOCOUNT ON
    SELECT @TotalRecords = COUNT(*) FROM tbl_kbarticles k
    WHERE (k.ArticleTitle LIKE N'%' + @Keywords + N'%' OR k.Section1 LIKE N'%' + @Keywords + N'%' OR k.Section2 LIKE N'%' + @Keywords + N'%'
           OR k.Section3 LIKE N'%' + @Keywords + N'%' OR k.Section4 LIKE N'%' + @Keywords + N'%' OR k.ArticleNum = @Keywords)
      AND (@CategoryID = 0 OR k.CategoryID = @CategoryID)
      AND (@PAOnly = 0 OR k.EnablePublicAccess = 1)

    SELECT * FROM (
        SELECT ROW_NUMBER() OVER (ORDER BY CASE WHEN @SortOrder = 1 THEN k.ArticleID ELSE -k.ArticleID END) AS RowNum,
            k.ArticleID, k.ArticleNum, k.ArticleTitle, k.ArticleDate, k.ArticleUpdate, k.CategoryID, k.EnablePublicAccess
        FROM tbl_kbarticles k
        WHERE (k.ArticleTitle LIKE N'%' + @Keywords + N'%' OR k.Section1 LIKE N'%' + @Keywords + N'%' OR k.Section2 LIKE N'%' + @Keywords + N'%'
               OR k.Section3 LIKE N'%' + @Keywords + N'%' OR k.Section4 LIKE N'%' + @Keywords + N'%' OR k.ArticleNum = @Keywords)
          AND (@CategoryID = 0 OR k.CategoryID = @CategoryID)
          AND (@PAOnly = 0 OR k.EnablePublicAccess = 1)
    ) AS x
    WHERE x.RowNum > (@CurrentPage - 1) * @PageSize AND x.RowNum <= @CurrentPage * @PageSize
    ORDER BY x.RowNum
END
GO
-- Forms (portal viewform).
CREATE PROCEDURE [dbo].[sp_GetFormQuestions]
    @FormID int,
    @Admin bit = 0
AS
BEGIN
    SET NOCOUNT ON
    SELECT q.QuestionID, q.FormID, q.SeqOrder, q.Question, q.ResponseTypeID, q.RequiredResponse, q.ErrorMessage, q.AdditionalField,
        q.AllowHTML, q.ChoiceFormat, q.Choices, q.CurrencyFormat, q.DateOnly, q.DecimalPlaces, q.DefaultValue, q.MaxCharacters,
        q.MaxValue, q.MinValue, q.ResponseStyle, q.ShowAsPercent, f.FormName, f.FormDescription, f.Publish
    FROM tbl_VFCTQuestions q INNER JOIN tbl_VFCTForms f ON q.FormID = f.FormID
    WHERE q.FormID = @FormID AND (@Admin = 1 OR q.Status = 1)
    ORDER BY q.SeqOrder, q.QuestionID
END
GO
CREATE PROCEDURE [dbo].[sp_RecordQuestionResponse]
    @FormID int,
    @ResponseID int,
    @ResponseGUID uniqueidentifier = NULL,
    @InstanceID int,
    @QuestionID int,
    @Response nvarchar(max)
AS
BEGIN
    DELETE FROM tbl_VFCTResponses
    WHERE FormID = @FormID AND ResponseID = @ResponseID AND InstanceID = @InstanceID AND QuestionID = @QuestionID
    INSERT INTO tbl_VFCTResponses (FormID, ResponseID, ResponseGUID, InstanceID, QuestionID, Response)
    VALUES (@FormID, @ResponseID, @ResponseGUID, @InstanceID, @QuestionID, @Response)
END
GO
-- Asset agent web service (008).
CREATE PROCEDURE [dbo].[sp_versaAssets_GetAssetIDBySerialNumber]
    @SerialNumber nvarchar(4000)
AS
BEGIN
    SET NOCOUNT ON
    SELECT ISNULL(MAX(AssetID), 0) AS AssetID FROM tbl_VersaAssets WHERE SerialNumber = @SerialNumber
END
GO
-- Mode 1 starts a scan (-1 when this asset already scans or AllowedActive scans run),
-- mode 2 finishes it.
CREATE PROCEDURE [dbo].[sp_versaAssets_SaveAgentScans]
    @AssetID int,
    @Mode int,
    @AllowedActive int
AS
BEGIN
    SET NOCOUNT ON
    IF @Mode = 2
    BEGIN
        UPDATE tbl_versaAssets_AgentScans SET Active = 0, DateFinished = GETDATE() WHERE AssetID = @AssetID AND Active = 1
        SELECT 0
        RETURN
    END
    IF EXISTS (SELECT 1 FROM tbl_versaAssets_AgentScans WHERE AssetID = @AssetID AND Active = 1)
       OR (@AllowedActive > 0 AND (SELECT COUNT(*) FROM tbl_versaAssets_AgentScans WHERE Active = 1) >= @AllowedActive)
    BEGIN
        SELECT -1
        RETURN
    END
    INSERT INTO tbl_versaAssets_AgentScans (AssetID, DateStarted, Active) VALUES (@AssetID, GETDATE(), 1)
    SELECT 0
END
GO
CREATE PROCEDURE [dbo].[sp_versaAssets_SaveDisk]
    @AssetID int, @SeqNum int, @PNPDeviceID nvarchar(4000), @Model nvarchar(4000), @Description nvarchar(4000),
    @DeviceID nvarchar(4000), @Index int, @InterfaceType nvarchar(4000), @Manufacturer nvarchar(4000),
    @MediaType nvarchar(4000), @Partitions int, @Size nvarchar(4000)
AS
BEGIN
    DELETE FROM tbl_versaAssets_Disk WHERE AssetID = @AssetID AND SeqNum = @SeqNum
    INSERT INTO tbl_versaAssets_Disk (AssetID, SeqNum, PNPDeviceID, Model, Description, DeviceID, [Index], InterfaceType, Manufacturer, MediaType, Partitions, Size)
    VALUES (@AssetID, @SeqNum, @PNPDeviceID, @Model, @Description, @DeviceID, @Index, @InterfaceType, @Manufacturer, @MediaType, @Partitions, @Size)
END
GO
CREATE PROCEDURE [dbo].[sp_versaAssets_SaveLogicalDisk]
    @AssetID int, @SeqNum int, @Name nvarchar(4000), @Size nvarchar(4000), @FreeSpace nvarchar(4000)
AS
BEGIN
    DELETE FROM tbl_versaAssets_LogicalDisk WHERE AssetID = @AssetID AND SeqNum = @SeqNum
    INSERT INTO tbl_versaAssets_LogicalDisk (AssetID, SeqNum, Name, Size, FreeSpace) VALUES (@AssetID, @SeqNum, @Name, @Size, @FreeSpace)
END
GO
CREATE PROCEDURE [dbo].[sp_versaAssets_SaveEnclosure]
    @AssetID int, @Manufacturer nvarchar(4000), @SerialNumber nvarchar(4000)
AS
BEGIN
    DELETE FROM tbl_versaAssets_Enclosure WHERE AssetID = @AssetID
    INSERT INTO tbl_versaAssets_Enclosure (AssetID, Manufacturer, SerialNumber) VALUES (@AssetID, @Manufacturer, @SerialNumber)
    UPDATE tbl_VersaAssets SET SerialNumber = @SerialNumber WHERE AssetID = @AssetID AND (SerialNumber IS NULL OR SerialNumber = N'')
END
GO
CREATE PROCEDURE [dbo].[sp_versaAssets_SaveMemory]
    @AssetID int, @TotalPageFileSpace nvarchar(4000), @TotalPhysicalMemory nvarchar(4000), @TotalVirtualMemory nvarchar(4000)
AS
BEGIN
    DELETE FROM tbl_versaAssets_Memory WHERE AssetID = @AssetID
    INSERT INTO tbl_versaAssets_Memory (AssetID, TotalPageFileSpace, TotalPhysicalMemory, TotalVirtualMemory)
    VALUES (@AssetID, @TotalPageFileSpace, @TotalPhysicalMemory, @TotalVirtualMemory)
END
GO
CREATE PROCEDURE [dbo].[sp_versaAssets_SaveNetwork]
    @AssetID int, @SeqNum int, @DefaultIPGateway nvarchar(4000), @DHCPEnabled bit, @Index int, @IPAddress nvarchar(4000),
    @IPSubnet nvarchar(4000), @MACAddress nvarchar(4000), @ServiceName nvarchar(4000), @DHCPServer nvarchar(4000)
AS
BEGIN
    DELETE FROM tbl_versaAssets_Network WHERE AssetID = @AssetID AND SeqNum = @SeqNum
    INSERT INTO tbl_versaAssets_Network (AssetID, SeqNum, DefaultIPGateway, DHCPEnabled, [Index], IPAddress, IPSubnet, MACAddress, ServiceName, DHCPServer)
    VALUES (@AssetID, @SeqNum, @DefaultIPGateway, @DHCPEnabled, @Index, @IPAddress, @IPSubnet, @MACAddress, @ServiceName, @DHCPServer)
END
GO
CREATE PROCEDURE [dbo].[sp_versaAssets_SaveProcessor]
    @AssetID int, @SeqNum int, @CurrentClockSpeed int, @DeviceID nvarchar(4000), @Family int, @Manufacturer nvarchar(4000),
    @MaxClockSpeed int, @Name nvarchar(4000), @Version nvarchar(4000), @ProcessorID nvarchar(4000), @ProcessorType int, @Revision int
AS
BEGIN
    DELETE FROM tbl_versaAssets_Processor WHERE AssetID = @AssetID AND SeqNum = @SeqNum
    INSERT INTO tbl_versaAssets_Processor (AssetID, SeqNum, CurrentClockSpeed, DeviceID, Family, Manufacturer, MaxClockSpeed, Name, Version, ProcessorID, ProcessorType, Revision)
    VALUES (@AssetID, @SeqNum, @CurrentClockSpeed, @DeviceID, @Family, @Manufacturer, @MaxClockSpeed, @Name, @Version, @ProcessorID, @ProcessorType, @Revision)
END
GO
CREATE PROCEDURE [dbo].[sp_versaAssets_SaveComputerSystem]
    @AssetID int, @Description nvarchar(4000), @Domain nvarchar(4000), @Model nvarchar(4000), @Name nvarchar(4000),
    @Roles nvarchar(4000), @UserName nvarchar(4000), @Manufacturer nvarchar(4000), @NumberOfProcessors int,
    @SystemType nvarchar(4000), @OSName nvarchar(4000), @ChassisType nvarchar(4000), @LastBootUpTime nvarchar(4000), @BiosVersion nvarchar(4000)
AS
BEGIN
    DELETE FROM tbl_versaAssets_ComputerSystem WHERE AssetID = @AssetID
    INSERT INTO tbl_versaAssets_ComputerSystem (AssetID, Description, Domain, Model, Name, Roles, UserName, Manufacturer, NumberOfProcessors, SystemType, OSName, ChassisType, LastBootUpTime, BiosVersion)
    VALUES (@AssetID, @Description, @Domain, @Model, @Name, @Roles, @UserName, @Manufacturer, @NumberOfProcessors, @SystemType, @OSName, @ChassisType, @LastBootUpTime, @BiosVersion)
    UPDATE tbl_VersaAssets SET ComputerName = @Name, Model = @Model, LastLoggedOnUser = @UserName, IsComputer = 1 WHERE AssetID = @AssetID
END
GO
CREATE PROCEDURE [dbo].[sp_versaAssets_SaveVideo]
    @AssetID int, @SeqNum int, @VideoProcessor nvarchar(4000), @AdapterRAM bigint, @Description nvarchar(4000), @DeviceID nvarchar(4000),
    @DriverDate nvarchar(4000), @DriverVersion nvarchar(4000), @InstalledDisplayDrivers nvarchar(4000), @Name nvarchar(4000),
    @VideoModeDescription nvarchar(4000), @CurrentBitsPerPixel int, @CurrentHorizontalResolution int, @CurrentVerticalResolution int, @CurrentRefreshRate int
AS
BEGIN
    DELETE FROM tbl_versaAssets_Video WHERE AssetID = @AssetID AND SeqNum = @SeqNum
    INSERT INTO tbl_versaAssets_Video (AssetID, SeqNum, VideoProcessor, AdapterRAM, Description, DeviceID, DriverDate, DriverVersion, InstalledDisplayDrivers, Name, VideoModeDescription, CurrentBitsPerPixel, CurrentHorizontalResolution, CurrentVerticalResolution, CurrentRefreshRate)
    VALUES (@AssetID, @SeqNum, @VideoProcessor, @AdapterRAM, @Description, @DeviceID, @DriverDate, @DriverVersion, @InstalledDisplayDrivers, @Name, @VideoModeDescription, @CurrentBitsPerPixel, @CurrentHorizontalResolution, @CurrentVerticalResolution, @CurrentRefreshRate)
END
GO
CREATE PROCEDURE [dbo].[sp_versaAssets_SaveSound]
    @AssetID int, @SeqNum int, @Availability nvarchar(4000), @Description nvarchar(4000), @DeviceID nvarchar(4000), @InstallDate nvarchar(4000),
    @Manufacturer nvarchar(4000), @Name nvarchar(4000), @PNPDeviceID nvarchar(4000), @ProductName nvarchar(4000), @Status nvarchar(4000)
AS
BEGIN
    DELETE FROM tbl_versaAssets_Sound WHERE AssetID = @AssetID AND SeqNum = @SeqNum
    INSERT INTO tbl_versaAssets_Sound (AssetID, SeqNum, Availability, Description, DeviceID, InstallDate, Manufacturer, Name, PNPDeviceID, ProductName, Status)
    VALUES (@AssetID, @SeqNum, @Availability, @Description, @DeviceID, @InstallDate, @Manufacturer, @Name, @PNPDeviceID, @ProductName, @Status)
END
GO
CREATE PROCEDURE [dbo].[sp_versaAssets_SaveAntiVirus]
    @AssetID int, @SeqNum int, @DisplayName nvarchar(4000), @IsEnabled bit, @IsUpToDate bit
AS
BEGIN
    DELETE FROM tbl_versaAssets_AntiVirus WHERE AssetID = @AssetID AND SeqNum = @SeqNum
    INSERT INTO tbl_versaAssets_AntiVirus (AssetID, SeqNum, DisplayName, IsEnabled, IsUpToDate) VALUES (@AssetID, @SeqNum, @DisplayName, @IsEnabled, @IsUpToDate)
END
GO
-- Software: products are known once (FileID); files and inventory rows hang off them.
CREATE PROCEDURE [dbo].[sp_versaAssets_GetSoftwareAssetID]
    @CompanyName nvarchar(4000), @ProductName nvarchar(4000), @ProductVersion nvarchar(4000), @ProductLanguage nvarchar(4000)
AS
BEGIN
    SET NOCOUNT ON
    SELECT ISNULL(MAX(FileID), 0) AS FileID FROM tbl_versaAssets_SoftwareProducts
    WHERE CompanyName = @CompanyName AND ProductName = @ProductName AND ProductVersion = @ProductVersion AND ProductLanguage = @ProductLanguage
END
GO
CREATE PROCEDURE [dbo].[sp_versaAssets_SaveSoftwareProduct]
    @CompanyName nvarchar(4000), @ProductName nvarchar(4000), @ProductVersion nvarchar(4000), @ProductLanguage nvarchar(4000)
AS
BEGIN
    SET NOCOUNT ON
    INSERT INTO tbl_versaAssets_SoftwareProducts (CompanyName, ProductName, ProductVersion, ProductLanguage, LicenseCount)
    VALUES (@CompanyName, @ProductName, @ProductVersion, @ProductLanguage, 0)
    SELECT CAST(SCOPE_IDENTITY() AS int) AS FileID
END
GO
CREATE PROCEDURE [dbo].[sp_versaAssets_SaveSoftwareFile]
    @FileID int, @AssetID int, @FileName nvarchar(4000), @FileDescription nvarchar(4000), @FileVersion nvarchar(4000), @FileSize int
AS
BEGIN
    SET NOCOUNT ON
    DELETE FROM tbl_versaAssets_SoftwareFiles WHERE FileID = @FileID AND AssetID = @AssetID AND FileName = @FileName
    INSERT INTO tbl_versaAssets_SoftwareFiles (FileID, AssetID, FileName, FileDescription, FileVersion, FileSize)
    VALUES (@FileID, @AssetID, @FileName, @FileDescription, @FileVersion, @FileSize)
    SELECT @AssetID
END
GO
CREATE PROCEDURE [dbo].[sp_versaAssets_SaveSoftwareInventory]
    @ClientID int, @AssetID int, @FileID int, @FilePath nvarchar(4000), @FileModifiedDate datetime
AS
BEGIN
    SET NOCOUNT ON
    INSERT INTO tbl_versaAssets_SoftwareInventory (ClientID, AssetID, FileID, FilePath, FileModifiedDate)
    VALUES (@ClientID, @AssetID, @FileID, @FilePath, @FileModifiedDate)
    SELECT @AssetID
END
GO
CREATE PROCEDURE [dbo].[sp_versaAssets_ClearSoftwareInventory]
    @ClientID int
AS
BEGIN
    DELETE FROM tbl_versaAssets_SoftwareInventory WHERE ClientID = @ClientID
END
GO
CREATE PROCEDURE [dbo].[sp_versaAssets_Software_License_Count]
    @ReqCriterias nvarchar(4000) = N''
AS
BEGIN
    UPDATE tbl_versaAssets_SoftwareProducts
    SET LicenseCount = (SELECT COUNT(DISTINCT i.ClientID) FROM tbl_versaAssets_SoftwareInventory i WHERE i.FileID = tbl_versaAssets_SoftwareProducts.FileID)
END
GO
