' The passive node's HA job, images to disk, maintenance mode, ghosted folder permissions, the
' settings reload, upload cleanup and stop: each through its timer's handler on a Site.
Public Class UpkeepTests

    ' Runs code in the site's domain (which finds the site's folder as "Folder") and returns what it reported.
    Private Shared Function Result(site As Site, code As CrossAppDomainDelegate) As Object
        ' Code in the site's domain has no Site instance, so the folder goes over as domain data;
        ' each delegate must end with Report, or Result returns a value left by an earlier run.
        site.Domain.SetData("Folder", site.Folder)
        site.Run(code)
        Return site.Domain.GetData("Result")
    End Function

    Private Shared Function SiteFile(ParamArray parts() As String) As String
        ' GetData returns Object, which is joined with the parts, so SiteFile("upload", "old.txt")
        ' gives <site>/upload/old.txt.
        Return IO.Path.Combine(AppDomain.CurrentDomain.GetData("Folder"), IO.Path.Combine(parts))
    End Function

    Private Shared Sub Report(value As Object)
        AppDomain.CurrentDomain.SetData("Result", value)
    End Sub

    <Fact>
    Public Sub PassiveNodePostsItsQueuedAuditRowsAndMailsOnlyWhileThePrimaryIsUp()
        ' "true" writes PassiveNode as true into web.config, the setting this test's HA handler
        ' runs under.
        Using site As New Site("true")
            Dim port As Integer = Site.FreePort()
            ' The port is picked before any primary listens, so the first pass posts to a closed
            ' port.
            site.Domain.SetData("Port", port)
            ' No primary listens yet: the rows stay queued.
            Assert.Equal("1 1", Result(site, AddressOf HAPass))
            ' The connection string is quoted so that it reaches PrimarySite.exe as a single
            ' argument.
            Dim primary As New ProcessStartInfo("mono", String.Join(" ", IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "primarysite", "PrimarySite.exe"), port, """" & site.ConnectionString & """")) With {.UseShellExecute = False, .RedirectStandardOutput = True}
            Dim posted As Object
            Using listener As Process = Process.Start(primary)
                listener.StandardOutput.ReadLine()
                Try
                    ' The same domain runs the second pass, so the Schema flag is already set and
                    ' the rows queued in the first pass are the ones posted now.
                    posted = Result(site, AddressOf HAPass)
                Finally
                    ' The primary is killed even if the pass throws, so no listener outlives the
                    ' test.
                    listener.Kill()
                End Try
            End Using
            ' Two zeros mean both queues emptied; after them come the primary's newest audit row
            ' and queued mail.
            Assert.Equal("0 0 Password Viewed 1 2026-01-02 03:04:05 Backup Failure alice@sample.local", posted)
        End Using
    End Sub

    Private Shared Sub HAPass()
        Dim queue As String = SiteFile("App_Data", "HighAvailability.db")
        Using connection As New Data.SQLite.SQLiteConnection("Data Source=" & queue)
            connection.Open()
            Dim command As New Data.SQLite.SQLiteCommand("", connection)
            ' The flag lives in the domain's data, so the queue schema and its two rows are
            ' written only once; a second insert would leave "2 2" after a failed post.
            If AppDomain.CurrentDomain.GetData("Schema") Is Nothing Then
                command.CommandText = IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "HighAvailability.sql")) &
                    "INSERT INTO Auditing (AuditDate, UserID, Activity, PasswordListID) VALUES ('2026-01-02 03:04:05', 'SAMPLE\alice', 'Password Viewed', 1);" &
                    "INSERT INTO QueuedEmail (Category, ToEmailAddress, ToUserID, EmailDate) VALUES ('Backup Failure', 'alice@sample.local', 'SAMPLE\alice', '2026-01-02 03:04:05');"
                command.ExecuteNonQuery()
                AppDomain.CurrentDomain.SetData("Schema", True)
            End If
            Site.Sql("UPDATE SystemSettings SET SiteURL = ?", "http://127.0.0.1:" & AppDomain.CurrentDomain.GetData("Port") & "/")
            ' A new service is made on each pass so that InitialiseService reads the SiteURL set
            ' just above.
            Site.Tick(Site.Service(), "HATimer1_Elapsed")
            ' SQLite's || joins the two counts, so nothing posted reads as "1 1".
            command.CommandText = "SELECT (SELECT COUNT(*) FROM Auditing) || ' ' || (SELECT COUNT(*) FROM QueuedEmail)"
            Dim queued As String = command.ExecuteScalar()
            ' The primary's rows are read only once the local queue is empty, through the same
            ' database the primary was given.
            If queued = "0 0" Then
                queued &= " " & Site.Sql("SELECT TOP 1 Activity || ' ' || HAInstance || ' ' || substr(AuditDate, 1, 19) FROM Auditing ORDER BY AuditID DESC") &
                    " " & Site.Sql("SELECT TOP 1 Category || ' ' || ToEmailAddress FROM QueuedEmail ORDER BY QueuedEmailID DESC")
            End If
            Report(queued)
        End Using
    End Sub

    <Fact>
    Public Sub ImagesAreWrittenUnderTheSiteAndRewrittenWhenTheyChange()
        Using site As New Site()
            ' The first byte of each file shows which stored image was written; after the stored
            ' image becomes {9}, the handler must rewrite t.gif, so the byte after the bar is 9.
            Assert.Equal("images/lookupimages/t.gif=1 mobile/images/lookupimages/t.gif=1 images/logos/c.gif=2 images/logos/d.gif=3 mobile/images/m.gif=4 | 9", Result(site, AddressOf Images))
            ' A mobile install writes its logo at the images root, and neither site logo.
            IO.File.AppendAllText(IO.Path.Combine(site.Folder, "web.config"), "<!-- ~/Account/Login -->")
            Assert.Equal("images/m.gif=4 logos 0", Result(site, AddressOf MobileImages))
        End Using
    End Sub

    Private Shared Function Written(ParamArray files() As String) As String
        ' Each stored image is one byte, so its value identifies the source, e.g.
        ' "images/logos/c.gif=2".
        Return String.Join(" ", files.Select(Function(f) f & "=" & IO.File.ReadAllBytes(SiteFile(f))(0)))
    End Function

    Private Shared Sub Images()
        ' Making mobile/images/lookupimages also makes mobile/images, where the mobile logo is
        ' expected.
        For Each folder As String In {"images/lookupimages", "images/logos", "mobile/images/lookupimages"}
            IO.Directory.CreateDirectory(SiteFile(folder))
        Next
        Site.Sql("INSERT INTO AccountTypes (AccountType, ImageFileName, CustomImage) VALUES ('Test', 't.gif', ?)", New Byte() {1})
        Site.Sql("UPDATE SystemSettings SET CustomLogoFileName = 'c.gif', CustomLogoImage = ?, DialogLogoFileName = 'd.gif', DialogLogoImage = ?, MobileLogoFileName = 'm.gif', MobileLogoImage = ?", New Byte() {2}, New Byte() {3}, New Byte() {4})
        Dim service = Site.Service()
        ' These are read right after Site.Service, so the writes counted here happen while the
        ' service starts.
        Dim atStart As String = Written("images/lookupimages/t.gif", "mobile/images/lookupimages/t.gif", "images/logos/c.gif", "images/logos/d.gif", "mobile/images/m.gif")
        Site.Sql("UPDATE AccountTypes SET CustomImage = ? WHERE ImageFileName = 't.gif'", New Byte() {9})
        Site.Tick(service, "HACheckForImages_Timer_Elapsed")
        Report(atStart & " | " & IO.File.ReadAllBytes(SiteFile("images/lookupimages/t.gif"))(0))
    End Sub

    Private Shared Sub MobileImages()
        ' Logos from the first step are removed so the count after the tick shows only what the
        ' mobile handler writes.
        For Each file As String In IO.Directory.GetFiles(SiteFile("images/logos"))
            IO.File.Delete(file)
        Next
        Dim service = Site.Service()
        ' m.gif is deleted after the service starts, so a file present after the tick can only
        ' come from MobileClientTimer_Elapsed.
        IO.File.Delete(SiteFile("images/m.gif"))
        Site.Tick(service, "MobileClientTimer_Elapsed")
        Report(Written("images/m.gif") & " logos " & IO.Directory.GetFiles(SiteFile("images/logos")).Length)
    End Sub

    <Fact>
    Public Sub MaintenanceModeFollowsTheSettingAndHoldsBackUploadCleanup()
        Using site As New Site()
            ' While maintenance is on, all three files stay; once it is off, only old.txt is
            ' removed, so dummyfile.txt is kept despite its age and fresh.txt because it is new.
            Assert.Equal("True dummyfile.txt fresh.txt old.txt | False dummyfile.txt fresh.txt", Result(site, AddressOf MaintenanceAndUploads))
        End Using
    End Sub

    Private Shared Sub MaintenanceAndUploads()
        IO.Directory.CreateDirectory(SiteFile("upload"))
        For Each name As String In {"dummyfile.txt", "old.txt", "fresh.txt"}
            IO.File.WriteAllText(SiteFile("upload", name), name)
            ' Six minutes back makes dummyfile.txt and old.txt old while fresh.txt keeps the
            ' current time.
            If name <> "fresh.txt" Then IO.File.SetLastWriteTime(SiteFile("upload", name), Now.AddMinutes(-6))
        Next
        Dim service = Site.Service()
        ' Names are sorted so the report does not depend on the order the file system lists them
        ' in.
        Dim files As Func(Of String) = Function() String.Join(" ", IO.Directory.GetFiles(SiteFile("upload")).Select(Function(f) IO.Path.GetFileName(f)).OrderBy(Function(f) f))
        Site.Sql("UPDATE SystemSettings SET MaintenanceModeUserID = 'SAMPLE\alice'")
        ' The maintenance handler ticks before cleanup so the flag is current when cleanup checks
        ' it.
        Site.Tick(service, "MaintenanceModeTimer_Elapsed")
        Site.Tick(service, "CleanupUploadTimer_Elapsed")
        Dim during As String = service.MainenanceModeEnabled & " " & files()
        Site.Sql("UPDATE SystemSettings SET MaintenanceModeUserID = NULL")
        Site.Tick(service, "MaintenanceModeTimer_Elapsed")
        Site.Tick(service, "CleanupUploadTimer_Elapsed")
        Report(during & " | " & service.MainenanceModeEnabled & " " & files())
    End Sub

    <Fact>
    Public Sub GhostedFolderPermissionsAreRemovedAfterRecentPermissionChanges()
        Using site As New Site()
            ' The sample's Infrastructure folder holds Network Devices and Servers; bob's M is on neither.
            Assert.Equal("3 | SAMPLE\alice A, V", Result(site, AddressOf FolderPermissions))
        End Using
    End Sub

    Private Shared Sub FolderPermissions()
        Dim service = Site.Service()
        Dim acl As String = "SELECT group_concat(UserID || ' ' || Permissions, ',') FROM PasswordListsACL WHERE GUID LIKE 'f%'"
        ' No recent permission change: nothing is touched.
        Site.Tick(service, "FolderPermissionsTimer_Elapsed")
        ' The count is of comma-separated pieces, taken before any permission change has been
        ' audited.
        Dim before As String = Site.Sql(acl).Split(","c).Length
        ' An 'Access Updated' audit row dated now is the recent change that lets the next tick
        ' remove the ghosted entries.
        Site.Sql("INSERT INTO Auditing (AuditDate, UserID, Activity) VALUES (GETDATE(), 'SAMPLE\alice', 'Access Updated')")
        Site.Tick(service, "FolderPermissionsTimer_Elapsed")
        Report(before & " | " & Site.Sql(acl))
    End Sub

    <Fact>
    Public Sub SettingsReloadTakesNewSettingsAndADSyncInterval()
        Using site As New Site()
            Assert.Equal("http://127.0.0.1:9999 120000", Result(site, AddressOf SettingsReload))
        End Using
    End Sub

    Private Shared Sub SettingsReload()
        Dim service = Site.Service()
        ' The expected 120000 shows the interval taken as minutes, 2 × 60000 ms, and the trailing
        ' slash of SiteURL is dropped in the reported URL.
        Site.Sql("UPDATE SystemSettings SET SiteURL = 'http://127.0.0.1:9999/', ADSyncInterval = 2")
        Site.Tick(service, "CheckDBChanges_Timer_Elapsed")
        Report(service.strSiteURL & " " & service.ADSyncTimer.Interval)
    End Sub

    <Fact>
    Public Sub StopClearsTheSettingsAndKeys()
        Using site As New Site()
            Assert.Equal("True True", Result(site, AddressOf StopService))
        End Using
    End Sub

    Private Shared Sub StopService()
        Dim service = Site.Service()
        ' OnStop is not public, so it is called through Tick, which passes no arguments to it.
        Site.Tick(service, "OnStop")
        ' Both True shows OnStop set the connection string and the encryption key to Nothing.
        Report((service.strDBConnectionString Is Nothing) & " " & (service.EncryptionKey Is Nothing))
    End Sub

End Class
