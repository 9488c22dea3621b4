' Starts the Windows service in stages and keeps its settings current while it runs. OnStart only
' arms a timer. That timer's handler runs InitialiseService, which reads the web.config, loads
' FIPS mode, joins split secrets and reads the system and backup settings into class-level fields.
' Once a version value has been read, it starts one group of timers: one set for a mobile-client
' install, one for a primary node, and one for a passive or active high-availability node. Every
' later step reads those shared fields, so GetDBConnectionString must run before any database
' query, and QueryFIPSMode must run before the secrets are joined. Periodic handlers then reread
' the database, adjust the AD sync and backup timer intervals, or move data and images between
' nodes.
Imports System.Runtime.InteropServices
Imports System.ServiceProcess
Imports System.Threading
Imports System.Xml
Imports System.Timers
Imports System.Data.OleDb
Imports System.Management.Automation
Imports System.Reflection
Imports System.IO
Imports System.DirectoryServices
Imports Moserware.SecretSplitter
Imports System.Security.AccessControl
Imports System.DirectoryServices.AccountManagement
Imports System.Security.Cryptography.X509Certificates
Imports System.IO.Compression
Imports System.Security.Principal
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports System.Data
Imports System.Xml.Linq
Imports System.Configuration

Partial Public Class PasswordstateService
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' Only arms the initialise timer, so OnStart returns without touching the config file or the
    ''' database. Errors in that work are logged by the timer handler rather than here.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)

        Try

            Initialise_Timer.Enabled = True
            Initialise_Timer.Start()

        Catch ex As Exception

            EventLog.WriteEntry("An error has occurred executing the call 'OnStart' - " & ex.Message & "&stacktrace=" & ex.StackTrace, EventLogEntryType.Error)

        End Try

    End Sub


    ''' <summary>
    ''' Runs the whole of InitialiseService on every tick until strVersion is non-empty. strVersion
    ''' is set only by QuerySystemSettings, so while the database cannot be reached, each tick
    ''' retries the full initialisation. No other timers are started until one attempt succeeds.
    ''' </summary>
    Private Sub Initialise_Timer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles Initialise_Timer.Elapsed

        Try
            ' Ensure we have the correct SystemVersion before starting our timers
            InitialiseService()

            If strVersion <> "" Then

                If Not boolMobileClient Then

                    ' PassiveNode is lowercased when read from the config, so the config value
                    ' "False" also matches here. The settings-refresh timer runs only on a
                    ' non-mobile node that is explicitly marked as not passive.
                    If PassiveNode = "false" Then

                        CheckDBChanges_Timer.Enabled = True
                        CheckDBChanges_Timer.Start()

                    End If

                End If

                ' The timer stops only after a successful read. Stopping it earlier would leave
                ' the service idle if the first attempt failed.
                Initialise_Timer.Stop()

            End If

        Catch ex As Exception

            EventLog.WriteEntry("An error has occurred executing the call 'Initialise_Timer_Elapsed' - " & ex.Message & "&stacktrace=" & ex.StackTrace, EventLogEntryType.Error)

        End Try

    End Sub


    ''' <summary>
    ''' The order of the first calls matters. The connection string must be loaded before any query.
    ''' FIPS mode has to be known before choosing which routine joins the split secrets. The secrets
    ''' are joined before QuerySystemSettings, which decrypts stored passwords with AES_Decrypt.
    ''' </summary>
    Public Sub InitialiseService()

        Try

            GetDBConnectionString()
            QueryFIPSMode()
            ' FIPSMode comes from the minimal QueryFIPSMode read here. QuerySystemSettings reads
            ' the same column again afterwards.
            If FIPSMode Then
                JoinSplitSecrets_FIPS()
            Else
                JoinSplitSecrets() ' Non-FIPS works with Key Splitting
            End If
            QuerySystemSettings()
            ' An empty version means the settings query failed or returned no rows. In that case
            ' nothing is started, and the initialise timer tries again.
            If strVersion <> "" Then

                QueryBackupSettings()

                ' A mobile-client install writes its images once at start-up, then
                ' MobileClientTimer repeats that check on its own interval.
                If boolMobileClient Then

                    CheckIfImagesNeedWritingToDisk()

                    ' Required to getting Images, e.g. HA
                    ' Should only need to query for Main Site Images once when the service starts, and then query every X minutes if the Primary Instance goes down
                    MobileClientTimer.Enabled = True
                    MobileClientTimer.Start()

                Else

                    CheckIfImagesNeedWritingToDisk()

                    ' Three cases are possible. "false" makes this the primary node, which runs
                    ' all processing timers. "true" makes it a passive node. Any other value falls
                    ' through to the active high-availability branch, which only starts the
                    ' image-check timer.
                    If PassiveNode = "false" Then

                        EventLog.WriteEntry("Starting Primary Instance process timer for Passwordstate.", EventLogEntryType.Information)

                        SetEmailTemplateSessionVariables()

                        ' AD sync needs both the EnableADSync appSetting and Windows
                        ' authentication. A forms-based site never starts the AD sync timer here.
                        If EnableADSync Then

                            If boolFormsBasedAuthentication = False Then

                                ' ADSyncInterval is in minutes, and 0 is treated as one minute.
                                ' For example, 15 becomes 15 × 60000 = 900000 ms.
                                If ADSyncInterval = 0 Then

                                    ADSyncTimer.Interval = 60000

                                Else

                                    ADSyncTimer.Interval = (ADSyncInterval * 60000)

                                End If

                                ADSyncTimer.Enabled = True
                                ADSyncTimer.Start()

                            End If

                        End If

                        '***************************************************************************

                        Process_Timer.Enabled = True
                        Process_Timer.Start()

                        PasswordResetTimer.Enabled = True
                        PasswordResetTimer.Start()

                        DiscoveryTimer.Enabled = True
                        DiscoveryTimer.Start()

                        ScheduledReportsTimer.Enabled = True
                        ScheduledReportsTimer.Start()

                        FolderPermissionsTimer.Enabled = True
                        FolderPermissionsTimer.Start()

                        HostHeartbeatTimer.Enabled = True
                        HostHeartbeatTimer.Start()

                        AccountHeartbeatTimer.Enabled = True
                        AccountHeartbeatTimer.Start()

                        '***************************************************************************

                    Else

                        ' Only a passive node also starts HATimer1, which forwards auditing data
                        ' and queued emails to the primary instance.
                        If PassiveNode = "true" Then

                            EventLog.WriteEntry("Starting High Availability process timer for Passive Node allowing images to be written to disk.", EventLogEntryType.Information)

                            ' Even not a Primary Node, we still need to transfer images from the Main Site, to the Passive Site
                            ' Should only need to query for Main Site Images once when the service starts, and then query every X minutes if the Primary Instance goes down
                            HACheckForImages_Timer.Interval = HACheckForImages
                            HACheckForImages_Timer.Enabled = True
                            HACheckForImages_Timer.Start()

                            HATimer1.Enabled = True
                            HATimer1.Start()

                        Else

                            EventLog.WriteEntry("Starting High Availability process timer for Active Node allowing images to be written to disk.", EventLogEntryType.Information)

                            ' Even not a Primary Node, we still need to transfer images from the Main Site, to the Passive Site
                            ' Should only need to query for Main Site Images once when the service starts, and then query every X minutes if the Primary Instance goes down
                            HACheckForImages_Timer.Interval = HACheckForImages
                            HACheckForImages_Timer.Enabled = True
                            HACheckForImages_Timer.Start()

                        End If

                    End If

                End If

            End If

        Catch ex As Exception

            ' Unlike the other handlers, this log entry carries only the message, without the
            ' stack trace.
            EventLog.WriteEntry("An error has occurred executing the call 'InitialiseService' - " & ex.Message, EventLogEntryType.Error)

        End Try

    End Sub


    ''' <summary>
    ''' Finds the web application's root folder from the running executable's location. It then
    ''' reads the database connection string, and the PassiveNode and EnableADSync appSettings, from
    ''' that folder's web.config. It falls back to decrypting the sections when they are protected.
    ''' </summary>
    Public Sub GetDBConnectionString()

        Try

            ' The path is lowercased, then the bin folder and executable name are stripped. For
            ' example, an executable at C:\Site\bin\<exe> gives "c:\site", which becomes
            ' "c:\\site" after the backslashes are doubled.
            strPasswordstatePath = System.Reflection.Assembly.GetEntryAssembly.Location.ToString()

            'Build customers from Express will have the Windows Service running from the 'Release' folder - every other install will have it running from the 'bin' folder - so we'll catch both places here
            If strPasswordstatePath.ToLower.Contains("\bin\release\passwordstate.exe") Then
                strPasswordstatePath = "c:\inetpub\passwordstate7\bin\passwordstate.exe"
            End If

            strPasswordstatePath = strPasswordstatePath.ToLower.Replace("\bin\passwordstate.exe", "").Replace("/bin/passwordstate.exe", "")
            strPasswordstatePath = Replace(strPasswordstatePath, "\", "\\")
            ' The doubled-backslash form is also published in the shared PasswordstatePath field
            ' for other code.
            PasswordstatePath = strPasswordstatePath

            Dim webConfig As New XmlDocument
            webConfig.Load(strPasswordstatePath + "\\web.config")
            ' When the connectionStrings section is encrypted, it holds encrypted data instead of
            ' add elements, so this lookup returns Nothing. A missing entry has the same result
            ' and is handled the same way.
            Dim xnodeConnectionString As XmlNode = webConfig.DocumentElement.SelectSingleNode("/configuration/connectionStrings/add[@name=""PasswordstateConnectionString""]")

            ' If config returns null, then we know the connection string has been protected, so we will look at the protected config for the connection string instead
            If xnodeConnectionString Is Nothing Then

                Dim configFileMap As New ExeConfigurationFileMap
                configFileMap.ExeConfigFilename = strPasswordstatePath + "\\web.config"
                ' The web.config is opened as a mapped exe configuration so the configuration API
                ' can unprotect the section with its configured provider. The decrypted text is
                ' used only in memory, and the configuration is not saved here.
                Dim config As System.Configuration.Configuration = ConfigurationManager.OpenMappedExeConfiguration(configFileMap, ConfigurationUserLevel.None)

                ' Get the section
                Dim appStringsSection As ConnectionStringsSection = config.GetSection("connectionStrings")
                ' Is the section protected?
                If appStringsSection.SectionInformation.IsProtected Then

                    ' Unprotect the section
                    appStringsSection.SectionInformation.UnprotectSection()

                    Dim newWebConfig As New XmlDocument
                    newWebConfig.LoadXml(appStringsSection.SectionInformation.GetRawXml())

                    Dim appStringConfig As ConfigurationSection = TryCast(appStringsSection, ConfigurationSection)

                    If Not appStringConfig Is Nothing Then

                        ' Each add element in the decrypted section overwrites
                        ' strDBConnectionString, so with several connection strings the last one
                        ' wins.
                        For Each xnodeXML As Xml.XmlElement In newWebConfig.ChildNodes.Item(0)
                            strDBConnectionString = xnodeXML.Attributes("connectionString").Value
                        Next

                    End If

                Else

                    ' This branch is reached when the plain lookup failed and the section is not
                    ' protected either, so strDBConnectionString keeps whatever value it had.
                    EventLog.WriteEntry("Web.config file could not be found or decrypted.", EventLogEntryType.Error)

                End If

            Else

                strDBConnectionString = xnodeConnectionString.Attributes.GetNamedItem("connectionString").Value

            End If

            ' An install is treated as a mobile client when the raw config text contains that
            ' login path anywhere. Mobile clients skip reading PassiveNode and EnableADSync
            ' entirely.
            If webConfig.OuterXml.Contains("~/Account/Login") Then
                boolMobileClient = True
            End If

            If Not boolMobileClient Then

                Dim xnodePassiveNode As XmlNode = webConfig.DocumentElement.SelectSingleNode("/configuration/appSettings/add[@key=""PassiveNode""]")

                ' If config returns null, then we know the appSettings has been protected, so we will look at the protected config for the appSettings instead
                If xnodePassiveNode Is Nothing Then

                    Dim configFileMap As New ExeConfigurationFileMap
                    configFileMap.ExeConfigFilename = strPasswordstatePath + "\\web.config"
                    Dim config As System.Configuration.Configuration = ConfigurationManager.OpenMappedExeConfiguration(configFileMap, ConfigurationUserLevel.None)

                    ' Get the section
                    Dim appStringsSection As ConfigurationSection = config.GetSection("appSettings")
                    ' Is the section protected?
                    If appStringsSection.SectionInformation.IsProtected Then

                        ' Unprotect the section
                        appStringsSection.SectionInformation.UnprotectSection()

                        Dim newWebConfig As New XmlDocument
                        newWebConfig.LoadXml(appStringsSection.SectionInformation.GetRawXml())
                        ' The raw section XML is rooted at appSettings, so the XPath starts there
                        ' instead of at configuration.
                        xnodePassiveNode = newWebConfig.DocumentElement.SelectSingleNode("/appSettings/add[@key=""PassiveNode""]")
                        If Not xnodePassiveNode Is Nothing Then
                            PassiveNode = xnodePassiveNode.Attributes.GetNamedItem("value").Value.ToString.ToLower
                        End If

                        ' This will also get the EnableADSync appSetting
                        Dim EnableADSyncNode As XmlNode = newWebConfig.DocumentElement.SelectSingleNode("/appSettings/add[@key=""EnableADSync""]")

                        If Not EnableADSyncNode Is Nothing Then
                            ' CBool accepts "true" or "false" in any case. Any other text throws,
                            ' which ends the method through the outer catch before the
                            ' integrated-security check runs.
                            EnableADSync = CBool(EnableADSyncNode.Attributes.GetNamedItem("value").Value.ToString.ToLower)
                            If EnableADSync = False Then
                                EventLog.WriteEntry("Synchronization of Active Directory Security Group Membership, and User Account status, has been disabled with the use of the 'EnableADSync' appSetting in the web.config file.", EventLogEntryType.Information)
                            End If
                        End If

                    Else

                        EventLog.WriteEntry("No Passwordstate appSettings string found", EventLogEntryType.Error)

                    End If

                Else

                    PassiveNode = xnodePassiveNode.Attributes.GetNamedItem("value").Value.ToString.ToLower
                    EventLog.WriteEntry("High Availability Node status detected during GetDBConnectionString = " & PassiveNode.ToString, EventLogEntryType.Information)

                    ' This will also get the EnableADSync appSetting
                    Dim EnableADSyncNode As XmlNode = webConfig.DocumentElement.SelectSingleNode("/configuration/appSettings/add[@key=""EnableADSync""]")

                    If Not EnableADSyncNode Is Nothing Then
                        ' The plain-config path passes the value to CBool without lowercasing.
                        ' CBool is case-insensitive for "true" and "false", so the outcome is the
                        ' same as the protected path.
                        EnableADSync = CBool(EnableADSyncNode.Attributes.GetNamedItem("value").Value)
                        If EnableADSync = False Then
                            EventLog.WriteEntry("Synchronization of Active Directory Security Group Membership, and User Account status, has been disabled with the use of the 'EnableADSync' appSetting in the web.config file.", EventLogEntryType.Information)
                        End If
                    End If

                End If

            End If

            webConfig = Nothing

            ' MSAAccountInUse is only ever set to True here and never reset by this code.
            If strDBConnectionString.ToString.ToLower.Contains("integrated security") Then
                MSAAccountInUse = True
            End If

        Catch ex As Exception
            ' On failure, strDBConnectionString keeps its earlier value, and the queries that
            ' follow use it as is.
            EventLog.WriteEntry("An error has occurred trying to query the web.config file. Error = " & ex.Message, EventLogEntryType.Error)
        End Try

    End Sub


    ''' <summary>
    ''' Copies every column the service needs from SystemSettings into shared fields. It is called
    ''' at start-up and again on each settings-refresh and image-check tick.
    ''' </summary>
    Public Sub QuerySystemSettings()

        Try

            Using dbConnection1 As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)

                dbConnection1.Open()
                Dim strSQL As String = "SELECT * FROM SystemSettings"
                Dim DBCommand As New OleDbCommand(strSQL, dbConnection1)
                Dim DBReader As OleDbDataReader = DBCommand.ExecuteReader()
                ' Every row overwrites the same fields, so with several rows the last one wins.
                If DBReader.HasRows Then
                    While DBReader.Read

                        strMailServer = DBReader("MailServer").ToString
                        strMailServerPort = DBReader("MailServerPort").ToString
                        boolMB_SendViaMB = DBReader("MB_SendViaMB")
                        strMB_UserName = DBReader("MB_UserName").ToString
                        ' The mail-box password is stored encrypted and is decrypted here on every
                        ' refresh.
                        strMB_Password = AES_Decrypt(CheckNullByte(DBReader("MB_Password"))).ToString
                        strMB_DomainName = DBReader("MB_DomainName").ToString
                        strMB_SMTPAddress = DBReader("MB_SMTPAddress").ToString
                        boolFormsBasedAuthentication = DBReader("FormsBasedAuthentication")
                        strADSyncSchedule = DBReader("ADSyncSchedule").ToString
                        boolADSyncAutoAddUsers = DBReader("ADSyncAutoAddUsers")
                        strVersion = DBReader("Version").ToString
                        ' Trailing slashes are trimmed, so a site URL ending in "/" is stored
                        ' without it. Later text can then be appended to it.
                        strSiteURL = DBReader("SiteURL").ToString.TrimEnd("/")
                        CultureInfo = DBReader("CultureInfo").ToString
                        boolSyncADEnabledStatus = DBReader("SyncADEnabledStatus").ToString
                        intSyncADDeleteStatus = DBReader("SyncADDeleteStatus").ToString
                        ' Stored in minutes and kept in milliseconds. For example, 10 becomes
                        ' 600000, which InitialiseService uses directly as the image-check timer
                        ' interval.
                        HACheckForImages = (DBReader("HACheckForImages") * 60000)
                        ExcessiveEvents = DBReader("ExcessiveEvents")
                        ExcessiveMinutes = DBReader("ExcessiveMinutes")
                        strSyslogServer = DBReader("SyslogServer").ToString
                        strSyslogServerPort = DBReader("SyslogServerPort")
                        boolMailTLS = DBReader("MailTLS")
                        ADSyncInterval = DBReader("ADSyncInterval")
                        boolValidateADPasswordsInSync = DBReader("ValidateADPasswordsInSync")
                        boolMobileAccessPermissionsDefault = DBReader("MobileAccessPermissionsDefault")
                        MB_DomainName = DBReader("MB_DomainName").ToString
                        MB_UserName = DBReader("MB_UserName").ToString
                        ProxyUserName = DBReader("ProxyUserName").ToString
                        intPasswordGenComplianceRetries = DBReader("PasswordGenComplianceRetries")
                        BadPasswordStrengthIndicator = DBReader("BadPasswordStrengthIndicator")
                        UseRegExMatchingBadPasswords = DBReader("UseRegExMatchingBadPasswords")
                        ShowRecentActivityGridTo = DBReader("ShowRecentActivityGridTo").ToString
                        ADNoSecurityGroups = DBReader("ADNoSecurityGroups")
                        MaxReportSize = DBReader("MaxReportSize")
                        BaseColor = DBReader("BaseColor")
                        DelayPasswordResetTasks = DBReader("DelayPasswordResetTasks")
                        intSecurityGroupSyncPause = DBReader("SecurityGroupSyncPause")
                        EnableADSyncDebug = DBReader("EnableADSyncDebug")
                        ManagedHostOfflineDays = DBReader("ManagedHostOfflineDays")
                        ManagedHostOfflineProcess = DBReader("ManagedHostOfflineProcess")
                        UnmanagedHostOfflineDays = DBReader("UnmanagedHostOfflineDays")
                        UnmanagedHostOfflineProcess = DBReader("UnmanagedHostOfflineProcess")
                        HBPingRequests = DBReader("HBPingRequests")
                        HBPingTimeout = DBReader("HBPingTimeout")
                        HBOpenPortTimeout = DBReader("HBOpenPortTimeout")
                        PingPacketSize = DBReader("PingPacketSize")
                        OpenTimeout = DBReader("OpenTimeout")
                        OperationTimeout = DBReader("OperationTimeout")
                        MobileAccessPermissionsDefault = DBReader("MobileAccessPermissionsDefault")
                        boolAddPrivatePasswordList = DBReader("AddPrivatePasswordList")
                        PrivatePasswordListTitle = DBReader("PrivatePasswordListTitle").ToString
                        FIPSMode = DBReader("FIPSMode")
                        TOTPDefaultTimeStep = DBReader("TOTPDefaultTimeStep")
                        HOTPDefaultOTPDigits = DBReader("HOTPDefaultOTPDigits")
                        boolAddSharedPasswordList = DBReader("AddSharedPasswordList")
                        SharedPasswordListTitle = DBReader("SharedPasswordListTitle")
                        NewPasswordListPermissions = DBReader("NewPasswordListPermissions")
                        ODPNETFolder = DBReader("ODPNETFolder").ToString

                        Dim dtPrivilegedAccount As New DataTable
                        ' The privileged-account lookup runs once for each settings row. The row
                        ' whose Description matches this exact text supplies the AD update
                        ' credentials. If several rows match, the last one wins; if none match,
                        ' the previous credentials remain.
                        dtPrivilegedAccount = QueryPrivilegedAccount("", "", True)

                        For Each row As DataRow In dtPrivilegedAccount.Rows

                            If row("Description") = "Update Active Directory Account Passwords" Then
                                ADUpdateUserID = row("UserName").ToString
                                ADUpdatePassword = row("Password").ToString
                            End If

                        Next

                        dtPrivilegedAccount.Dispose()

                    End While

                End If

                ' The reader and command are disposed explicitly. The connection is also closed by
                ' the enclosing Using block.
                DBReader.Dispose()
                DBCommand.Dispose()
                dbConnection1.Dispose()

            End Using

        Catch ex As Exception

            ' Either of these two connection messages is taken to mean the initial setup has not
            ' finished. It is logged as information instead of an error, and the initialise timer
            ' keeps retrying.
            If ex.Message = "[DBNETLIB][ConnectionOpen (Connect()).]SQL Server does not exist or access denied." Or ex.Message.Contains("No error message available") Then
                EventLog.WriteEntry("It appears the initial setup of Passwordstate is not complete yet, meaning the Passwordstate Windows Service cannot query the database. Once you have finished running through the initial setup wizard, this message will no longer occur.", EventLogEntryType.Information)
            Else
                EventLog.WriteEntry("An error has occurred executing the call 'QuerySystemSettings' - " & ex.Message & "&stacktrace=" & ex.StackTrace, EventLogEntryType.Error)
            End If

        End Try

    End Sub


    ''' <summary>
    ''' Reads only the FIPSMode column. InitialiseService needs this flag before the secrets are
    ''' joined, which happens ahead of the full settings read.
    ''' </summary>
    Public Sub QueryFIPSMode()

        Try

            Using dbConnection1 As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)

                dbConnection1.Open()
                Dim strSQL As String = "SELECT FIPSMode FROM SystemSettings"
                Dim DBCommand As New OleDbCommand(strSQL, dbConnection1)
                Dim DBReader As OleDbDataReader = DBCommand.ExecuteReader()
                If DBReader.HasRows Then
                    While DBReader.Read

                        FIPSMode = DBReader("FIPSMode")

                    End While

                End If

                DBReader.Dispose()
                DBCommand.Dispose()
                dbConnection1.Dispose()

            End Using

        Catch ex As Exception

            ' The same setup-incomplete messages are ignored silently here, because
            ' QuerySystemSettings reports them a moment later.
            If ex.Message = "[DBNETLIB][ConnectionOpen (Connect()).]SQL Server does not exist or access denied." Or ex.Message.Contains("No error message available") Then
            Else
                EventLog.WriteEntry("An error has occurred executing the call 'QueryFIPSMode' - " & ex.Message & "&stacktrace=" & ex.StackTrace, EventLogEntryType.Error)
            End If

        End Try

    End Sub


    ''' <summary>
    ''' Only a node whose PassiveNode value is exactly "false" reads backup settings. On any other
    ''' node, the backup fields and BackupTimer are left untouched.
    ''' </summary>
    Public Sub QueryBackupSettings()

        Dim intMilliSeconds As Integer = 3600000 ' Number of milliseconds in an hour

        If PassiveNode = "false" Then

            Try

                Using dbConnection1 As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)

                    dbConnection1.Open()
                    Dim strSQL As String = "SELECT * FROM BackupSettings"
                    Dim DBCommand As New OleDbCommand(strSQL, dbConnection1)
                    Dim DBReader As OleDbDataReader = DBCommand.ExecuteReader()
                    If DBReader.HasRows Then
                        While DBReader.Read

                            ' BackupInterval is in hours. For example, 24 becomes 24 × 3600000 =
                            ' 86400000 ms. The interval is changed only while the timer is already
                            ' enabled, and Stop followed by Start restarts its countdown. This
                            ' method never enables BackupTimer itself.
                            If BackupTimer.Enabled And BackupTimer.Interval <> (DBReader("BackupInterval") * intMilliSeconds) Then
                                BackupTimer.Interval = (DBReader("BackupInterval") * intMilliSeconds)
                                BackupTimer.Stop()
                                BackupTimer.Start()
                            End If

                            ' Turning the schedule off in the database disables the backup timer
                            ' on the next refresh.
                            If DBReader("EnableSchedule") = False Then
                                BackupTimer.Enabled = False
                                BackupTimer.Stop()
                            End If

                            BackupsToKeep = DBReader("BackupsToKeep")
                            ' EnableSchedule and ExcludeDBBackup are kept as text, while
                            ' BackupInterval and BackupsToKeep keep their database types.
                            BackupsEnabled = DBReader("EnableSchedule").ToString
                            BackupStartTime = DBReader("BackupStartTime").ToString
                            BackupInterval = DBReader("BackupInterval")
                            BackupFilePath = DBReader("BackupFilePath").ToString
                            BackupUserName = DBReader("BackupUserName").ToString
                            ExcludeDBBackup = DBReader("ExcludeDBBackup").ToString
                            ' The backup password is decrypted again on each refresh, just like
                            ' the mail-box password.
                            BackupPassword = AES_Decrypt(CheckNullByte(DBReader("BackupPassword")))

                        End While

                    End If

                    DBReader.Dispose()
                    DBCommand.Dispose()
                    dbConnection1.Dispose()

                End Using

            Catch ex As Exception
                EventLog.WriteEntry("An error has occurred executing the call 'QueryBackupSettings' - " & ex.Message & "&stacktrace=" & ex.StackTrace, EventLogEntryType.Error)
            End Try

        End If

    End Sub


    Private Sub MobileClientTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles MobileClientTimer.Elapsed

        ' On mobile clients, image checks are skipped entirely while maintenance mode is on.
        If Not MainenanceModeEnabled Then CheckIfImagesNeedWritingToDisk()

    End Sub


    ''' <summary>
    ''' Runs only on non-mobile, non-passive nodes. It rereads the settings and then re-applies the
    ''' AD sync interval. The timer is restarted only when the computed interval differs from its
    ''' current one, so an unchanged setting keeps the current countdown.
    ''' </summary>
    Private Sub CheckDBChanges_Timer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles CheckDBChanges_Timer.Elapsed

        Try

            If Not MainenanceModeEnabled Then

                QuerySystemSettings()
                QueryBackupSettings()

                ' EnableADSync comes only from web.config at start-up.
                ' boolFormsBasedAuthentication and ADSyncInterval, however, are refreshed from the
                ' database each tick.
                If PassiveNode = "false" And boolFormsBasedAuthentication = False Then

                    If EnableADSync Then

                        If ADSyncInterval = 0 Then

                            ' The same rule as at start-up applies: 0 minutes means one minute.
                            ' Enabled is set before the restart, so a changed interval also starts
                            ' a timer that was not running.
                            If ADSyncTimer.Interval <> 60000 Then
                                ADSyncTimer.Enabled = True
                                ADSyncTimer.Interval = 60000
                                ADSyncTimer.Stop()
                                ADSyncTimer.Start()
                            End If

                        Else

                            If ADSyncTimer.Interval <> (ADSyncInterval * 60000) Then
                                ADSyncTimer.Enabled = True
                                ADSyncTimer.Interval = (ADSyncInterval * 60000)
                                ADSyncTimer.Stop()
                                ADSyncTimer.Start()
                            End If

                        End If

                    End If

                End If

                ' The email template variables are rebuilt on every tick, so template changes in
                ' the database take effect without restarting the service.
                SetEmailTemplateSessionVariables()

            End If

        Catch ex As Exception

            EventLog.WriteEntry("An error has occurred executing the call 'CheckDBChanges_Timer_Elapsed' - " & ex.Message & "&stacktrace=" & ex.StackTrace, EventLogEntryType.Error)

        End Try

    End Sub


    ''' <summary>
    ''' Used by passive and active high-availability nodes. Each tick refreshes the settings, then
    ''' checks whether images must be written to disk. The refreshed HACheckForImages value is not
    ''' applied to this timer's interval here; it is set only in InitialiseService.
    ''' </summary>
    Private Sub HACheckForImages_Timer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles HACheckForImages_Timer.Elapsed

        Try

            If Not MainenanceModeEnabled Then
                QuerySystemSettings()
                CheckIfImagesNeedWritingToDisk()
            End If

        Catch ex As Exception

            ' Only the message is logged here, not the stack trace.
            EventLog.WriteEntry("An error has occurred executing the call 'HACheckForImages_Timer_Elapsed' - " & ex.Message, EventLogEntryType.Error)

        End Try

    End Sub


    Private Sub HATimer1_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles HATimer1.Elapsed

        ' High Availability function - will create a new HTTPCall to the Passwordstate web application running on the Primary Node (Active)

        Try

            If Not MainenanceModeEnabled Then
                ' The availability result is compared as the exact text "True". Any other text,
                ' including a different case, counts as unavailable.
                Dim strResult As String = PrimaryInstanceAvailable()

                If strResult = "True" Then
                    ' Auditing data is moved on every tick while the primary instance responds.
                    ' Queued emails are moved only when a mail server is configured.
                    MoveAuditingData()

                    If Not strMailServer = "" Then
                        MoveQueuedEmails()
                    End If

                Else
                    ' This error is logged on every tick for as long as the primary instance stays
                    ' unavailable.
                    EventLog.WriteEntry("It appears the Primary Instance of Passwordstate on URL of '" & strSiteURL & "' is not available. Any queued auditing data will be sent to the Primary server once it's available again.", EventLogEntryType.Error)
                End If
            End If

        Catch ex As Exception

            EventLog.WriteEntry("An exception has occured trying to determine the availability of the Primary Instance of Passwordstate on URL of '" & strSiteURL & "' is not available. Exception = " & ex.Message.ToString, EventLogEntryType.Error)

        End Try

    End Sub

End Class
