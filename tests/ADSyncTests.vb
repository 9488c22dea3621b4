' The AD sync job: SynchronizeADSecurityGroups, as ADSyncTimer runs it, against the directory
' stand-in holding the sample directory (Passwordstate Users: alice, bob, dave without mail, erin
' disabled, grace, and the nested Passwordstate Admins: carol, frank), and the rules it rests on.
Public Class ADSyncTests

    <Fact>
    Public Sub SyncAddsTheGroupsMembersAsUsersWithListsFromTemplatesAndRecordsMemberships()
        Using site As New Site()
            site.Directory()
            site.Run(AddressOf Sync)
            ' frank is missing, as in the licence test: the five licences go to alice, bob, carol,
            ' dave and grace, so frank is refused. Disabled erin is still recorded as a member.
            Assert.Equal("sample\alice sample\bob sample\carol sample\dave sample\erin sample\grace", site.Domain.GetData("Members"))
            ' Only accounts the sync created are listed, because the three seeded SAMPLE\ IDs are
            ' excluded. erin arrives with Enabled 0 because she is disabled in the directory.
            Assert.Equal("sample\dave:1 sample\erin:0 sample\grace:1", site.Domain.GetData("NewUsers"))
            Assert.Equal("A user's own passwords:A Passwords shared with the team:M", site.Domain.GetData("Lists"))
            ' There is exactly one New User Account mail, for grace: dave has no mail address and
            ' erin is disabled, so neither of them is mailed.
            Assert.Equal("New User Account:grace@sample.local", site.Domain.GetData("Mail"))
        End Using
    End Sub

    ''' <summary>
    ''' Each query folds its rows into one space-separated string with group_concat, and the inner
    ''' ORDER BY fixes the order the assertions spell out.
    ''' </summary>
    Private Shared Sub Sync()
        Site.Service().SynchronizeADSecurityGroups()
        Dim data As AppDomain = AppDomain.CurrentDomain
        data.SetData("Members", Site.Sql("SELECT group_concat(UserID, ' ') FROM (SELECT UserID FROM SecurityGroupsMembership WHERE SecurityGroupID = 2 ORDER BY UserID)"))
        data.SetData("NewUsers", Site.Sql("SELECT group_concat(UserID || ':' || Enabled, ' ') FROM (SELECT UserID, Enabled FROM UserAccounts WHERE UserID NOT IN ('SAMPLE\alice', 'SAMPLE\bob', 'SAMPLE\carol') ORDER BY UserID)"))
        ' grace's ACL rows come from the template lists, one per list with its permission letter,
        ' joined on the list ID to show each list's description.
        data.SetData("Lists", Site.Sql("SELECT group_concat(PasswordLists.Description || ':' || Permissions, ' ') FROM PasswordListsACL INNER JOIN PasswordLists ON PasswordLists.PasswordListID = PasswordListsACL.PasswordListID WHERE UserID = 'sample\grace'"))
        data.SetData("Mail", Mail("New User Account"))
    End Sub

    Private Shared Function Mail(category As String) As Object
        ' The category is passed as a bound parameter, not spliced into the SQL text.
        Return Site.Sql("SELECT group_concat(Category || ':' || ToEmailAddress, ' ') FROM QueuedEmail WHERE Category = ?", category)
    End Function

    ''' <summary>
    ''' Changes the directory as an administrator would (LDIF through ldapmodify), from the tests'
    ''' own domain: a process started inside the site's domain can outlive its unloading.
    ''' </summary>
    Private Shared Sub ChangeDirectory(server As String, ldif As String)
        ' -x makes a simple bind as the directory's admin DN. The LDIF goes in on standard input,
        ' and closing that input lets ldapmodify apply the change and exit; WaitForExit makes the
        ' next sync see the changed directory.
        Dim start As New ProcessStartInfo("ldapmodify", "-x -H ldap://" & server & " -D CN=admin,DC=sample,DC=local -w admin") With {.UseShellExecute = False, .RedirectStandardInput = True}
        Using ldapmodify As Process = Process.Start(start)
            ldapmodify.StandardInput.Write(ldif)
            ldapmodify.StandardInput.Close()
            ldapmodify.WaitForExit()
        End Using
    End Sub

    ' The service of a site's domain, kept between the syncs before and after a directory change.
    Private Shared service As PasswordstateService.PasswordstateService

    ''' <summary>
    ''' This runs in the site's domain, and the Shared field keeps the instance there. The sync
    ''' after the directory change, in a later Run, therefore works on the same service object and
    ''' whatever state the first sync left in it.
    ''' </summary>
    Private Shared Sub FirstSync()
        service = Site.Service()
        service.SynchronizeADSecurityGroups()
    End Sub

    <Fact>
    Public Sub MembersTakenOutOfTheGroupLoseTheMembershipAndAreDisabledWhenInNoOtherGroup()
        Using site As New Site()
            Dim server As String = site.Directory()
            ' The setting is written before FirstSync creates the service. The directory is
            ' changed only after the first sync has recorded every member.
            site.Run(AddressOf DisableAccountsInNoOtherGroup)
            site.Run(AddressOf FirstSync)
            ' One modify removes two member values, alice and bob, from the Passwordstate Users
            ' group.
            ChangeDirectory(server, "dn: CN=Passwordstate Users,OU=Groups,DC=sample,DC=local" & vbLf & "changetype: modify" & vbLf & "delete: member" & vbLf &
                            "member: CN=Alice Admin,OU=Users,DC=sample,DC=local" & vbLf & "member: CN=Bob Builder,OU=Users,DC=sample,DC=local" & vbLf)
            site.Run(AddressOf RemoveMembers)
            ' bob still belongs to the Operators group, so only alice is disabled (ADNoSecurityGroups 2).
            Assert.Equal("sample\carol sample\dave sample\erin sample\grace", site.Domain.GetData("Members"))
            Assert.Equal("SAMPLE\alice:0 SAMPLE\bob:1", site.Domain.GetData("Enabled"))
            Assert.Equal("User Account Disabled:alice@sample.local", site.Domain.GetData("Mail"))
        End Using
    End Sub

    Private Shared Sub DisableAccountsInNoOtherGroup()
        Site.Sql("UPDATE SystemSettings SET ADNoSecurityGroups = '2'")
    End Sub

    Private Shared Sub RemoveMembers()
        service.SynchronizeADSecurityGroups()
        Dim data As AppDomain = AppDomain.CurrentDomain
        data.SetData("Members", Site.Sql("SELECT group_concat(UserID, ' ') FROM (SELECT UserID FROM SecurityGroupsMembership WHERE SecurityGroupID = 2 ORDER BY UserID)"))
        ' alice and bob keep the upper-case SAMPLE\ IDs they were seeded with, unlike the
        ' lower-case IDs the sync writes into the membership rows.
        data.SetData("Enabled", Site.Sql("SELECT group_concat(UserID || ':' || Enabled, ' ') FROM (SELECT UserID, Enabled FROM UserAccounts WHERE UserID IN ('SAMPLE\alice', 'SAMPLE\bob') ORDER BY UserID)"))
        data.SetData("Mail", Mail("User Account Disabled"))
    End Sub

    <Fact>
    Public Sub AnAccountDisabledInTheDirectoryIsDisabledAtTheNextSync()
        Using site As New Site()
            Dim server As String = site.Directory()
            site.Run(AddressOf FirstSync)
            ' FirstSync has already added grace as an enabled user. This replace of
            ' userAccountControl makes the directory report her account as disabled, and the next
            ' sync on the same service must carry that over.
            ChangeDirectory(server, "dn: CN=Grace Green,OU=Users,DC=sample,DC=local" & vbLf & "changetype: modify" & vbLf & "replace: userAccountControl" & vbLf & "userAccountControl: 514" & vbLf)
            site.Run(AddressOf DisableAccount)
            Assert.Equal(False, site.Domain.GetData("Enabled"))
            Assert.Equal("User Account Disabled:grace@sample.local", site.Domain.GetData("Mail"))
        End Using
    End Sub

    Private Shared Sub DisableAccount()
        service.SynchronizeADSecurityGroups()
        AppDomain.CurrentDomain.SetData("Enabled", Site.Sql("SELECT Enabled FROM UserAccounts WHERE UserID = 'sample\grace'"))
        AppDomain.CurrentDomain.SetData("Mail", Mail("User Account Disabled"))
    End Sub

    <Fact>
    Public Sub MembersPastTheLicenceCountAreRefusedAndTheLicensingAdminIsTold()
        Using site As New Site()
            site.Directory()
            site.Run(AddressOf Licences)
            ' 5 licences: alice, bob, carol, then dave and grace; erin is disabled and not counted.
            Assert.Equal(0, site.Domain.GetData("Frank"))
            ' The notice is queued to alice, and its body text names the group whose member was
            ' refused, quoted with its domain prefix.
            Assert.Equal("alice@sample.local 'SAMPLE\Passwordstate Users'", site.Domain.GetData("Notice"))
        End Using
    End Sub

    Private Shared Sub Licences()
        Site.Service().SynchronizeADSecurityGroups()
        AppDomain.CurrentDomain.SetData("Frank", Site.Sql("SELECT COUNT(*) FROM UserAccounts WHERE UserID = 'sample\frank'"))
        AppDomain.CurrentDomain.SetData("Notice", Site.Sql("SELECT ToEmailAddress || ' ' || AdditionalBodyText FROM QueuedEmail WHERE Category = 'License Restriction'"))
    End Sub

    <Fact>
    Public Sub ATickWhileASyncIsRunningMailsTheAlertInstead()
        Using site As New Site()
            site.Directory()
            Dim mail As String = site.Receive("smtp")
            site.Run(AddressOf TickDuringSync)
            Assert.Equal(3, site.Domain.GetData("Users"))
            Assert.Contains("Subject: Passwordstate AD Sync Process Alert", IO.File.ReadAllText(IO.Directory.GetFiles(mail).Single()))
        End Using
    End Sub

    Private Shared Sub TickDuringSync()
        ' Every security admin gets the security-groups role before the service is created, so the
        ' alert has admins holding that role.
        Site.Sql("UPDATE SecurityAdmins SET Role_SecurityGroups = 1")
        Dim service = Site.Service()
        ' With the flag already set, the tick runs no sync. UserAccounts still holds only the
        ' three seeded users, and the alert is mailed at once, so the SMTP receiver ends with
        ' exactly one file.
        service.ADSyncInProgress = True
        Site.Tick(service, "ADSyncTimer_Elapsed")
        AppDomain.CurrentDomain.SetData("Users", Site.Sql("SELECT COUNT(*) FROM UserAccounts"))
    End Sub

End Class
