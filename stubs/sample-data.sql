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
