-- Schema.sql: database schema of the Windows service. One CREATE TABLE for every table and
-- column that the OleDb statements in src/PasswordstateService*.vb name. Plain SQL Server DDL,
-- run on SQLite by the OleDb stand-in after it translates the types.

CREATE TABLE [AccessRequests] (
    [PasswordListID] INT,
    [PasswordID] INT,
    [UserID] NVARCHAR(100)
);

CREATE TABLE [AccountTypes] (
    [AccountTypeID] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [AccountType] NVARCHAR(100),
    [ImageFileName] NVARCHAR(255),
    [CustomImage] VARBINARY(MAX),
    [Managed] BIT NOT NULL DEFAULT 0
);

CREATE TABLE [ADDomains] (
    [ADDomainID] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ADDomainNetBIOS] NVARCHAR(100),
    [ADDomainLDAP] NVARCHAR(255),
    [FQDN] NVARCHAR(255),
    [DefaultDomain] BIT NOT NULL DEFAULT 0,
    [PAReadID] INT
);

CREATE TABLE [Auditing] (
    [AuditID] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [AuditDate] DATETIME,
    [UserID] NVARCHAR(100),
    [FirstName] NVARCHAR(50),
    [Surname] NVARCHAR(50),
    [Activity] NVARCHAR(50),
    [Description] NVARCHAR(MAX),
    [IPAddress] NVARCHAR(50),
    [PasswordListID] INT,
    [PasswordID] INT,
    [Platform] INT,
    [HostID] INT,
    [HAInstance] BIT NOT NULL DEFAULT 0
);

CREATE TABLE [BackupSettings] (
    [BackupInterval] INT,
    [EnableSchedule] BIT NOT NULL DEFAULT 0,
    [BackupsToKeep] INT,
    [BackupStartTime] NVARCHAR(5),
    [BackupFilePath] NVARCHAR(MAX),
    [BackupUserName] NVARCHAR(100),
    [BackupPassword] VARBINARY(MAX),
    [ExcludeDBBackup] BIT NOT NULL DEFAULT 0
);

CREATE TABLE [BackupStatus] (
    [BackupStatusID] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [BackupDate] DATETIME,
    [DBBackupName] NVARCHAR(255),
    [WebBackupName] NVARCHAR(255),
    [BackupDetail] NVARCHAR(MAX),
    [BackupStatus] BIT NOT NULL DEFAULT 0
);

CREATE TABLE [BadPasswords] (
    [BadPassword] NVARCHAR(255)
);

CREATE TABLE [BlockedEmailNotificationGroups] (
    [NotificationID] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [EmailNotificationGroupID] INT,
    [Category] NVARCHAR(50)
);

CREATE TABLE [BlockedNotifications] (
    [NotificationID] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [UserID] NVARCHAR(100),
    [Category] NVARCHAR(50)
);

CREATE TABLE [BrowserExtensionSettings] (
    [UserID] NVARCHAR(100),
    [SecurityGroupID] INT
);

CREATE TABLE [DebugInfo] (
    [DebugDateTime] DATETIME,
    [Category] NVARCHAR(100),
    [DebugInformation] NVARCHAR(MAX),
    [EventType] NVARCHAR(20)
);

CREATE TABLE [DiscoveryJobs] (
    [DiscoveryJobID] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [JobName] NVARCHAR(100),
    [JobDescription] NVARCHAR(MAX),
    [JobType] NVARCHAR(50),
    [Enabled] BIT NOT NULL DEFAULT 0,
    [InProgress] BIT NOT NULL DEFAULT 0,
    [DiscoveryTook] NVARCHAR(50),
    [Interval] NVARCHAR(1),
    [DiscoveryHour] INT,
    [DiscoveryMinute] INT,
    [DayOfWeek] INT,
    [DayOfMonth] INT,
    [ADDomainID] INT,
    [PrivilegedAccountID] INT,
    [PasswordListID] INT,
    [DiscoverDependencies] NVARCHAR(MAX),
    [LastLogon] DATETIME,
    [HostsFilter] NVARCHAR(MAX),
    [OperatingSystems] NVARCHAR(MAX),
    [InitialPassword] VARBINARY(MAX),
    [Title] NVARCHAR(255),
    [Description] NVARCHAR(255),
    [WindowsAccountsScriptID] INT,
    [WindowsServicesScriptID] INT,
    [IISAppPoolsScriptID] INT,
    [ScheduledTasksScriptID] INT,
    [PopulateTagWithOU] BIT NOT NULL DEFAULT 0,
    [SimulationMode] BIT NOT NULL DEFAULT 0,
    [RemoteConnectionType] NVARCHAR(50),
    [RemoteConnectionPortNumber] INT,
    [HostNotFound] INT NOT NULL DEFAULT 0,
    [AccountsToDiscover] NVARCHAR(MAX),
    [AccountsToExclude] NVARCHAR(MAX),
    [PasswordResetEnabled] BIT NOT NULL DEFAULT 0,
    [RequiresCheckOut] BIT NOT NULL DEFAULT 0,
    [ChangeOnCheckin] BIT NOT NULL DEFAULT 0,
    [CheckInSchedule] NVARCHAR(50),
    [GenRandomPassword] BIT NOT NULL DEFAULT 0,
    [ResetPassword] BIT NOT NULL DEFAULT 0
);

CREATE TABLE [DiscoveryJobsACL] (
    [DiscoveryJobID] INT,
    [UserID] NVARCHAR(100),
    [SecurityGroupID] INT
);

CREATE TABLE [DiscoveryOUs] (
    [DiscoveryJobID] INT,
    [ADOU] NVARCHAR(MAX),
    [RecurseChildOUs] BIT NOT NULL DEFAULT 0
);

CREATE TABLE [DiscoveryScripts] (
    [ScriptName] NVARCHAR(100),
    [Script] VARBINARY(MAX)
);

CREATE TABLE [EmailNotificationGroupsACL] (
    [EmailNotificationGroupsACLID] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [EmailNotificationGroupID] INT,
    [UserID] NVARCHAR(100),
    [SecurityGroupID] INT
);

CREATE TABLE [EmailTemplates] (
    [Category] NVARCHAR(50),
    [Description2] NVARCHAR(MAX),
    [EmailSubject] NVARCHAR(255),
    [EmailBody] NVARCHAR(MAX),
    [Enabled] BIT NOT NULL DEFAULT 0,
    [GenericMailboxes] NVARCHAR(MAX)
);

CREATE TABLE [FavoritePasswordLists] (
    [PasswordListID] INT,
    [UserID] NVARCHAR(100)
);

CREATE TABLE [FavoritePasswords] (
    [PasswordID] INT,
    [UserID] NVARCHAR(100)
);

CREATE TABLE [FeaturesACL] (
    [UserID] NVARCHAR(100),
    [SecurityGroupID] INT
);

CREATE TABLE [GridSettings] (
    [UserID] NVARCHAR(100)
);

CREATE TABLE [HandshakeRequests] (
    [PasswordListID] INT,
    [PasswordID] INT,
    [UserID] NVARCHAR(100),
    [SecurityGroupID] INT
);

CREATE TABLE [HomePageColumns] (
    [UserID] NVARCHAR(100)
);

CREATE TABLE [Hosts] (
    [HostID] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [HostName] NVARCHAR(200),
    [HostType] NVARCHAR(50),
    [OperatingSystem] NVARCHAR(50),
    [SQLServer] BIT NOT NULL DEFAULT 0,
    [SQLInstanceName] NVARCHAR(100),
    [MySQLServer] BIT NOT NULL DEFAULT 0,
    [OracleServer] BIT NOT NULL DEFAULT 0,
    [DatabasePortNumber] INT,
    [RemoteConnectionType] NVARCHAR(50),
    [RemoteConnectionPortNumber] INT,
    [RemoteConnectionParameters] NVARCHAR(MAX),
    [Unmanaged] BIT NOT NULL DEFAULT 0,
    [Tag] NVARCHAR(1000),
    [DiscoveryJobID] INT DEFAULT 0,
    [HeartbeatHour] INT,
    [HeartbeatMinute] INT,
    [HeartbeatStatus] BIT,
    [HeartbeatSuccess] DATETIME,
    [HeartbeatPoll] DATETIME
);

CREATE TABLE [HostTypes] (
    [HostTypeID] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [HostType] NVARCHAR(50)
);

CREATE TABLE [ImportErrors] (
    [UserID] NVARCHAR(100)
);

CREATE TABLE [Licenses] (
    [LicenseType] NVARCHAR(100),
    [NoLicenses] INT,
    [TrialPeriod] NVARCHAR(100)
);

CREATE TABLE [LinkedPasswordLists] (
    [LinkID] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PasswordListTemplateID] INT,
    [PasswordListID] INT
);

CREATE TABLE [OperatingSystems] (
    [OperatingSystemID] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [OperatingSystem] NVARCHAR(50),
    [HostTypeID] INT,
    [ADAttribute] NVARCHAR(255),
    [HeartbeatStartHour] INT,
    [HeartbeatEndHour] INT
);

CREATE TABLE [PasswordDocuments] (
    [PasswordID] INT
);

CREATE TABLE [PasswordGenerators] (
    [PasswordGeneratorID] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PG_IncludeAlphaSpecial] BIT NOT NULL DEFAULT 0,
    [PG_IncludeWordPhrases] BIT NOT NULL DEFAULT 0,
    [PG_MinLength] INT,
    [PG_MaxLength] INT,
    [PG_LowerCaseChars] BIT NOT NULL DEFAULT 0,
    [PG_UpperCaseChars] BIT NOT NULL DEFAULT 0,
    [PG_NumericChars] BIT NOT NULL DEFAULT 0,
    [PG_HigherAlphaRatio] BIT NOT NULL DEFAULT 0,
    [PG_AmbiguousChars] BIT NOT NULL DEFAULT 0,
    [PG_SpecialChars] BIT NOT NULL DEFAULT 0,
    [PG_SpecialCharsText] NVARCHAR(100),
    [PG_BracketChars] BIT NOT NULL DEFAULT 0,
    [PG_BracketCharsText] NVARCHAR(100),
    [PG_NumberOfWords] INT,
    [PG_MaximumWordLength] INT,
    [PG_PrefixAppendWords] NVARCHAR(1),
    [PG_SeparateWordsWith] NVARCHAR(1),
    [PG_ExcludeChars] NVARCHAR(100),
    [PG_GeneratePattern] BIT NOT NULL DEFAULT 0,
    [PG_Pattern] NVARCHAR(255)
);

CREATE TABLE [PasswordHistory] (
    [PasswordHistoryID] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PasswordID] INT,
    [Title] NVARCHAR(255),
    [UserName] NVARCHAR(255),
    [Description] NVARCHAR(255),
    [GenericField1] NVARCHAR(MAX),
    [GenericField2] NVARCHAR(MAX),
    [GenericField3] NVARCHAR(MAX),
    [GenericField4] NVARCHAR(MAX),
    [GenericField5] NVARCHAR(MAX),
    [GenericField6] NVARCHAR(MAX),
    [GenericField7] NVARCHAR(MAX),
    [GenericField8] NVARCHAR(MAX),
    [GenericField9] NVARCHAR(MAX),
    [GenericField10] NVARCHAR(MAX),
    [AccountTypeID] INT,
    [Notes] NVARCHAR(MAX),
    [URL] NVARCHAR(MAX),
    [Password] VARBINARY(MAX),
    [ExpiryDate] DATETIME,
    [DateChanged] DATETIME,
    [PasswordList] NVARCHAR(255),
    [UserID] NVARCHAR(100),
    [FirstName] NVARCHAR(50),
    [Surname] NVARCHAR(50)
);

CREATE TABLE [PasswordListColumns] (
    [PasswordListID] INT,
    [UserID] NVARCHAR(100),
    [UserName_Visible] BIT NOT NULL DEFAULT 0,
    [Description_Visible] BIT NOT NULL DEFAULT 0,
    [AccountType_Visible] BIT NOT NULL DEFAULT 0,
    [URL_Visible] BIT NOT NULL DEFAULT 0,
    [Password_Visible] BIT NOT NULL DEFAULT 0,
    [PasswordStrength_Visible] BIT NOT NULL DEFAULT 0,
    [ExpiryDate_Visible] BIT NOT NULL DEFAULT 0,
    [GenericField1_Visible] BIT NOT NULL DEFAULT 0,
    [GenericField2_Visible] BIT NOT NULL DEFAULT 0,
    [GenericField3_Visible] BIT NOT NULL DEFAULT 0,
    [GenericField4_Visible] BIT NOT NULL DEFAULT 0,
    [GenericField5_Visible] BIT NOT NULL DEFAULT 0,
    [GenericField6_Visible] BIT NOT NULL DEFAULT 0,
    [GenericField7_Visible] BIT NOT NULL DEFAULT 0,
    [GenericField8_Visible] BIT NOT NULL DEFAULT 0,
    [GenericField9_Visible] BIT NOT NULL DEFAULT 0,
    [GenericField10_Visible] BIT NOT NULL DEFAULT 0
);

CREATE TABLE [PasswordListColumnSettings] (
    [ColumnSettingsID] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PasswordListID] INT,
    [UserName_Settings] NVARCHAR(MAX),
    [Description_Settings] NVARCHAR(MAX),
    [AccountType_Settings] NVARCHAR(MAX),
    [URL_Settings] NVARCHAR(MAX),
    [Password_Settings] NVARCHAR(MAX),
    [PasswordStrength_Settings] NVARCHAR(MAX),
    [ExpiryDate_Settings] NVARCHAR(MAX),
    [Notes_Settings] NVARCHAR(MAX),
    [GenericField1_Settings] NVARCHAR(MAX),
    [GenericField2_Settings] NVARCHAR(MAX),
    [GenericField3_Settings] NVARCHAR(MAX),
    [GenericField4_Settings] NVARCHAR(MAX),
    [GenericField5_Settings] NVARCHAR(MAX),
    [GenericField6_Settings] NVARCHAR(MAX),
    [GenericField7_Settings] NVARCHAR(MAX),
    [GenericField8_Settings] NVARCHAR(MAX),
    [GenericField9_Settings] NVARCHAR(MAX),
    [GenericField10_Settings] NVARCHAR(MAX)
);

CREATE TABLE [PasswordListDocuments] (
    [PasswordListID] INT
);

CREATE TABLE [PasswordLists] (
    [PasswordListID] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PasswordList] NVARCHAR(255),
    [Description] NVARCHAR(MAX),
    [TreePath] NVARCHAR(MAX),
    [ImageFileName] NVARCHAR(255),
    [Guide] NVARCHAR(MAX),
    [Folder] BIT NOT NULL DEFAULT 0,
    [ManualFolderPermissions] BIT NOT NULL DEFAULT 0,
    [PropagatePermissions] BIT NOT NULL DEFAULT 0,
    [AllowExport] BIT NOT NULL DEFAULT 0,
    [PrivatePasswordList] BIT NOT NULL DEFAULT 0,
    [TimeBasedAccessRequired] BIT NOT NULL DEFAULT 0,
    [HandshakeApprovalRequired] BIT NOT NULL DEFAULT 0,
    [PasswordStrengthPolicyID] INT,
    [PasswordGeneratorID] INT,
    [CodePage] NVARCHAR(50),
    [PreventPasswordReuse] INT,
    [AuthenticationType] INT,
    [AuthenticationPerSession] BIT NOT NULL DEFAULT 0,
    [AuthenticationPassword] VARBINARY(MAX),
    [PreventExpiryDateModification] BIT NOT NULL DEFAULT 0,
    [SetExpiryDate] INT,
    [ResetExpiryDate] INT,
    [PreventDragDrop] BIT NOT NULL DEFAULT 0,
    [PreventBadPasswordUse] BIT NOT NULL DEFAULT 0,
    [ProvideAccessReason] BIT NOT NULL DEFAULT 0,
    [ShowActiveDirectoryActions] BIT NOT NULL DEFAULT 0,
    [EnablePasswordResetSchedule] BIT NOT NULL DEFAULT 0,
    [PasswordResetSchedule] NVARCHAR(5),
    [AddDaysToExpiryDate] INT,
    [PasswordResetEnabled] BIT NOT NULL DEFAULT 0,
    [ForcePasswordGenerator] BIT NOT NULL DEFAULT 0,
    [HidePasswords] BIT NOT NULL DEFAULT 0,
    [ShowGuide] BIT NOT NULL DEFAULT 0,
    [APIKey] VARBINARY(MAX),
    [AuthorisedAPICalls] VARBINARY(MAX),
    [GUID] NVARCHAR(255)
);

CREATE TABLE [PasswordListsACL] (
    [PasswordListACLID] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PasswordListID] INT,
    [UserID] NVARCHAR(100),
    [SecurityGroupID] INT,
    [Permissions] NVARCHAR(1),
    [MobileAccess] BIT NOT NULL DEFAULT 0,
    [AccessExpiresAt] DATETIME,
    [AccessNotes] NVARCHAR(MAX),
    [GUID] NVARCHAR(255)
);

CREATE TABLE [PasswordListTemplateColumnSettings] (
    [PasswordListTemplateID] INT,
    [UserName_Settings] NVARCHAR(MAX),
    [Description_Settings] NVARCHAR(MAX),
    [AccountType_Settings] NVARCHAR(MAX),
    [URL_Settings] NVARCHAR(MAX),
    [Password_Settings] NVARCHAR(MAX),
    [PasswordStrength_Settings] NVARCHAR(MAX),
    [ExpiryDate_Settings] NVARCHAR(MAX),
    [Notes_Settings] NVARCHAR(MAX),
    [GenericField1_Settings] NVARCHAR(MAX),
    [GenericField2_Settings] NVARCHAR(MAX),
    [GenericField3_Settings] NVARCHAR(MAX),
    [GenericField4_Settings] NVARCHAR(MAX),
    [GenericField5_Settings] NVARCHAR(MAX),
    [GenericField6_Settings] NVARCHAR(MAX),
    [GenericField7_Settings] NVARCHAR(MAX),
    [GenericField8_Settings] NVARCHAR(MAX),
    [GenericField9_Settings] NVARCHAR(MAX),
    [GenericField10_Settings] NVARCHAR(MAX)
);

CREATE TABLE [PasswordListTemplates] (
    [PasswordListTemplateID] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PasswordList] NVARCHAR(255),
    [Description] NVARCHAR(MAX),
    [ImageFileName] NVARCHAR(255),
    [Guide] NVARCHAR(MAX),
    [AllowExport] BIT NOT NULL DEFAULT 0,
    [PrivatePasswordList] BIT NOT NULL DEFAULT 0,
    [TimeBasedAccessRequired] BIT NOT NULL DEFAULT 0,
    [HandshakeApprovalRequired] BIT NOT NULL DEFAULT 0,
    [PasswordStrengthPolicyID] INT,
    [PasswordGeneratorID] INT,
    [CodePage] NVARCHAR(50),
    [PreventPasswordReuse] INT,
    [AuthenticationType] INT,
    [AuthenticationPerSession] BIT NOT NULL DEFAULT 0,
    [AuthenticationPassword] VARBINARY(MAX),
    [PreventExpiryDateModification] BIT NOT NULL DEFAULT 0,
    [SetExpiryDate] INT,
    [ResetExpiryDate] INT,
    [PreventDragDrop] BIT NOT NULL DEFAULT 0,
    [PreventBadPasswordUse] BIT NOT NULL DEFAULT 0,
    [ProvideAccessReason] BIT NOT NULL DEFAULT 0,
    [ShowActiveDirectoryActions] BIT NOT NULL DEFAULT 0,
    [EnablePasswordResetSchedule] BIT NOT NULL DEFAULT 0,
    [PasswordResetSchedule] NVARCHAR(5),
    [AddDaysToExpiryDate] INT,
    [PasswordResetEnabled] BIT NOT NULL DEFAULT 0,
    [ForcePasswordGenerator] BIT NOT NULL DEFAULT 0,
    [HidePasswords] BIT NOT NULL DEFAULT 0,
    [ShowGuide] BIT NOT NULL DEFAULT 0
);

CREATE TABLE [PasswordListTemplatesACL] (
    [UserID] NVARCHAR(100),
    [SecurityGroupID] INT
);

CREATE TABLE [Passwords] (
    [PasswordID] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PasswordListID] INT,
    [Title] NVARCHAR(255),
    [UserName] NVARCHAR(255),
    [Description] NVARCHAR(255),
    [GenericField1] NVARCHAR(MAX),
    [GenericField2] NVARCHAR(MAX),
    [GenericField3] NVARCHAR(MAX),
    [GenericField4] NVARCHAR(MAX),
    [GenericField5] NVARCHAR(MAX),
    [GenericField6] NVARCHAR(MAX),
    [GenericField7] NVARCHAR(MAX),
    [GenericField8] NVARCHAR(MAX),
    [GenericField9] NVARCHAR(MAX),
    [GenericField10] NVARCHAR(MAX),
    [AccountTypeID] INT,
    [Notes] NVARCHAR(MAX),
    [URL] NVARCHAR(MAX),
    [Password] VARBINARY(MAX),
    [ExpiryDate] DATETIME,
    [AllowExport] BIT NOT NULL DEFAULT 0,
    [Deleted] BIT NOT NULL DEFAULT 0,
    [LinkID] NVARCHAR(50),
    [LastUpdated] DATETIME,
    [EnablePasswordResetSchedule] BIT DEFAULT 0,
    [PasswordResetSchedule] NVARCHAR(5),
    [AddDaysToExpiryDate] INT,
    [PasswordResetEnabled] BIT NOT NULL DEFAULT 0,
    [AddedFromDiscovery] BIT NOT NULL DEFAULT 0,
    [GUID] NVARCHAR(255),
    [PrivilegedAccountID] INT,
    [ScriptID] INT,
    [RequiresCheckOut] BIT NOT NULL DEFAULT 0,
    [ChangeOnCheckin] BIT NOT NULL DEFAULT 0,
    [CheckInSchedule] NVARCHAR(50),
    [CheckInAt] DATETIME,
    [CheckOutUserID] NVARCHAR(100),
    [CheckOutUserName] NVARCHAR(100),
    [ValidationScriptID] INT,
    [HostID] INT,
    [ADDomainID] INT,
    [HeartbeatEnabled] BIT NOT NULL DEFAULT 0,
    [HeartbeatSchedule] NVARCHAR(5),
    [HeartbeatStatus] BIT,
    [HeartbeatPoll] DATETIME,
    [ResetStatus] BIT,
    [LastResetDate] DATETIME
);

CREATE TABLE [PasswordsACL] (
    [PasswordACLID] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PasswordID] INT,
    [UserID] NVARCHAR(100),
    [SecurityGroupID] INT,
    [Permissions] NVARCHAR(1),
    [AccessExpiresAt] DATETIME,
    [AccessExpiresOnPasswordChange] BIT NOT NULL DEFAULT 0,
    [ResetPasswordAccessExpires] BIT NOT NULL DEFAULT 0,
    [OneTimeAccess] BIT NOT NULL DEFAULT 0,
    [ResetPasswordOneTimeAccess] BIT NOT NULL DEFAULT 0,
    [AccessNotes] NVARCHAR(MAX)
);

CREATE TABLE [PasswordStrengthPolicies] (
    [PasswordStrengthPolicyID] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [MinimumLowerCaseCharacters] INT,
    [MinimumNumericCharacters] INT,
    [MinimumSymbolCharacters] INT,
    [MinimumUpperCaseCharacters] INT,
    [PreferredPasswordLength] INT,
    [RequiresUpperAndLowerCase] BIT NOT NULL DEFAULT 0,
    [CalculationWeightings] NVARCHAR(255),
    [PasswordStrengthCompliance] INT
);

CREATE TABLE [PrivilegedAccounts] (
    [PrivilegedAccountID] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Description] NVARCHAR(255),
    [UserName] NVARCHAR(255),
    [Password] VARBINARY(MAX),
    [PasswordID] INT NOT NULL DEFAULT 0,
    [ADAccount] BIT NOT NULL DEFAULT 0,
    [KeyType] NVARCHAR(50),
    [PassPhrase] VARBINARY(MAX),
    [PrivateKey] VARBINARY(MAX)
);

CREATE TABLE [PrivilegedAccountsACL] (
    [UserID] NVARCHAR(100),
    [SecurityGroupID] INT
);

CREATE TABLE [QueuedEmail] (
    [QueuedEmailID] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Category] NVARCHAR(50),
    [ToEmailAddress] NVARCHAR(100),
    [ToFirstName] NVARCHAR(50),
    [ToUserID] NVARCHAR(100),
    [PasswordList] NVARCHAR(MAX),
    [PasswordTitle] NVARCHAR(255),
    [PermissionType] NVARCHAR(50),
    [AccessExpiresAt] DATETIME,
    [AccessExpiresOnPasswordChange] BIT DEFAULT 0,
    [AdditionalBodyText] NVARCHAR(MAX),
    [FromFirstName] NVARCHAR(50),
    [FromSurname] NVARCHAR(50),
    [EmailDate] DATETIME,
    [PasswordListID] INT,
    [PasswordID] INT
);

CREATE TABLE [RemoteSessionCredentials] (
    [PasswordID] INT
);

CREATE TABLE [RemoteSessionCredentialsACL] (
    [UserID] NVARCHAR(100),
    [SecurityGroupID] INT
);

CREATE TABLE [Reports] (
    [ReportID] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [UserID] NVARCHAR(100),
    [ReportName] NVARCHAR(255),
    [Description] NVARCHAR(MAX),
    [ReportType] INT,
    [Enabled] BIT NOT NULL DEFAULT 0,
    [FileName] NVARCHAR(255),
    [AppendDate] BIT NOT NULL DEFAULT 0,
    [ExpiringPasswordsPeriod] INT,
    [QueryExpiredPasswords] BIT NOT NULL DEFAULT 0,
    [AuditingPasswordListID] INT,
    [AuditingActivity] NVARCHAR(MAX),
    [AuditingPlatform] NVARCHAR(50),
    [AuditingHAInstance] INT,
    [AuditingQueryLastDays] INT,
    [AuditingQueryLastHours] INT,
    [AuditingQueryLastMins] INT,
    [Interval] NVARCHAR(1),
    [ReportHour] INT,
    [ReportMinute] INT,
    [DayOfWeek] INT,
    [DayOfMonth] INT,
    [DoNotSendEmailNoResults] BIT NOT NULL DEFAULT 0,
    [CCEmailAddresses] NVARCHAR(MAX),
    [RepeatReport] BIT NOT NULL DEFAULT 0,
    [RepeatReportHour] INT,
    [RepeatReportMinute] INT,
    [ExecuteReportAt] DATETIME
);

CREATE TABLE [ResetTasks] (
    [TaskID] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PasswordID] INT,
    [HostID] INT,
    [ScriptID] INT,
    [DependencyType] NVARCHAR(50),
    [DependencyName] NVARCHAR(200),
    [OrderIndex] INT,
    [ResetStatus] BIT,
    [LastResetDate] DATETIME
);

CREATE TABLE [ResetTasksQueue] (
    [ResetTaskQueueID] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [QueuedAt] DATETIME,
    [PasswordID] INT,
    [Title] NVARCHAR(255),
    [UserName] NVARCHAR(255),
    [Description] NVARCHAR(255),
    [ExpiryDate] DATETIME,
    [URL] NVARCHAR(MAX),
    [Password] VARBINARY(MAX),
    [OldPassword] VARBINARY(MAX),
    [GenericField1] NVARCHAR(MAX),
    [GenericField2] NVARCHAR(MAX),
    [GenericField3] NVARCHAR(MAX),
    [GenericField4] NVARCHAR(MAX),
    [GenericField5] NVARCHAR(MAX),
    [GenericField6] NVARCHAR(MAX),
    [GenericField7] NVARCHAR(MAX),
    [GenericField8] NVARCHAR(MAX),
    [GenericField9] NVARCHAR(MAX),
    [GenericField10] NVARCHAR(MAX),
    [AccountTypeID] INT,
    [AccountType] NVARCHAR(100),
    [Notes] NVARCHAR(MAX),
    [PasswordListID] INT,
    [PasswordList] NVARCHAR(255),
    [TreePath] NVARCHAR(MAX),
    [ADAccount] BIT NOT NULL DEFAULT 0,
    [ADDomainNetBIOS] NVARCHAR(100),
    [FQDN] NVARCHAR(255),
    [ADDomainLDAP] NVARCHAR(255),
    [ScheduledReset] BIT NOT NULL DEFAULT 0,
    [ScriptID] INT,
    [PrivilegedAccountUserName] NVARCHAR(255),
    [PrivilegedAccountPassword] VARBINARY(MAX),
    [KeyType] NVARCHAR(50),
    [PassPhrase] VARBINARY(MAX),
    [PrivateKey] VARBINARY(MAX),
    [HostID] INT,
    [HostName] NVARCHAR(200),
    [HostType] NVARCHAR(50),
    [OperatingSystem] NVARCHAR(50),
    [SQLInstanceName] NVARCHAR(100),
    [DatabasePortNumber] INT,
    [RemoteConnectionPortNumber] INT,
    [DelayPasswordResetTasks] INT,
    [Dependencies] INT
);

CREATE TABLE [Scripts] (
    [ScriptID] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ScriptName] NVARCHAR(100),
    [Script] VARBINARY(MAX),
    [Inbuilt] BIT NOT NULL DEFAULT 0
);

CREATE TABLE [ScriptsACL] (
    [UserID] NVARCHAR(100),
    [SecurityGroupID] INT
);

CREATE TABLE [SecurityAdmins] (
    [UserID] NVARCHAR(100),
    [SecurityGroupID] INT,
    [Role_ADDomains] BIT NOT NULL DEFAULT 0,
    [Role_Auditing] BIT NOT NULL DEFAULT 0,
    [Role_BadPasswords] BIT NOT NULL DEFAULT 0,
    [Role_EmailTemplates] BIT NOT NULL DEFAULT 0,
    [Role_EmergencyAccess] BIT NOT NULL DEFAULT 0,
    [Role_ExportPasswords] BIT NOT NULL DEFAULT 0,
    [Role_Licensing] BIT NOT NULL DEFAULT 0,
    [Role_PasswordGenerator] BIT NOT NULL DEFAULT 0,
    [Role_PasswordLists] BIT NOT NULL DEFAULT 0,
    [Role_PasswordStrengthPolicy] BIT NOT NULL DEFAULT 0,
    [Role_Reporting] BIT NOT NULL DEFAULT 0,
    [Role_SecurityAdministrators] BIT NOT NULL DEFAULT 0,
    [Role_SecurityGroups] BIT NOT NULL DEFAULT 0,
    [Role_SystemSettings] BIT NOT NULL DEFAULT 0,
    [Role_UserAccounts] BIT NOT NULL DEFAULT 0
);

CREATE TABLE [SecurityGroups] (
    [SecurityGroupID] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [SecurityGroupName] NVARCHAR(255),
    [Description] NVARCHAR(MAX),
    [ADSecurityGroup] BIT NOT NULL DEFAULT 0,
    [ADDomainNetBIOS] NVARCHAR(100),
    [ADSyncTime] DATETIME DEFAULT '1900-01-01 00:00:00',
    [ObjectSID] NVARCHAR(255)
);

CREATE TABLE [SecurityGroupsMembership] (
    [SGMID] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [SecurityGroupID] INT,
    [UserID] NVARCHAR(100),
    [GUID] NVARCHAR(255)
);

CREATE TABLE [SelfDestruct] (
    [PasswordListID] INT,
    [PasswordID] INT,
    [ExpiresAt] DATETIME
);

CREATE TABLE [SystemSettings] (
    [MailServer] NVARCHAR(255),
    [MailServerPort] INT,
    [MailTLS] BIT NOT NULL DEFAULT 0,
    [MB_SendViaMB] BIT NOT NULL DEFAULT 0,
    [MB_UserName] NVARCHAR(255),
    [MB_Password] VARBINARY(MAX),
    [MB_DomainName] NVARCHAR(255),
    [MB_SMTPAddress] NVARCHAR(255),
    [FormsBasedAuthentication] BIT NOT NULL DEFAULT 0,
    [ADSyncSchedule] NVARCHAR(50),
    [ADSyncAutoAddUsers] BIT NOT NULL DEFAULT 0,
    [ADSyncInterval] INT,
    [ADNoSecurityGroups] INT,
    [SyncADEnabledStatus] BIT NOT NULL DEFAULT 0,
    [SyncADDeleteStatus] INT,
    [SecurityGroupSyncPause] INT,
    [EnableADSyncDebug] BIT NOT NULL DEFAULT 0,
    [ValidateADPasswordsInSync] BIT NOT NULL DEFAULT 0,
    [Version] NVARCHAR(50),
    [SiteURL] NVARCHAR(255),
    [CultureInfo] NVARCHAR(20),
    [HACheckForImages] INT,
    [ExcessiveEvents] INT,
    [ExcessiveMinutes] INT,
    [SyslogServer] NVARCHAR(255),
    [SyslogServerPort] INT,
    [SyslogLastAuditRecord] INT NOT NULL DEFAULT 0,
    [MobileAccessPermissionsDefault] BIT NOT NULL DEFAULT 0,
    [ProxyUserName] NVARCHAR(255),
    [ProxyPassword] VARBINARY(MAX),
    [PasswordGenComplianceRetries] INT,
    [BadPasswordStrengthIndicator] INT,
    [UseRegExMatchingBadPasswords] BIT NOT NULL DEFAULT 0,
    [ShowRecentActivityGridTo] NVARCHAR(50),
    [MaxReportSize] INT,
    [BaseColor] NVARCHAR(20),
    [DelayPasswordResetTasks] INT,
    [ManagedHostOfflineDays] INT,
    [ManagedHostOfflineProcess] INT,
    [UnmanagedHostOfflineDays] INT,
    [UnmanagedHostOfflineProcess] INT,
    [HBPingRequests] INT,
    [HBPingTimeout] INT,
    [HBOpenPortTimeout] INT,
    [PingPacketSize] INT,
    [OpenTimeout] INT,
    [OperationTimeout] INT,
    [AddPrivatePasswordList] BIT NOT NULL DEFAULT 0,
    [PrivatePasswordListTitle] NVARCHAR(255),
    [AddSharedPasswordList] BIT NOT NULL DEFAULT 0,
    [SharedPasswordListTitle] NVARCHAR(255),
    [NewPasswordListPermissions] NVARCHAR(1),
    [FIPSMode] BIT NOT NULL DEFAULT 0,
    [TOTPDefaultTimeStep] INT,
    [HOTPDefaultOTPDigits] INT,
    [ODPNETFolder] NVARCHAR(MAX),
    [MaintenanceModeUserID] NVARCHAR(100),
    [Secret3] NVARCHAR(MAX),
    [Secret4] NVARCHAR(MAX),
    [CustomLogoFileName] NVARCHAR(255),
    [CustomLogoImage] VARBINARY(MAX),
    [DialogLogoFileName] NVARCHAR(255),
    [DialogLogoImage] VARBINARY(MAX),
    [MobileLogoFileName] NVARCHAR(255),
    [MobileLogoImage] VARBINARY(MAX)
);

CREATE TABLE [TreeViewExpandStatus] (
    [PasswordListID] INT,
    [UserID] NVARCHAR(100)
);

CREATE TABLE [TreeViewState] (
    [PasswordListID] INT,
    [ParentListID] INT
);

CREATE TABLE [UserAccountPolicies] (
    [UserAccountPolicyID] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Enabled] BIT NOT NULL DEFAULT 0,
    [DefaultPasswordListTemplate] NVARCHAR(50),
    [LinkToTemplate] BIT NOT NULL DEFAULT 0,
    [DefaultPrivatePasswordListTemplate] NVARCHAR(50),
    [LinkPrivateToTemplate] BIT NOT NULL DEFAULT 0
);

CREATE TABLE [UserAccountPoliciesACL] (
    [UserAccountPolicyID] INT,
    [UserID] NVARCHAR(100),
    [SecurityGroupID] INT
);

CREATE TABLE [UserAccounts] (
    [UserID] NVARCHAR(100) NOT NULL PRIMARY KEY,
    [FirstName] NVARCHAR(50),
    [Surname] NVARCHAR(50),
    [EmailAddress] NVARCHAR(100),
    [Department] NVARCHAR(300),
    [Office] NVARCHAR(300),
    [Enabled] BIT NOT NULL DEFAULT 0,
    [DateCreated] DATETIME,
    [ExpiryDate] DATETIME,
    [ExpiryType] NVARCHAR(50),
    [UAPAccepted] BIT NOT NULL DEFAULT 0,
    [UAPAcceptedOn] DATETIME,
    [CultureInfo] NVARCHAR(20),
    [HP_PasswordListID] INT NOT NULL DEFAULT 0,
    [PasswordVisibility] BIT NOT NULL DEFAULT 0,
    [PG_IncludeAlphaSpecial] BIT NOT NULL DEFAULT 0,
    [PG_IncludeWordPhrases] BIT NOT NULL DEFAULT 0,
    [PG_MinLength] INT,
    [PG_MaxLength] INT,
    [PG_LowerCaseChars] BIT NOT NULL DEFAULT 0,
    [PG_UpperCaseChars] BIT NOT NULL DEFAULT 0,
    [PG_NumericChars] BIT NOT NULL DEFAULT 0,
    [PG_HigherAlphaRatio] BIT NOT NULL DEFAULT 0,
    [PG_AmbiguousChars] BIT NOT NULL DEFAULT 0,
    [PG_SpecialChars] BIT NOT NULL DEFAULT 0,
    [PG_BracketChars] BIT NOT NULL DEFAULT 0,
    [PG_SpecialCharsText] NVARCHAR(100),
    [PG_BracketCharsText] NVARCHAR(100),
    [PG_NumberOfWords] INT,
    [PG_MaximumWordLength] INT,
    [PG_PrefixAppendWords] NVARCHAR(1),
    [PG_SeparateWordsWith] NVARCHAR(1),
    [PG_GeneratePattern] BIT NOT NULL DEFAULT 0,
    [ShowActionsToolbar] BIT NOT NULL DEFAULT 0,
    [DefaultPasswordListTemplate] INT,
    [DefaultPasswordListTemplatePermissions] NVARCHAR(10),
    [EnableSearchStickiness] BIT NOT NULL DEFAULT 0,
    [AuthenticationOption] INT,
    [StatisticsGraphType] NVARCHAR(50),
    [StatisticsGraphStacked] BIT NOT NULL DEFAULT 0,
    [StatisticsGraphTheme] NVARCHAR(50),
    [MobileHomePage] NVARCHAR(1),
    [MobileMaxRecords] INT,
    [SecurIDUserID] NVARCHAR(100),
    [TempPinCodeEmailAddress] VARBINARY(MAX),
    [AuthAnvilUsername] NVARCHAR(100),
    [DuoUserName] NVARCHAR(100),
    [SafeNetUserName] NVARCHAR(100),
    [RADIUSUserName] NVARCHAR(100),
    [TOTPTimeStep] INT,
    [HOTPOTPDigits] INT,
    [GUID] NVARCHAR(255)
);

CREATE TABLE [ValidationScripts] (
    [ScriptID] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ScriptName] NVARCHAR(100),
    [Script] VARBINARY(MAX),
    [Inbuilt] BIT NOT NULL DEFAULT 0
);

CREATE TABLE [ValidationScriptsACL] (
    [UserID] NVARCHAR(100),
    [SecurityGroupID] INT
);

CREATE TABLE [WordDictionary] (
    [Word] NVARCHAR(100)
);
