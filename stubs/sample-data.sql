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

-- Issue 7, password resets. Hosts web01 and app02, whose account stores are folders on this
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
-- frank's account in the sample domain SAMPLE (issue 6's directory) has a scheduled reset falling
-- due at the same minute, set in the directory by the privileged account SAMPLE\pwadmin.
INSERT INTO AccountTypes (AccountTypeID, AccountType, ImageFileName, Managed) VALUES (702, 'Active Directory', 'activedirectory.png', 1);
INSERT INTO Passwords (PasswordID, PasswordListID, Title, UserName, Description, AccountTypeID, Password, ExpiryDate, LastUpdated, GUID, ADDomainID, PrivilegedAccountID,
  PasswordResetEnabled, EnablePasswordResetSchedule, PasswordResetSchedule, AddDaysToExpiryDate) VALUES
  (704, 701, 'Frank Fisher (SAMPLE)', 'frank', 'Domain account of Frank Fisher', 702, 0x99891E51ABAEF64D579842B31769DD459A0B3123241AFF5B88B14B12852D7B5C20BC1248E55E15977E937DD4F31EFFB5359FE22FCECBBCFA8DD37C16F6C20736,
    DATEADD(dd, -1, GETDATE()), GETDATE(), 'p704', (SELECT ADDomainID FROM ADDomains WHERE ADDomainNetBIOS = 'SAMPLE'),
    (SELECT PrivilegedAccountID FROM PrivilegedAccounts WHERE UserName = 'SAMPLE\pwadmin'), 1, 1, RIGHT(CONVERT(VARCHAR(16), DATEADD(mi, 3, GETDATE()), 120), 5), 30);
INSERT INTO ResetTasks (TaskID, PasswordID, HostID, ScriptID, DependencyType, DependencyName, OrderIndex) VALUES (701, 701, 701, 703, 'Windows Service', 'W3SVC', 1);
INSERT INTO EmailTemplates (Category, EmailSubject, EmailBody, Enabled, GenericMailboxes) VALUES ('Password Updated', 'Password Updated', '<p>Password Updated</p>', 1, '');
