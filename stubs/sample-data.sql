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

INSERT INTO EmailTemplates (Category, EmailSubject, EmailBody, Enabled, GenericMailboxes)
SELECT Category, Category, '<p>' || Category || '</p>', 1, '' FROM (
  SELECT 'Access to Password List Granted' AS Category UNION SELECT 'Access to Password List Removed' UNION SELECT 'Access to Password Removed'
  UNION SELECT 'Backup Failure' UNION SELECT 'Backup Success' UNION SELECT 'Delta Permissions Report' UNION SELECT 'Discovery Job Results'
  UNION SELECT 'Excessive Activity Report' UNION SELECT 'License Restriction' UNION SELECT 'New User Account' UNION SELECT 'Password Deleted'
  UNION SELECT 'Password Reset Recommended - Password' UNION SELECT 'Password Reset Recommended - Password List'
  UNION SELECT 'Self Destruct Message Read' UNION SELECT 'User Account Disabled' UNION SELECT 'User Account Enabled');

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

-- Issue #4, the per-minute jobs of Process_Timer: a queued mail whose category also goes to a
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

-- Issue 5, scheduled reports: the settings and rows the report queries read, and Alice's reports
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

-- Issue 6 (AD sync): the domain SAMPLE served by the directory stand-in (stubs/directory.sh on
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
-- Issue 9 (images to disk, folder permissions): an account type image and the site's logos, which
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
