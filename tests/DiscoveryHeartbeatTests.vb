' Discovery jobs and heartbeats: the host heartbeat (ping, then port), the account
' heartbeat by validation script, local admin account and dependency discovery by script, host
' discovery from the directory stand-in, with the sample's scripts, jobs and hosts (localhost is
' this machine) made due in the test; then the rules for hosts offline too long.
Public Class DiscoveryHeartbeatTests

    ' The jobs select rows due at this minute: the test waits out a minute's last seconds.
    Private Shared Function DueService() As PasswordstateService.PasswordstateService
        Dim service = Site.Service()
        If Now.Second >= 50 Then Threading.Thread.Sleep((61 - Now.Second) * 1000)
        Return service
    End Function

    Private Shared Sub Result(name As String, sql As String)
        AppDomain.CurrentDomain.SetData(name, Site.Sql(sql))
    End Sub

    <Fact>
    Public Sub HostHeartbeatMarksTheAnsweringHostUpAndTheOtherDown()
        Using site As New Site()
            site.Run(AddressOf HostHeartbeat)
            ' Without pings, by port: the open one up, the closed one down.
            Assert.Equal("localhost=1/1 127.0.0.1=0/0", site.Domain.GetData("Hosts"))
            ' 127.0.0.1 without a port, by ping.
            Assert.Equal(True, site.Domain.GetData("Pinged"))
        End Using
    End Sub

    Private Shared Sub HostHeartbeat()
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        Dim service = DueService()
        Site.Sql("UPDATE Hosts SET RemoteConnectionPortNumber = ? WHERE HostID = 801", CType(listener.LocalEndpoint, Net.IPEndPoint).Port)
        Site.Sql("UPDATE Hosts SET HeartbeatHour = DATEPART(HOUR, GETDATE()), HeartbeatMinute = DATEPART(MINUTE, GETDATE())")
        service.HBPingRequests = 0
        service.ProcessHostHeartbeat()
        listener.Stop()
        Result("Hosts", "SELECT group_concat(HostName || '=' || HeartbeatStatus || '/' || (HeartbeatSuccess IS NOT NULL), ' ') FROM Hosts WHERE HostID IN (801, 802)")
        service.HBPingRequests = 2
        Site.Sql("UPDATE Hosts SET RemoteConnectionPortNumber = '' WHERE HostID = 802")
        service.ProcessHostHeartbeat()
        Result("Pinged", "SELECT HeartbeatStatus FROM Hosts WHERE HostID = 802")
    End Sub

    <Fact>
    Public Sub AccountHeartbeatRecordsOneValidAndOneInvalidPassword()
        Using site As New Site()
            site.Run(AddressOf AccountHeartbeat)
            Assert.Equal("svc_ok=1/1 svc_bad=0/1", site.Domain.GetData("Passwords"))
            Assert.Equal("Password Validation Successful Password Validation Failed", site.Domain.GetData("Audits"))
        End Using
    End Sub

    Private Shared Sub AccountHeartbeat()
        ' The sample's validation script reads localhost's accounts from <site>/hosts/localhost.
        Dim accounts As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "hosts", "localhost")
        IO.Directory.CreateDirectory(accounts)
        IO.File.WriteAllText(IO.Path.Combine(accounts, "svc_ok"), "Right#Passw0rd" & vbLf)
        IO.File.WriteAllText(IO.Path.Combine(accounts, "svc_bad"), "New#Passw0rd" & vbLf)
        Dim service = DueService()
        Site.Sql("UPDATE Passwords SET HeartbeatSchedule = RIGHT(CONVERT(VARCHAR(16), GETDATE(), 120), 5) WHERE PasswordID IN (801, 802)")
        service.ProcessAccountHeartbeat()
        Result("Passwords", "SELECT group_concat(UserName || '=' || HeartbeatStatus || '/' || (HeartbeatPoll IS NOT NULL), ' ') FROM Passwords WHERE PasswordID IN (801, 802)")
        Result("Audits", "SELECT group_concat(Activity, ' ') FROM Auditing WHERE PasswordID IN (801, 802)")
    End Sub

    <Fact>
    Public Sub LocalAdminDiscoveryAddsTheHostsAdminAccountsAndMailsTheResults()
        Using site As New Site()
            site.Run(AddressOf LocalAdminDiscovery)
            ' root (user ID 0) is a local admin of this machine.
            Assert.Equal("localhost root|801|801|1", site.Domain.GetData("Added"))
            Assert.Equal("803¿Initial#Passw0rd", site.Domain.GetData("Password"))
            Dim mail As String = site.Domain.GetData("Mail")
            Assert.StartsWith("alice@sample.local ", mail)
            Assert.Contains("New Local Administrator Account found and added to the Password List \Local Accounts", mail)
            Assert.StartsWith("0 00:00:0", CStr(site.Domain.GetData("Job")))
        End Using
    End Sub

    ' Runs the discovery jobs with the given sample job due; the results mail queued comes back.
    Private Shared Function Discover(jobID As Integer) As PasswordstateService.PasswordstateService
        Dim service = DueService()
        Site.Sql("UPDATE DiscoveryJobs SET DiscoveryHour = DATEPART(HOUR, GETDATE()), DiscoveryMinute = DATEPART(MINUTE, GETDATE()) WHERE DiscoveryJobID = ?", jobID)
        service.ProcessDiscoveryJobs()
        Result("Mail", "SELECT ToEmailAddress || ' ' || AdditionalBodyText FROM QueuedEmail WHERE Category = 'Discovery Job Results'")
        Return service
    End Function

    Private Shared Sub LocalAdminDiscovery()
        Dim service = Discover(801)
        Result("Added", "SELECT Title || '|' || HostID || '|' || PasswordListID || '|' || AddedFromDiscovery FROM Passwords WHERE UserName = 'root'")
        AppDomain.CurrentDomain.SetData("Password", service.AES_Decrypt(Site.Sql("SELECT Password FROM Passwords WHERE UserName = 'root'")))
        Result("Job", "SELECT InProgress || ' ' || DiscoveryTook FROM DiscoveryJobs WHERE DiscoveryJobID = 801")
    End Sub

    <Fact>
    Public Sub DependencyDiscoveryAddsTheServiceAccountWithAResetTaskAndMailsTheResults()
        Using site As New Site()
            site.Run(AddressOf DependencyDiscovery)
            ' The sample script reports the process running it as a service of localhost, run by
            ' this user: a local Windows account, stored with a reset task for the service.
            Assert.Equal(Environment.UserName & "|801|Local Windows account localhost\" & Environment.UserName & " of localhost|Windows Service|801", site.Domain.GetData("Added"))
            Assert.Contains("New Dependency and domain account found, and added to Passwordstate in the Password List \Local Accounts", CStr(site.Domain.GetData("Mail")))
        End Using
    End Sub

    Private Shared Sub DependencyDiscovery()
        Discover(802)
        Result("Added", "SELECT Passwords.UserName || '|' || Passwords.HostID || '|' || Passwords.Description || '|' || DependencyType || '|' || ResetTasks.ScriptID FROM Passwords INNER JOIN ResetTasks ON ResetTasks.PasswordID = Passwords.PasswordID WHERE Passwords.UserName = 'root'")
    End Sub

    <Fact>
    Public Sub HostDiscoveryAddsTheDirectorysComputersAndSetsHostsNoLongerFoundUnmanaged()
        Using site As New Site()
            site.Directory()
            site.Run(AddressOf HostDiscovery)
            ' The sample directory's computers, their tag the OU they are in; old01, added by the
            ' job before, is no longer in the directory.
            Assert.Equal("old01.sample.local:1: db01.sample.local:0:Windows Server 2019 OU=Computers,DC=sample,DC=local 803 3389 " &
                         "web01.sample.local:0:Windows Server 2022 OU=Computers,DC=sample,DC=local 803 3389", site.Domain.GetData("Hosts"))
            Dim mail As String = site.Domain.GetData("Mail")
            Assert.Contains("Host Set to Unmanaged", mail)
            Assert.Contains("web01.sample.local", mail)
        End Using
    End Sub

    Private Shared Sub HostDiscovery()
        Site.Sql("INSERT INTO Hosts (HostID, HostName, OperatingSystem, Unmanaged, DiscoveryJobID) VALUES (810, 'old01.sample.local', '', 0, 803)")
        Discover(803)
        Result("Hosts", "SELECT group_concat(HostName || ':' || Unmanaged || ':' || OperatingSystem || IFNULL(' ' || Tag || ' ' || DiscoveryJobID || ' ' || RemoteConnectionPortNumber, ''), ' ') FROM Hosts WHERE HostID >= 810")
    End Sub

    <Fact>
    Public Sub HostsOfflineTooLongAreSetUnmanagedOrDeleted()
        Using site As New Site()
            site.Run(AddressOf HostsOffline)
            ' Process 1: the old managed host is set unmanaged with its passwords' resets and
            ' heartbeats off; the old unmanaged host is deleted, its password kept without a host.
            ' Hosts offline for less time, or never seen, stay.
            Assert.Equal("old-managed=1 recent=0 never=0", site.Domain.GetData("Hosts1"))
            Assert.Equal("a=811/00 b=0/11", site.Domain.GetData("Passwords1"))
            ' Process 2 deletes managed hosts; unmanaged ones stay when their process is 0.
            Assert.Equal("old-managed=1 never=0", site.Domain.GetData("Hosts2"))
            Assert.Equal("Host Deleted Host Updated Host Deleted", site.Domain.GetData("Audits"))
        End Using
    End Sub

    Private Shared Sub HostsOffline()
        Dim service = Site.Service()
        Site.Sql("INSERT INTO Hosts (HostID, HostName, Unmanaged, HeartbeatSuccess) VALUES (811, 'old-managed', 0, DATEADD(dd, -40, GETDATE())), " &
                 "(812, 'old-unmanaged', 1, DATEADD(dd, -40, GETDATE())), (813, 'recent', 0, DATEADD(dd, -10, GETDATE())), (814, 'never', 0, NULL)")
        Site.Sql("INSERT INTO Passwords (PasswordListID, Title, UserName, HostID, PasswordResetEnabled, HeartbeatEnabled, GUID) VALUES (801, 'a', 'a', 811, 1, 1, 'x1'), (801, 'b', 'b', 812, 1, 1, 'x2')")
        service.ManagedHostOfflineDays = 30 : service.UnmanagedHostOfflineDays = 30
        service.ManagedHostOfflineProcess = 1 : service.UnmanagedHostOfflineProcess = 1
        service.ProcessHostsOffline()
        Result("Hosts1", "SELECT group_concat(HostName || '=' || Unmanaged, ' ') FROM Hosts WHERE HostID > 810")
        Result("Passwords1", "SELECT group_concat(UserName || '=' || HostID || '/' || PasswordResetEnabled || HeartbeatEnabled, ' ') FROM Passwords WHERE GUID LIKE 'x%'")
        Site.Sql("UPDATE Hosts SET HeartbeatSuccess = DATEADD(dd, -40, GETDATE()) WHERE HostID = 813")
        service.ManagedHostOfflineProcess = 2 : service.UnmanagedHostOfflineProcess = 0
        service.ProcessHostsOffline()
        Result("Hosts2", "SELECT group_concat(HostName || '=' || Unmanaged, ' ') FROM Hosts WHERE HostID > 810")
        Result("Audits", "SELECT group_concat(Activity, ' ') FROM Auditing WHERE Activity LIKE 'Host %'")
    End Sub

End Class
