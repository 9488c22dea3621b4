-- HighAvailability.sql: schema of App_Data\HighAvailability.db on a passive High Availability node,
-- the local queue of audit rows and e-mails that HATimer1 posts to the primary site's API
-- (MoveAuditingData, MoveQueuedEmails). Plain SQLite DDL: the service opens the file with
-- System.Data.SQLite directly.

CREATE TABLE [Auditing] (
    [AuditDate] DATETIME,
    [UserID] NVARCHAR(100),
    [FirstName] NVARCHAR(50),
    [Surname] NVARCHAR(50),
    [Activity] NVARCHAR(50),
    [Description] NVARCHAR(4000),
    [IPAddress] NVARCHAR(50),
    [PasswordListID] INT,
    [PasswordID] INT,
    [Platform] INT,
    [HostID] INT
);

CREATE TABLE [QueuedEmail] (
    [Category] NVARCHAR(50),
    [ToEmailAddress] NVARCHAR(100),
    [ToFirstName] NVARCHAR(50),
    [PasswordList] NVARCHAR(4000),
    [PasswordTitle] NVARCHAR(255),
    [PermissionType] NVARCHAR(50),
    [AccessExpiresAt] DATETIME,
    [AccessExpiresOnPasswordChange] BIT,
    [AdditionalBodyText] NVARCHAR(4000),
    [FromFirstName] NVARCHAR(50),
    [FromSurname] NVARCHAR(50),
    [EmailDate] DATETIME,
    [PasswordListID] INT,
    [PasswordID] INT,
    [ToUserID] NVARCHAR(100)
);
