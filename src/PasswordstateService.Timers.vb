' Runs the service's periodic work: timer Elapsed handlers in this partial class use clock time
' and shared flags to decide when to start backups, Active Directory sync, scheduled reports,
' folder-permission cleanup and a set of housekeeping calls. Every handler except the
' maintenance-mode one first checks MainenanceModeEnabled. MaintenanceModeTimer_Elapsed refreshes
' that flag from SystemSettings, so it gates all other work. Email-template flags loaded by
' SetEmailTemplateSessionVariables decide which optional jobs run, such as the excessive-activity
' report. Folder cleanup goes from FolderPermissionsTimer_Elapsed to
' RemoveGhostedFolderPermissions, which uses QueryValueExistsInDataTable to choose the folder ACL
' rows to delete.
Imports System.IO
Imports System.Threading
Imports System.Data.OleDb
Imports System.Net
Imports System.Net.Mail
Imports System.Security
Imports System.Security.Cryptography
Imports System.Text.Encoding
Imports System.Management.Automation
Imports System.DirectoryServices.AccountManagement
Imports Microsoft.Win32
Imports System.Configuration
Imports System.Runtime.InteropServices

Partial Public Class PasswordstateService
    Inherits System.ServiceProcess.ServiceBase

#Region " Private Functions "

    ''' <summary>
    ''' Copies each email template's Enabled flag into the matching Boolean field by exact Category
    ''' text. Rows with an unlisted category are ignored, and a field whose category has no row
    ''' keeps its current value. If a category appears twice, the later row in Category order wins.
    ''' Process_Timer_Elapsed reads boolExcessive_Activity_Report, which is set here.
    ''' </summary>
    Public Sub SetEmailTemplateSessionVariables()
        Dim strSQL As String = ""
        Try
            ' OleDb needs a Provider entry, so SQLOLEDB is prepended to the stored connection
            ' string; every database step in this class opens its own connection this way.
            Using oleDBconnection As OleDbConnection = New OleDbConnection("Provider=SQLOLEDB;" + strDBConnectionString)
                oleDBconnection.Open()

                strSQL = "SELECT Category, Enabled FROM [EmailTemplates] ORDER BY Category"
                Dim oleDBcommand As OleDbCommand
                oleDBcommand = New OleDbCommand(strSQL, oleDBconnection)
                Dim oleDBDataReader As OleDbDataReader
                oleDBDataReader = oleDBcommand.ExecuteReader()
                If oleDBDataReader.HasRows Then
                    While oleDBDataReader.Read()
                        ' Each row's Category is tested against every known template name, so one
                        ' row sets at most one flag.
                        If oleDBDataReader("Category") = "Password Reset Recommended - Password List" Then boolPassword_Reset_Recommended_Password_List = CBool(oleDBDataReader("Enabled"))
                        If oleDBDataReader("Category") = "Password Reset Recommended - Password" Then boolPassword_Reset_Recommended_Password = CBool(oleDBDataReader("Enabled"))
                        If oleDBDataReader("Category") = "New User Account" Then boolNew_User_Account = CBool(oleDBDataReader("Enabled"))
                        If oleDBDataReader("Category") = "Access to Password List Removed" Then boolAccess_to_Password_List_Removed = CBool(oleDBDataReader("Enabled"))
                        If oleDBDataReader("Category") = "Access to Password List Granted" Then boolAccess_to_Password_List_Granted = CBool(oleDBDataReader("Enabled"))
                        If oleDBDataReader("Category") = "Access to Password Removed" Then boolAccess_to_Password_Removed = CBool(oleDBDataReader("Enabled"))
                        If oleDBDataReader("Category") = "User Account Disabled" Then boolUser_Account_Disabled = CBool(oleDBDataReader("Enabled"))
                        If oleDBDataReader("Category") = "User Account Enabled" Then boolUser_Account_Enabled = CBool(oleDBDataReader("Enabled"))
                        If oleDBDataReader("Category") = "License Restriction" Then boolLicense_Restriction = CBool(oleDBDataReader("Enabled"))
                        If oleDBDataReader("Category") = "Excessive Activity Report" Then boolExcessive_Activity_Report = CBool(oleDBDataReader("Enabled"))
                        If oleDBDataReader("Category") = "Delta Permissions Report" Then boolDelta_Permissions_Report = CBool(oleDBDataReader("Enabled"))
                        If oleDBDataReader("Category") = "Backup Success" Then boolBackupSuccess = CBool(oleDBDataReader("Enabled"))
                        If oleDBDataReader("Category") = "Backup Failure" Then boolBackupFailure = CBool(oleDBDataReader("Enabled"))
                        If oleDBDataReader("Category") = "Discovery Job Results" Then boolDiscoveryJobResults = CBool(oleDBDataReader("Enabled"))
                        If oleDBDataReader("Category") = "Self Destruct Message Read" Then boolSelfDestructMessageRead = CBool(oleDBDataReader("Enabled"))
                    End While
                End If
                oleDBDataReader.Dispose()
                oleDBcommand.Dispose()
                oleDBconnection.Dispose()
            End Using
        Catch ex As Exception
            ' Both messages mean the database could not be reached. The service treats that as
            ' setup not being finished and logs it as Information rather than as an Error.
            If ex.Message = "[DBNETLIB][ConnectionOpen (Connect()).]SQL Server does not exist or access denied." Or ex.Message.Contains("No error message available") Then
                EventLog.WriteEntry("It appears the initial setup of Passwordstate is not complete yet, meaning the Passwordstate Windows Service cannot query the database. Once you have finished running through the initial setup wizard, this message will no longer occur.", EventLogEntryType.Information)
            Else
                EventLog.WriteEntry("An error has occurred executing the call 'SetEmailTemplateSessionVariables' - " + ex.Message + "&stacktrace=" + ex.StackTrace, EventLogEntryType.Error)
            End If
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Counts i from 0 up to 1,000,000,000 with Interlocked.Increment, one step per pass. The
    ''' Math.Max result is not kept, so the loop's only effect is sustained CPU work.
    ''' </summary>
    Public Sub SimulateLoad()
        Dim i As Integer = 0
        While i < 1000000000
            Math.Max(Interlocked.Increment(i), i - 1)
        End While
    End Sub

    ''' <summary>
    ''' Main housekeeping pass. Clock checks compare hour and minute as two-digit text, so a
    ''' scheduled job runs on any elapse that falls inside its matching minute. The whole body is
    ''' inside one Try, so an exception in any step, including parsing BackupStartTime, is logged
    ''' and skips every later step until the next elapse.
    ''' </summary>
    Private Sub Process_Timer_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs) Handles Process_Timer.Elapsed
        Try
            If MainenanceModeEnabled = False Then
                Dim currentTime As DateTime = Now()
                Dim backupHours As Integer = 0
                Dim backupMinutes As Integer = 0
                ' Multiplier that turns BackupInterval hours into timer milliseconds.
                Dim backupTimerInterval As Integer = 3600000 ' 1 hour

                ' BackupStartTime must have the form "hours:minutes"; for example "07:30" gives
                ' backupHours 7 and backupMinutes 30. Without a colon, s(1) throws, and the Catch
                ' below logs it.
                Dim s() As String = BackupStartTime.Split(":")
                backupHours = s(0)
                backupMinutes = s(1)

                ' The formatted text "07" is compared with the Integer 7; VB converts the string
                ' to a number for this comparison, so at 07:30 both parts match.
                If DatePart("h", currentTime).ToString("D2") = backupHours And DatePart("n", currentTime).ToString("D2") = backupMinutes Then
                    If BackupsEnabled = True And BackupFilePath <> "" And BackupUserName <> "" And BackupPassword <> "" Then

                        ' BackupTimer stays enabled after its first start, so later matching
                        ' minutes skip this block, and repeat backups come only from
                        ' BackupTimer_Elapsed.
                        If BackupTimer.Enabled = False Then                                ' Stops the timer from kicking off multiple threads at the same time
                            ' For example, BackupInterval 24 gives 24 × 3,600,000 = 86,400,000 ms,
                            ' which is one day.
                            BackupTimer.Interval = BackupInterval * backupTimerInterval
                            BackupTimer.Enabled = True
                            ' Stop followed by Start resets the countdown, so the first
                            ' timer-driven backup comes one full interval after the backup started
                            ' below.
                            BackupTimer.Stop()
                            BackupTimer.Start()

                            PeformBackup()
                        End If

                    End If
                End If

                ' Every 12 hours, perform some house keeping
                If DatePart("h", currentTime).ToString("D2") = "00" And DatePart("n", currentTime).ToString("D2") = "30" Or DatePart("h", currentTime).ToString("D2") = "12" And DatePart("n", currentTime).ToString("D2") = "30" Then
                    ' And binds tighter than Or, so this condition matches at 00:30 or at 12:30.
                    CheckIfHeartbeatScheduleNeedsUpdating()
                End If

                ' These four calls run on every elapse regardless of the time.
                ' RemoveExpiredSelfDestructMessages has no Try of its own, so its failures land in
                ' this handler's Catch.
                QueryExpiringUserAccounts()
                RemoveTimeBasedAccessToPasswordList()
                RemoveTimeBasedAccessToPasswords()
                RemoveExpiredSelfDestructMessages()

                ' The flag comes from the "Excessive Activity Report" row loaded by
                ' SetEmailTemplateSessionVariables.
                If boolExcessive_Activity_Report = True Then SendExcessiveActivityReport()

                ' Matches four times a day: 00:00, 06:00, 12:00 and 18:00.
                If (DatePart("h", currentTime).ToString("D2") = "00" And DatePart("n", currentTime).ToString("D2") = "00" Or DatePart("h", currentTime).ToString("D2") = "06" And DatePart("n", currentTime).ToString("D2") = "00" Or DatePart("h", currentTime).ToString("D2") = "12" And DatePart("n", currentTime).ToString("D2") = "00" Or DatePart("h", currentTime).ToString("D2") = "18" And DatePart("n", currentTime).ToString("D2") = "00") Then ProcessHostsOffline()

                ' Matches once a day, at 14:00.
                If DatePart("h", currentTime).ToString("D2") = "14" And DatePart("n", currentTime).ToString("D2") = "00" Then DeleteOldDebugInfoData()

                ' Queued emails and pending syslog events are sent only when the matching server
                ' setting is non-empty.
                If strMailServer <> "" Then SendAllQueuedEmails()
                If strSyslogServer <> "" Then SendPendingSysLogEvents()

            End If
        Catch ex As Exception
            EventLog.WriteEntry("An error has occurred executing the call 'Process_Timer_Elapsed' - " + ex.Message + "&stacktrace=" + ex.StackTrace, EventLogEntryType.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Apart from the maintenance flag, this handler applies no condition of its own before calling
    ''' QueryScheduledReports.
    ''' </summary>
    Private Sub ScheduledReportsTimer_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs) Handles ScheduledReportsTimer.Elapsed
        If MainenanceModeEnabled = False Then QueryScheduledReports()
    End Sub

    Private Sub BackupTimer_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs) Handles BackupTimer.Elapsed
        ' Timer-driven backups run only when PassiveNode is exactly the text "false"; the first
        ' backup, started from Process_Timer_Elapsed, does not check this value.
        If PassiveNode = "false" Then
            If MainenanceModeEnabled = False Then PeformBackup()
        End If
    End Sub

    ''' <summary>
    ''' Polls SystemSettings. A non-empty MaintenanceModeUserID turns maintenance mode on, and an
    ''' empty one turns it off. The "resumed" entry is written only on the change from on to off,
    ''' while the "currently in Maintenance Mode" entry is written on every elapse while the mode
    ''' stays on.
    ''' </summary>
    Private Sub MaintenanceModeTimer_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs) Handles MaintenanceModeTimer.Elapsed
        Dim strSQL As String = ""

        Using oleDBconnection As OleDbConnection = New OleDbConnection("Provider=SQLOLEDB;" + strDBConnectionString)
        oleDBconnection.Open()

        strSQL = "SELECT MaintenanceModeUserID FROM [SystemSettings]"
        Dim oleDBcommand As OleDbCommand
        oleDBcommand = New OleDbCommand(strSQL, oleDBconnection)
        Dim oleDBDataReader As OleDbDataReader
        oleDBDataReader = oleDBcommand.ExecuteReader()
        If oleDBDataReader.HasRows Then
            While oleDBDataReader.Read()
                ' DBNull.ToString() returns "", so a null MaintenanceModeUserID counts as empty
                ' and ends maintenance mode.
                If oleDBDataReader("MaintenanceModeUserID").ToString() = "" Then
                    If MainenanceModeEnabled = True Then EventLog.WriteEntry("Passwordstate is no longer in Maintenance Mode. The Passwordstate Windows Service has resumed normal operations.", EventLogEntryType.Information)
                    MainenanceModeEnabled = False
                Else
                    MainenanceModeEnabled = True
                    EventLog.WriteEntry("Passwordstate is currently in Maintenance Mode. The Passwordstate Windows Service will not be performing normal operations until taken out of Maintenance Mode.", EventLogEntryType.Information)
                End If
            End While
        End If
        oleDBDataReader.Dispose()
        oleDBcommand.Dispose()
        oleDBconnection.Dispose()
        End Using

    End Sub

    ''' <summary>
    ''' Works in two modes. With ADSyncInterval 0, the sync runs only in the minute given by
    ''' strADSyncSchedule ("hours:minutes"); otherwise it runs on every elapse. ADSyncInProgress is
    ''' set before SynchronizeADSecurityGroups and cleared after it returns, so an elapse that
    ''' arrives while a sync is still running raises an alert and a warning instead of starting a
    ''' second sync.
    ''' </summary>
    Private Sub ADSyncTimer_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs) Handles ADSyncTimer.Elapsed
        If MainenanceModeEnabled = False Then
            ' The host name is used only in log and debug text, to identify this server.
            Dim strHostname As String = DNS.GetHostName().ToString

            Dim currentTime As DateTime = Now()
            Dim ADSyncHours As Integer = 0
            Dim ADSyncMinutes As Integer = 0

            If ADSyncInterval = 0 Then
                ' Only perform an ADSync at the scheduled time
                Dim s() As String = strADSyncSchedule.Split(":")
                ' Parsed the same way as BackupStartTime: "02:15" gives 2 and 15, and the
                ' comparison below converts the two-digit clock text to a number.
                ADSyncHours = s(0)
                ADSyncMinutes = s(1)

                If DatePart("h", currentTime).ToString("D2") = ADSyncHours And DatePart("n", currentTime).ToString("D2") = ADSyncMinutes Then
                    If ADSyncInProgress = False Then     ' Stops the timer from kicking off multiple threads at the same time

                        ADSyncInProgress = True
                        If EnableADSyncDebug = True Then AddDebugInfoData("AD Synchronization", "Setting ADSyncInProgress tracking variable to True for Web Server '" + strHostname + "'.", "Information")
                        SynchronizeADSecurityGroups()
                        ADSyncInProgress = False
                        If EnableADSyncDebug = True Then AddDebugInfoData("AD Synchronization", "Setting ADSyncInProgress tracking variable To False for Web Server '" + strHostname + "'.", "Information")

                    Else
                        ' An overlap is reported three ways: through SendADSyncInProgressAlert, as
                        ' an event-log warning, and, when EnableADSyncDebug is on, as a debug
                        ' record.
                        SendADSyncInProgressAlert()
                        EventLog.WriteEntry("Cannot perform Passwordstate Active Directory User Accounts And Security Group Synchronization on Web Server '" + strHostname + "', as one is currently In progress.", EventLogEntryType.Warning)
                        If EnableADSyncDebug = True Then AddDebugInfoData("AD Synchronization", "Cannot perform Passwordstate Active Directory User Accounts And Security Group Synchronization on Web Server '" + strHostname + "', as one is currently In progress.", "Warning")
                    End If
                End If
            Else
                ' Or if the user configured a ADSync Interval, lets run this frequently
                If ADSyncInProgress = False Then         ' Stops the timer from kicking off multiple threads at the same time

                    ' In interval mode no clock match is required; how often this runs depends
                    ' only on how often the timer elapses.
                    ADSyncInProgress = True
                    If EnableADSyncDebug = True Then AddDebugInfoData("AD Synchronization", "Setting ADSyncInProgress tracking variable To True for Web Server '" + strHostname + "'.", "Information")
                    SynchronizeADSecurityGroups()
                    ADSyncInProgress = False
                    If EnableADSyncDebug = True Then AddDebugInfoData("AD Synchronization", "Setting ADSyncInProgress tracking variable To False for Web Server '" + strHostname + "'.", "Information")

                Else
                    SendADSyncInProgressAlert()
                    EventLog.WriteEntry("Cannot perform Passwordstate Active Directory User Accounts And Security Group Synchronization on Web Server '" + strHostname + "', as one is currently In progress.", EventLogEntryType.Warning)
                    If EnableADSyncDebug = True Then AddDebugInfoData("AD Synchronization", "Cannot perform Passwordstate Active Directory User Accounts And Security Group Synchronization on Web Server '" + strHostname + "', as one is currently In progress.", "Warning")
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Uses a cheap check before the full tree walk. One query counts permission-related audit rows
    ''' from the last two minutes and, through a subquery, the folders with ManualFolderPermissions
    ''' = 0 and PropagatePermissions = 0. Only when both counts are non-zero is each such folder
    ''' passed to RemoveGhostedFolderPermissions.
    ''' </summary>
    Private Sub FolderPermissionsTimer_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs) Handles FolderPermissionsTimer.Elapsed
        If MainenanceModeEnabled = False Then
            Dim strSQL As String
            Dim numberOfPermissionChanges As String = ""
            Dim numberOfFoldersFlaggedForAutoPermissionsManagement As String = ""

            Using oleDBconnection As OleDbConnection = New OleDbConnection("Provider=SQLOLEDB;" + strDBConnectionString)
                oleDBconnection.Open()

                ' Folders where the following values are 0
                '   ManualFolderPermissions       = user wants the permissions managed on the sub-folder
                '   PropagatePermissions        = New Folders will be shared with the same permissions as the immediate Parent folder

                strSQL = "Select COUNT(AuditID) As PermissionChanges, (Select COUNT(PasswordListID) As FoldersToProcess FROM PasswordLists WHERE (Folder = 1) And (ManualFolderPermissions = 0) And (PropagatePermissions = 0)) As FoldersToProcess "
                strSQL += "FROM [Auditing] "
                ' The window is measured by the database server's clock (GETDATE minus 2 minutes),
                ' so an audit row older than that never triggers a cleanup.
                strSQL += "WHERE (Activity = 'Access Updated' OR Activity = 'Access Granted' OR Activity = 'Access Removed' OR Activity = 'Password List Deleted' OR Activity = 'Password Navigation Tree Updated') AND (AuditDate >= DateADD(minute, -2, GETDATE()))"

                Dim oleDBcommand As OleDbCommand
                oleDBcommand = New OleDbCommand(strSQL, oleDBconnection)
                Dim oleDBDataReader As OleDbDataReader
                oleDBDataReader = oleDBcommand.ExecuteReader()
                ' COUNT without GROUP BY returns one row even when nothing matches, so both
                ' strings become "0" instead of staying empty.
                If oleDBDataReader.HasRows Then
                    While oleDBDataReader.Read()
                        numberOfPermissionChanges = oleDBDataReader("PermissionChanges").ToString()
                        numberOfFoldersFlaggedForAutoPermissionsManagement = oleDBDataReader("FoldersToProcess").ToString()
                    End While
                End If
                oleDBDataReader.Dispose()
                oleDBcommand.Dispose()

            End Using

            ' Only perform some folder/sub-folder permission management under the following conditions
            If numberOfPermissionChanges <> "0" And numberOfFoldersFlaggedForAutoPermissionsManagement <> "0" Then
                ' For example, 3 recent changes and 5 flagged folders: neither value is "0", so
                ' RemoveGhostedFolderPermissions runs once for each of the 5 folder IDs. This
                ' query repeats the subquery's filter, so it visits the same folders that were
                ' counted.
                Using oleDBconnection As OleDbConnection = New OleDbConnection("Provider=SQLOLEDB;" + strDBConnectionString)
                    oleDBconnection.Open()

                    ' Folders where the following values are 0
                    '   ManualFolderPermissions       = user wants the permissions managed on the sub-folder
                    '   PropagatePermissions        = New Folders will be shared with the same permissions as the immediate Parent folder

                    strSQL = "SELECT PasswordListID FROM PasswordLists WHERE (Folder = 1) AND (ManualFolderPermissions = 0) AND (PropagatePermissions = 0) ORDER BY PasswordListID"
                    Dim oleDBcommand As OleDbCommand
                    oleDBcommand = New OleDbCommand(strSQL, oleDBconnection)
                    Dim oleDBDataReader As OleDbDataReader
                    oleDBDataReader = oleDBcommand.ExecuteReader()
                    If oleDBDataReader.HasRows Then
                        While oleDBDataReader.Read()
                            ' Each folder is processed on connections of its own while this reader
                            ' stays open on a separate connection.
                            RemoveGhostedFolderPermissions(oleDBDataReader("PasswordListID"))
                        End While
                    End If
                    oleDBDataReader.Dispose()
                    oleDBcommand.Dispose()

                End Using
            End If
        End If
    End Sub

    ''' <summary>
    ''' Removes ACL entries from a folder when no password list beneath it still carries the same
    ''' entry. The folder's own entries and the distinct entries of all non-folder lists under it
    ''' are loaded into two tables. Each folder entry with no exact match on Permissions,
    ''' SecurityGroupID and UserID among the lower entries is deleted. Any error is logged and ends
    ''' the run for this folder only.
    ''' </summary>
    Public Sub RemoveGhostedFolderPermissions(ByVal PasswordListID As Integer)
        Dim strSQL As String = ""
        Dim intResult As Integer = 0
        Dim permissionExistsInParentOrSubFolder As Boolean = False

        ' Build a datatable with all the permissions shared on the folder
        Dim dt_FolderPermission As New DataTable
        ' Columns added without a type default to String, so QueryValueExistsInDataTable takes its
        ' String branch, and ToString() turns database nulls into "".
        dt_FolderPermission.Columns.Add("Permissions")
        dt_FolderPermission.Columns.Add("SecurityGroupID")
        dt_FolderPermission.Columns.Add("UserID")

        ' Build a datatable with all the permissions shared on the folder, or any sub folders.  So how this works is, the password list tree is queried for the ParentListID of the folder
        ' we are working with.  Then using the TreeViewState.ParentListID/PasswordListID, the relationship between all sub-folders and password lists is built. A _PasswordList_ALC table
        ' is then joined to this, pulling back all of the users/security groups which have access to passwords in the folder, or sub folders. Sub folders themselves are excluded.
        Dim dt_FolderAndSubFolderPermissions As New DataTable
        dt_FolderAndSubFolderPermissions.Columns.Add("Permissions")
        dt_FolderAndSubFolderPermissions.Columns.Add("SecurityGroupID")
        dt_FolderAndSubFolderPermissions.Columns.Add("UserID")

        Try
            Using oleDBconnection1 As OleDbConnection = New OleDbConnection("Provider=SQLOLEDB;" + strDBConnectionString)
            oleDBconnection1.Open()

            strSQL = "SELECT DISTINCT PasswordListID, Permissions, UserID, SecurityGroupID "
            strSQL += "FROM [PasswordListsACL] "
            strSQL += "WHERE (PasswordListID = ?)"

            Dim oleDBcommand1 As OleDbCommand
            oleDBcommand1 = New OleDbCommand(strSQL, oleDBconnection1)
            ' OleDb binds parameters by the position of the ? marks, not by the names passed to
            ' AddWithValue.
            oleDBcommand1.Parameters.AddWithValue("@PasswordListID", PasswordListID)

            Dim oleDBDataReader1 As OleDbDataReader
            oleDBDataReader1 = oleDBcommand1.ExecuteReader()
            While oleDBDataReader1.Read()
                dt_FolderPermission.Rows.Add(oleDBDataReader1("Permissions").ToString(), oleDBDataReader1("SecurityGroupID").ToString(), oleDBDataReader1("UserID").ToString())
            End While
            oleDBDataReader1.Dispose()
            oleDBcommand1.Dispose()
            oleDBconnection1.Dispose()
            End Using

            Using oleDBconnection2 As OleDbConnection = New OleDbConnection("Provider=SQLOLEDB;" + strDBConnectionString)
            oleDBconnection2.Open()

            ' Recursive CTE. The anchor row is the folder itself, and each recursion adds
            ' TreeViewState rows whose ParentListID is an ID already found, which reaches every
            ' descendant at any depth.
            strSQL = ";WITH cteTreeViewState(PasswordListID, ParentListID) AS "
            strSQL += "( "
            strSQL += "SELECT PasswordListID, ParentListID "
            strSQL += "FROM [TreeViewState] "
            strSQL += "WHERE (TreeViewState.PasswordListID = ?) "
            strSQL += "UNION ALL "
            strSQL += "SELECT n.PasswordListID, n.ParentListID "
            strSQL += "FROM [TreeViewState] AS n "
            strSQL += "INNER JOIN cteTreeViewState AS a ON n.ParentListID = a.PasswordListID  "
            strSQL += ") "
            strSQL += "SELECT DISTINCT PasswordListsACL.Permissions, PasswordListsACL.UserID, PasswordListsACL.SecurityGroupID "
            strSQL += "FROM [cteTreeViewState] "
            strSQL += "LEFT OUTER JOIN [PasswordLists] ON cteTreeViewState.PasswordListID = PasswordLists.PasswordListID "
            strSQL += "INNER JOIN [PasswordListsACL] ON PasswordListsACL.PasswordListID = PasswordLists.PasswordListID "
            ' Folder = 0 keeps only password lists, so entries on the folder itself and on its
            ' sub-folders are not counted as uses.
            strSQL += "WHERE PasswordLists.Folder = 0 "
            ' MAXRECURSION 0 lifts SQL Server's default limit of 100 recursion levels, so a deep
            ' tree does not abort the query.
            strSQL += "OPTION (MAXRECURSION 0);"

            Dim oleDBcommand2 As OleDbCommand
            oleDBcommand2 = New OleDbCommand(strSQL, oleDBconnection2)
            oleDBcommand2.Parameters.AddWithValue("@PasswordListID", PasswordListID)

            Dim oleDBDataReader2 As OleDbDataReader
            oleDBDataReader2 = oleDBcommand2.ExecuteReader()
            While oleDBDataReader2.Read()
                dt_FolderAndSubFolderPermissions.Rows.Add(oleDBDataReader2("Permissions").ToString(), oleDBDataReader2("SecurityGroupID").ToString(), oleDBDataReader2("UserID").ToString())
            End While
            oleDBDataReader2.Dispose()
            oleDBcommand2.Dispose()
            oleDBconnection2.Dispose()
            End Using

            ' Only bother checking this if password lists exist in the folder, or its sub-folders
            If dt_FolderAndSubFolderPermissions.Rows.Count <> 0 Then
                ' If no list below the folder has any ACL entry, nothing is deleted. Example: a
                ' folder row with Permissions "X", empty group and UserID "12", where the
                ' descendants grant user 12 only "Y", finds no matching triple, so that row is
                ' deleted.
                For Each dr_Folder As DataRow In dt_FolderPermission.Rows
                    permissionExistsInParentOrSubFolder = QueryValueExistsInDataTable(dt_FolderAndSubFolderPermissions, "Permissions", dr_Folder("Permissions").ToString(), "SecurityGroupID", dr_Folder("SecurityGroupID").ToString(), "UserID", dr_Folder("UserID").ToString())
                    If permissionExistsInParentOrSubFolder = True Then
                        ' don't do anything, this permission is still required
                    Else
                        ' delete the permission, as it is no longer required
                        Using oleDBconnection3 As OleDbConnection = New OleDbConnection("Provider=SQLOLEDB;" + strDBConnectionString)

                        strSQL = "DELETE FROM [PasswordListsACL] "
                        ' The delete filters on UserID when the entry has one and on
                        ' SecurityGroupID otherwise; the blank column is not part of the WHERE
                        ' clause.
                        If dr_Folder("UserID").ToString() <> "" Then
                            strSQL += "WHERE (PasswordListID = ?) AND (Permissions = ?) AND (UserID = ?)"
                        Else
                            strSQL += "WHERE (PasswordListID = ?) AND (Permissions = ?) AND (SecurityGroupID = ?)"
                        End If

                        Dim oleDBcommand3 As OleDbCommand
                        oleDBcommand3 = New OleDbCommand(strSQL, oleDBconnection3)
                        ' Parameters are added in the same order as the ? marks in the chosen
                        ' WHERE clause, which is the order OleDb binds them in.
                        oleDBcommand3.Parameters.AddWithValue("PasswordListID", PasswordListID)
                        oleDBcommand3.Parameters.AddWithValue("Permissions", dr_Folder("Permissions").ToString())
                        If dr_Folder("UserID").ToString() <> "" Then
                            oleDBcommand3.Parameters.AddWithValue("UserID", dr_Folder("UserID").ToString())
                        Else
                            oleDBcommand3.Parameters.AddWithValue("SecurityGroupID", dr_Folder("SecurityGroupID").ToString())
                        End If
                        oleDBconnection3.Open()
                        ' The first query used DISTINCT, so one DELETE removes every duplicate ACL
                        ' row that shares this entry.
                        intResult = oleDBcommand3.ExecuteNonQuery
                        oleDBconnection3.Close()

                        oleDBcommand3.Dispose()
                        oleDBconnection3.Dispose()
                        End Using
                    End If
                Next
            End If
            dt_FolderAndSubFolderPermissions.Dispose()
            dt_FolderPermission.Dispose()

        Catch ex As Exception
            EventLog.WriteEntry("The following error has occurred when executing the process RemoveGhostedFolderPermissions() - " + ex.Message.ToString, EventLogEntryType.Error)

        End Try
    End Sub

    ''' <summary>
    ''' Returns True when at least one row has all three fields equal to the given values. The data
    ''' type of Field1's column picks the branch. In the Integer branch, the string FieldValue1 is
    ''' compared with an Integer by numeric conversion. query is a late-bound Object, and the filter
    ''' runs only when it is enumerated below.
    ''' </summary>
    Public Function QueryValueExistsInDataTable(DataTable As DataTable, Field1 As String, FieldValue1 As String, Field2 As String, FieldValue2 As String, Field3 As String, FieldValue3 As String) As Boolean
        Dim query As Object
        Dim queryValueExists As Boolean = False

        ' Handles the scenario where a value might be null
        If DataTable.Columns(Field1).DataType = System.Type.GetType("System.String") Then
            query = From row In DataTable
                    Where _
                        row.Field(Of String)(Field1) = FieldValue1 AndAlso
                        row.Field(Of String)(Field2) = FieldValue2 AndAlso
                        row.Field(Of String)(Field3) = FieldValue3
        Else
            query = From row In DataTable
                    Where _
                        row.Field(Of Integer)(Field1) = FieldValue1 AndAlso
                        row.Field(Of String)(Field2) = FieldValue2 AndAlso
                        row.Field(Of String)(Field3) = FieldValue3
        End If

        ' Every row is enumerated even after the first match; the result only records whether any
        ' row matched.
        For Each valueReturned As Object In query
            queryValueExists = True
        Next
        If (IsNothing(query) = False) Then
            query = Nothing
        End If
        Return queryValueExists
    End Function


    ''' <summary>
    ''' Deletes self-destruct messages whose ExpiresAt has passed by the database server's clock,
    ''' including those that expire exactly now. Failures are not caught here, so they surface in
    ''' the caller's handler.
    ''' </summary>
    Public Sub RemoveExpiredSelfDestructMessages()
        Dim strSQL As String = ""
        Using oleDBconnection1 As OleDbConnection = New OleDbConnection("Provider=SQLOLEDB;" + strDBConnectionString)
            strSQL = "DELETE FROM [SelfDestruct] WHERE (ExpiresAt <= GETDATE())"
            Dim intResult As Integer
            Dim oleDBcommand1 As OleDbCommand
            oleDBcommand1 = New OleDbCommand(strSQL, oleDBconnection1)
            oleDBconnection1.Open()
            intResult = oleDBcommand1.ExecuteNonQuery
            oleDBcommand1.Dispose()
            oleDBconnection1.Dispose()
        End Using
    End Sub

    ''' <summary>
    ''' Returns the text after the first "¿" in PasswordFieldValue; the text before it is expected
    ''' to equal ControlFieldValue. For example, "42¿abc" with ControlFieldValue "42" returns "abc",
    ''' and "42¿ab¿c" returns "ab". A mismatched ID is logged, but the value is still returned.
    ''' </summary>
    Public Function ExtractPasswordValue(ByVal Table As String, ByVal ControlFieldName As String, ByVal ControlFieldValue As String, ByVal PasswordFieldName As String, ByVal PasswordFieldValue As String) As String
        Dim intRecordAffected As Integer = 0
        Dim strSQL As String = ""
        Dim strDecryptedPassword As String = ""
        Dim arrString As String()
        Dim intPasswordID As String = ""
        Dim strPassword As String = ""

        Try
            ' An empty value returns "" without logging; a Nothing value throws on ToString and is
            ' caught below, also returning "".
            If Len(PasswordFieldValue.ToString) = 0 Then
                strDecryptedPassword = ""
            Else
                ' Input without the separator leaves arrString with one element, so arrString(1)
                ' throws; the Catch logs it and "" is returned.
                arrString = PasswordFieldValue.Split("¿")
                intPasswordID = arrString(0)
                strDecryptedPassword = arrString(1)

                ' Only the mismatch case acts, by writing an error entry; a matching ID does
                ' nothing further.
                If ControlFieldValue.ToString = intPasswordID.ToString Then
                Else
                    EventLog.WriteEntry("An error has occurred trying to decrypt the a password using the ExtractPasswordValue() function call. PasswordID = " + ControlFieldValue, EventLogEntryType.Error)
                End If
            End If
        Catch ex As Exception
            EventLog.WriteEntry("An error has occurred trying to decrypt the a password using the ExtractPasswordValue() function call. PasswordID = " + ControlFieldValue, EventLogEntryType.Error)
        Finally
            ' The return value is assigned in Finally, so every path, including a caught
            ' exception, returns whatever strDecryptedPassword holds at that point.
            ExtractPasswordValue = strDecryptedPassword
        End Try
    End Function

End Class
