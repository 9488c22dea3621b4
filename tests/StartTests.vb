' The start job: InitialiseService as OnStart's timer runs it, on a site laid out as installed.
Public Class StartTests

    ''' <summary>
    ''' InitialiseService runs on a real site layout, so the key shares and settings come from the
    ''' web.config the Site constructor writes; the checks show whether they were joined and read as
    ''' the installed service would.
    ''' </summary>
    <Fact>
    Public Sub InitialiseServiceJoinsTheKeysReadsTheSettingsAndStartsThePrimaryTimers()
        ' The test code runs in the site's AppDomain, so Start leaves each value in that domain's
        ' data slots and the assertions read them back from here.
        Using site As New Site()
            site.Run(AddressOf Start)
            Assert.Equal(False, site.Domain.GetData("FIPSMode"))
            ' Start stores the keys as lowercase hex without dashes, the same form as the
            ' constants they are compared with.
            Assert.Equal(Site.EncryptionKeyHex, site.Domain.GetData("EncryptionKey"))
            Assert.Equal(Site.HMACKeyHex, site.Domain.GetData("HMACKey"))
            Assert.Equal("Stored by the test", site.Domain.GetData("MB_Password"))
            Assert.Equal("9.0", site.Domain.GetData("Version"))
            Assert.Equal("Backup#Passw0rd", site.Domain.GetData("BackupPassword"))
            ' The names are joined in a fixed order, so this string also checks that the HA timer
            ' stays off on a site built with the default PassiveNode of "false".
            Assert.Equal("Process ScheduledReports PasswordReset Discovery", site.Domain.GetData("Timers"))
        End Using
    End Sub

    Private Shared Sub Start()
        ' A separate service given only the expected key encrypts MB_Password, so the started
        ' service can show the plain text only if it joined that same key.
        Dim encrypter As New PasswordstateService.PasswordstateService() With {.EncryptionKey = PasswordstateService.PasswordstateService.ToHexBytes(Site.EncryptionKeyHex)}
        Site.Sql("UPDATE SystemSettings SET MB_Password = ?", encrypter.AES_Encrypt("Stored by the test"))
        ' Site.Service registers the service so Dispose can stop its timers, and then runs
        ' InitialiseService.
        Dim service = Site.Service()
        Dim data As AppDomain = AppDomain.CurrentDomain
        data.SetData("FIPSMode", service.FIPSMode)
        ' BitConverter gives dash-separated uppercase pairs; dropping the dashes and lowering
        ' yields the form of EncryptionKeyHex.
        data.SetData("EncryptionKey", BitConverter.ToString(service.EncryptionKey).Replace("-", "").ToLower())
        data.SetData("HMACKey", BitConverter.ToString(service.HMACKey).Replace("-", "").ToLower())
        data.SetData("MB_Password", service.strMB_Password)
        data.SetData("Version", service.strVersion)
        data.SetData("BackupPassword", service.BackupPassword)
        Dim timers As New List(Of String)
        If service.Process_Timer.Enabled Then timers.Add("Process")
        If service.ScheduledReportsTimer.Enabled Then timers.Add("ScheduledReports")
        If service.PasswordResetTimer.Enabled Then timers.Add("PasswordReset")
        If service.DiscoveryTimer.Enabled Then timers.Add("Discovery")
        If service.HATimer1.Enabled Then timers.Add("HA")
        data.SetData("Timers", String.Join(" ", timers))
    End Sub

    <Fact>
    Public Sub LicencesRefuseAccountsPastTheLicenceCount()
        Using site As New Site()
            site.Run(AddressOf Licences)
            ' The sample holds 5 licences and 3 enabled users.
            Assert.Equal("True False", site.Domain.GetData("Licences"))
        End Using
    End Sub

    Private Shared Sub Licences()
        Dim service = Site.Service()
        ' With 5 licences and 3 enabled users, 3 + 2 = 5 fits and 3 + 3 = 6 does not, giving "True
        ' False".
        AppDomain.CurrentDomain.SetData("Licences", service.QueryIfLicensesAvailable(2) & " " & service.QueryIfLicensesAvailable(3))
    End Sub

End Class
