' The per-minute jobs of Process_Timer, each through the method its handler calls, on a site with
' the sample data; the fixed-hour jobs and the backup are called as the handler calls them.
Public Class ProcessTimerTests

    ' Runs queries in the site's domain and hands back their first values joined by "|".
    Private Shared Sub Report(ParamArray queries() As String)
        ' Convert.ToString turns a null or DBNull first value into an empty segment and a Boolean
        ' into True or False. For example, queries giving 0, nothing and a true Enabled report as
        ' "0||True".
        AppDomain.CurrentDomain.SetData("Result", String.Join("|", queries.Select(Function(q) Convert.ToString(Site.Sql(q)))))
    End Sub

    ' The messages the SMTP stand-in wrote, in arrival order, their bodies decoded.
    Private Shared Function Mails(folder As String) As String()
        ' The receiver names files by arrival time and then a six-digit counter, so sorting the
        ' names gives arrival order. The *.eml pattern leaves out a message still under its .tmp
        ' name.
        Return IO.Directory.GetFiles(folder, "*.eml").OrderBy(Function(f) f).Select(AddressOf Site.MailText).ToArray()
    End Function

    <Fact>
    Public Sub QueuedMailsAreSentWithACopyToTheGenericMailboxes()
        Using site As New Site()
            Dim folder As String = site.Receive("smtp")
            site.Run(AddressOf SendQueuedMail)
            ' "0|1" means the queue is empty, bob's unparsable row included, and there is one
            ' Email Sent audit naming carol.
            Assert.Equal("0|1", site.Domain.GetData("Result"))
            Dim sent As String() = Mails(folder)
            ' There are two messages, both from carol's row: her own mail first, then the copy to
            ' the template's generic mailboxes. bob's row produces none.
            Assert.Equal(2, sent.Length)
            Assert.Contains("X-Envelope-To: carol@sample.local", sent(0))
            Assert.Contains("Subject: Access to Password List Granted", sent(0))
            ' The template's placeholders filled from the queued row; the service's own HTML as built.
            Assert.Contains("granted you V access to the password list ", sent(0))
            Assert.Contains(">Servers</a>", sent(0))
            Assert.Contains("<b>Read me</b>", sent(0))
            ' Both addresses in the semicolon-separated GenericMailboxes value become envelope
            ' recipients of one message. That copy names the original recipient together with her
            ' user ID.
            Assert.Contains("X-Envelope-To: audit@sample.local" & vbCrLf & "X-Envelope-To: security@sample.local", sent(1))
            Assert.Contains("carol@sample.local (SAMPLE\carol)<br>", sent(1))
            Assert.Contains("<b>Read me</b>", sent(1))
        End Using
    End Sub

    Private Shared Sub SendQueuedMail()
        ' Emptying the queue first leaves only the two rows below, so the message count and the
        ' final COUNT(*) depend on them alone.
        Site.Sql("DELETE FROM QueuedEmail")
        Site.Sql("UPDATE EmailTemplates SET GenericMailboxes = 'audit@sample.local;security@sample.local' WHERE Category = 'Access to Password List Granted'")
        ' A row before carol's whose address can't be parsed: its mail fails alone.
        Site.Sql("INSERT INTO QueuedEmail (Category, ToEmailAddress, ToFirstName, ToUserID, EmailDate) VALUES ('Access to Password Removed', 'bob at sample', 'Bob', 'SAMPLE\bob', GETDATE())")
        Site.Sql("INSERT INTO QueuedEmail (Category, ToEmailAddress, ToFirstName, ToUserID, PasswordList, PermissionType, AdditionalBodyText, EmailDate, PasswordListID, PasswordID) VALUES ('Access to Password List Granted', 'carol@sample.local', 'Carol', 'SAMPLE\carol', 'Servers', 'V', '<b>Read me</b>', GETDATE(), 2, 0)")
        Site.Service().SendAllQueuedEmails()
        Report("SELECT COUNT(*) FROM QueuedEmail", "SELECT COUNT(*) FROM Auditing WHERE Activity = 'Email Sent' AND Description LIKE '%carol@sample.local%'")
    End Sub

    <Fact>
    Public Sub NewAuditRowsAreForwardedToSyslogOnce()
        Using site As New Site()
            Dim log As String = site.Receive("syslog")
            site.Run(AddressOf ForwardAudit)
            Assert.Equal("1", site.Domain.GetData("Result"))
            ' Syslog travels over UDP with no acknowledgement. The test waits up to 50 × 100 ms, 5
            ' seconds, for the file, then 200 ms more so that any second datagram would already be
            ' in it before Assert.Single checks.
            For i As Integer = 1 To 50
                If IO.File.Exists(log) Then Exit For
                Threading.Thread.Sleep(100)
            Next
            Threading.Thread.Sleep(200)
            Dim lines As String() = IO.File.ReadAllLines(log)
            Assert.Single(lines)
            ' The expected line holds a priority prefix, the date and time, a host name, three
            ' spaces and the Passwordstate: tag, then the audit description with the client IP
            ' appended.
            Assert.Matches("^<110>\d{4}-\d\d-\d\d \d\d:\d\d:\d\d \S+   Passwordstate: Bob viewed a password\. Client IP Address = 10\.0\.0\.5$", lines(0))
        End Using
    End Sub

    Private Shared Sub ForwardAudit()
        ' Moving the marker to the current highest AuditID leaves only the row inserted next
        ' pending. Report then checks that the marker moved on to that row's ID, so a second send
        ' would find nothing.
        Site.Sql("UPDATE SystemSettings SET SyslogLastAuditRecord = (SELECT MAX(AuditID) FROM Auditing)")
        Site.Sql("INSERT INTO Auditing (AuditDate, UserID, Activity, Description, IPAddress) VALUES (GETDATE(), 'SAMPLE\bob', 'Password Viewed', 'Bob viewed a password.', '10.0.0.5')")
        Site.Service().SendPendingSysLogEvents()
        Report("SELECT COUNT(*) FROM SystemSettings WHERE SyslogLastAuditRecord = (SELECT MAX(AuditID) FROM Auditing)")
    End Sub

    <Fact>
    Public Sub ExpiredAccountsAreDisabledOrDeletedByTheirExpiryType()
        Using site As New Site()
            site.Run(AddressOf ExpireAccounts)
            ' erin disabled and mailed; frank deleted with his queued mail and access; gina not due.
            Assert.Equal("False|1|1|0|0|0|1|True", site.Domain.GetData("Result"))
        End Using
    End Sub

    Private Shared Sub ExpireAccounts()
        ' erin and frank expired a minute ago and differ only in ExpiryType. gina expires tomorrow
        ' and must be left alone.
        Site.Sql("INSERT INTO UserAccounts (UserID, FirstName, Surname, EmailAddress, Enabled, ExpiryDate, ExpiryType) VALUES " &
                 "('SAMPLE\erin', 'Erin', 'E', 'erin@sample.local', 1, DATEADD(n, -1, GETDATE()), 'Disabled'), " &
                 "('SAMPLE\frank', 'Frank', 'F', 'frank@sample.local', 1, DATEADD(n, -1, GETDATE()), 'Delete'), " &
                 "('SAMPLE\gina', 'Gina', 'G', 'gina@sample.local', 1, DATEADD(dd, 1, GETDATE()), 'Disabled')")
        ' frank gets a queued mail and, on the next line, an ACL row; his Delete expiry must
        ' remove both together with his account.
        Site.Sql("INSERT INTO QueuedEmail (Category, ToEmailAddress, ToUserID, EmailDate) VALUES ('New User Account', 'frank@sample.local', 'SAMPLE\frank', GETDATE())")
        Site.Sql("INSERT INTO PasswordListsACL (PasswordListID, UserID, Permissions) VALUES (1, 'SAMPLE\frank', 'V')")
        Site.Service().QueryExpiringUserAccounts()
        ' In query order the result reads: erin False, 1 disabled mail, 1 audit; frank 0 account
        ' rows, 0 queued mails, 0 ACL rows, 1 deleted audit; gina still True.
        Report("SELECT Enabled FROM UserAccounts WHERE UserID = 'SAMPLE\erin'",
               "SELECT COUNT(*) FROM QueuedEmail WHERE Category = 'User Account Disabled' AND ToUserID = 'SAMPLE\erin'",
               "SELECT COUNT(*) FROM Auditing WHERE Activity = 'User Account Disabled' AND Description LIKE '%SAMPLE\erin%'",
               "SELECT COUNT(*) FROM UserAccounts WHERE UserID = 'SAMPLE\frank'",
               "SELECT COUNT(*) FROM QueuedEmail WHERE ToUserID = 'SAMPLE\frank'",
               "SELECT COUNT(*) FROM PasswordListsACL WHERE UserID = 'SAMPLE\frank'",
               "SELECT COUNT(*) FROM Auditing WHERE Activity = 'User Account Deleted' AND Description LIKE '%SAMPLE\frank%'",
               "SELECT Enabled FROM UserAccounts WHERE UserID = 'SAMPLE\gina'")
    End Sub

    <Fact>
    Public Sub ExpiredTimeBasedAccessIsRemovedWithMailsAndDeltaReports()
        Using site As New Site()
            site.Run(AddressOf RemoveAccess)
            ' In query order: the group's list entry and carol's password entry are gone (0, 0).
            ' There are two List Removed mails and two audits for the Operators' M access. alice
            ' gets one delta report on the list and one on the password. Then come carol's removal
            ' mail and alice's reset recommendation. Finally, alice's A is now on Archive and
            ' nothing was added on Finance.
            Assert.Equal("0|0|2|2|1|1|1|1|1|0", site.Domain.GetData("Result"))
        End Using
    End Sub

    Private Shared Sub RemoveAccess()
        ' A list administered by alice, shared with the Operators group (bob and carol) until a
        ' minute ago, and a password in it shared with carol until then.
        Site.Sql("INSERT INTO PasswordLists (PasswordListID, PasswordList, TreePath) VALUES (10, 'Payroll', '\Payroll')")
        ' alice's entry never expires (NULL), while the Operators entry, security group 1, expired
        ' a minute ago, so only that entry is removed.
        Site.Sql("INSERT INTO PasswordListsACL (PasswordListID, UserID, SecurityGroupID, Permissions, AccessExpiresAt) VALUES (10, 'SAMPLE\alice', NULL, 'A', NULL), (10, NULL, 1, 'M', DATEADD(n, -1, GETDATE()))")
        Site.Sql("INSERT INTO Passwords (PasswordID, PasswordListID, Title) VALUES (10, 10, 'Payroll export <EU>')")
        ' Payroll sits in the folder Finance and holds the folder Archive: the access it keeps
        ' reaches the folder below it, not the one above.
        Site.Sql("INSERT INTO PasswordLists (PasswordListID, PasswordList, TreePath, Folder) VALUES (11, 'Finance', '\', 1), (12, 'Archive', '\Finance\Payroll', 1)")
        ' Parent links: Finance sits at the root, Payroll under Finance and Archive under Payroll.
        ' The 1 for Archive and the 0 for Finance in the result follow this tree.
        Site.Sql("INSERT INTO TreeViewState (PasswordListID, ParentListID) VALUES (11, 0), (10, 11), (12, 10)")
        Site.Sql("INSERT INTO PasswordsACL (PasswordID, UserID, Permissions, AccessExpiresAt) VALUES (10, 'SAMPLE\carol', 'V', DATEADD(n, -1, GETDATE()))")
        Dim service = Site.Service()
        service.RemoveTimeBasedAccessToPasswordList()
        service.RemoveTimeBasedAccessToPasswords()
        ' The sixth query expects the title HTML-encoded inside a link (&lt;EU&gt;) while
        ' PasswordTitle stays raw, so the delta report escapes the title it embeds.
        Report("SELECT COUNT(*) FROM PasswordListsACL WHERE PasswordListID = 10 AND SecurityGroupID = 1",
               "SELECT COUNT(*) FROM PasswordsACL WHERE PasswordID = 10",
               "SELECT COUNT(*) FROM QueuedEmail WHERE Category = 'Access to Password List Removed' AND PasswordList = 'Payroll' AND PermissionType = 'M'",
               "SELECT COUNT(*) FROM Auditing WHERE Description LIKE '%''Operators'' to M to the Password List called ''Payroll''%'",
               "SELECT COUNT(*) FROM QueuedEmail WHERE Category = 'Delta Permissions Report' AND ToUserID = 'SAMPLE\alice' AND PasswordList = 'Payroll' AND AdditionalBodyText LIKE '%Operators%'",
               "SELECT COUNT(*) FROM QueuedEmail WHERE Category = 'Delta Permissions Report' AND ToUserID = 'SAMPLE\alice' AND PasswordTitle = 'Payroll export <EU>' AND AdditionalBodyText LIKE '%>Payroll export &lt;EU&gt;</a>%Carol Clerk (SAMPLE\carol)%'",
               "SELECT COUNT(*) FROM QueuedEmail WHERE Category = 'Access to Password Removed' AND ToUserID = 'SAMPLE\carol' AND PasswordTitle = 'Payroll export <EU>'",
               "SELECT COUNT(*) FROM QueuedEmail WHERE Category = 'Password Reset Recommended - Password List' AND ToUserID = 'SAMPLE\alice' AND PasswordList = 'Payroll'",
               "SELECT COUNT(*) FROM PasswordListsACL WHERE PasswordListID = 12 AND UserID = 'SAMPLE\alice' AND Permissions = 'A'",
               "SELECT COUNT(*) FROM PasswordListsACL WHERE PasswordListID = 11")
    End Sub

    <Fact>
    Public Sub ExpiredSelfDestructMessagesAreRemoved()
        Using site As New Site()
            site.Run(AddressOf RemoveSelfDestruct)
            ' "0|1" means the row that expired a minute ago is gone and the one expiring in five
            ' minutes stays.
            Assert.Equal("0|1", site.Domain.GetData("Result"))
        End Using
    End Sub

    Private Shared Sub RemoveSelfDestruct()
        Site.Sql("INSERT INTO SelfDestruct (PasswordListID, PasswordID, ExpiresAt) VALUES (1, 10, DATEADD(n, -1, GETDATE())), (1, 11, DATEADD(n, 5, GETDATE()))")
        Site.Service().RemoveExpiredSelfDestructMessages()
        Report("SELECT COUNT(*) FROM SelfDestruct WHERE PasswordID = 10", "SELECT COUNT(*) FROM SelfDestruct WHERE PasswordID = 11")
    End Sub

    <Fact>
    Public Sub ActivityAtTheThresholdIsReportedToTheSecurityAdmins()
        Using site As New Site()
            Dim folder As String = site.Receive("smtp")
            site.Run(AddressOf ReportActivity)
            ' carol copied 20 passwords (the threshold), bob viewed 19: one report, to alice.
            Dim sent As String() = Mails(folder)
            ' bob's 19 views stay under the threshold, so carol's 20 copies produce the only
            ' report.
            Assert.Single(sent)
            Assert.Contains("X-Envelope-To: alice@sample.local", sent(0))
            Assert.Contains("Subject: Excessive Activity Report", sent(0))
            Assert.Equal("1", site.Domain.GetData("Result"))
        End Using
    End Sub

    Private Shared Sub ReportActivity()
        ' Clearing the audit table keeps earlier sample rows out of the counts, so only the rows
        ' below can reach the threshold.
        Site.Sql("DELETE FROM Auditing")
        For i As Integer = 1 To 20
            Site.Sql("INSERT INTO Auditing (AuditDate, UserID, FirstName, Activity, Description, PasswordListID) VALUES (GETDATE(), 'SAMPLE\carol', 'Carol', 'Password Copied to Clipboard', 'Copied.', 1)")
            ' i < 20 gives bob 19 rows against carol's 20, one on each side of the threshold.
            If i < 20 Then Site.Sql("INSERT INTO Auditing (AuditDate, UserID, FirstName, Activity, Description, PasswordListID) VALUES (GETDATE(), 'SAMPLE\bob', 'Bob', 'Password Viewed', 'Viewed.', 1)")
        Next
        Site.Service().SendExcessiveActivityReport()
        ' The report is sent within the same call, as the receiver's file shows, and it leaves one
        ' Email Sent audit that names it.
        Report("SELECT COUNT(*) FROM Auditing WHERE Activity = 'Email Sent' AND Description LIKE '%Excessive Activity Report%'")
    End Sub

    <Fact>
    Public Sub FixedHourJobsScheduleHeartbeatsRemoveOfflineHostsAndOldDebugInfo()
        Using site As New Site()
            site.Run(AddressOf FixedHourJobs)
            ' Traced: the password now has a schedule of a one- or two-digit hour and minute, and
            ' the host is deleted (0). The password's HostID is 0, not NULL, which Report would
            ' show as empty. There is one Host Deleted audit, and one Test debug row is left after
            ' the 8-day-old one is removed.
            Assert.Matches("^\d{1,2}:\d{1,2}\|0\|0\|1\|1$", site.Domain.GetData("Result"))
        End Using
    End Sub

    Private Shared Sub FixedHourJobs()
        ' A managed host offline for 40 days (the setting deletes after 30) with a heartbeat password
        ' that has no schedule yet, and debug rows from 8 days ago and now.
        Site.Sql("UPDATE SystemSettings SET ManagedHostOfflineProcess = 2, ManagedHostOfflineDays = 30")
        Site.Sql("INSERT INTO Hosts (HostID, HostName, OperatingSystem, Unmanaged, HeartbeatSuccess) VALUES (10, 'web01', 'Windows Server 2019', 0, DATEADD(dd, -40, GETDATE()))")
        Site.Sql("INSERT INTO Passwords (PasswordID, PasswordListID, Title, HostID, HeartbeatEnabled) VALUES (10, 1, 'web01 admin', 10, 1)")
        Site.Sql("INSERT INTO DebugInfo (DebugDateTime, Category, DebugInformation, EventType) VALUES (DATEADD(dd, -8, GETDATE()), 'Test', 'Old', 'Information'), (GETDATE(), 'Test', 'New', 'Information')")
        ' The offline setting above is written to SystemSettings before the service is created
        ' here. The DiscoveryHeartbeat tests instead set the service's properties directly.
        Dim service = Site.Service()
        ' Scheduling runs while host 10 still exists. ProcessHostsOffline then deletes the host
        ' and leaves the password with HostID 0.
        service.CheckIfHeartbeatScheduleNeedsUpdating()
        service.ProcessHostsOffline()
        service.DeleteOldDebugInfoData()
        Report("SELECT HeartbeatSchedule FROM Passwords WHERE PasswordID = 10",
               "SELECT COUNT(*) FROM Hosts WHERE HostID = 10",
               "SELECT HostID FROM Passwords WHERE PasswordID = 10",
               "SELECT COUNT(*) FROM Auditing WHERE Activity = 'Host Deleted' AND Description LIKE '%web01%'",
               "SELECT COUNT(*) FROM DebugInfo WHERE Category = 'Test'")
    End Sub

    <Fact>
    Public Sub BackupAtItsStartTimeRecordsTheFailedLogonAndQueuesTheFailureMail()
        Using site As New Site()
            Dim folder As String = site.Receive("smtp")
            site.Run(AddressOf BackupTick)
            ' Timer armed for the next backup in 24 hours, a failed BackupStatus row, and the same
            ' tick sends the failure mail to alice.
            Assert.Equal("True 86400000|1", site.Domain.GetData("Result"))
            Dim sent As String() = Mails(folder)
            ' Single with a predicate allows other mails in the folder but requires exactly one
            ' that both goes to alice and has the Backup Failure subject.
            Assert.Single(sent, Function(m) m.Contains("X-Envelope-To: alice@sample.local") And m.Contains("Subject: Backup Failure"))
        End Using
    End Sub

    Private Shared Sub BackupTick()
        Site.Sql("UPDATE SystemSettings SET SyslogServer = ''")
        Site.Sql("UPDATE SecurityAdmins SET Role_SystemSettings = 1")
        Dim service = Site.Service()
        ' The start time is set to the current minute in HH:mm, so this tick falls on the backup's
        ' start time.
        service.BackupStartTime = Now.ToString("HH:mm")
        Site.Tick(service, "Process_Timer_Elapsed")
        ' The timer's Enabled and Interval are spliced into a constant SELECT so they come back in
        ' the same Result string as the row count. 86400000 is 24 × 60 × 60 × 1000 ms.
        Report("SELECT '" & service.BackupTimer.Enabled & " " & service.BackupTimer.Interval & "'",
               "SELECT COUNT(*) FROM BackupStatus WHERE BackupStatus = 0 AND BackupDetail LIKE 'Failed automatic backup%'")
    End Sub

End Class
