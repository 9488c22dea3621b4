-- Sample data for a run of the service (stubs/start.sh loads it into a new database through the
-- SQL Server stand-in). One primary node whose key shares Secret3/Secret4 join with web.config's
-- Secret1/Secret2; the encrypted values were made with those keys by the service's AES_Encrypt.
-- Mail goes to the SMTP stand-in on 127.0.0.1:2525, syslog to 127.0.0.1:5514.
INSERT INTO SystemSettings (MailServer, MailServerPort, MailTLS, MB_SendViaMB, MB_UserName, MB_Password, MB_DomainName, MB_SMTPAddress,
  FormsBasedAuthentication, ADSyncSchedule, ADSyncAutoAddUsers, ADSyncInterval, ADNoSecurityGroups, SyncADEnabledStatus, SyncADDeleteStatus,
  SecurityGroupSyncPause, Version, SiteURL, CultureInfo, HACheckForImages, ExcessiveEvents, ExcessiveMinutes, SyslogServer, SyslogServerPort,
  ProxyUserName, PasswordGenComplianceRetries, BadPasswordStrengthIndicator, ShowRecentActivityGridTo, MaxReportSize, BaseColor,
  DelayPasswordResetTasks, ManagedHostOfflineDays, ManagedHostOfflineProcess, UnmanagedHostOfflineDays, UnmanagedHostOfflineProcess,
  HBPingRequests, HBPingTimeout, HBOpenPortTimeout, PingPacketSize, OpenTimeout, OperationTimeout, PrivatePasswordListTitle,
  SharedPasswordListTitle, NewPasswordListPermissions, FIPSMode, TOTPDefaultTimeStep, HOTPDefaultOTPDigits, ODPNETFolder, Secret3, Secret4)
VALUES ('127.0.0.1', 2525, 0, 1, 'mailer', 0x5948E4931D6B02E64698AB4B698A14E1CE30B67F7C63E8CD46AC9766B598C7F7FC054AA8330365300F82E2193B3FA7C328053A1A48EAC212FF6C191769F69FDE, '', 'passwordstate@sample.local',
  0, '', 1, 5, 1, 1, 2,
  0, '9.0', 'http://127.0.0.1:8090/', 'en-US', 5, 20, 15, '127.0.0.1', 5514,
  '', 3, 2, 'A', 5000, '#336699',
  0, 30, 0, 30, 0,
  2, 500, 500, 32, 30, 30, 'Private Passwords',
  'Shared Passwords', 'M', 0, 30, 6, '', '3-37bbc5027cab30d626d95aec4b2427152460e977b64f296b8e41d5aca87ebc288154a69254b1db5fbf824d00f434a051e8bec3197774774b2b7f8ffa26c4166e', '4-706e17851d274908383062b149585600b83cb4dc84feb1bbc5e44bb47593c5f69133eea5feb28aedfefee37d5955b573b6be5676896f8eedcb87e455bd576235');

INSERT INTO BackupSettings (BackupInterval, EnableSchedule, BackupsToKeep, BackupStartTime, BackupFilePath, BackupUserName, BackupPassword, ExcludeDBBackup)
VALUES (24, 1, 3, '02:00', '/tmp/passwordstate-backups', 'SAMPLE\backupuser', 0x12278DB98C90CCD7A55ABE7218F5E1E78BC41DE9DF02165E752150F4626EB7979EE79DB90931E1A9DF8179807AFAC5101A940E528DC2BE9600A61CBAFA5D3AAC, 0);

INSERT INTO Licenses (LicenseType, NoLicenses, TrialPeriod) VALUES ('Client Access Licenses', 5, NULL);

-- Each template's body holds the placeholders that SendEmail and its category fill.
INSERT INTO EmailTemplates (Category, EmailSubject, EmailBody, Enabled, GenericMailboxes)
SELECT Category, Category, '<p>Hi [ToFirstName],</p>' || Body, 1, '' FROM (
  SELECT 'Access to Password List Granted' AS Category, '<p>[UserName] granted you [PermissionType] access to the password list [PasswordList]. Access expires: [ExpiresAt]</p>[AdditionalBodyText]' AS Body
  UNION SELECT 'Access to Password List Removed', '<p>Your [PermissionType] access to the password list [PasswordList] was removed.</p>'
  UNION SELECT 'Access to Password Removed', '<p>Your access to the password [Password] of the list [PasswordList] was removed.</p>'
  UNION SELECT 'Backup Failure', '[AdditionalBodyText]' UNION SELECT 'Backup Success', '[AdditionalBodyText]'
  UNION SELECT 'Delta Permissions Report', '<p>The permissions of [PasswordList][Password] changed:</p>[AdditionalBodyText]'
  UNION SELECT 'Discovery Job Results', '[AdditionalBodyText]' UNION SELECT 'Excessive Activity Report', '[AdditionalBodyText]'
  UNION SELECT 'License Restriction', '[AdditionalBodyText]'
  UNION SELECT 'New User Account', '<p>Your account [ToUserID] ([AuthenticationMethod]) is ready at <a href="[SiteURL]">[SiteURL]</a>.</p>'
  UNION SELECT 'Password Deleted', '<p>The password [Password] of the list [PasswordList] was deleted.</p>'
  UNION SELECT 'Password Reset Recommended - Password', '<p>A reset of the password [Password] of the list [PasswordList] is recommended.</p>[AdditionalBodyText]'
  UNION SELECT 'Password Reset Recommended - Password List', '<p>A reset of the passwords of the list [PasswordList] is recommended.</p>[AdditionalBodyText]'
  UNION SELECT 'Self Destruct Message Read', '[AdditionalBodyText]'
  UNION SELECT 'User Account Disabled', '<p>Your account [ToUserID] was disabled.</p>'
  UNION SELECT 'User Account Enabled', '<p>Your account [ToUserID] was enabled.</p>');

INSERT INTO UserAccounts (UserID, FirstName, Surname, EmailAddress, Department, Office, Enabled, DateCreated, CultureInfo, GUID) VALUES
  ('SAMPLE\alice', 'Alice', 'Admin', 'alice@sample.local', 'IT', 'Head Office', 1, GETDATE(), 'en-US', 'a1'),
  ('SAMPLE\bob', 'Bob', 'Builder', 'bob@sample.local', 'Operations', 'Head Office', 1, GETDATE(), 'en-US', 'b2'),
  ('SAMPLE\carol', 'Carol', 'Clerk', 'carol@sample.local', 'Finance', 'Branch', 1, GETDATE(), 'en-US', 'c3');

INSERT INTO SecurityAdmins (UserID, SecurityGroupID, Role_Auditing, Role_Reporting, Role_UserAccounts) VALUES ('SAMPLE\alice', 0, 1, 1, 1);

INSERT INTO SecurityGroups (SecurityGroupName, Description, ADSecurityGroup, ADDomainNetBIOS) VALUES ('Operators', 'Operations staff', 0, '');
INSERT INTO SecurityGroupsMembership (SecurityGroupID, UserID, GUID) VALUES (1, 'SAMPLE\bob', 'm1'), (1, 'SAMPLE\carol', 'm2');

INSERT INTO PasswordLists (PasswordList, Description, TreePath, PrivatePasswordList, PasswordStrengthPolicyID, PasswordGeneratorID, GUID) VALUES
  ('Network Devices', 'Routers and switches', '\Network Devices', 0, 0, 0, 'l1'),
  ('Servers', 'Server accounts', '\Servers', 0, 0, 0, 'l2');
INSERT INTO PasswordListsACL (PasswordListID, UserID, SecurityGroupID, Permissions, GUID) VALUES
  (1, 'SAMPLE\alice', 0, 'A', 'a1'), (1, '', 1, 'V', 'a2'), (2, 'SAMPLE\alice', 0, 'A', 'a3');

INSERT INTO Passwords (PasswordListID, Title, UserName, Description, Password, ExpiryDate, LastUpdated, GUID) VALUES
  (1, 'Core router', 'admin', 'Core router admin', 0xA30A20471FA6402C915F21C9D32656B6692B3CCE9B920D1BEF511DA0323F6516D48435AFBF18894061A2F67DA9DABD56ABB44179E35739EFF9D02A6B6459C641, DATEADD(dd, 30, GETDATE()), GETDATE(), 'p1'),
  (2, 'File server', 'administrator', 'File server local admin', 0x1F4BBD5E4E82D416BC135FA5B3B3B35BBCC5E4541DE5D10F571C4E0C9691A90379ED1851F1BA5D2950727D608EBCD6EB2055FA0181A994BD2D4A0F890CB6CAB8, DATEADD(dd, 5, GETDATE()), GETDATE(), 'p2');
INSERT INTO PasswordsACL (PasswordID, UserID, SecurityGroupID, Permissions) VALUES (2, 'SAMPLE\bob', 0, 'V');

INSERT INTO PrivilegedAccounts (Description, UserName, Password, PasswordID, ADAccount, KeyType) VALUES
  ('Update Active Directory Account Passwords', 'SAMPLE\pwadmin', 0xF13A427112A61DB17B2B5FD23FCC9861FEC7D26295F8E3B4B6F976DAE7DFA7AE68D079047EF591F141F9356EE9F36E2F1427D5BC29205B8DB0AC4BEF98532474, 0, 1, '');

-- The per-minute jobs of Process_Timer: a queued mail whose category also goes to a
-- generic mailbox, a list administered by alice (user ACLs with no SecurityGroupID, group ACLs with
-- no UserID) holding an expired account's access (deleted with its queued mail), an expired group
-- ACL and a password with an expired user ACL, an expired self-destruct message, 20 password
-- views by bob (the excessive-activity threshold) and the system-settings role for backup mail.
UPDATE EmailTemplates SET GenericMailboxes = 'security@sample.local' WHERE Category = 'Password Reset Recommended - Password List';
UPDATE SecurityAdmins SET Role_SystemSettings = 1 WHERE UserID = 'SAMPLE\alice';
INSERT INTO QueuedEmail (Category, ToEmailAddress, ToFirstName, ToUserID, PasswordList, PasswordTitle, PermissionType, AdditionalBodyText, FromFirstName, FromSurname, EmailDate, PasswordListID, PasswordID)
VALUES ('Password Reset Recommended - Password List', 'bob@sample.local', 'Bob', 'SAMPLE\bob', 'Network Devices', '', '', 'Queued by the sample data.', 'Alice', 'Admin', GETDATE(), 1, 0);
INSERT INTO UserAccounts (UserID, FirstName, Surname, EmailAddress, Enabled, DateCreated, ExpiryDate, ExpiryType, CultureInfo, GUID) VALUES
  ('SAMPLE\ivan', 'Ivan', 'Inactive', 'ivan@sample.local', 0, GETDATE(), DATEADD(dd, -1, GETDATE()), 'Delete', 'en-US', 'd4');
INSERT INTO QueuedEmail (Category, ToEmailAddress, ToFirstName, ToUserID, EmailDate, PasswordListID, PasswordID)
VALUES ('User Account Disabled', 'ivan@sample.local', 'Ivan', 'SAMPLE\ivan', GETDATE(), 0, 0);
INSERT INTO PasswordLists (PasswordList, Description, TreePath, PrivatePasswordList, PasswordStrengthPolicyID, PasswordGeneratorID, GUID) VALUES
  ('Applications', 'Application accounts', '\Applications', 0, 0, 0, 'l3');
INSERT INTO PasswordListsACL (PasswordListID, UserID, SecurityGroupID, Permissions, AccessExpiresAt, GUID)
SELECT PasswordListID, 'SAMPLE\alice', NULL, 'A', NULL, 'a4' FROM PasswordLists WHERE PasswordList = 'Applications'
UNION ALL SELECT PasswordListID, 'SAMPLE\ivan', NULL, 'V', NULL, 'a5' FROM PasswordLists WHERE PasswordList = 'Applications'
UNION ALL SELECT PasswordListID, NULL, SecurityGroupID, 'M', DATEADD(n, -5, GETDATE()), 'a6' FROM PasswordLists, SecurityGroups WHERE PasswordList = 'Applications' AND SecurityGroupName = 'Operators';
INSERT INTO Passwords (PasswordListID, Title, UserName, Description, LastUpdated, GUID)
SELECT PasswordListID, 'Billing database', 'billing', 'Billing service account', GETDATE(), 'p3' FROM PasswordLists WHERE PasswordList = 'Applications';
INSERT INTO PasswordsACL (PasswordID, UserID, SecurityGroupID, Permissions, AccessExpiresAt)
SELECT PasswordID, 'SAMPLE\carol', NULL, 'V', DATEADD(n, -5, GETDATE()) FROM Passwords WHERE Title = 'Billing database';
INSERT INTO SelfDestruct (PasswordListID, PasswordID, ExpiresAt) VALUES (1, 1, DATEADD(n, -1, GETDATE()));
INSERT INTO Auditing (AuditDate, UserID, FirstName, Surname, Activity, Description, IPAddress, PasswordListID, PasswordID, Platform)
SELECT GETDATE(), 'SAMPLE\bob', 'Bob', 'Builder', 'Password Viewed', 'Bob viewed the Core router password.', '127.0.0.1', 1, 1, 1
FROM (SELECT 1 AS n UNION SELECT 2 UNION SELECT 3 UNION SELECT 4) a, (SELECT 1 AS n UNION SELECT 2 UNION SELECT 3 UNION SELECT 4 UNION SELECT 5) b;

-- Scheduled reports: the settings and rows the report queries read, and Alice's reports
-- of every type (0-12, 14), due three minutes after loading (the first report run is two minutes
-- after the start): one-time ones at ExecuteReportAt, one daily, one weekly, one monthly; CSV when
-- FileName is set, else HTML; one repeating every 2 minutes; Carol's empty one held back by
-- DoNotSendEmailNoResults; Bob's type 5 refused (no Security Admin role). Stored passwords are
-- "PasswordID¿password", as ExtractPasswordValue reads them.
UPDATE SystemSettings SET ShowRecentActivityGridTo = 'True:True:False:False:True';
UPDATE SecurityGroups SET ADSyncTime = '1900-01-01 00:00:00.000' WHERE ADSyncTime IS NULL;
UPDATE Passwords SET Password = 0x54700592F071C47F42C7B5C874112458300683814D8ACF905E52DEB02F83E00D46A3F957F18059DD921DB8578B6F5FDFBA64137FFA51272BF0DA53D806CC067E WHERE PasswordID = 1;
UPDATE Passwords SET Password = 0x449E4916D6B76928B3D907D28248F860CB881683C827D272D876BE7E224149E30CF601736349ECA2F7592318024941C45769BBB7F84BA411B5B3E4FC4668CD5E WHERE PasswordID = 2;
INSERT INTO Passwords (PasswordID, PasswordListID, Title, UserName, Description, Password, ExpiryDate, LastUpdated, GUID) VALUES
  (51, 2, 'Backup server', 'administrator', 'Same password as the core router', 0x01E06BA9F00F3F3B6A5CD0F64F1E86CCBF6781D828B9759DA21B6DE6D649F5A05D786AF2C0ED095A1C7370AD06F40974A97194A1EBF129B3F0795AEA50C685F5, DATEADD(dd, -3, GETDATE()), DATEADD(dd, -200, GETDATE()), 'p51'),
  (52, 1, 'Edge switch', 'admin', 'A bad password', 0x70EDD6F73327E1BD3AE0A518760E1437D332F71BA3F89BFC0769E61844CD44A5C03E2D7B501ADF737FB8A70EE7CC0247D4FC2465E2FAE3A954AE501CECA461C6, NULL, DATEADD(dd, -30, GETDATE()), 'p52');
INSERT INTO PasswordStrengthPolicies (PasswordStrengthPolicyID, MinimumLowerCaseCharacters, MinimumNumericCharacters, MinimumSymbolCharacters, MinimumUpperCaseCharacters,
  PreferredPasswordLength, RequiresUpperAndLowerCase, CalculationWeightings, PasswordStrengthCompliance) VALUES (0, 1, 1, 1, 1, 12, 1, '25;25;25;25', 3);
INSERT INTO BadPasswords (BadPassword) VALUES ('password'), ('letmein');
INSERT INTO Auditing (AuditDate, UserID, FirstName, Surname, Activity, Description, IPAddress, PasswordListID, PasswordID, Platform) VALUES
  (DATEADD(hh, -2, GETDATE()), 'SAMPLE\alice', 'Alice', 'Admin', 'Password Viewed', 'Viewed the Core router password', '127.0.0.1', 1, 1, 0),
  (DATEADD(dd, -40, GETDATE()), 'SAMPLE\bob', 'Bob', 'Builder', 'Password Updated', 'Updated the Backup server password', '127.0.0.1', 2, 51, 2),
  (DATEADD(hh, -1, GETDATE()), 'SAMPLE\alice', 'Alice', 'Admin', 'User Account Added', 'Added the account SAMPLE\carol', '127.0.0.1', NULL, NULL, 0);
INSERT INTO Reports (UserID, ReportName, Description, ReportType, Enabled, FileName, AppendDate, ExpiringPasswordsPeriod, QueryExpiredPasswords,
  AuditingPasswordListID, AuditingActivity, AuditingPlatform, AuditingHAInstance, AuditingQueryLastDays, AuditingQueryLastHours, AuditingQueryLastMins,
  Interval, ReportHour, ReportMinute, DayOfWeek, DayOfMonth, DoNotSendEmailNoResults, CCEmailAddresses, RepeatReport, RepeatReportHour, RepeatReportMinute, ExecuteReportAt)
SELECT UserID, ReportName, ReportName || ' (sample)', ReportType, 1, FileName, AppendDate, 7, 1, 0, 'All Activities', 'All Platforms', 0, 7, 0, 0, Interval,
  DATEPART(HOUR, DATEADD(mi, 3, GETDATE())), DATEPART(MINUTE, DATEADD(mi, 3, GETDATE())), DATEPART(WEEKDAY, DATEADD(mi, 3, GETDATE())), DATEPART(DAY, DATEADD(mi, 3, GETDATE())),
  DoNotSend, CC, Repeat, 0, 2, CASE WHEN Interval = 'O' THEN DATEADD(mi, 3, GETDATE()) END
FROM (SELECT 'SAMPLE\alice' AS UserID, 'Expiring Passwords' AS ReportName, 0 AS ReportType, 'expiring' AS FileName, 1 AS AppendDate, 'O' AS Interval, 0 AS DoNotSend, '' AS CC, 0 AS Repeat
  UNION ALL SELECT 'SAMPLE\alice', 'Auditing - General Users', 1, '', 0, 'O', 0, 'bob@sample.local', 0
  UNION ALL SELECT 'SAMPLE\alice', 'Auditing - Security Admins', 2, 'auditing-admins', 0, 'O', 0, '', 0
  UNION ALL SELECT 'SAMPLE\alice', 'Audit Records - General', 3, '', 0, 'D', 0, '', 0
  UNION ALL SELECT 'SAMPLE\alice', 'Audit Records - Passwords', 4, 'audit-passwords', 0, 'W', 0, '', 0
  UNION ALL SELECT 'SAMPLE\alice', 'List Permissions', 5, '', 0, 'M', 0, '', 0
  UNION ALL SELECT 'SAMPLE\alice', 'Password Reuse', 6, 'reuse', 0, 'O', 0, '', 0
  UNION ALL SELECT 'SAMPLE\alice', 'Aged Passwords', 7, '', 0, 'O', 0, '', 0
  UNION ALL SELECT 'SAMPLE\alice', 'Enumerated Permissions', 8, 'enumerated', 0, 'O', 0, '', 0
  UNION ALL SELECT 'SAMPLE\alice', 'Password Strength', 9, '', 0, 'O', 0, '', 0
  UNION ALL SELECT 'SAMPLE\alice', 'Group Memberships', 10, 'groups', 0, 'O', 0, '', 0
  UNION ALL SELECT 'SAMPLE\alice', 'User Accounts', 11, '', 0, 'O', 0, '', 0
  UNION ALL SELECT 'SAMPLE\alice', 'Security Administrators', 12, '', 0, 'O', 0, '', 1
  UNION ALL SELECT 'SAMPLE\alice', 'Password Last Updated', 14, 'last-updated', 0, 'O', 0, '', 0
  UNION ALL SELECT 'SAMPLE\carol', 'Carol''s Expiring Passwords', 0, '', 0, 'O', 1, '', 0
  UNION ALL SELECT 'SAMPLE\bob', 'Bob''s List Permissions', 5, '', 0, 'O', 0, '', 0);

-- AD sync: the domain SAMPLE served by the directory stand-in (stubs/directory.sh on
-- 127.0.0.1:3389, sample directory stubs/Directory/sample.ldif), read with SAMPLE\pwreader (its
-- password encrypted with the sample keys by AES_Encrypt), the directory group "Passwordstate
-- Users" (which nests "Passwordstate Admins") synced every minute, and new users' private and
-- shared lists made from two templates named by a user account policy that applies to all; alice
-- holds the licensing role, so she is told when a sync is refused past the licence count.
UPDATE SystemSettings SET ADSyncInterval = 1, AddPrivatePasswordList = 1, AddSharedPasswordList = 1;
UPDATE SecurityAdmins SET Role_Licensing = 1 WHERE UserID = 'SAMPLE\alice';
INSERT INTO PrivilegedAccounts (Description, UserName, Password, PasswordID, ADAccount, KeyType) VALUES
  ('Read Active Directory', 'SAMPLE\pwreader', 0xEB43260B3A242BA5F2DF135ECD9A869AC942CDC8E335BDF12B4E95B00A7744DFC74C040044855255460A8772ACF45291E7DA2E2359139CC491199B818D395EDB, 0, 1, '');
INSERT INTO ADDomains (ADDomainNetBIOS, ADDomainLDAP, FQDN, DefaultDomain, PAReadID) VALUES ('SAMPLE', 'DC=sample,DC=local', '127.0.0.1:3389', 1, 2);
INSERT INTO SecurityGroups (SecurityGroupName, Description, ADSecurityGroup, ADDomainNetBIOS, ObjectSID) VALUES
  ('Passwordstate Users', 'Synchronised from the directory', 1, 'SAMPLE', 'S-1-5-21-1004336348-1177238915-682003330-1202');
INSERT INTO PasswordListTemplates (PasswordList, Description, ImageFileName, Guide, AllowExport, PrivatePasswordList, PasswordStrengthPolicyID, PasswordGeneratorID, CodePage, PreventPasswordReuse, AuthenticationType, SetExpiryDate, ResetExpiryDate, PasswordResetSchedule, AddDaysToExpiryDate) VALUES
  ('Personal', 'A user''s own passwords', 'protected.png', '', 0, 1, 0, 0, 'Using Passwordstate Default Code Page', 0, 0, 0, 0, '', 90),
  ('Team', 'Passwords shared with the team', 'sharedlist.png', '', 1, 0, 0, 0, 'Using Passwordstate Default Code Page', 0, 0, 0, 0, '', 90);
INSERT INTO UserAccountPolicies (Enabled, DefaultPasswordListTemplate, LinkToTemplate, DefaultPrivatePasswordListTemplate, LinkPrivateToTemplate) VALUES (1, '2', 0, '1', 0);
INSERT INTO UserAccountPoliciesACL (UserAccountPolicyID, UserID, SecurityGroupID) VALUES (1, '0', 0);
-- Images to disk, folder permissions: an account type image and the site's logos, which
-- the service writes under <site>/images and <site>/mobile/images; a folder over both lists whose
-- ACL holds an entry no list in it grants (bob, M), removed once permissions change.
INSERT INTO AccountTypes (AccountType, ImageFileName, CustomImage) VALUES ('Sample Router', 'samplerouter.gif', 0x47494638396101000100800000000000FFFFFF21F90401000000002C00000000010001000002024401003B);
UPDATE SystemSettings SET CustomLogoFileName = 'customlogo.gif', CustomLogoImage = 0x47494638396101000100800000000000FFFFFF21F90401000000002C00000000010001000002024401003B, DialogLogoFileName = 'dialoglogo.gif',
  DialogLogoImage = 0x47494638396101000100800000000000FFFFFF21F90401000000002C00000000010001000002024401003B, MobileLogoFileName = 'mobilelogo.gif', MobileLogoImage = 0x47494638396101000100800000000000FFFFFF21F90401000000002C00000000010001000002024401003B;
INSERT INTO PasswordLists (PasswordList, Description, TreePath, Folder, PrivatePasswordList, PasswordStrengthPolicyID, PasswordGeneratorID, GUID)
  VALUES ('Infrastructure', 'Folder of the shared lists', '\Infrastructure', 1, 0, 0, 0, 'f1');
INSERT INTO TreeViewState (PasswordListID, ParentListID) SELECT PasswordListID, 0 FROM PasswordLists WHERE PasswordList = 'Infrastructure';
INSERT INTO TreeViewState (PasswordListID, ParentListID) SELECT l.PasswordListID, f.PasswordListID FROM PasswordLists l, PasswordLists f WHERE l.PasswordList IN ('Network Devices', 'Servers') AND f.PasswordList = 'Infrastructure';
INSERT INTO PasswordListsACL (PasswordListID, UserID, SecurityGroupID, Permissions, GUID)
  SELECT PasswordListID, 'SAMPLE\alice', 0, 'A', 'f2' FROM PasswordLists WHERE PasswordList = 'Infrastructure'
  UNION ALL SELECT PasswordListID, '', 1, 'V', 'f3' FROM PasswordLists WHERE PasswordList = 'Infrastructure'
  UNION ALL SELECT PasswordListID, 'SAMPLE\bob', 0, 'M', 'f4' FROM PasswordLists WHERE PasswordList = 'Infrastructure';

-- Discovery jobs and heartbeats. Hosts localhost and 127.0.0.1 (this machine) answer
-- pings; without pings localhost answers on the SMTP stand-in's port and 127.0.0.1 is checked on a
-- closed port. Both heartbeats and two discovery
-- jobs on localhost (local admin accounts from /etc/passwd and the sudo group; the service's own
-- process as a Windows service dependency), mailed to alice, fall due three minutes after loading,
-- as do the account heartbeats of svc_ok and svc_bad on localhost. The validation script reads the
-- host's accounts from <site>/hosts/localhost/<account> (first line: the password), so that svc_ok
-- is valid when that file holds Right#Passw0rd and svc_bad is not unless it holds Old#Passw0rd.
-- A third job finds the computers of the sample domain's OU=Computers in the directory (read with
-- SAMPLE\pwreader) and adds them as hosts; hosts it added before and no longer finds are set
-- unmanaged. Scripts, passwords and the initial password are encrypted with the sample keys.
INSERT INTO AccountTypes (AccountTypeID, AccountType, ImageFileName, Managed) VALUES (801, 'Windows', 'windows.png', 1);
INSERT INTO HostTypes (HostTypeID, HostType) VALUES (801, 'Windows');
INSERT INTO OperatingSystems (OperatingSystemID, OperatingSystem, HostTypeID, ADAttribute, HeartbeatStartHour, HeartbeatEndHour) VALUES
  (801, 'Windows Server 2019', 801, 'Windows Server 2019', 0, 0), (802, 'Windows Server 2012', 801, 'Windows Server 2012', 0, 0),
  (803, 'Windows Server 2022', 801, 'Windows Server 2022', 8, 17);
INSERT INTO PasswordLists (PasswordListID, PasswordList, Description, TreePath, PrivatePasswordList, PasswordStrengthPolicyID, PasswordGeneratorID,
  EnablePasswordResetSchedule, AddDaysToExpiryDate, PasswordResetEnabled, GUID)
VALUES (801, 'Local Accounts', 'Accounts found on managed hosts', '\', 0, 0, 0, 0, 30, 1, 'l801');
INSERT INTO PasswordListColumnSettings (PasswordListID, GenericField1_Settings, GenericField2_Settings, GenericField3_Settings, GenericField4_Settings, GenericField5_Settings,
  GenericField6_Settings, GenericField7_Settings, GenericField8_Settings, GenericField9_Settings, GenericField10_Settings)
VALUES (801, 'Generic Field 1;False;;;;;;False', 'Generic Field 2;False;;;;;;False', 'Generic Field 3;False;;;;;;False', 'Generic Field 4;False;;;;;;False', 'Generic Field 5;False;;;;;;False',
  'Generic Field 6;False;;;;;;False', 'Generic Field 7;False;;;;;;False', 'Generic Field 8;False;;;;;;False', 'Generic Field 9;False;;;;;;False', 'Generic Field 10;False;;;;;;False');
INSERT INTO Hosts (HostID, HostName, HostType, OperatingSystem, RemoteConnectionType, RemoteConnectionPortNumber, Unmanaged, HeartbeatHour, HeartbeatMinute) VALUES
  (801, 'localhost', 'Windows', 'Windows Server 2019', 'RDP', 2525, 0, DATEPART(HOUR, DATEADD(mi, 3, GETDATE())), DATEPART(MINUTE, DATEADD(mi, 3, GETDATE()))),
  (802, '127.0.0.1', 'Windows', 'Windows Server 2012', 'RDP', 9, 0, DATEPART(HOUR, DATEADD(mi, 3, GETDATE())), DATEPART(MINUTE, DATEADD(mi, 3, GETDATE())));
INSERT INTO Scripts (ScriptID, ScriptName, Inbuilt) VALUES (801, 'Reset Windows Password', 1);
INSERT INTO ValidationScripts (ScriptID, ScriptName, Script, Inbuilt) VALUES (801, 'Validate Password for Windows Account', 0xAF0B10E32A6AD69BFA9B451C94B8CC523AD23ACEEC21FA226123979309B91FADF3096BFFF7F7A5CF8F658DDE41A65F755EEE4524643D9EB50C46D378BD9FC5E68249FF5040B2F95CA6CE18FB49CD2ED2055DAAEDD725F3ED17A1A6B91AC37BACA85AB5F2EC1A652ACBB1BD47F39B462D244C52D03FBC0F22FFF175C426B8DE7E537542D9DBBEFCB7E5110440AFDB73FD8F74133193964E266CFB6E3591594A68F39D865AA594A5BAB1D6628E7B1C4149642EC452878932A5A2912500C00315FFD72333F639D1B19D48AA49488A491A4E009BC00A0323B68AC91177F8D5E4435F62C16DB4E1E785E22AE0320523E1B89FE2D061ED02687A4EDB89C60AC45410517B28A3B5110BE1C3086DA5F0D5A4E4E70E595CCE4F328B4C6B87086358F1ED464BA2D5081E071BB335E620A1C5E817ED7C6E3371F3F9470C2D8097122BFD5C2CC34BB8ECEB5FE3F4C66E61034352AAD76456CE91EDA166EE79890E2BFDA86F9A7477294A6D0FA8C8A175B4DF02D50A6596368C7B53D5F7E0E06B289F717F5F7FABE496192CA622BEF56D1089C5584AE41FCDBE9E9D434576C5F23796D893A5A85D8BE43248B2845C649816B45370B81CBB9D76948737ED6FC3BAECE4EAE060B89E9A88F3D43087B3CFCA2622C9AE81019ACC16A86747B79B4B174CBCAAE70BF4CA5B156C0B7860B7DCA166D2BA8989064EDF695FC69D8FF69A491766520A46F9, 1);
INSERT INTO DiscoveryScripts (ScriptName, Script) VALUES
  ('Discover Local Admin Accounts', 0x119EE8C6C7947D147A780C6894882DC54B5AFD242B42E331CE8E4857BF7C6A4C9E34ED2F257FCA701E856E1B9C126876BDA37336CE17B454909319D1DAC4DC0613B9C92AC202680857F75212402227EF94371A0DD426E35283BB289D645C4D8FE4B3266BE01B97A8F331874E40022A3E57535614EA329B2F4573FA7A4684CC83B9CA60F9EEB8295886714796818CFD8105EAB4661B39C89694BBBCF13BF0FD653D70F1ED5B76E52BF4EB580E8C9B60C7707FD5D7827203687A1CBBF66E64946BB9ED27895DDCB91833541E6F4F43E9FE87068B647E32004F78D6534B89AD537C658F10E54900A9F9E43462AA136D6B614C4C341627B00EF836BEA9B28858A5BD9BE4D744BA94A94069C12111EA9A73C8F1DAED7139AA46B585797EBDFF11D9FF28693426F3BD16CA649DBC4DC320E3754CF1E17CD10CC46529E509978F64BF3E88B4DEB3190ADEA9F872D0E5705D7008468E927420E89F5A7681726A519470AF4190977325AEB08163DEAA547B35F52AC7CA3BC1DEDFB080392BC8778AB968459CF804A78C6CE980F76DCAC47187B3898BBD45BE9ED8DEEAD2C20ED3DA3301AE0595C42978EA6A5B71A56020B671B0B988558A9E72A32E369C3CAD3DBBEF0343A2215D7D8FD067AFCD8150ED6B27C8A3BA5825DD94061DAB3F6FF2F5ADE1004685A61AFD05A0ECE47858B818EA73513AF913496C7624CB9255FC9D42993C02810FA602A69CB41BE5FA84FB6BFCE7B6171A202051A1CCF4860E3355CEFAA80BB062B2FC5ADE181A104BA48F5BF5D52C915FC20E732585A2180215996301107A2A2C64F20C2343B047CCB8576D19C495E9E938FBAC84BB6CB38E4AF6496BA8DAB4),
  ('Discover Account Dependencies', 0xDF78FAABCC4C02DDEB60A78895FE751A3B7C2605FBEE6EAB895F6785B34085C2062D5425622EA2338BB12ACE7E3C99251CEE8F2C9C164334C2638956F5FB7AC313AA4D9D31D04529A42C3D8032F5C333B10A3796930F996F764643833E9DB987C0D87029E64322F7A8916F97ADE6DD1FE3D1DF24B5C4D4FF3FC76882EE8D4769FAEA3D7E0D55C2D07DDAF79B1697C44402E4817D2932539348E957B47FA7B4E21CB1C9095C7EC7B9C6905E97FC2650203E3D20BDCEA3BDF4E68E10C5E335AF1476F7B372858652BB407071512B8BAFBB5CE2496D559F2E43B612C3E079F3393417CCA613FC30AE6477DE7EACA93E03F46404FCD4E7CDA131EA55FCBCA35C3FFDC43A2435ABA4177D631A5D710E87319D9863D350F7C3B0F44932D1FBCB5F7E94167F432C72B68324678FDE2B908322084BBC8CA647D127B09B29401C34CE7DCB2CF2B18E12E2F28132D0CCE1DA0F1761B7E9BE23180DBC8F26E387E5C3E913844F835C9EAEDD54D0E1C153BBCE54F7F402357A988814B92FCAB092B939F0EFF1AEF10F8BC5CE2F85EB23EB513E9A48B6265B4159127169F57AB9E04833160C71);
INSERT INTO DiscoveryJobs (DiscoveryJobID, JobName, JobDescription, JobType, Enabled, Interval, DiscoveryHour, DiscoveryMinute, PrivilegedAccountID, PasswordListID,
  DiscoverDependencies, HostsFilter, OperatingSystems, InitialPassword, Title, Description, WindowsAccountsScriptID, WindowsServicesScriptID, IISAppPoolsScriptID, ScheduledTasksScriptID) VALUES
  (801, 'Local admins', 'Local administrator accounts of managed hosts', 'Local Admin Accounts', 1, 'D', DATEPART(HOUR, DATEADD(mi, 3, GETDATE())), DATEPART(MINUTE, DATEADD(mi, 3, GETDATE())), 1, 801,
    '', '', 'Windows Server 2019', 0x6823BE24B1B0757FD051D48B226015D8E32D0084CD1B6AB08473896FAE8C7BD77400F15D2B95EF48E01F169000798E9442040CBD1783C62089A522A9CF847BCA, '[HostName] [UserName]', 'Local admin [UserName] of [HostName]', 801, 801, 0, 0),
  (802, 'Service accounts', 'Accounts that services of managed hosts run under', 'Dependencies', 1, 'D', DATEPART(HOUR, DATEADD(mi, 3, GETDATE())), DATEPART(MINUTE, DATEADD(mi, 3, GETDATE())), 1, 801,
    'Windows Services', '', 'Windows Server 2019', 0x6823BE24B1B0757FD051D48B226015D8E32D0084CD1B6AB08473896FAE8C7BD77400F15D2B95EF48E01F169000798E9442040CBD1783C62089A522A9CF847BCA, '[HostName] [UserName]', '[DomainOrHostDescription] account [UserName] of [HostName]', 801, 801, 0, 0);
INSERT INTO DiscoveryJobs (DiscoveryJobID, JobName, JobDescription, JobType, Enabled, Interval, DiscoveryHour, DiscoveryMinute, ADDomainID, PrivilegedAccountID,
  OperatingSystems, PopulateTagWithOU, RemoteConnectionType, RemoteConnectionPortNumber, HostNotFound)
SELECT 803, 'Domain computers', 'Computers of the sample domain', 'Hosts', 1, 'D', DATEPART(HOUR, DATEADD(mi, 3, GETDATE())), DATEPART(MINUTE, DATEADD(mi, 3, GETDATE())), ADDomainID,
  (SELECT PrivilegedAccountID FROM PrivilegedAccounts WHERE UserName = 'SAMPLE\pwreader'), 'Windows Server 2019:Windows Server 2022', 1, 'RDP', 3389, 1 FROM ADDomains WHERE ADDomainNetBIOS = 'SAMPLE';
INSERT INTO DiscoveryOUs (DiscoveryJobID, ADOU, RecurseChildOUs) VALUES (803, 'OU=Computers,DC=sample,DC=local', 1);
INSERT INTO DiscoveryJobsACL (DiscoveryJobID, UserID, SecurityGroupID) VALUES (801, 'SAMPLE\alice', 0), (802, 'SAMPLE\alice', 0), (803, 'SAMPLE\alice', 0);
INSERT INTO Passwords (PasswordID, PasswordListID, Title, UserName, Description, AccountTypeID, Password, GUID, HostID, ValidationScriptID, HeartbeatEnabled, HeartbeatSchedule) VALUES
  (801, 801, 'localhost svc_ok', 'svc_ok', 'Service account of localhost', 801, 0x5986C9C63D1378AFC8B69951A8B8D37AA59D7502BA8E74F8F9C05ABBD9B3EDAC5DFC622A9720B19696E6C7ECFD0A03915AA916579669BF4EFD6C6BE117A32AC2, 'p801', 801, 801, 1, RIGHT(CONVERT(VARCHAR(16), DATEADD(mi, 3, GETDATE()), 120), 5)),
  (802, 801, 'localhost svc_bad', 'svc_bad', 'Service account of localhost', 801, 0xF4A105570FA8604F028AF9378BE04CC839499E16F7EFBF3DBEBD1A6F53036927CBBF5E2F8EF9CBB04C103996FF3B192FF74B2FD33790D62DF3B610D28445147B, 'p802', 801, 801, 1, RIGHT(CONVERT(VARCHAR(16), DATEADD(mi, 3, GETDATE()), 120), 5));

-- Password resets. Hosts web01 and app02, whose account stores are folders on this
-- machine (<site>/hosts/<host>/<account>, written by the reset scripts). web01's local admin has
-- a scheduled reset falling due three minutes after loading, with a Windows service depending on
-- it; its service account is checked out and checked in (with a change) at the same minute; app02's
-- reset script fails with an error. The scripts and passwords are encrypted with the sample keys.
INSERT INTO PasswordGenerators (PasswordGeneratorID, PG_IncludeAlphaSpecial, PG_IncludeWordPhrases, PG_MinLength, PG_MaxLength, PG_LowerCaseChars, PG_UpperCaseChars,
  PG_NumericChars, PG_HigherAlphaRatio, PG_AmbiguousChars, PG_SpecialChars, PG_SpecialCharsText, PG_BracketChars, PG_BracketCharsText, PG_NumberOfWords,
  PG_MaximumWordLength, PG_PrefixAppendWords, PG_SeparateWordsWith, PG_ExcludeChars, PG_GeneratePattern, PG_Pattern)
VALUES (701, 1, 0, 14, 18, 1, 1, 1, 0, 0, 1, '#$%', 0, '', 0, 0, 'A', 'N', '', 0, '');
INSERT INTO PasswordStrengthPolicies (PasswordStrengthPolicyID, MinimumLowerCaseCharacters, MinimumNumericCharacters, MinimumSymbolCharacters, MinimumUpperCaseCharacters,
  PreferredPasswordLength, RequiresUpperAndLowerCase, CalculationWeightings, PasswordStrengthCompliance) VALUES (701, 1, 1, 1, 1, 14, 1, '25;25;25;25', 3);
INSERT INTO PasswordLists (PasswordListID, PasswordList, Description, TreePath, PrivatePasswordList, PasswordStrengthPolicyID, PasswordGeneratorID, GUID)
VALUES (701, 'Host Accounts', 'Accounts on managed hosts', '\', 0, 701, 701, 'l701');
INSERT INTO PasswordListColumnSettings (PasswordListID, GenericField1_Settings, GenericField2_Settings, GenericField3_Settings, GenericField4_Settings, GenericField5_Settings,
  GenericField6_Settings, GenericField7_Settings, GenericField8_Settings, GenericField9_Settings, GenericField10_Settings)
VALUES (701, 'Generic Field 1;False;;;;;;False', 'Generic Field 2;False;;;;;;False', 'Generic Field 3;False;;;;;;False', 'Generic Field 4;False;;;;;;False', 'Generic Field 5;False;;;;;;False',
  'Generic Field 6;False;;;;;;False', 'Generic Field 7;False;;;;;;False', 'Generic Field 8;False;;;;;;False', 'Generic Field 9;False;;;;;;False', 'Generic Field 10;False;;;;;;False');
INSERT INTO PasswordListsACL (PasswordListID, UserID, SecurityGroupID, Permissions, GUID) VALUES (701, 'SAMPLE\alice', 0, 'A', 'a701');
INSERT INTO AccountTypes (AccountTypeID, AccountType, ImageFileName, Managed) VALUES (701, 'Windows', 'windows.png', 1);
INSERT INTO Hosts (HostID, HostName, HostType, OperatingSystem, Unmanaged) VALUES (701, 'web01', 'Windows', 'Windows Server 2019', 0), (702, 'app02', 'Windows', 'Windows Server 2012', 0);
INSERT INTO Scripts (ScriptID, ScriptName, Script, Inbuilt) VALUES
  (701, 'Reset Windows Password', 0x39F4CED67361E171203D47B49978F7E9CB38034674964C326FD64442D94AEF12DEFF316B1CAA643194CB78491A2BE083DAD53F0D88279C2E3C8EAD2797B62624A944488BDA96F8762D18C0C3EA24CA462BC7E06308C9A5C39601A3972ABB82C5EA9B83AF856E5FB0877B54684B5C0D28D0BEF15D9F91EA31E2907D241FC4FE875632BD3CF88984A0E30250F069A9CAA8F973A88D36EE410C475469062EC5152D582A0CB2D353C0740F58B4C0A831D070D1D703B3CE5FCFBF1DFDFF665031543400EE4D70D2FBD09BED36ED8C1646B9E1796C6A956DD592AA29DFB69EB2033AC2B6F2AAEB5C310D75A0497977B60FC5FE37D85DF1B6C39B2C36A768FB5846385C3840CE7C1255A0A7234B8195BAE20C0B9D73A19B1890309E3FEB6AE0F82BD40543B5BEE0B0FCA4AF4B5D0CAFB9C29DC520EC84C98600A7212CC7FD5984AF879233FB163935D4FC9042EDBB269609B284200DE894F4C2413D9330A24FA21B50B5, 0),
  (702, 'Reset Legacy Windows Password', 0x1B1B02FAF8275D193A5F5870956AE61AC65523AA8A12E9895BEB3ECE5EC0D6095DDA708EFE1D609AE29DCB602D86FA8A904EB3168A5A99A70550279826EE792810FF58F0CE890B8DD5C7BAA11BF22A948802C69C486AACF12562970DC741E4410DB51D04DE0A5463F27BE2DF37C2996A7DC4B3F60E7E1D060A25A85E25AF38D91FD282447DA953B15D6A26CADCF3D75B89C8B0F80061DCFB1A1F85851B7E676B, 0),
  (703, 'Update Windows Service Password', 0x9B47A3595F5EF4B7F11D3B406A9F314899232B8E3F0C2E7F516A743D628C24ECC9F5A472D16C2E75DFE827525175737BB020C9EEF9F568DA002A183D110060C2B7E61F3DD37226A2394CB0FBE533B135D3536C2215E54742C0C1257BEFAACDFC1976F536B529D77BCA493B401AAE506D6EA1CBF4D62AC6B4D733C5679CADCB8E10A95C18B3FF74042992824BECC41703893B066D3B5A13F5326C8C07B76CE3C1A0E0D27D3CD090B4BF7362B82572B834B0D7C3B5375869031DD05D179E8180141D11EF3E134F09AE148D121AA47FAF04E76ACF577C996A5EA5F918CB6D2131B9F29DEC78D9D7FA5306C26B7D109DB39B53136C20AB617CF5E9D519F0EDF57533289D2B13CF3B681765B2BF7B2AEF1DE7CE9930BD20B5B1E00ECAAFD5CFE48F84D1BC28FB0CCBFCCD26CDE08A83BF2502F46A73167866990574739063208C61399A81941CB5F97FD0816630947215716C70C9AFA82F97EEE84B7A880FF04BC0499CFBE4D880A6A9A6E097FC3400E5B1C9932451CB6C30AA21B4218D8BA281A166, 0);
INSERT INTO Passwords (PasswordID, PasswordListID, Title, UserName, Description, AccountTypeID, Password, ExpiryDate, LastUpdated, GUID, HostID, ScriptID, PrivilegedAccountID,
  PasswordResetEnabled, EnablePasswordResetSchedule, PasswordResetSchedule, AddDaysToExpiryDate, RequiresCheckOut, ChangeOnCheckin, CheckInAt, CheckOutUserID, CheckOutUserName) VALUES
  (701, 701, 'web01 local admin', 'localadmin', 'Local administrator of web01', 701, 0x6DCAF8CC3ADDF65B46FB5384388B88BA90851A0BFDD7F4D3EED2C1235E3BA2D4B1F035878AF9727B1D4A093A298D51B1079FAAD798215522DAA943DB79455755, DATEADD(dd, -1, GETDATE()), GETDATE(), 'p701', 701, 701, 0,
    1, 1, RIGHT(CONVERT(VARCHAR(16), DATEADD(mi, 3, GETDATE()), 120), 5), 30, 0, 0, NULL, NULL, NULL),
  (702, 701, 'web01 service account', 'svc_web', 'Runs the web01 services', 701, 0x348C095C5EA0B497873195300C55FDED124BCFAE2B96D16E3AC2241866DABF4CED577DD74365AC9E6EE25994694BC63F43F83CBDD9D74D78668588F3C5814603, DATEADD(dd, 60, GETDATE()), GETDATE(), 'p702', 701, 701, 0,
    1, 0, NULL, NULL, 1, 1, CONVERT(DATETIME, CONVERT(VARCHAR(16), DATEADD(mi, 3, GETDATE()), 120)), 'SAMPLE\bob', 'Bob Builder'),
  (703, 701, 'app02 local admin', 'localadmin', 'Local administrator of app02', 701, 0x8947B3E9EB5ABAAFD42FA4D9F4DAA25AD3280A36410403BE5A693930BEC7D1B7B103A458AC0340F8FE43AA1CC73CF0F98439698D6E61505ED2A2E640165325BE, DATEADD(dd, -1, GETDATE()), GETDATE(), 'p703', 702, 702, 0,
    1, 1, RIGHT(CONVERT(VARCHAR(16), DATEADD(mi, 3, GETDATE()), 120), 5), 30, 0, 0, NULL, NULL, NULL);
-- frank's account in the sample domain SAMPLE (the directory stand-in) has a scheduled reset falling
-- due at the same minute, set in the directory by the privileged account SAMPLE\pwadmin.
INSERT INTO AccountTypes (AccountTypeID, AccountType, ImageFileName, Managed) VALUES (702, 'Active Directory', 'activedirectory.png', 1);
INSERT INTO Passwords (PasswordID, PasswordListID, Title, UserName, Description, AccountTypeID, Password, ExpiryDate, LastUpdated, GUID, ADDomainID, PrivilegedAccountID,
  PasswordResetEnabled, EnablePasswordResetSchedule, PasswordResetSchedule, AddDaysToExpiryDate) VALUES
  (704, 701, 'Frank Fisher (SAMPLE)', 'frank', 'Domain account of Frank Fisher', 702, 0x99891E51ABAEF64D579842B31769DD459A0B3123241AFF5B88B14B12852D7B5C20BC1248E55E15977E937DD4F31EFFB5359FE22FCECBBCFA8DD37C16F6C20736,
    DATEADD(dd, -1, GETDATE()), GETDATE(), 'p704', (SELECT ADDomainID FROM ADDomains WHERE ADDomainNetBIOS = 'SAMPLE'),
    (SELECT PrivilegedAccountID FROM PrivilegedAccounts WHERE UserName = 'SAMPLE\pwadmin'), 1, 1, RIGHT(CONVERT(VARCHAR(16), DATEADD(mi, 3, GETDATE()), 120), 5), 30);
INSERT INTO ResetTasks (TaskID, PasswordID, HostID, ScriptID, DependencyType, DependencyName, OrderIndex) VALUES (701, 701, 701, 703, 'Windows Service', 'W3SVC', 1);
INSERT INTO EmailTemplates (Category, EmailSubject, EmailBody, Enabled, GenericMailboxes) VALUES ('Password Updated', 'Password Updated', '<p>Hi [ToFirstName],</p><p>The password [Password] of the list [PasswordList] was updated.</p>', 1, '');
