' The password reset jobs (PasswordResetTimer): scheduled and check-in resets fall
' due and are queued; the queue's reset scripts and their dependency scripts run through the
' PowerShell stand-in against host account stores that are folders of the site, and an AD
' account's password is set in the directory stand-in; the new password is stored, with history,
' audit rows and mail. Rows go into the sample's 'Host Accounts' list.
Public Class ResetTests

    ' Sets the new password in the host's account store: <site>/hosts/<host>/<account> (with the
    ' dependency's name appended when it runs as a dependency).
    Private Const StoreScript As String = "$f = '[PasswordstateBinFolderPath]\..\hosts\[HostName]\[UserName][DependencyName]'" & vbLf &
        "New-Item -ItemType Directory -Force -Path (Split-Path $f) | Out-Null" & vbLf &
        "Set-Content -Path $f -Value '[NewPassword]' -NoNewline" & vbLf & "'Success'"

    ' A host, its reset script and a reset-enabled password of it, expired, whose current
    ' password is "Old#Pass1"; returns the PasswordID.
    Private Shared Function AddHostAccount(service As PasswordstateService.PasswordstateService, host As String, script As String) As Integer
        Site.Sql("INSERT INTO Hosts (HostName, Unmanaged) VALUES (?, 0)", host)
        Site.Sql("INSERT INTO Scripts (ScriptName, Script) VALUES (?, ?)", "Reset " & host, service.AES_Encrypt(script))
        Site.Sql("INSERT INTO Passwords (PasswordListID, Title, UserName, AccountTypeID, ExpiryDate, HostID, ScriptID, PrivilegedAccountID, PasswordResetEnabled, AddDaysToExpiryDate) " &
                 "SELECT 701, ?, 'localadmin', 701, ?, MAX(HostID), (SELECT MAX(ScriptID) FROM Scripts), 0, 1, 30 FROM Hosts", host & " admin", Now.AddDays(-1))
        Dim id As Integer = CInt(Site.Sql("SELECT MAX(PasswordID) FROM Passwords"))
        Site.Sql("UPDATE Passwords SET Password = ? WHERE PasswordID = ?", service.AES_Encrypt(id & "¿Old#Pass1"), id)
        Return id
    End Function

    Private Shared Function Count(table As String, where As String, ParamArray values() As Object) As Integer
        Return CInt(Site.Sql("SELECT COUNT(*) FROM " & table & " WHERE " & where, values))
    End Function

    Private Shared Sub Put(name As String, value As Object)
        AppDomain.CurrentDomain.SetData(name, value)
    End Sub

    <Fact>
    Public Sub HostAccountResetRunsItsScriptsAndStoresTheNewPassword()
        Using site As New Site()
            site.Run(AddressOf HostAccountReset)
            Dim stored As String = IO.File.ReadAllText(IO.Path.Combine(site.Folder, "hosts", "web01", "localadmin"))
            Assert.InRange(stored.Length, 14, 18)
            Assert.Equal(stored, IO.File.ReadAllText(IO.Path.Combine(site.Folder, "hosts", "web01", "localadmin.W3SVC")))
            Assert.Equal(site.Domain.GetData("ID") & "¿" & stored, site.Domain.GetData("Password"))
            Assert.Equal(Today.AddDays(30), site.Domain.GetData("Expiry"))
            ' History, the dependency's status, the audit rows, the subscriber's mail; queue empty; the
            ' access that expired with the change gone.
            Assert.Equal("1 1 1 2 1 1 0 0", site.Domain.GetData("Rows"))
        End Using
    End Sub

    Private Shared Sub HostAccountReset()
        Dim service = Site.Service()
        Dim id As Integer = AddHostAccount(service, "web01", StoreScript)
        Site.Sql("INSERT INTO ResetTasks (PasswordID, HostID, ScriptID, DependencyType, DependencyName, OrderIndex) " &
                 "SELECT PasswordID, HostID, ScriptID, 'Windows Service', '.W3SVC', 1 FROM Passwords WHERE PasswordID = ?", id)
        ' Shared until the password changes with a group that has no members yet.
        Site.Sql("INSERT INTO SecurityGroups (SecurityGroupName) VALUES ('Auditors')")
        Site.Sql("INSERT INTO PasswordsACL (PasswordID, SecurityGroupID, Permissions, AccessExpiresOnPasswordChange) SELECT ?, MAX(SecurityGroupID), 'V', 1 FROM SecurityGroups", id)
        service.ResetPassword(id, True, "Scheduled Reset", "")
        Site.Tick(service, "PasswordResetTimer_Elapsed")
        Put("ID", id.ToString())
        Put("Password", service.AES_Decrypt(Site.Sql("SELECT Password FROM Passwords WHERE PasswordID = ?", id)))
        Put("Expiry", Site.Sql("SELECT ExpiryDate FROM Passwords WHERE PasswordID = ?", id))
        Put("Rows", String.Join(" ", Count("PasswordHistory", "PasswordID = ?", id), Count("ResetTasks", "PasswordID = ? AND ResetStatus = 1", id),
            Count("Auditing", "PasswordID = ? AND Activity = 'Password Reset Added to Queue'", id), Count("Auditing", "PasswordID = ? AND Activity = 'Password Reset Successful' AND HostID = (SELECT HostID FROM Passwords WHERE PasswordID = ?)", id, id),
            Count("Auditing", "PasswordID = ? AND Activity = 'Password Reset Removed from Queue'", id),
            Count("QueuedEmail", "PasswordID = ? AND Category = 'Password Updated' AND ToEmailAddress = 'alice@sample.local'", id), Count("ResetTasksQueue", "1 = 1"), Count("PasswordsACL", "PasswordID = ?", id)))
    End Sub

    <Fact>
    Public Sub FailingScriptRecordsTheFailureWithItsMessage()
        Using site As New Site()
            site.Run(AddressOf FailingReset)
            Assert.Equal(site.Domain.GetData("ID") & "¿Old#Pass1", site.Domain.GetData("Password"))
            Assert.EndsWith("no changes have been made to this record in Passwordstate. Error = Access is denied on app02", CStr(site.Domain.GetData("Audit")))
            ' Reset status failed; no history, no mail; queue empty.
            Assert.Equal("False 0 0 0", site.Domain.GetData("Rows"))
        End Using
    End Sub

    Private Shared Sub FailingReset()
        Dim service = Site.Service()
        Dim id As Integer = AddHostAccount(service, "app02", "'Access is denied on [HostName]'")
        service.ResetPassword(id, False, "Manual", "")
        service.ProcessPendingResetTasksStage1()
        Put("ID", id.ToString())
        Put("Password", service.AES_Decrypt(Site.Sql("SELECT Password FROM Passwords WHERE PasswordID = ?", id)))
        Put("Audit", Site.Sql("SELECT Description FROM Auditing WHERE PasswordID = ? AND Activity = 'Password Reset Failed'", id))
        Put("Rows", String.Join(" ", Site.Sql("SELECT ResetStatus FROM Passwords WHERE PasswordID = ?", id), Count("PasswordHistory", "PasswordID = ?", id),
            Count("QueuedEmail", "PasswordID = ?", id), Count("ResetTasksQueue", "1 = 1")))
    End Sub

    <Fact>
    Public Sub ADAccountResetSetsThePasswordInTheDirectory()
        Using site As New Site()
            ' The directory stand-in with the sample directory, on a free port, as domain SAMPLE.
            Dim server As String = site.Directory()
            site.Run(AddressOf ADAccountReset)
            Dim stored As String = CStr(site.Domain.GetData("Password"))
            Assert.StartsWith(site.Domain.GetData("ID") & "¿", stored)
            Dim bind As Process = Process.Start("ldapwhoami", "-x -H ldap://" & server & " -D ""CN=Dave Driver,OU=Users,DC=sample,DC=local"" -w '" & stored.Substring(stored.IndexOf("¿") + 1) & "'")
            bind.WaitForExit()
            Assert.Equal(0, bind.ExitCode)
            ' History, the audit row naming the domain, the subscriber's mail.
            Assert.Equal("1 1 1", site.Domain.GetData("Rows"))
        End Using
    End Sub

    Private Shared Sub ADAccountReset()
        Dim service = Site.Service()
        Site.Sql("INSERT INTO Passwords (PasswordListID, Title, UserName, AccountTypeID, ADDomainID, PrivilegedAccountID, PasswordResetEnabled) " &
                 "SELECT 701, 'Dave Driver', 'dave', 702, ADDomainID, (SELECT PrivilegedAccountID FROM PrivilegedAccounts WHERE UserName = 'SAMPLE\pwadmin'), 1 FROM ADDomains")
        Dim id As Integer = CInt(Site.Sql("SELECT MAX(PasswordID) FROM Passwords"))
        Site.Sql("UPDATE Passwords SET Password = ? WHERE PasswordID = ?", service.AES_Encrypt(id & "¿Dave#Passw0rd"), id)
        service.ResetPassword(id, False, "Manual", "")
        service.ProcessPendingResetTasksStage1()
        Put("ID", id.ToString())
        Put("Password", service.AES_Decrypt(Site.Sql("SELECT Password FROM Passwords WHERE PasswordID = ?", id)))
        Put("Rows", String.Join(" ", Count("PasswordHistory", "PasswordID = ?", id),
            Count("Auditing", "PasswordID = ? AND Activity = 'Password Reset Successful' AND Description LIKE '%Active Directory domain ''127.0.0.1:%'", id),
            Count("QueuedEmail", "PasswordID = ? AND Category = 'Password Updated'", id)))
    End Sub

    <Fact>
    Public Sub ScheduledAndCheckInResetsAreQueuedInTheirMinute()
        Using site As New Site()
            site.Run(AddressOf FallingDue)
            ' Scheduled one queued as scheduled, the checked-in one queued and checked in, the one
            ' scheduled an hour later not queued.
            Assert.Equal("1 1 1 0 0", site.Domain.GetData("Rows"))
        End Using
    End Sub

    Private Shared Sub FallingDue()
        Dim service = Site.Service()
        Dim unscheduled As Integer = AddHostAccount(service, "web00", StoreScript)
        Dim scheduled As Integer = AddHostAccount(service, "web01", StoreScript)
        Dim checkedOut As Integer = AddHostAccount(service, "web02", StoreScript)
        Dim later As Integer = AddHostAccount(service, "web03", StoreScript)
        If Now.Second > 55 Then Threading.Thread.Sleep(5000)
        ' web00's schedule is on but empty: it is passed over, and the rows after it are still read.
        Site.Sql("UPDATE Passwords SET EnablePasswordResetSchedule = 1, PasswordResetSchedule = '' WHERE PasswordID = ?", unscheduled)
        Site.Sql("UPDATE Passwords SET EnablePasswordResetSchedule = 1, PasswordResetSchedule = ? WHERE PasswordID = ?", Now.ToString("HH:mm"), scheduled)
        Site.Sql("UPDATE Passwords SET EnablePasswordResetSchedule = 1, PasswordResetSchedule = ? WHERE PasswordID = ?", Now.AddHours(1).ToString("HH:mm"), later)
        Site.Sql("UPDATE Passwords SET RequiresCheckOut = 1, ChangeOnCheckin = 1, CheckOutUserID = 'SAMPLE\bob', CheckInAt = ? WHERE PasswordID = ?", Now.Date.AddMinutes(Math.Floor(Now.TimeOfDay.TotalMinutes)), checkedOut)
        Site.Tick(service, "PasswordResetTimer_Elapsed")
        Put("Rows", String.Join(" ", Count("ResetTasksQueue", "PasswordID = ? AND ScheduledReset = 1", scheduled), Count("ResetTasksQueue", "PasswordID = ? AND ScheduledReset = 0", checkedOut),
            Count("Auditing", "PasswordID = ? AND Activity = 'Password Checked In'", checkedOut), Count("Passwords", "PasswordID = ? AND CheckInAt IS NOT NULL", checkedOut),
            Count("ResetTasksQueue", "PasswordID = ?", later)))
    End Sub

End Class
