' Records heartbeat outcomes for accounts and hosts, checks whether hosts can be reached, retires
' hosts whose last successful heartbeat is too old, purges old debug rows, and runs the discovery
' jobs due in the current minute. Each database step opens its own OleDb connection by putting the
' SQLOLEDB provider in front of strDBConnectionString. HostOnline tries ICMP through Ping and
' falls back to a TCP connect through HostPortOpen, and ReportSuccessfulHeartbeat or
' ReportFailedHeartbeat store the result on the Hosts row. ProcessHostsOffline reads the
' HeartbeatSuccess times written there and passes each stale host to
' SetHostToUnmanagedFromHeartbeat or DeleteHostFromHeartbeat. ProcessDiscoveryJobs places each due
' job in a one-row DataTable and dispatches it by JobType.
Imports System.Data.OleDb
Imports System.DirectoryServices
Imports System.DirectoryServices.AccountManagement
Imports System.Security.Cryptography
Imports System.IO
Imports System.Net.Sockets
Imports System.Net.NetworkInformation
Imports System.Configuration
Imports System.Data.SQLite
Imports System.Threading
Imports System.Security.Principal
Imports System.ServiceProcess
Imports System.IO.Compression
Imports System.Management.Automation

Partial Public Class PasswordstateService
    Inherits System.ServiceProcess.ServiceBase

    ' *** Heartbeat System Values


    Public Sub UpdateHeartbeatStatusForAccount(ByVal PasswordID As String, ByVal PasswordListID As String, ByVal UserName As String, ByVal CombinedTreePath As String, ByVal HeartBeatStatus As String, ByVal ScriptResults As String, ByVal HostName As String, ByVal AccountType As String, ByVal UnknownError As Boolean)
        ' Writes an account's heartbeat outcome to its Passwords row, then adds an audit entry
        ' worded by account type and outcome. Any exception, whether from the update or from
        ' auditing, is caught and sent to the event log together with every argument, so callers
        ' never receive a failure from this method.
        Dim strSQL As String = ""
        Dim intRecordsAffected As Integer = 0

        Try
            Using sqlConnection As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
                ' *** Clear the HeartBeatPoll value if an unknown error has occured
                strSQL = "UPDATE [Passwords] SET HeartbeatStatus = ?, HeartbeatPoll = ? WHERE (PasswordID = ?)"
                ' OleDb binds parameters by position. The ? markers take values in the order they
                ' are added, so the names given to AddWithValue have no effect, and the status,
                ' poll and ID values must be added in that order.
                Dim SQLcmd As New OleDbCommand(strSQL, sqlConnection)
                SQLcmd.Parameters.AddWithValue("HeartbeatStatus", HeartBeatStatus)

                ' The string "False" is converted for this comparison, so this branch runs when
                ' UnknownError is False. The poll time then comes from this machine's clock (Now),
                ' not from the database server's GETDATE().
                If UnknownError = "False" Then
                    SQLcmd.Parameters.AddWithValue("HeartBeatPoll", Now)
                Else
                    SQLcmd.Parameters.AddWithValue("HeartBeatPoll", DBNull.Value)
                End If

                SQLcmd.Parameters.AddWithValue("PasswordID", PasswordID)

                sqlConnection.Open()
                intRecordsAffected = SQLcmd.ExecuteNonQuery()
                sqlConnection.Close()
                SQLcmd.Dispose()
            End Using

            ' Active Directory messages leave out the host and account type, while other account
            ' types include both. Only the exact text "True" in HeartBeatStatus is audited as a
            ' success; any other value is audited as a failure and appends ScriptResults as the
            ' error.
            If AccountType = "Active Directory" Then
                If HeartBeatStatus = "True" Then
                    AddAuditing("Password Validation Successful", "A scheduled Account Heartbeat check successfully validated the password for the Active Directory account " & UserName & " (" & CombinedTreePath & ").", PasswordListID, PasswordID, "")
                Else
                    AddAuditing("Password Validation Failed", "A scheduled Account Heartbeat check failed to validated the password for the Active Directory account " & UserName & " (" & CombinedTreePath & "). Error = " & ScriptResults, PasswordListID, PasswordID, "")
                End If
            Else
                If HeartBeatStatus = "True" Then
                    AddAuditing("Password Validation Successful", "A scheduled Account Heartbeat check successfully validated the password for account " & UserName & " (" & CombinedTreePath & ") of Account Type '" & AccountType & "' on Host " & HostName & ".", PasswordListID, PasswordID, "")
                Else
                    AddAuditing("Password Validation Failed", "A scheduled Account Heartbeat check failed to validated the password for account " & UserName & " (" & CombinedTreePath & ") of Account Type '" & AccountType & "' on Host " & HostName & ". Error = " & ScriptResults, PasswordListID, PasswordID, "")
                End If
            End If

        Catch ex As Exception
            ' The inner exception is recorded with ToString, so its type and stack trace are kept,
            ' not just its message.
            Dim strInnerException As String = ""
            If ex.InnerException IsNot Nothing Then
                strInnerException = ex.InnerException.ToString
            End If
            EventLog.WriteEntry("An error has occurred executing the call 'UpdateHeartbeatStatusForAccount'. Error = '" & ex.Message.ToString & "', InnerException = '" & strInnerException & ", Debug Information = " & PasswordID & ", " & PasswordListID & ", " & UserName & ", " & CombinedTreePath & ", " & HeartBeatStatus & ", " & ScriptResults & ", " & HostName & ", " & AccountType & ", " & UnknownError, EventLogEntryType.Error)
        End Try
    End Sub


    ' **************************************************************************************************************************************
    ' ************************                             Host Heartbeats Polling Routines                         ****************************
    ' **************************************************************************************************************************************
    Public Function HostOnline(ByVal HostName As String, ByVal RemoteConnectionPort As String) As Boolean
        ' ICMP is tried first. The TCP check runs only when every ping attempt fails, so a host
        ' that blocks ping but accepts connections on RemoteConnectionPort still counts as online.
        Dim blnHostOnline As Boolean = Ping(HostName)

        If blnHostOnline = False Then
            If HostPortOpen(HostName, RemoteConnectionPort) Then
                blnHostOnline = True
            Else
                blnHostOnline = False
            End If
        End If

        Return blnHostOnline
    End Function


    Public Function Ping(ByVal ip As String) As Boolean
        ' Sends up to HBPingRequests echo requests and returns True if any of them succeeded. If
        ' HBPingRequests is 0 or less, no ping is sent and the result is False.
        Dim boolStatus As Boolean = False
        Dim RequestCount As Integer = 0

        ' After a success, the remaining iterations send nothing and only advance the counter.
        ' Example: with HBPingRequests = 3, a timeout and then a success return True, and the
        ' third pass is skipped.
        While RequestCount < HBPingRequests
            Try
                ' *** We want to only loop until the Success status of the ping
                If boolStatus = False Then
                    ' A new Ping object is created for each attempt and disposed when the Using
                    ' block ends.
                    Using ToSend As New System.Net.NetworkInformation.Ping
                    ' TTL 255 with fragmentation allowed.
                    Dim PingOptions As New PingOptions(255, False)
                    ' A VB array bound is the highest index, so the buffer holds PingPacketSize +
                    ' 1 zero bytes. For example, 32 gives 33 bytes.
                    Dim Buffer(PingPacketSize) As Byte
                    Dim nReply As PingReply

                    ' Send blocks for up to HBPingTimeout milliseconds for each attempt.
                    nReply = ToSend.Send(ip, HBPingTimeout, Buffer, PingOptions)

                    If nReply IsNot Nothing Then
                        ' Only IPStatus.Success counts. A timeout and every other status are
                        ' treated the same as a failed attempt.
                        Select Case nReply.Status
                            Case IPStatus.Success
                                boolStatus = True
                            Case IPStatus.TimedOut
                                boolStatus = False
                            Case Else
                                boolStatus = False
                        End Select
                    Else
                        boolStatus = False
                    End If
                    End Using

                End If
            Catch ex As Exception
                ' An exception, such as a host name that cannot be resolved, counts as one failed
                ' attempt, and the loop goes on to the next attempt.
                boolStatus = False
            End Try

            RequestCount = RequestCount + 1
        End While

        Return boolStatus
    End Function

    Public Function HostPortOpen(ByVal HostName As String, ByVal RemoteConnectionPort As String) As Boolean
        ' Returns True only when a TCP connection to the port completes within HBOpenPortTimeout
        ' milliseconds.
        Dim boolStatus As Boolean = False

        ' *** This is an approach for testing to see if a port is open ...
        'Net.Sockets.TcpClient doesn't seem to have a method to set ReceiveTimeout, only has SendTimeout
        'so Using the BeginConnect / AsyncWaitHandle approach

        Try
            Using client As New System.Net.Sockets.TcpClient()
            ' CType throws on a non-numeric port string. That exception is caught below, so the
            ' result is False rather than an error.
            Dim result As IAsyncResult = client.BeginConnect(HostName, CType(RemoteConnectionPort, Integer), Nothing, Nothing)
            ' WaitOne returns False when the timeout expires first. The pending connect is then
            ' dropped when the Using block disposes the client.
            Dim success As Boolean = result.AsyncWaitHandle.WaitOne(TimeSpan.FromMilliseconds(HBOpenPortTimeout))

            If Not success Then
                boolStatus = False
            Else
                ' The wait handle is also signalled when a connect fails. EndConnect rethrows
                ' errors such as a refused connection, so reaching the next line means the
                ' connection really opened.
                client.EndConnect(result)
                boolStatus = True
            End If
            End Using

        Catch ex As Exception
            boolStatus = False
        End Try

        Return boolStatus
    End Function


    ''' <summary>
    ''' Marks the host as up and stamps both HeartbeatSuccess and HeartbeatPoll with the database
    ''' server's clock. ProcessHostsOffline later compares HeartbeatSuccess against the offline
    ''' thresholds. There is no Try block here, so database errors reach the caller.
    ''' </summary>
    Public Sub ReportSuccessfulHeartbeat(ByVal HostID As String)
        Dim strSQL As String = ""
        Dim intRecorded As Integer = 0

        Using sqlConnection As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
            strSQL = "UPDATE [Hosts] SET HeartbeatStatus = 1, HeartbeatSuccess = GetDate(), HeartbeatPoll = GetDate() WHERE (HostID = ?)"
            Dim SQLcmd As New OleDbCommand(strSQL, sqlConnection)
            SQLcmd.Parameters.AddWithValue("HostID", HostID)

            sqlConnection.Open()
            intRecorded = SQLcmd.ExecuteNonQuery()
            sqlConnection.Close()
            SQLcmd.Dispose()
        End Using

    End Sub

    ''' <summary>
    ''' Updates only the status and the poll time and leaves HeartbeatSuccess unchanged. A host that
    ''' keeps failing therefore keeps getting older against the offline thresholds until
    ''' ProcessHostsOffline acts on it.
    ''' </summary>
    Public Sub ReportFailedHeartbeat(ByVal HostID As String)
        Dim strSQL As String = ""
        Dim intRecorded As Integer = 0

        Using sqlConnection As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
            strSQL = "UPDATE [Hosts] SET HeartbeatStatus = 0, HeartbeatPoll = GetDate() WHERE (HostID = ?)"
            Dim SQLcmd As New OleDbCommand(strSQL, sqlConnection)
            SQLcmd.Parameters.AddWithValue("HostID", HostID)

            sqlConnection.Open()
            intRecorded = SQLcmd.ExecuteNonQuery()
            sqlConnection.Close()
            SQLcmd.Dispose()
        End Using
    End Sub


    ''' <summary>
    ''' Runs two separate passes, first over unmanaged hosts and then over managed hosts. A setting
    ''' of 0 turns off the matching pass.
    ''' </summary>
    Public Sub ProcessHostsOffline()
        Dim strSQL As String = ""

        Try

            ' *** Handle the deletion of Unmanaged hosts who's last successful heartbeat has exceeded its threshold
            If UnmanagedHostOfflineProcess <> 0 Then
                Using sqlConnection As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
                    sqlConnection.Open()

                    strSQL = "SELECT * "
                    strSQL += "FROM [Hosts] "
                    ' The day count is placed directly in the SQL text. With
                    ' UnmanagedHostOfflineDays = 30, rows match when the last success is at least
                    ' 30 days before the server's current time. Rows with a NULL HeartbeatSuccess
                    ' never match, so hosts that have never succeeded are left alone.
                    strSQL += "WHERE (Unmanaged = 1) AND (HeartbeatSuccess <= DATEADD(DAY, -" & UnmanagedHostOfflineDays & ", GETDATE()))"

                    Dim SQLcmd As New OleDbCommand(strSQL, sqlConnection)
                    ' The reader stays open while the loop runs. The methods called for each row
                    ' open connections of their own, so this connection is used only for reading.
                    Dim readerObj As OleDbDataReader = SQLcmd.ExecuteReader()
                    Dim datDateTimeNow As DateTime = Now

                    If readerObj.HasRows Then

                        While readerObj.Read()
                            ' *** Purge the outstanding Host offline entry ...
                            DeleteHostFromHeartbeat(readerObj("HostID"), readerObj("HostName"), "Unmanaged")
                        End While
                        readerObj.Dispose()
                        SQLcmd.Dispose()
                    End If
                End Using
            End If


            ' *** Handle the deletion of Managed hosts who's last successful heartbeat has exceeded its threshold
            If ManagedHostOfflineProcess <> 0 Then
                Using sqlConnection As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
                    sqlConnection.Open()

                    strSQL = "SELECT * "
                    strSQL += "FROM [Hosts] "
                    ' This pass mirrors the first, using ManagedHostOfflineDays and selecting only
                    ' hosts where Unmanaged = 0.
                    strSQL += "WHERE (Unmanaged = 0) AND (HeartbeatSuccess <= DATEADD(DAY, -" & ManagedHostOfflineDays & ", GETDATE()))"

                    Dim SQLcmd As New OleDbCommand(strSQL, sqlConnection)
                    Dim readerObj As OleDbDataReader = SQLcmd.ExecuteReader()
                    Dim datDateTimeNow As DateTime = Now

                    If readerObj.HasRows Then

                        While readerObj.Read()
                            ' *** Purge the outstanding Host offline entry ...
                            If ManagedHostOfflineProcess = 1 Then
                                ' A setting of 1 turns the host into an unmanaged host, and 2
                                ' deletes it. Any other nonzero value selects the rows but changes
                                ' nothing. Converting a host does not touch HeartbeatSuccess, so a
                                ' later call's unmanaged pass can delete it once
                                ' UnmanagedHostOfflineDays has also passed.
                                SetHostToUnmanagedFromHeartbeat(readerObj("HostID"), readerObj("HostName"))
                            End If

                            If ManagedHostOfflineProcess = 2 Then
                                DeleteHostFromHeartbeat(readerObj("HostID"), readerObj("HostName"), "Managed")
                            End If
                        End While
                        readerObj.Dispose()
                        SQLcmd.Dispose()
                    End If
                End Using
            End If

        Catch ex As Exception
            ' An exception in the first pass also skips the managed pass for this call.
            EventLog.WriteEntry("An error has occurred executing the call 'ProcessHostsOffline' - " & ex.Message & "&stacktrace=" & ex.StackTrace, EventLogEntryType.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Flags the host as unmanaged, turns off reset and heartbeat on its passwords, and audits the
    ''' change. No transaction covers these steps, so if a later step throws, the earlier updates
    ''' remain in place.
    ''' </summary>
    Public Sub SetHostToUnmanagedFromHeartbeat(ByVal HostID As String, ByVal HostName As String)
        Dim strSQL As String = ""
        Dim intRecorded As Integer = 0

        Using sqlConnection As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
            strSQL = "UPDATE [Hosts] SET Unmanaged = 1 WHERE (HostID = ?)"
            Dim SQLcmd As New OleDbCommand(strSQL, sqlConnection)
            SQLcmd.Parameters.AddWithValue("HostID", HostID)

            sqlConnection.Open()
            intRecorded = SQLcmd.ExecuteNonQuery()
            sqlConnection.Close()
            SQLcmd.Dispose()

            ' *** Set all accounts for the host to Unmanged
            SetHostPasswordsToUnmanaged(HostID)

            ' Host audit entries use 0 for the list and password IDs and carry the host's ID.
            AddAuditing("Host Updated", "The Passwordstate Windows Service marked the Host called '" & HostName & "' as Unmanaged, due to the Host being offline longer than the Heartbeat Polling System Setting.", 0, 0, HostID)
        End Using
    End Sub

    ''' <summary>
    ''' The passwords keep their HostID link to the host. Only the password reset and heartbeat
    ''' flags are cleared.
    ''' </summary>
    Public Sub SetHostPasswordsToUnmanaged(ByVal HostID As String)
        Dim strSQL As String = ""
        Dim intRecorded As Integer = 0
        Dim strHostName As String = ""

        Using sqlConnection As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
            strSQL = "UPDATE [Passwords] SET PasswordResetEnabled = 0, HeartbeatEnabled = 0 "
            strSQL += "WHERE (HostID = ?)"

            Dim SQLcmd As New OleDbCommand(strSQL, sqlConnection)
            SQLcmd.Parameters.AddWithValue("HostID", HostID)

            sqlConnection.Open()
            intRecorded = SQLcmd.ExecuteNonQuery()
            sqlConnection.Close()
            SQLcmd.Dispose()
        End Using
    End Sub

    ''' <summary>
    ''' The order matters. Passwords are first detached by setting their HostID to 0. Then the reset
    ''' tasks, queued tasks and audit rows that reference the host are removed, and the Hosts row is
    ''' deleted last. The deletion audit is added after the host's older audit rows are removed, so
    ''' it is the one audit entry left carrying this HostID.
    ''' </summary>
    Public Sub DeleteHostFromHeartbeat(ByVal HostID As String, ByVal HostName As String, ByVal ManagedStatus As String)
        Dim strSQL As String = ""
        Dim intRecorded As Integer = 0

        ' *** Set the host on any Passwords linked to it to 0
        Using sqlConnection As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
            strSQL = "UPDATE [Passwords] SET HostID = 0 "

            strSQL += "WHERE (HostID = ?)"

            Dim SQLcmd As New OleDbCommand(strSQL, sqlConnection)
            SQLcmd.Parameters.AddWithValue("HostID", HostID)

            sqlConnection.Open()
            intRecorded = SQLcmd.ExecuteNonQuery()
            sqlConnection.Close()
            SQLcmd.Dispose()
        End Using

        ' *** Delete all associated reset tasks and auditing for the Host, and finally delete the Host
        CommonDeleteRoutine("ResetTasks", "HostID", HostID)
        CommonDeleteRoutine("ResetTasksQueue", "HostID", HostID)
        CommonDeleteRoutine("Auditing", "HostID", HostID)
        CommonDeleteRoutine("Hosts", "HostID", HostID)

        Dim strAuditMessage As String = ""

        ' ManagedStatus changes only the wording. Any value other than "Managed" gets the
        ' Unmanaged message.
        If ManagedStatus = "Managed" Then
            strAuditMessage = "The Passwordstate Windows Service deleted the Host called '" & HostName & "', due to the Host being offline longer than the Heartbeat Polling System Setting. Host was set to Managed Status before deletion."
        Else
            strAuditMessage = "The Passwordstate Windows Service deleted the Host called '" & HostName & "', due to the Host being offline longer than the Heartbeat Polling System Setting. Host was set to Unmanaged Status before deletion."
        End If
        AddAuditing("Host Deleted", strAuditMessage, 0, 0, HostID)
    End Sub


    ''' <summary>
    ''' Keeps a fixed seven days of DebugInfo, measured by the server clock. For example, a run at
    ''' noon removes rows older than noon seven days earlier.
    ''' </summary>
    Public Sub DeleteOldDebugInfoData()
        Dim strSQL As String = ""
        Dim intRecorded As Integer = 0

        Using sqlConnection As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
            strSQL = "DELETE FROM DebugInfo WHERE DebugDateTime < DATEADD(day, -7, GETDATE())"
            Dim SQLcmd As New OleDbCommand(strSQL, sqlConnection)

            sqlConnection.Open()
            SQLcmd.ExecuteNonQuery()
            sqlConnection.Close()
            SQLcmd.Dispose()
        End Using
    End Sub


    Public Sub ProcessDiscoveryJobs()
        Dim strSQL As String = ""

        Try
            ' The column order must match the positional values in Rows.Add below. Columns given
            ' an explicit type hold Int32, DateTime or Boolean values; the rest keep the default
            ' String type, so values placed in them are stored as text.
            Dim dt As New DataTable

            dt = New DataTable
            dt.Columns.Add("DiscoveryJobID").DataType = System.Type.GetType("System.Int32")
            dt.Columns.Add("JobName")
            dt.Columns.Add("JobDescription")
            dt.Columns.Add("JobType")
            dt.Columns.Add("DiscoverDependencies")
            dt.Columns.Add("LastLogon").DataType = System.Type.GetType("System.DateTime")
            dt.Columns.Add("HostsFilter")
            dt.Columns.Add("OperatingSystems")
            dt.Columns.Add("PasswordListID")
            dt.Columns.Add("InitialPassword")
            dt.Columns.Add("Title")
            dt.Columns.Add("Description")
            dt.Columns.Add("WindowsAccountsScriptID")
            dt.Columns.Add("WindowsServicesScriptID")
            dt.Columns.Add("IISAppPoolsScriptID")
            dt.Columns.Add("ScheduledTasksScriptID")
            dt.Columns.Add("PrivilegedAccountID")
            dt.Columns.Add("PrivilegedAccountUserName")
            dt.Columns.Add("PrivilegedAccountPassword")
            dt.Columns.Add("PasswordList")
            dt.Columns.Add("EnablePasswordResetSchedule")
            dt.Columns.Add("PasswordResetSchedule")
            dt.Columns.Add("AddDaysToExpiryDate")
            dt.Columns.Add("TreePath")
            dt.Columns.Add("PopulateTagWithOU").DataType = System.Type.GetType("System.Boolean")
            dt.Columns.Add("SimulationMode").DataType = System.Type.GetType("System.Boolean")
            dt.Columns.Add("RemoteConnectionType")
            dt.Columns.Add("RemoteConnectionPortNumber")
            dt.Columns.Add("HostNotFound")
            dt.Columns.Add("AccountsToDiscover")
            dt.Columns.Add("AccountsToExclude")
            dt.Columns.Add("PasswordResetEnabled")
            dt.Columns.Add("RequiresCheckOut")
            dt.Columns.Add("ChangeOnCheckin")
            dt.Columns.Add("CheckInSchedule")
            dt.Columns.Add("GenRandomPassword").DataType = System.Type.GetType("System.Boolean")
            dt.Columns.Add("ResetPassword").DataType = System.Type.GetType("System.Boolean")
            dt.Columns.Add("ADAccountTypeID")
            dt.Columns.Add("WindowsAccountTypeID")
            dt.Columns.Add("ADDomainID")
            dt.Columns.Add("ADDomainNetBIOS")
            dt.Columns.Add("FQDN")
            dt.Columns.Add("PasswordGeneratorID")

            ' The account type IDs are looked up once per call and copied into the row of every
            ' job.
            Dim strADAccountTypeID As String = QueryAccountTypeID("Active Directory")
            Dim strWindowsAccountTypeID As String = QueryAccountTypeID("Windows")
            Dim strADDomainsSearchFilter As String = ""


            Using sqlConnection As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)

                sqlConnection.Open()

                ' The current time is captured once in @CurrentDateTime, so the weekly and monthly
                ' schedule tests and the first last-day test see the same instant. Jobs match only
                ' on their exact DiscoveryHour and DiscoveryMinute, so a job is picked up only if
                ' this method runs during that minute.
                strSQL = "DECLARE @CurrentDateTime DATETIME "
                strSQL += "SET @CurrentDateTime = GETDATE() "

                strSQL += "SELECT DiscoveryJobs.*, PrivilegedAccounts.UserName AS PrivilegedAccountUserName, PrivilegedAccounts.Password AS PrivilegedAccountPassword, ADDomains.ADDomainID, ADDomains.FQDN, ADDomains.ADDomainNetBIOS, "
                strSQL += "PasswordLists.PasswordList, PasswordLists.TreePath, PasswordLists.EnablePasswordResetSchedule, PasswordLists.PasswordResetSchedule, PasswordLists.AddDaysToExpiryDate, PasswordLists.PasswordGeneratorID "
                strSQL += "FROM [DiscoveryJobs] "
                strSQL += "FULL OUTER JOIN [PasswordLists] ON PasswordLists.PasswordListID = DiscoveryJobs.PasswordListID "
                ' The INNER JOIN leaves out jobs with no matching privileged account. The FULL
                ' OUTER joins keep jobs that have no password list or domain, and the missing
                ' values become empty strings through ToString.
                strSQL += "INNER JOIN [PrivilegedAccounts] ON PrivilegedAccounts.PrivilegedAccountID = DiscoveryJobs.PrivilegedAccountID "
                strSQL += "FULL OUTER JOIN [ADDomains] ON ADDomains.ADDomainID = DiscoveryJobs.ADDomainID "

                ' The weekly test compares DATEPART(WEEKDAY) with DayOfWeek, and SQL Server
                ' numbers weekdays according to the server's DATEFIRST setting.
                strSQL += "WHERE (Enabled = 1) "

                ' *** Daily Time Schedule
                strSQL += "AND (((Interval = 'D') AND (DATEPART(HOUR, @CurrentDateTime) = DiscoveryHour) AND (DATEPART(MINUTE, @CurrentDateTime) = DiscoveryMinute)) "

                ' *** Weekly Time Schedule
                strSQL += "OR ((Interval = 'W') AND (DATEPART(HOUR, @CurrentDateTime) = DiscoveryHour) AND (DATEPART(MINUTE, @CurrentDateTime) = DiscoveryMinute) AND (DATEPART(WEEKDAY, @CurrentDateTime) = DayOfWeek)) "

                ' *** Monthly and Last Day Monthly Time Schedule
                strSQL += "OR ((Interval = 'M') AND (DATEPART(HOUR, @CurrentDateTime) = DiscoveryHour) AND (DATEPART(MINUTE, @CurrentDateTime) = DiscoveryMinute) AND (DATEPART(DAY, @CurrentDateTime) = DayOfMonth)) "
                ' DayOfMonth = 0 means the last day of the month. DATEDIFF(m, 0, GETDATE()) + 1
                ' months after day zero gives the first day of next month, and subtracting one
                ' second moves to the last second of this month. The dd round trips then strip the
                ' time from both sides. Example: on 30 April the result is 30 April 23:59:59,
                ' whose date matches today.
                strSQL += "OR ((Interval = 'M') AND (DATEPART(HOUR, @CurrentDateTime) = DiscoveryHour) AND (DATEPART(MINUTE, @CurrentDateTime) = DiscoveryMinute) AND ((DATEADD(dd, 0, DATEDIFF(dd, 0, @CurrentDateTime)) = DATEADD(dd, 0, DATEDIFF(dd, 0, DATEADD(s,-1,DATEADD(mm, DATEDIFF(m,0,GETDATE())+1,0))))) AND DayOfMonth = 0))) "


                Dim cmd As New OleDbCommand(strSQL, sqlConnection)
                ' The reader stays open on this connection while each job's handler runs.
                Dim readerObj As OleDbDataReader = cmd.ExecuteReader()
                Dim datDateTimeNow As DateTime = Now

                If readerObj.HasRows Then

                    While readerObj.Read()
                        ' Both stored secrets go through CheckNullByte and then AES_Decrypt, so
                        ' the handlers receive plain text in the row.
                        Dim strPrivilegedAccountPassword As String = AES_Decrypt(CheckNullByte(readerObj("PrivilegedAccountPassword")))
                        Dim strInitialPassword As String = AES_Decrypt(CheckNullByte(readerObj("InitialPassword")))

                        ' The values are positional and must follow the column order above. Raw
                        ' values go to the typed columns, and ToString turns database NULLs into
                        ' empty strings for the text columns.
                        dt.Rows.Add(readerObj("DiscoveryJobID"),
                                    readerObj("JobName"),
                                    readerObj("JobDescription").ToString(),
                                    readerObj("JobType").ToString(),
                                    readerObj("DiscoverDependencies").ToString(),
                                    readerObj("LastLogon"),
                                    readerObj("HostsFilter").ToString(),
                                    readerObj("OperatingSystems").ToString(),
                                    readerObj("PasswordListID"),
                                    strInitialPassword,
                                    readerObj("Title").ToString(),
                                    readerObj("Description").ToString(),
                                    readerObj("WindowsAccountsScriptID").ToString(),
                                    readerObj("WindowsServicesScriptID").ToString(),
                                    readerObj("IISAppPoolsScriptID").ToString(),
                                    readerObj("ScheduledTasksScriptID").ToString(),
                                    readerObj("PrivilegedAccountID").ToString(),
                                    readerObj("PrivilegedAccountUserName").ToString(),
                                    strPrivilegedAccountPassword,
                                    readerObj("PasswordList").ToString(),
                                    readerObj("EnablePasswordResetSchedule").ToString(),
                                    readerObj("PasswordResetSchedule").ToString(),
                                    readerObj("AddDaysToExpiryDate").ToString(),
                                    readerObj("TreePath").ToString(),
                                    readerObj("PopulateTagWithOU"),
                                    readerObj("SimulationMode"),
                                    readerObj("RemoteConnectionType").ToString(),
                                    readerObj("RemoteConnectionPortNumber").ToString(),
                                    readerObj("HostNotFound"),
                                    readerObj("AccountsToDiscover").ToString(),
                                    readerObj("AccountsToExclude").ToString(),
                                    readerObj("PasswordResetEnabled"),
                                    readerObj("RequiresCheckOut"),
                                    readerObj("ChangeOnCheckin"),
                                    readerObj("CheckInSchedule").ToString(),
                                    readerObj("GenRandomPassword"),
                                    readerObj("ResetPassword"),
                                    strADAccountTypeID,
                                    strWindowsAccountTypeID,
                                    readerObj("ADDomainID").ToString(),
                                    readerObj("ADDomainNetBIOS").ToString(),
                                    readerObj("FQDN").ToString(),
                                    readerObj("PasswordGeneratorID").ToString()
                                    )
                        ' AcceptChanges marks the new row as unchanged before the handlers receive
                        ' the table.
                        dt.AcceptChanges()

                        ' ************************ Process Discovery Job Here

                        ' *** HOST DISCOVERY
                        If readerObj("JobType").ToString() = "Hosts" Then

                            ' Each handler receives the shared DataTable, which holds only the
                            ' current job's row. JobType is compared exactly, so a job matching
                            ' none of the three types runs nothing and gets no completion audit.
                            ProcessHostsDiscoveryJob(dt)

                            ' The completion audit is written only after the handler returns. If a
                            ' handler throws, the catch below ends processing of every job still
                            ' waiting in the reader.
                            AddAuditing("Discovery Job Completed", "The Passwordstate Windows Service finished executing the Host Discovery Job called '" & readerObj("JobName") & "'.", 0, 0, "0")
                        End If


                        ' *** LOCAL ADMIN DISCOVERY
                        If readerObj("JobType").ToString() = "Local Admin Accounts" Then

                            ProcessLocalAdminAccountsDiscoveryJob(dt)

                            AddAuditing("Discovery Job Completed", "The Passwordstate Windows Service finished executing the Local Admin Account Discovery Job called '" & readerObj("JobName") & "'.", 0, 0, "0")
                        End If


                        ' *** WINDOWS DEPENDENCY DISCOVERY
                        If readerObj("JobType").ToString() = "Dependencies" Then

                            ProcessDependenciesDiscoveryJob(dt)

                            AddAuditing("Discovery Job Completed", "The Passwordstate Windows Service finished executing the Windows Dependency Discovery Job called '" & readerObj("JobName") & "'.", 0, 0, "0")
                        End If

                        ' ***********************************************************************************************************


                        dt.Rows.Clear()
                        ' Clearing the rows after each job keeps the table at one row, so the next
                        ' handler never sees an earlier job.
                        dt.AcceptChanges()
                    End While

                    readerObj.Dispose()
                    cmd.Dispose()
                End If

            End Using

        Catch ex As Exception
            ' Any exception abandons the remaining due jobs for this run. Because the schedule
            ' matches only one minute, those jobs are not picked up again until their next
            ' scheduled time.
            EventLog.WriteEntry("An error has occurred executing the call 'ProcessDiscoveryJobs' - " & ex.Message & "&stacktrace=" & ex.StackTrace, EventLogEntryType.Error)
        End Try
    End Sub

End Class
