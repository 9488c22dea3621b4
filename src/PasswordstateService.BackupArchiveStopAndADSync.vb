' Handles the service's backup and Active Directory work. Backups are zipped while impersonating a
' configured account, and any failure is written to the BackupStatus table and can be emailed to
' system-settings administrators. AD synchronization reads every AD-linked security group and
' fetches each group's directory members into shared DataTable fields. It then adds missing users
' to Passwordstate and its groups, within the license count, and finally updates account enabled
' and deleted status. OnStop resets the shared configuration and state fields the other methods
' read.
Imports System.Configuration
Imports System.Data.OleDb
Imports System.IO
Imports System.IO.Compression
Imports System.Net.Mail
Imports System.ServiceProcess
Imports System.Text.RegularExpressions
Imports System.Security.AccessControl
Imports System.Security
Imports System.Threading
Imports System.Security.Cryptography
Imports System.Collections.Generic
Imports System.Drawing.Imaging
Imports System.Random
Imports System.DirectoryServices.AccountManagement
Imports System.Web.Security
Imports System.Security.Principal
Imports System.DirectoryServices
Imports System.Data.SqlClient
Imports System.Management.Automation
Imports Moserware.SecretSplitter
Imports System.Web
Imports System.Web.Script.Serialization
Imports System.Linq
Imports System.Management
Imports System.Net
Imports System.Runtime.Serialization.Formatters.Binary
Imports Newtonsoft.Json
Imports System.Security.Cryptography.X509Certificates


Partial Public Class PasswordstateService
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' Zips a folder into a file named archiveName while impersonating the backup account, so the
    ''' write uses that account's rights rather than the service account's. Any failure is written
    ''' to the event log and passed to ProcessFailedBackup instead of being thrown to the caller.
    ''' </summary>
    Public Sub CreateArchive(ByVal folder As String, ByVal archiveName As String)
        Try

            Try

                        Dim startFolder As String = folder  ' your folder path to be archived

                        ' The archive path is built from the full path of the folder, so a
                        ' relative folder is resolved against the process's current directory.
                        Dim dir2 As String = Path.GetFullPath(folder)
                        Dim archivePath As String = Path.Combine(dir2, archiveName)
                        'UNC file commands
                        Dim token As System.IntPtr
                        token = IntPtr.Zero
                        Dim newIdentityName As System.Security.Principal.WindowsIdentity
                        newIdentityName = Nothing
                        Dim userContext As System.Security.Principal.WindowsImpersonationContext
                        userContext = Nothing
                        Dim split() As String
                        split = BackupUserName.Split(New [Char]() {"\"c})
                        Dim domain As String
                        domain = split(0)
                        Dim username As String
                        username = split(1)
                        Try
                        ' LogonUser returns non-zero on success and fills token. The batch logon
                        ' type is requested with the stored BackupPassword.
                        If (LogonUser(username, domain, BackupPassword, LOGON32_LOGON_BATCH, LOGON32_PROVIDER_DEFAULT, token) <> 0) Then
                            newIdentityName = New System.Security.Principal.WindowsIdentity(token)
                            ' From here until userContext is disposed in the Finally block, file
                            ' access runs as the backup account.
                            userContext = newIdentityName.Impersonate()

                            ' ** Create zip archive **
                            ZipFile.CreateFromDirectory(startFolder, archivePath)
                        Else
                            'Unable to validate the credentials
                            EventLog.WriteEntry("The following error has occurred when performing a backup in Passwordstate - File copy failed - please check if the Backup Path, UserName and Password are correct, and that the account you specified has permissions to write to this directory.", EventLogEntryType.Error)
                            ' A rejected logon is treated as a backup failure, so it is recorded
                            ' in the BackupStatus table and can raise the failure email.
                            ProcessFailedBackup("File copy failed - please check if the Backup Path, UserName and Password are correct, and that the account you specified has permissions to write to this directory.")
                        End If

                        Finally
                        ' Cleanup runs whether the zip succeeds or throws. Disposing the
                        ' impersonation context ends the impersonation, and the native token
                        ' handle is closed only if LogonUser actually set it.
                        If newIdentityName IsNot Nothing Then newIdentityName.Dispose()
                        If userContext IsNot Nothing Then userContext.Dispose()
                        If token <> IntPtr.Zero Then CloseTokenHandle(token)
                        End Try


            Catch ex As Exception
                ' Only the exception message is kept. It becomes both the event log text and the
                ' error detail stored by ProcessFailedBackup.
                Dim err = ex.Message.ToString()
                EventLog.WriteEntry("The following error has occurred when performing a backup in Passwordstate - " + err, EventLogEntryType.Error)
                ProcessFailedBackup(err)
            End Try

        Finally

        End Try

    End Sub


    ''' <summary>
    ''' Returns True when a file should be left out. This happens when its extension is listed in
    ''' exceptions, or when its directory path contains any entry that begins with a slash or
    ''' backslash. For example, with exceptions {".log", "\temp"}, "C:\site\temp\a.txt" is excluded
    ''' by the folder rule and "C:\site\b.log" by the extension rule.
    ''' </summary>
    Public Function Excluded(ByVal file As String, ByVal exceptions As IList(Of String)) As Boolean
        ' First check extension matches
        Dim folders = exceptions.Where(Function(folder) folder.StartsWith("\") OrElse folder.StartsWith("/")).ToList()
        ' The extension includes its dot, for example ".log". Matching uses the list's own
        ' equality, which for a List(Of String) is case-sensitive, so ".LOG" would not match
        ' ".log".
        If exceptions.Contains(System.IO.Path.GetExtension(file)) Then Return True

        ' Folder entries are matched as plain substrings of the directory name. "\temp" therefore
        ' also matches "C:\site\temp2".
        For Each folder As String In folders
            ' Or they may match relative to the folders
            If (System.IO.Path.GetDirectoryName(file).Contains(folder)) Then
                ' The first matching folder ends the search.
                Return True
            End If
        Next
        ' Reached when there is no extension match and no folder match, including when exceptions
        ' is empty.
        Return False
    End Function

    ''' <summary>
    ''' Reports whether a file name appears in the WebBackupName or DBBackupName column of any row.
    ''' An empty table gives False.
    ''' </summary>
    Public Function BackupExists(ByVal dataTable As DataTable, ByVal BackupFileName As String) As Boolean
        Dim boolBackupExists As Boolean = False
        For Each row As DataRow In dataTable.Rows
            ' The comparison is an exact, case-sensitive string match against both columns, so the
            ' name must include its .zip or .bak extension to match.
            If BackupFileName = (row("WebBackupName").ToString) Or BackupFileName = (row("DBBackupName").ToString) Then
                boolBackupExists = True
            End If
        Next
        ' Every row is scanned even after a match. The result is True if any row matched.
        Return boolBackupExists
    End Function

    ''' <summary>
    ''' Records a failed backup and, when failure notifications are enabled, queues an email to each
    ''' administrator who holds the system settings role. It also sets the shared BackupStatus field
    ''' to "Error" for other code to read.
    ''' </summary>
    Public Sub ProcessFailedBackup(ByVal errorMessage As String)

        Dim strSQL As String = ""
        Dim intReturnCode As Integer = 0
        BackupStatus = "Error"

        Dim strWebServer As String
        ' The local host name is stored in the failure detail so the record shows which web server
        ' ran the backup.
        strWebServer = Dns.GetHostName().ToString()

        ' The debug entry is written before any database work, so it exists even if the insert
        ' below throws.
        AddDebugInfoData("Scheduled Backup", "Error executing Scheduled Backup. Error data = " + errorMessage, "Error")

        'Write entry into BackupStatus table
        Using objConnection As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
            Dim myCommand As New OleDbCommand(strSQL, objConnection)

            ' OleDb binds "?" placeholders by position, not by name, so the AddWithValue calls
            ' below must stay in the same order as the column list.
            strSQL = "INSERT INTO [BackupStatus] (BackupDate, DBBackupName, WebBackupName, BackupDetail, BackupStatus) "
            strSQL = strSQL + "VALUES (?, ?, ?, ?, ?)"
            myCommand = New OleDbCommand(strSQL, objConnection)

            myCommand.Parameters.AddWithValue("BackupDate", Now())
            ' The database and web archive names come from the shared BackupFileName with ".bak"
            ' and ".zip" appended. For example, "PS_Backup" is stored as "PS_Backup.bak" and
            ' "PS_Backup.zip".
            myCommand.Parameters.AddWithValue("DBBackupName", BackupFileName & ".bak")
            myCommand.Parameters.AddWithValue("WebBackupName", BackupFileName & ".zip")
            myCommand.Parameters.AddWithValue("BackupDetail", "Failed automatic backup performed by the Passwordstate Windows Service to path " & BackupFilePath & " on Web Server  '" & strWebServer & "'. Error = " & errorMessage)
            ' False in the BackupStatus column marks this row as a failed backup.
            myCommand.Parameters.AddWithValue("BackupStatus", False)

            objConnection.Open()
            intReturnCode = myCommand.ExecuteNonQuery()
            objConnection.Close()
        End Using


        ' Notification emails are sent only when the backup-failure notice is switched on. The
        ' status row above is written either way.
        If boolBackupFailure = True Then
            Dim strMessage As String = ""

            Using objConnection As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
                Dim myCommand As New OleDbCommand(strSQL, objConnection)
                objConnection.Open()

                ' The first SELECT finds users who hold the system settings role directly. The
                ' second finds users who get it through security group membership. UNION removes
                ' identical rows, so a user who qualifies both ways is emailed once.
                strSQL = "SELECT UserAccounts.UserID, UserAccounts.FirstName, UserAccounts.EmailAddress "
                strSQL = strSQL + "FROM [SecurityAdmins] "
                strSQL = strSQL + "INNER JOIN [UserAccounts] ON SecurityAdmins.UserID = UserAccounts.UserID "
                strSQL = strSQL + "WHERE (SecurityAdmins.Role_SystemSettings = 1) "
                strSQL = strSQL + "UNION "
                strSQL = strSQL + "SELECT UserAccounts.UserID, UserAccounts.FirstName, UserAccounts.EmailAddress "
                strSQL = strSQL + "FROM [SecurityAdmins] "
                strSQL = strSQL + "INNER JOIN [SecurityGroupsMembership] ON SecurityAdmins.SecurityGroupID = SecurityGroupsMembership.SecurityGroupID "
                strSQL = strSQL + "INNER JOIN [UserAccounts] ON UserAccounts.UserID = SecurityGroupsMembership.UserID "
                strSQL = strSQL + "WHERE(SecurityAdmins.Role_SystemSettings = 1)"

                myCommand = New OleDbCommand(strSQL, objConnection)

                Dim objReader As OleDbDataReader = myCommand.ExecuteReader()

                ' The email text omits the web server name that the stored BackupDetail includes.
                strMessage = "Failed automatic backup performed by the Passwordstate Windows Service to path " & BackupFilePath & ". Error = " & errorMessage

                If (objReader.HasRows) Then
                    While objReader.Read()
                        ' One "Backup Failure" email is queued per returned user, addressed with
                        ' their UserID, email address and first name. The unused template fields
                        ' are passed as empty strings.
                        QueueEmail("Backup Failure", objReader("UserID"), objReader("EmailAddress").ToString(), objReader("FirstName").ToString(), "", "", "", "", "", strMessage, "", "")
                    End While
                End If
                objReader.Dispose()
                myCommand.Dispose()
                objConnection.Dispose()
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Resets every shared configuration and state field when the service stops. Assigning Nothing
    ''' sets reference fields to null and value-type fields to their default, so Boolean flags
    ''' become False and numeric fields become 0.
    ''' </summary>
    Protected Overrides Sub OnStop()
        ' Add code here to perform any tear-down necessary to stop your service.
        strDBConnectionString = Nothing
        strMailServer = Nothing
        strMailServerPort = Nothing
        strSyslogServer = Nothing
        strSyslogServerPort = Nothing
        boolMB_SendViaMB = Nothing
        strMB_UserName = Nothing
        strMB_Password = Nothing
        strMB_DomainName = Nothing
        strVersion = Nothing
        strSiteURL = Nothing
        strMB_SMTPAddress = Nothing
        ' The encryption and HMAC keys and the stored account passwords are among the values
        ' released here.
        EncryptionKey = Nothing
        HMACKey = Nothing
        boolFormsBasedAuthentication = Nothing
        strADSyncSchedule = Nothing
        boolADSyncAutoAddUsers = Nothing
        boolAccess_to_Password_List_Removed = Nothing
        boolAccess_to_Password_List_Granted = Nothing
        boolPassword_Reset_Recommended_Password_List = Nothing
        boolPassword_Reset_Recommended_Password = Nothing
        boolExcessive_Activity_Report = Nothing
        boolDelta_Permissions_Report = Nothing
        boolBackupSuccess = Nothing
        boolBackupFailure = Nothing
        boolNew_User_Account = Nothing
        PassiveNode = Nothing
        intTotalNumberOfAccountsToAdd = Nothing
        strGlobalSecurityGroupName = Nothing
        boolUserExistsInADSecurityGroup = Nothing
        boolSyncADEnabledStatus = Nothing
        intSyncADDeleteStatus = Nothing
        boolUser_Account_Disabled = Nothing
        boolUser_Account_Enabled = Nothing
        HACheckForImages = Nothing
        PasswordstatePath = Nothing
        ExcessiveEvents = Nothing
        ExcessiveMinutes = Nothing
        boolMailTLS = Nothing
        BackupsToKeep = Nothing
        BackupsEnabled = Nothing
        BackupStartTime = Nothing
        BackupInterval = Nothing
        BackupFilePath = Nothing
        BackupUserName = Nothing
        BackupPassword = Nothing
        BackupStatus = Nothing
        BackupFileName = Nothing
        ExcludeDBBackup = Nothing
        ADSyncInterval = Nothing
        boolValidateADPasswordsInSync = Nothing
        boolMobileAccessPermissionsDefault = Nothing
        MB_DomainName = Nothing
        MB_UserName = Nothing
        ProxyUserName = Nothing
        UserAccounts_DataTable = Nothing
        SecurityGroupsMembership_PS_DataTable = Nothing
        SecurityGroupsMembership_AD_DataTable = Nothing
        SecurityGroupsMembership_AD_Combined_DataTable = Nothing
        boolLicenseRestrictionEmailSent = Nothing
        intPasswordGenComplianceRetries = Nothing
        BadPasswordStrengthIndicator = Nothing
        UseRegExMatchingBadPasswords = Nothing
        ShowRecentActivityGridTo = Nothing
        ADNoSecurityGroups = Nothing
        MaxReportSize = Nothing
        ADReadPassword = Nothing
        ADUpdateUserID = Nothing
        ADUpdatePassword = Nothing
        ' ADSyncInProgress is set to False here as well, along with the other fields.
        ADSyncInProgress = Nothing
        DelayPasswordResetTasks = Nothing
        intSecurityGroupSyncPause = Nothing
        ODPNETFolder = Nothing

    End Sub

    ''' <summary>
    ''' Runs one full AD synchronization pass. It loads AD-linked security groups with their
    ''' domain's read credentials and, for each group, reads the Passwordstate and AD memberships.
    ''' It adds missing users, processes users no longer present in AD, and stamps the sync time.
    ''' Finally it updates every account's enabled and deleted status from the combined AD data.
    ''' Errors are logged rather than thrown.
    ''' </summary>
    Public Sub SynchronizeADSecurityGroups()

        Dim strSQL As String = ""
        Dim strErrorMessage As String = ""

        Dim intSecurityGroupCount As Integer = 0
        Dim SecurityGroups_DataTable As DataTable = New DataTable

        Dim intSecurityGroupExistsStatus As Integer

        SecurityGroups_DataTable = New DataTable
        SecurityGroups_DataTable.Columns.Add("SecurityGroupID")
        SecurityGroups_DataTable.Columns.Add("SecurityGroupName")
        SecurityGroups_DataTable.Columns.Add("Description")
        SecurityGroups_DataTable.Columns.Add("ADSecurityGroup").DataType = GetType(Boolean)
        SecurityGroups_DataTable.Columns.Add("ADDomainNetBIOS")
        SecurityGroups_DataTable.Columns.Add("ADSyncTime")
        SecurityGroups_DataTable.Columns.Add("ObjectSID")
        SecurityGroups_DataTable.Columns.Add("FQDN")
        SecurityGroups_DataTable.Columns.Add("ADDomainLDAP")
        SecurityGroups_DataTable.Columns.Add("UserName")
        SecurityGroups_DataTable.Columns.Add("Password")

        EventLog.WriteEntry("Started Passwordstate Active Directory User Accounts and Security Group Synchronization.", EventLogEntryType.Information)
        If EnableADSyncDebug = True Then
            AddDebugInfoData("AD Synchronization", "Started Passwordstate Active Directory User Accounts and Security Group Synchronization.", "Information")
        End If

        ' SecurityGroupProcessed holds the ObjectSIDs of groups checked in the current pass, for
        ' use by the membership processing steps.
        SecurityGroupProcessed = New DataTable
        SecurityGroupProcessed.Columns.Add("ObjectSID")

        Try
            UserAccounts_DataTable = New DataTable
            UserAccounts_DataTable.Columns.Add("UserID")
            UserAccounts_DataTable.Columns.Add("FirstName")
            UserAccounts_DataTable.Columns.Add("Surname")
            UserAccounts_DataTable.Columns.Add("EmailAddress")
            UserAccounts_DataTable.Columns.Add("Enabled").DataType = GetType(Boolean)
            UserAccounts_DataTable.Columns.Add("FQDN")
            UserAccounts_DataTable.Columns.Add("ADDomainLDAP")
            UserAccounts_DataTable.Columns.Add("PrivilegedAccountUserName")
            UserAccounts_DataTable.Columns.Add("PrivilegedAccountPassword")
            UserAccounts_DataTable.Columns.Add("Department")
            UserAccounts_DataTable.Columns.Add("Office")

            ' The table returned by QueryUserAccounts becomes the shared UserAccounts_DataTable.
            ' ProcessNewUsersInADSecurityGroup looks users up in it and adds the users it creates.
            UserAccounts_DataTable = QueryUserAccounts()

            ' Membership rows from every group are collected here across the whole pass.
            ' UpdateUserAccountEnabedDeletedStatus runs only after all groups are done, so it sees
            ' all of them.
            SecurityGroupsMembership_AD_Combined_DataTable = New DataTable
            SecurityGroupsMembership_AD_Combined_DataTable.Columns.Add("SecurityGroupName")
            SecurityGroupsMembership_AD_Combined_DataTable.Columns.Add("ObjectSID")
            SecurityGroupsMembership_AD_Combined_DataTable.Columns.Add("UserID")
            SecurityGroupsMembership_AD_Combined_DataTable.Columns.Add("FirstName")
            SecurityGroupsMembership_AD_Combined_DataTable.Columns.Add("Surname")
            SecurityGroupsMembership_AD_Combined_DataTable.Columns.Add("EmailAddress")
            SecurityGroupsMembership_AD_Combined_DataTable.Columns.Add("Enabled").DataType = GetType(Boolean)
            SecurityGroupsMembership_AD_Combined_DataTable.Columns.Add("Department")
            SecurityGroupsMembership_AD_Combined_DataTable.Columns.Add("Office")

            'Read SecurityGroups table to find any Active Directory Security Groups'
            Using objConnection As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
                objConnection.Open()

                ' Each AD security group is joined to its domain and to the privileged account
                ' used to read that domain. A group with no matching domain or read account is
                ' left out by the inner joins.
                strSQL = "SELECT SecurityGroups.*, ADDomains.FQDN, ADDomains.ADDomainLDAP, PrivilegedAccounts.UserName, PrivilegedAccounts.Password "
                strSQL = strSQL + "FROM [SecurityGroups] "
                strSQL = strSQL + "INNER JOIN [ADDomains] ON ADDomains.ADDomainNetBIOS = SecurityGroups.ADDomainNetBIOS "
                strSQL = strSQL + "INNER JOIN [PrivilegedAccounts] ON PrivilegedAccounts.PrivilegedAccountID = ADDomains.PAReadID "
                strSQL = strSQL + "WHERE (ADSecurityGroup = 1)"

                Dim myCommand As New OleDbCommand(strSQL, objConnection)
                Dim objReader As OleDbDataReader = myCommand.ExecuteReader()

                If objReader.HasRows Then
                    Do While objReader.Read()
                        ' The privileged account password is decrypted as it is read, and the
                        ' plain value is kept in the Password column for the LDAP calls below.
                        SecurityGroups_DataTable.Rows.Add(objReader("SecurityGroupID").ToString, objReader("SecurityGroupName").ToString, objReader("Description").ToString, objReader("ADSecurityGroup"), objReader("ADDomainNetBIOS"), objReader("ADSyncTime").ToString, objReader("ObjectSID").ToString, objReader("FQDN").ToString, objReader("ADDomainLDAP").ToString, objReader("UserName").ToString, AES_Decrypt(CheckNullByte(objReader("Password"))))

                        intSecurityGroupCount = intSecurityGroupCount + 1
                    Loop
                End If
                objReader.Dispose()
                myCommand.Dispose()
            End Using


            ' With no AD-linked groups, the per-group loop is skipped, but the account status
            ' update below still runs.
            If intSecurityGroupCount > 0 Then

                For Each row As DataRow In SecurityGroups_DataTable.Rows

                    If EnableADSyncDebug = True Then
                        AddDebugInfoData("AD Synchronization", "Active Directory Security Group Membership synchronization has Started for '" & row("ADDomainNetBIOS").ToString & "\" & row("SecurityGroupName").ToString & "'.", "Information")
                    End If

                    ' A positive status means the group was found in the directory. Zero and -1
                    ' skip all membership work for this group.
                    intSecurityGroupExistsStatus = SecurityGroupExists(row("SecurityGroupName").ToString, row("ADDomainNetBIOS").ToString, row("ObjectSID").ToString, row("FQDN").ToString, row("ADDomainLDAP").ToString, row("UserName").ToString, row("Password"))

                    If intSecurityGroupExistsStatus > 0 Then

                        ' Both per-group tables are rebuilt for each group. Other methods read and
                        ' write these shared fields, so their contents must belong to the group
                        ' currently being processed.
                        SecurityGroupsMembership_PS_DataTable = New DataTable
                        SecurityGroupsMembership_PS_DataTable.Columns.Add("SGMID")
                        SecurityGroupsMembership_PS_DataTable.Columns.Add("SecurityGroupID")
                        SecurityGroupsMembership_PS_DataTable.Columns.Add("UserID")
                        SecurityGroupsMembership_PS_DataTable.Columns.Add("FirstName")
                        SecurityGroupsMembership_PS_DataTable.Columns.Add("Surname")
                        SecurityGroupsMembership_PS_DataTable.Columns.Add("UserName")
                        SecurityGroupsMembership_PS_DataTable.Columns.Add("Department")
                        SecurityGroupsMembership_PS_DataTable.Columns.Add("Office")

                        SecurityGroupsMembership_AD_DataTable = New DataTable
                        SecurityGroupsMembership_AD_DataTable.Columns.Add("SecurityGroupName")
                        SecurityGroupsMembership_AD_DataTable.Columns.Add("ObjectSID")
                        SecurityGroupsMembership_AD_DataTable.Columns.Add("UserID")
                        SecurityGroupsMembership_AD_DataTable.Columns.Add("FirstName")
                        SecurityGroupsMembership_AD_DataTable.Columns.Add("Surname")
                        SecurityGroupsMembership_AD_DataTable.Columns.Add("EmailAddress")
                        SecurityGroupsMembership_AD_DataTable.Columns.Add("Enabled").DataType = GetType(Boolean)
                        SecurityGroupsMembership_AD_DataTable.Columns.Add("Department")
                        SecurityGroupsMembership_AD_DataTable.Columns.Add("Office")

                        'Query all Users in Passwordstate Security Group'
                        SecurityGroupsMembership_PS_DataTable = QuerySecurityGroupsMembership_PS(row("SecurityGroupID"))

                        If EnableADSyncDebug = True Then
                            AddDebugInfoData("AD Synchronization", "Starting QuerySecurityGroupsMembership_AD() for Security Group '" + row("ADDomainNetBIOS").ToString & "\" & row("SecurityGroupName").ToString, "Information")
                        End If

                        'Add ObjectSID to the SecurityGroupProcessed table so we can tell at the end what AD Security Groups were checked'
                        SecurityGroupProcessed.Rows.Add(row("ObjectSID").ToString())

                        'Query all Users in AD Security Group'
                        QuerySecurityGroupsMembership_AD(row("SecurityGroupID"), row("SecurityGroupName").ToString(), row("ADDomainNetBIOS").ToString(), row("ObjectSID").ToString, row("FQDN"), row("UserName"), row("Password"))

                        If EnableADSyncDebug = True Then
                            AddDebugInfoData("AD Synchronization", "Finished QuerySecurityGroupsMembership_AD() for Security Group '" + row("ADDomainNetBIOS").ToString & "\" & row("SecurityGroupName").ToString, "Information")
                        End If

                        'Loop through SecurityGroupsMembership_AD_DataTable and add all accounts to one large Datatable - SecurityGroupsMembership_AD_Combined_DataTable - so we can update all User Account Disabled/Deleted status at a later stage'
                        For Each adrow In SecurityGroupsMembership_AD_DataTable.Rows
                            ' Values are copied out by column name instead of importing the row,
                            ' because a DataRow cannot belong to two tables.
                            SecurityGroupsMembership_AD_Combined_DataTable.Rows.Add(adrow("SecurityGroupName").ToString, adrow("ObjectSID").ToString, adrow("UserID").ToString(), adrow("FirstName").ToString(), adrow("Surname").ToString(), adrow("EmailAddress").ToString(), adrow("Enabled"), adrow("Department").ToString(), adrow("Office").ToString())
                        Next


                        ' New users are added before absent users are processed. This order lets
                        ' the removal step see the memberships that were just added in
                        ' SecurityGroupsMembership_PS_DataTable.
                        ProcessNewUsersInADSecurityGroup(row("SecurityGroupID"), row("SecurityGroupName").ToString(), row("ADDomainNetBIOS").ToString(), row("ObjectSID").ToString())

                        ProcessUsersDontExistInADSecurityGroup(row("SecurityGroupID"), row("SecurityGroupName").ToString(), row("ADDomainNetBIOS").ToString(), row("ObjectSID").ToString())

                        ' The sync time is stamped only for groups that passed the existence
                        ' check.
                        UpdateADSyncTime(row("SecurityGroupID"))

                        ' The per-group tables are disposed and set to Nothing, so no data carries
                        ' into the next group's processing.
                        SecurityGroupsMembership_PS_DataTable.Dispose()
                        SecurityGroupsMembership_PS_DataTable = Nothing
                        SecurityGroupsMembership_AD_DataTable.Dispose()
                        SecurityGroupsMembership_AD_DataTable = Nothing

                    ElseIf intSecurityGroupExistsStatus = 0 Then
                        'Do Nothing, no LDAP entries found
                    ElseIf intSecurityGroupExistsStatus = -1 Then
                        'Do Nothing, Can't contact LDAP server
                    End If

                    If EnableADSyncDebug = True Then
                        AddDebugInfoData("AD Synchronization", "Active Directory Security Group Membership synchronization has Finished for '" & row("ADDomainNetBIOS").ToString & "\" & row("SecurityGroupName").ToString & "'.", "Information")
                    End If


                    ' The license notice flag is reset for each group, so every group whose new
                    ' users are blocked by the license count can send its own notice.
                    boolLicenseRestrictionEmailSent = False
                    If intSecurityGroupSyncPause <> 0 Then
                        ' The pause setting is in seconds and Sleep takes milliseconds. For
                        ' example, a value of 5 waits 5000 ms between groups.
                        System.Threading.Thread.Sleep(intSecurityGroupSyncPause * 1000)
                    End If

                    ' The processed list is emptied after each group, so it only ever holds the
                    ' ObjectSID of the group just handled.
                    SecurityGroupProcessed.Clear()

                Next
            End If


            If EnableADSyncDebug = True Then
                AddDebugInfoData("AD Synchronization", "Starting querying User Account enabled/disabled status, and accounts who do not belong to any Security Groups.", "Information")
            End If

            'Update Disabled/Deleted status of User Accounts
            UpdateUserAccountEnabedDeletedStatus()

            If EnableADSyncDebug = True Then
                AddDebugInfoData("AD Synchronization", "Finished querying User Account enabled/disabled status, and accounts who do not belong to any Security Groups.", "Information")
            End If

            EventLog.WriteEntry("Finished Passwordstate Active Directory User Accounts and Security Group Synchronization.", EventLogEntryType.Information)
            If EnableADSyncDebug = True Then
                AddDebugInfoData("AD Synchronization", "Finished Passwordstate Active Directory User Accounts and Security Group Synchronization.", "Information")
            End If

            SecurityGroups_DataTable.Dispose()
            SecurityGroups_DataTable = Nothing
            ' The shared tables are released only after the final status update has used them.
            DisposeADSyncDataTables()

        Catch ex As Exception
            ' On any error, every table this pass may have created is disposed. Each per-group
            ' table is null-checked, because the failure may have happened before that table
            ' existed.
            If SecurityGroupsMembership_PS_DataTable IsNot Nothing Then SecurityGroupsMembership_PS_DataTable.Dispose()
            SecurityGroupsMembership_PS_DataTable = Nothing
            If SecurityGroupsMembership_AD_DataTable IsNot Nothing Then SecurityGroupsMembership_AD_DataTable.Dispose()
            SecurityGroupsMembership_AD_DataTable = Nothing
            If SecurityGroups_DataTable IsNot Nothing Then SecurityGroups_DataTable.Dispose()
            SecurityGroups_DataTable = Nothing
            DisposeADSyncDataTables()
            ' On the failure path, the ADSyncInProgress flag is cleared here as well.
            ADSyncInProgress = False
            If EnableADSyncDebug = True Then
                AddDebugInfoData("AD Synchronization", "Setting ADSyncInProgress tracking variable to False in Catch Exception. Error = " & ex.Message.ToString, "Error")
            End If

            If EnableADSyncDebug = True Then
                AddDebugInfoData("AD Synchronization", "An error has occurred executing the call 'SynchronizeADSecurityGroups' - " & ex.Message.ToString(), "Error")
            End If
            EventLog.WriteEntry("An error has occurred executing the call 'SynchronizeADSecurityGroups' - " & ex.Message.ToString(), EventLogEntryType.Error)
        End Try


    End Sub

    ''' <summary>
    ''' Disposes the three shared tables that last for a whole sync pass and sets each to Nothing.
    ''' Tables that are already Nothing are skipped, so calling this more than once does no harm.
    ''' </summary>
    Public Sub DisposeADSyncDataTables()

        If SecurityGroupProcessed IsNot Nothing Then SecurityGroupProcessed.Dispose()
        SecurityGroupProcessed = Nothing
        If UserAccounts_DataTable IsNot Nothing Then UserAccounts_DataTable.Dispose()
        UserAccounts_DataTable = Nothing
        If SecurityGroupsMembership_AD_Combined_DataTable IsNot Nothing Then SecurityGroupsMembership_AD_Combined_DataTable.Dispose()
        SecurityGroupsMembership_AD_Combined_DataTable = Nothing

    End Sub

    ''' <summary>
    ''' Compares the group's AD members with its Passwordstate members and adds the users that are
    ''' missing. A user who already has a Passwordstate account is just added to the group. A user
    ''' without one is created first, if auto-add is on and the license count allows it. Users
    ''' blocked by the license count trigger one license notice per group.
    ''' </summary>
    Public Sub ProcessNewUsersInADSecurityGroup(ByVal intSecurityGroupID As Integer, ByVal strSecurityGroup As String, ByVal strDomainName As String, ByVal ObjectSID As String)

        Dim intLicensesAllowed As Integer = 0
        Dim intNumberOfUsers As Integer = 0
        Dim boolAddUserAccounts As Boolean = True


        'Check if Auto Add Users is enabled, and if so check the License count...
        intLicensesAllowed = QueryNumberOfLicenses()
        ' The current user count is read once. It is then raised locally for each enabled user
        ' added, so the license check sees the users added earlier in this loop.
        intNumberOfUsers = QueryNumberOfUsers()

        For Each row As DataRow In SecurityGroupsMembership_AD_DataTable.Rows

            'Check if UserID exists in the SecurityMembership table for the selected AD Security Group'
            If CheckIfUserIDIn_SecurityGroupsMembership_PS_DataTable(row("UserID")) = True Then
                'Do Nothing, they already belong to the Security Group
            Else
                'Check if UserID exists in the UserAccounts table, and if so add them to the Security Group'
                If CheckIfUserIDIn_UserAccounts_DataTable(row("UserID")) = True Then

                    If EnableADSyncDebug = True Then
                        AddDebugInfoData("AD Synchronization", "UserID " & row("UserID") & " exists in the Active Directory Security Group " & strSecurityGroup & ", but not in the Security Group within Passwordstate. Adding to Security Group in Passwordstate now.", "Information")
                    End If

                    'Add User to Passwordstate Security Group'

                    SecurityGroupsMembership_PS_DataTable.Rows.Add(ObjectSID, intSecurityGroupID, row("UserID").ToString(), row("FirstName").ToString(), row("Surname").ToString(), row("FirstName").ToString + " " + row("Surname").ToString(), row("Department").ToString(), row("Office").ToString())
                    ' Updating the in-memory membership as well as the database means later checks
                    ' against this table see the user as a member.
                    SecurityGroupsMembership_PS_DataTable.AcceptChanges()
                    AddUserToSecurityGroup(intSecurityGroupID, strSecurityGroup, row("FirstName").ToString + " " + row("Surname").ToString(), row("UserID").ToString())

                Else

                    'If UserID does not exist, add them to Passwordstate'
                    If boolADSyncAutoAddUsers = True Then

                        ' Only enabled accounts raise the user count. A disabled account does not
                        ' use a license, so it is never blocked by the limit.
                        If row("Enabled") = "True" Then
                            intNumberOfUsers = intNumberOfUsers + 1
                        End If

                        If EnableADSyncDebug = True Then
                            AddDebugInfoData("AD Synchronization", "UserID " & row("UserID") & " does not exist in UserAccounts table for Security Group " & strSecurityGroup & ". Adding to table now.", "Information")
                        End If

                        ' A license value of 0 or -1 is treated as no limit. Otherwise the user is
                        ' added while the count stays within the limit. For example, with 10
                        ' allowed and 9 existing, the first new enabled user makes 10 and is
                        ' added. The next makes 11 and is skipped.
                        If intLicensesAllowed = 0 Or intLicensesAllowed = -1 Or intNumberOfUsers <= intLicensesAllowed Then

                            ' The account is created first, so it exists before the group
                            ' membership and password lists below are added for it.
                            AddNewUserViaManualADSync(row("UserID").ToString(), row("FirstName").ToString(), row("Surname").ToString(), row("EmailAddress").ToString(), row("Enabled"), row("Department").ToString, row("Office").ToString)

                            'Add new user to our DataTable so it will update the group membership below'
                            UserAccounts_DataTable.Rows.Add(row("UserID").ToString(), row("FirstName").ToString(), row("Surname").ToString(), row("EmailAddress").ToString(), row("Enabled"), row("Department").ToString(), row("Office").ToString())
                            UserAccounts_DataTable.AcceptChanges()

                            'Add User to Passwordstate Security Group'
                            SecurityGroupsMembership_PS_DataTable.Rows.Add(ObjectSID, intSecurityGroupID, row("UserID").ToString(), row("FirstName").ToString(), row("Surname").ToString(), row("FirstName").ToString + " " + row("Surname").ToString(), row("Department").ToString(), row("Office").ToString())
                            SecurityGroupsMembership_PS_DataTable.AcceptChanges()
                            AddUserToSecurityGroup(intSecurityGroupID, strSecurityGroup, row("FirstName").ToString + " " + row("Surname").ToString(), row("UserID").ToString())

                            If boolAddPrivatePasswordList = True Then
                                'Add Private Password List for new User'
                                AddPasswordListNewUser(True, Strings.Left(row("FirstName").ToString, 50), Left(row("Surname").ToString, 50), (LCase(row("UserID").ToString)))
                            End If

                            If boolAddSharedPasswordList = True Then
                                'Add Shared Password List for new User'
                                AddPasswordListNewUser(False, Strings.Left(row("FirstName").ToString, 50), Left(row("Surname").ToString, 50), (LCase(row("UserID").ToString)))
                            End If
                        Else
                            ' One skipped user is enough to trigger the notice below. Processing
                            ' continues, so disabled users can still be added after the limit is
                            ' reached.
                            boolAddUserAccounts = False
                        End If

                    End If
                End If
            End If
        Next

        ' The flag makes the notice go out at most once until SynchronizeADSecurityGroups resets
        ' it for the next group. The message names the blocked group as 'DOMAIN\Group'.
        If boolLicenseRestrictionEmailSent = False And boolAddUserAccounts = False Then
            Dim strMessage As String = "'" & strDomainName & "\" & strSecurityGroup & "'"
            NotifyLicenseRestrictions(strMessage)
            boolLicenseRestrictionEmailSent = True
        End If

    End Sub

End Class
