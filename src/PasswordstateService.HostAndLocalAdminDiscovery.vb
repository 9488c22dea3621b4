' Discovers hosts from Active Directory OUs and reconciles them with the Hosts table, and
' discovers local admin accounts on stored hosts, for each discovery job row passed in. For host
' jobs, QueryDiscoveryOUs feeds DiscoverHosts once per OU. The merged results are compared with
' QueryExistingHosts, and each host ends up added, retagged, set unmanaged or deleted, with
' HostInUse guarding deletion. For local admin jobs, a script template from
' QueryDiscoveryJobScript has its placeholders filled from the job row and is run once per host
' through QueryHostForLocalAdminAccountDiscovery. Both job types call UpdateJobStatus with an
' empty string at the start and an hh:mm:ss elapsed time at the end, and send a failure email from
' their catch block.
Imports System.Data.OleDb
Imports System.DirectoryServices
Imports System.Threading

Partial Public Class PasswordstateService
    Inherits System.ServiceProcess.ServiceBase

#Region "Host Discovery Routines"
    ''' <summary>
    ''' Runs host discovery for the job rows given. Hosts found in AD but missing from ExistingHosts
    ''' become "Host Added" rows. The job's own hosts that were not found are handled by
    ''' HostNotFound. Inserts happen only after both comparison loops, and only outside simulation
    ''' mode.
    ''' </summary>
    Public Sub ProcessHostsDiscoveryJob(ByVal DataTable As DataTable)
        Dim DiscoveryJobName As String = ""
        Dim DiscoveryDescription As String = ""
        Dim DiscoveryType As String = ""
        ' Kept as text and compared with the literal "True" below, so the column's string form
        ' decides whether tags are maintained.
        Dim PopulateTagWithOU As String = "False"
        Dim SimulationMode As Boolean = False
        ' 1 marks a missing host unmanaged. 2 deletes it unless HostInUse reports a reference. Any
        ' other value leaves missing hosts untouched.
        Dim HostNotFound As Integer = 0
        Dim DiscoveryJobID As Integer = 0
        Dim RemoteConnectionType As String = ""
        Dim RemoteConnectionPortNumber As String = ""

        ' Integer tick counts in milliseconds; their difference divided by 1000 gives the elapsed
        ' seconds used for the status string.
        Dim dtStartTime As Integer
        Dim lEndTime As Integer
        Dim lTimeDiff As Double
        Dim tTimeDiff As TimeSpan

        ' This table is replaced by each DiscoverHosts call. Merge below matches columns by name
        ' and adds any the target lacks.
        Dim DiscoveredHosts As New DataTable ' discovered from AD
        DiscoveredHosts = New DataTable
        DiscoveredHosts.Columns.Add("HostName")
        DiscoveredHosts.Columns.Add("OperatingSystem")
        DiscoveredHosts.Columns.Add("Tag")
        DiscoveredHosts.Columns.Add("HostType")

        ' Holds every host discovered across all OUs, including ones already stored; the
        ' comparison loops decide which are really new.
        Dim HostsToAddToPasswordstate As DataTable  ' after we compare Discovered hosts to existing ones
        HostsToAddToPasswordstate = New DataTable
        HostsToAddToPasswordstate.Columns.Add("HostName")
        HostsToAddToPasswordstate.Columns.Add("OperatingSystem")
        HostsToAddToPasswordstate.Columns.Add("Tag")
        HostsToAddToPasswordstate.Columns.Add("HostType")

        Dim ADOUs As New DataTable
        ADOUs = New DataTable
        ADOUs.Columns.Add("ADOU")
        ADOUs.Columns.Add("RecurseChildOUs")

        Dim ExistingHosts As New DataTable
        ExistingHosts = New DataTable
        ExistingHosts.Columns.Add("HostID")
        ExistingHosts.Columns.Add("HostName")
        ExistingHosts.Columns.Add("OperatingSystem")
        ExistingHosts.Columns.Add("Tag")
        ExistingHosts.Columns.Add("ADOU")
        ExistingHosts.Columns.Add("HostType")
        ExistingHosts.Columns.Add("DiscoveryJobID")
        ' Typed Boolean, but tested below through ToString() against "True".
        ExistingHosts.Columns.Add("Unmanaged").DataType = GetType(Boolean)

        ' One row per action, with Status "Host Added", "Host Set to Unmanaged" or "Host Deleted".
        ' The "Host Added" rows also serve as the work list for AddHost.
        Dim ExportResults As New DataTable ' to be exported via email
        ExportResults = New DataTable
        ExportResults.Columns.Add("HostName")
        ExportResults.Columns.Add("OperatingSystem")
        ExportResults.Columns.Add("Tag")
        ExportResults.Columns.Add("HostType")
        ExportResults.Columns.Add("Status")

        Try
            For Each dr As DataRow In DataTable.Rows
                dtStartTime = Environment.TickCount

                DiscoveryJobID = dr("DiscoveryJobID")

                ' An empty duration is passed when the job starts; the matching call after the
                ' loops passes the formatted elapsed time.
                UpdateJobStatus(DiscoveryJobID, "")

                PopulateTagWithOU = dr("PopulateTagWithOU").ToString()
                ' Direct conversion from the column; a DBNull here throws and is handled by the
                ' catch block, which sends the failure email.
                SimulationMode = dr("SimulationMode")
                RemoteConnectionType = dr("RemoteConnectionType").ToString()
                RemoteConnectionPortNumber = dr("RemoteConnectionPortNumber").ToString()
                DiscoveryJobName = dr("JobName").ToString()
                DiscoveryDescription = dr("JobDescription").ToString()
                DiscoveryType = dr("JobType").ToString()
                HostNotFound = dr("HostNotFound")

                ' DiscoverHosts is called once per OU row. If the job has no OUs, nothing is
                ' discovered, so every existing host of this job fails the lookup in the second
                ' loop and falls to the HostNotFound handling.
                ADOUs = QueryDiscoveryOUs(DiscoveryJobID)
                For Each ouRow As DataRow In ADOUs.Rows
                    DiscoveredHosts = DiscoverHosts(dr("FQDN").ToString(), ouRow("ADOU").ToString(), ouRow("RecurseChildOUs").ToString(), dr("OperatingSystems").ToString(), dr("LastLogon").ToString(), dr("PrivilegedAccountUserName").ToString(), dr("PrivilegedAccountPassword").ToString())
                    HostsToAddToPasswordstate.Merge(DiscoveredHosts)
                Next
                ' Releases only the table returned by the last DiscoverHosts call; the merged rows
                ' live on in HostsToAddToPasswordstate.
                DiscoveredHosts.Dispose()

                ' Loaded after discovery so both directions of the comparison use the same
                ' snapshot of stored hosts.
                ExistingHosts = QueryExistingHosts(DiscoveryJobID)

                ' this process will make sure we don't try to insert duplicate hosts into the Hosts table, as well as check to see if the Tag (ou) of the host has changed
                For Each row As DataRow In HostsToAddToPasswordstate.Rows
                    ' Only reports the host as new here; nothing is written to the database until
                    ' the AddHost pass after the loops.
                    If (Not QueryValueExistsInDataTable(ExistingHosts, "HostName", row("HostName").ToString())) Then
                        ExportResults.Rows.Add(row("HostName").ToString(), row("OperatingSystem").ToString(), row("Tag").ToString(), row("HostType").ToString(), "Host Added")
                    Else
                        ' Known hosts are retagged only when tags follow the OU and the job is not
                        ' in simulation mode.
                        If PopulateTagWithOU = "True" Then
                            If SimulationMode = False Then
                                CheckHostOUCorrect(row("HostName").ToString(), row("Tag").ToString(), ExistingHosts)
                            End If
                        End If
                    End If
                Next
                ' Reverse direction: stored hosts owned by this job that discovery no longer
                ' returned.
                For Each row As DataRow In ExistingHosts.Rows
                    ' The DiscoveryJobID column is untyped text, so this compares a string with an
                    ' Integer through implicit conversion, e.g. "12" = 12 is True.
                    If row("DiscoveryJobID") = DiscoveryJobID Then
                        If (Not QueryValueExistsInDataTable(HostsToAddToPasswordstate, "HostName", row("HostName").ToString())) Then
                            ' Hosts already unmanaged are skipped entirely, so they are neither
                            ' marked again nor deleted.
                            If row("Unmanaged").ToString() <> "True" Then
                                If HostNotFound = 1 Then
                                    SetHostToUnmanaged(row("HostID"), row("HostName"), DiscoveryJobName)
                                    ExportResults.Rows.Add(row("HostName").ToString(), row("OperatingSystem").ToString(), row("Tag").ToString(), row("HostType").ToString(), "Host Set to Unmanaged")
                                End If
                                If HostNotFound = 2 Then
                                    ' A host still referenced by passwords or reset tasks is left
                                    ' as it is, and no report row is added for it.
                                    If Not HostInUse(row("HostID")) Then
                                        DeleteHost(row("HostID"), row("HostName"), DiscoveryJobName)
                                        ExportResults.Rows.Add(row("HostName").ToString(), row("OperatingSystem").ToString(), row("Tag").ToString(), row("HostType").ToString(), "Host Deleted")
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
            Next
            ExportResults.AcceptChanges()

            ' Inserts run only after the comparison loops, so ExistingHosts and the report reflect
            ' the state before any host is added.
            If SimulationMode = False Then
                For Each row As DataRow In ExportResults.Rows
                    If row("Status") = "Host Added" Then
                        AddHost(row("HostName").ToString(), row("OperatingSystem").ToString(), row("Tag").ToString(), row("HostType").ToString(), PopulateTagWithOU, DiscoveryJobID, RemoteConnectionType, RemoteConnectionPortNumber)
                    End If
                Next
            End If

            ' The report is sent only when the class-level results flag is set; it receives the
            ' whole ExportResults table.
            If (boolDiscoveryJobResults = True) Then
                SendNewHostsEmailReport(ExportResults, DiscoveryJobID, DiscoveryJobName, DiscoveryDescription, DiscoveryType, SimulationMode)
            End If

            ExportResults.Dispose()
            ExistingHosts.Dispose()
            HostsToAddToPasswordstate.Dispose()
            ' This pause falls inside the timed span, because the end tick is read afterwards, so
            ' the recorded time includes about one extra second.
            Thread.Sleep(1000)  ' force us to sleep a little on a slower polling interval, hopefully to clean up memory and not chew up too much CPU


            Dim StrTotalTime As String = ""
            lEndTime = Environment.TickCount
            ' Example: 3,725,000 ms gives 3725 s, which formats as 01:02:05. TimeSpan.Hours runs
            ' 0–23, so a 25-hour run (90,000 s) formats as 01:00:00.
            lTimeDiff = ((lEndTime - dtStartTime) / 1000)
            tTimeDiff = TimeSpan.FromSeconds(lTimeDiff)
            StrTotalTime = tTimeDiff.Hours.ToString().PadLeft(2, "0"c) & ":" & tTimeDiff.Minutes.ToString().PadLeft(2, "0"c) & ":" & tTimeDiff.Seconds.ToString().PadLeft(2, "0"c)

            UpdateJobStatus(DiscoveryJobID, StrTotalTime)

        Catch ex As Exception
            ' The error is logged first, so it is recorded even if sending the email below fails.
            EventLog.WriteEntry("An error has occurred executing the call 'ProcessHostsDiscoveryJob' - " & ex.Message & "&stacktrace=" & ex.StackTrace, EventLogEntryType.Error)

            Dim ErrorSentence As String = ""
            Thread.Sleep(1000)  ' force us to sleep a little on a slower polling interval, hopefully to clean up memory and not chew up too much CPU

            Dim EndTimeString As String = ""
            Dim lEndTime1 As Integer = Environment.TickCount
            Dim lTimeDiff1 As Double = ((lEndTime1 - dtStartTime) / 1000)
            Dim tTimeDiff1 As TimeSpan = TimeSpan.FromSeconds(lTimeDiff1)
            EndTimeString = tTimeDiff1.Hours.ToString().PadLeft(2, "0"c) & ":" & tTimeDiff1.Minutes.ToString().PadLeft(2, "0"c) & ":" & tTimeDiff1.Seconds.ToString().PadLeft(2, "0"c)

            ' A bind failure with an "operations error" message is replaced by a hint about a
            ' wrong OU. Both texts must match, so other bind errors pass through with their own
            ' message.
            If ex.Message.ToString().Contains("operations error occurred") And ex.StackTrace.ToString().Contains("System.DirectoryServices.DirectoryEntry.Bind") Then
                SendFailedDiscoveryEmail(DiscoveryJobID, EndTimeString, DiscoveryJobName, DiscoveryDescription, DiscoveryType, "It appears an OU you have specified for the Discovery Job may be incorrect.", SimulationMode)
            Else
                SendFailedDiscoveryEmail(DiscoveryJobID, EndTimeString, DiscoveryJobName, DiscoveryDescription, DiscoveryType, ex.Message.ToString(), SimulationMode)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Sets the Unmanaged flag on one host, then writes an audit entry naming the host and the job.
    ''' </summary>
    Public Sub SetHostToUnmanaged(ByVal HostID As String, ByVal HostName As String, ByVal DiscoveryJob As String)
        Dim strSQL As String = ""
        Dim intResult As Integer = 0

        Using sqlConnection1 As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
            ' Only the ? placeholder carries the value; OleDb binds parameters by position, not by
            ' name.
            strSQL = "UPDATE [Hosts] SET Unmanaged = 1 WHERE (HostID = ?)"

            Dim objCommand1 As New OleDbCommand(strSQL, sqlConnection1)
            objCommand1.Parameters.AddWithValue("HostID", HostID)
            sqlConnection1.Open()
            intResult = objCommand1.ExecuteNonQuery()
            sqlConnection1.Close()
            objCommand1.Dispose()

            AddAuditing("Host Updated", "The Passwordstate Windows Service marked the Host called '" & HostName & "' as Unmanaged, due to the host no longer being found in any specified OU's for the Discovery Job '" & DiscoveryJob & "'.", 0, 0, HostID)
        End Using
    End Sub

    ''' <summary>
    ''' Removes the host's audit rows and then the host row through CommonDeleteRoutine, then
    ''' records the deletion. The new audit entry is written last so the Auditing delete above
    ''' cannot remove it.
    ''' </summary>
    Public Sub DeleteHost(ByVal HostID As String, ByVal HostName As String, ByVal DiscoveryJob As String)
        Dim strSQL As String = ""
        Dim intResult As Integer = 0

        CommonDeleteRoutine("Auditing", "HostID", HostID)
        CommonDeleteRoutine("Hosts", "HostID", HostID)

        AddAuditing("Host Deleted", "The Passwordstate Windows Service deleted the Host called '" & HostName & "', due to the host no longer being found in any specified OU's for the Discovery Job '" & DiscoveryJob & "'.", 0, 0, HostID)
    End Sub

    ''' <summary>
    ''' Returns True if the host ID appears in Passwords, ResetTasks or ResetTasksQueue. All three
    ''' queries run on separate connections even after a hit. Callers pass a text column value,
    ''' which is converted to Integer; non-numeric text throws.
    ''' </summary>
    Public Function HostInUse(ByVal HostID As Integer) As Boolean
        Dim boolHostInUse As Boolean = False
        Dim strSQL As String = ""

        Using sqlConnection1 As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
            strSQL = "SELECT HostID FROM [Passwords] WHERE HostID = ?"
            Dim objCommand1 As New OleDbCommand(strSQL, sqlConnection1)
            objCommand1.Parameters.AddWithValue("HostID", HostID)
            sqlConnection1.Open()
            Dim result As OleDbDataReader = objCommand1.ExecuteReader()
            If result.HasRows Then
                boolHostInUse = True
            End If
        End Using

        Using sqlConnection1 As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
            strSQL = "SELECT HostID FROM [ResetTasks] WHERE HostID = ?"
            Dim objCommand1 As New OleDbCommand(strSQL, sqlConnection1)
            objCommand1.Parameters.AddWithValue("HostID", HostID)
            sqlConnection1.Open()
            Dim result As OleDbDataReader = objCommand1.ExecuteReader()
            If result.HasRows Then
                boolHostInUse = True
            End If
        End Using

        Using sqlConnection1 As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
            strSQL = "SELECT HostID FROM [ResetTasksQueue] WHERE HostID = ?"
            Dim objCommand1 As New OleDbCommand(strSQL, sqlConnection1)
            objCommand1.Parameters.AddWithValue("HostID", HostID)
            sqlConnection1.Open()
            Dim result As OleDbDataReader = objCommand1.ExecuteReader()
            If result.HasRows Then
                boolHostInUse = True
            End If
        End Using

        Return boolHostInUse
    End Function

    ''' <summary>
    ''' Finds the stored row with the discovered host name and updates its Tag only when it differs,
    ''' so unchanged hosts cause no database write.
    ''' </summary>
    Public Sub CheckHostOUCorrect(ByVal DiscoveredHostName As String, ByVal Tag As String, ByVal ExistingHosts As DataTable)
        Dim strSQL As String = ""
        Dim intReturn As Integer = 0

        For Each row As DataRow In ExistingHosts.Rows
            ' VB string comparison here is case-sensitive under the default Option Compare Binary,
            ' so "HOST1" does not match "host1".
            If DiscoveredHostName = row("HostName") Then
                If Tag <> row("Tag") Then
                    Using sqlConnection1 As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
                        strSQL = "UPDATE [Hosts] SET Tag = ? WHERE (HostID = ?)"

                        Dim objCommand1 As New OleDbCommand(strSQL, sqlConnection1)
                        ' Parameters must be added in the order of the ? placeholders, Tag first
                        ' and HostID second, because OleDb binds by position.
                        objCommand1.Parameters.AddWithValue("Tag", Tag)
                        objCommand1.Parameters.AddWithValue("HostID", row("HostID"))
                        sqlConnection1.Open()
                        intReturn = objCommand1.ExecuteNonQuery()
                        sqlConnection1.Close()
                        objCommand1.Dispose()
                    End Using
                End If

            End If
        Next
    End Sub

    ''' <summary>
    ''' Overwrites a host's Tag with a "No longer found in" message built from ADOU.
    ''' </summary>
    Public Sub SetHostOUTagToNotFound(ByVal HostID As String, ByVal Tag As String, ByVal ADOU As String)
        Dim strSQL As String = ""
        Dim intResult As Integer = 0

        Using sqlConnection1 As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
            strSQL = "UPDATE [Hosts] SET Tag = ? WHERE (HostID = ?)"

            Dim objCommand1 As New OleDbCommand(strSQL, sqlConnection1)
            ' Left caps the value at 1000 characters; the prefix with its trailing space is 19
            ' characters, so any ADOU longer than 981 characters is cut.
            objCommand1.Parameters.AddWithValue("Tag", Left("No longer found in " & ADOU, 1000))
            objCommand1.Parameters.AddWithValue("HostID", HostID)
            sqlConnection1.Open()
            intResult = objCommand1.ExecuteNonQuery()
            sqlConnection1.Close()
            objCommand1.Dispose()
        End Using
    End Sub

    ''' <summary>
    ''' Returns every OU row configured for the job, with both columns as text; the result is an
    ''' empty table when none exist.
    ''' </summary>
    Public Function QueryDiscoveryOUs(ByVal DiscoveryJobID As String) As DataTable
        Dim objANDOU As OleDbDataReader
        Dim ANDOUCommand As OleDbCommand
        Dim strSQL As String = ""
        Dim strOU As String = ""
        Dim intDocumentTemplateID As Integer = 0

        Dim DataTable1 As New DataTable
        DataTable1 = New DataTable
        DataTable1.Columns.Add("ADOU")
        DataTable1.Columns.Add("RecurseChildOUs")

        Using sqlConnection1 As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)

            Dim objCommand1 As New OleDbCommand(strSQL, sqlConnection1)
            sqlConnection1.Open()
            strSQL = "SELECT ADOU, RecurseChildOUs "
            strSQL = strSQL & "FROM [DiscoveryOUs] "
            strSQL = strSQL & "WHERE (DiscoveryJobID = ?)"

            ANDOUCommand = New OleDbCommand(strSQL, sqlConnection1)
            ANDOUCommand.Parameters.AddWithValue("DiscoveryJobID", DiscoveryJobID)
            ' Each row read is copied into the DataTable, so the reader and connection can be
            ' released before returning.
            objANDOU = ANDOUCommand.ExecuteReader()
            If objANDOU.HasRows = True Then
                Do While objANDOU.Read()
                    DataTable1.Rows.Add(objANDOU("ADOU").ToString(), objANDOU("RecurseChildOUs").ToString())
                Loop
            End If
            objANDOU.Dispose()
            ANDOUCommand.Dispose()
            sqlConnection1.Dispose()
        End Using
        Return DataTable1
    End Function

    Public Function QueryChildOUs(ByVal FQDN As String, ByVal OU As String) As DataTable
        Dim dt As New DataTable
        dt = New DataTable
        dt.Columns.Add("ADOU")

        Dim strLDAPPath As String = "LDAP://" & FQDN
        Dim connection As New DirectoryEntry(strLDAPPath & "/" & OU)

        Using searcher As New DirectorySearcher(connection)
            searcher.Filter = "(objectClass=organizationalUnit)"
            searcher.SizeLimit = Int32.MaxValue
            ' A nonzero PageSize turns on paged searching, so FindAll keeps fetching pages beyond
            ' a single server response.
            searcher.PageSize = Int32.MaxValue

            Using allResults As SearchResultCollection = searcher.FindAll()
                For Each result In allResults
                    Dim strOU As String = result.GetDirectoryEntry.Path
                    strOU = strOU.Replace(strLDAPPath & "/", "")
                    dt.Rows.Add(strOU)
                Next
            End Using
        End Using

        connection.Dispose()

        Return dt
    End Function

#End Region

#Region "Local Admin Accounts Discovery Job Routines"
    ''' <summary>
    ''' Runs local admin discovery for each job row. It selects hosts by filter and operating
    ''' system, fills the discovery script template with the job's credentials and account filters,
    ''' and runs it per host. Per-host results are collected into an email report. A PasswordListID
    ''' of 0 aborts the job through the catch block.
    ''' </summary>
    Public Sub ProcessLocalAdminAccountsDiscoveryJob(ByVal DataTable As DataTable)
        Dim DiscoveryJobName As String = ""
        Dim DiscoveryDescription As String = ""
        Dim DiscoveryType As String = ""
        Dim strPasswordListID As String = ""
        Dim strPasswordResetScriptName As String = ""
        Dim dtStartTime As Integer = 0
        Dim boolSimulationMode As Boolean = False
        Dim DiscoveryJobID As Integer = 0

        Dim HostsToProcess As New DataTable
        HostsToProcess = New DataTable
        HostsToProcess.Columns.Add("HostID").DataType = GetType(Integer)
        HostsToProcess.Columns.Add("HostName")
        HostsToProcess.Columns.Add("OperatingSystem")

        Dim LocalAccountsDiscovered As New DataTable
        LocalAccountsDiscovered = New DataTable
        LocalAccountsDiscovered.Columns.Add("HostName")
        LocalAccountsDiscovered.Columns.Add("UserName")
        LocalAccountsDiscovered.Columns.Add("Results")

        Dim LocalAccountsForEmailReport As New DataTable
        LocalAccountsForEmailReport = New DataTable
        LocalAccountsForEmailReport.Columns.Add("HostName")
        LocalAccountsForEmailReport.Columns.Add("UserName")
        LocalAccountsForEmailReport.Columns.Add("Results")

        ' Looked up once, before the job loop, and shared by every job; GetValidationScriptID
        ' returns 0 when no inbuilt script has that name.
        Dim PasswordValidationScriptID As Integer = GetValidationScriptID("Validate Password for Windows Account", True)

        Try
            For Each dr As DataRow In DataTable.Rows
                dtStartTime = Environment.TickCount
                DiscoveryJobID = dr("DiscoveryJobID")
                boolSimulationMode = dr("SimulationMode")

                UpdateJobStatus(DiscoveryJobID, "")

                strPasswordListID = dr("PasswordListID")

                strPasswordResetScriptName = QueryPasswordResetScriptName(dr("WindowsAccountsScriptID"))

                HostsToProcess = QueryHostsToProcess(dr("HostsFilter").ToString(), dr("OperatingSystems").ToString())
                DiscoveryJobName = dr("JobName").ToString()
                DiscoveryDescription = dr("JobDescription").ToString()
                DiscoveryType = dr("JobType").ToString()

                ' A deleted list is signalled by throwing an exception with a marker message,
                ' which the catch block recognises by its text. The host query above has already
                ' run by this point.
                If dr("PasswordListID").ToString() = "0" Then
                    Throw New Exception("Password List Deleted")
                End If

                ' If we don't have any hosts to process, we skip the discovery below.
                If HostsToProcess.Rows.Count > 0 Then
                    ' Placeholders are replaced with VB's case-sensitive Replace, so a template
                    ' token must match exactly, e.g. "[OpenTimeout]". The values are inserted
                    ' verbatim.
                    Dim LocalAdminDiscoveryScript As String = QueryDiscoveryJobScript("Discover Local Admin Accounts")
                    LocalAdminDiscoveryScript = Replace(LocalAdminDiscoveryScript, "[PrivilegedAccountUserName]", dr("PrivilegedAccountUserName").ToString())
                    LocalAdminDiscoveryScript = Replace(LocalAdminDiscoveryScript, "[PrivilegedAccountPassword]", dr("PrivilegedAccountPassword").ToString())
                    LocalAdminDiscoveryScript = Replace(LocalAdminDiscoveryScript, "[AccountsToDiscover]", dr("AccountsToDiscover").ToString())
                    LocalAdminDiscoveryScript = Replace(LocalAdminDiscoveryScript, "[AccountsToExclude]", dr("AccountsToExclude").ToString())
                    LocalAdminDiscoveryScript = Replace(LocalAdminDiscoveryScript, "[OpenTimeout]", OpenTimeout)
                    LocalAdminDiscoveryScript = Replace(LocalAdminDiscoveryScript, "[OperationTimeout]", OperationTimeout)

                    For Each Row As DataRow In HostsToProcess.Rows
                        ' Each call receives the filled script plus the job's list, schedule,
                        ' reset and check-out settings, and returns rows of HostName, UserName and
                        ' Results.
                        LocalAccountsDiscovered = QueryHostForLocalAdminAccountDiscovery(Row("HostID").ToString(), Row("HostName").ToString(), Row("OperatingSystem").ToString(), LocalAdminDiscoveryScript, dr("PasswordListID").ToString(), dr("InitialPassword").ToString(), dr("WindowsAccountsScriptID").ToString(), dr("PasswordList").ToString(), dr("EnablePasswordResetSchedule").ToString(), dr("PasswordResetSchedule").ToString(), dr("AddDaysToExpiryDate").ToString(), dr("WindowsAccountTypeID").ToString(), strPasswordResetScriptName, dr("TreePath").ToString(), dr("Title").ToString(), dr("Description").ToString(), boolSimulationMode, dr("PrivilegedAccountID"), dr("PasswordResetEnabled"), dr("RequiresCheckOut"), dr("ChangeOnCheckin"), dr("CheckInSchedule"), PasswordValidationScriptID, dr("PasswordGeneratorID"), dr("GenRandomPassword"), dr("ResetPassword"))
                        ' Results from every host are copied into the report table, so one email
                        ' covers the whole job.
                        For Each r As DataRow In LocalAccountsDiscovered.Rows
                            LocalAccountsForEmailReport.Rows.Add(r("HostName").ToString(), r("UserName").ToString(), r("Results").ToString())
                        Next
                    Next
                End If


                If boolDiscoveryJobResults = True Then
                    SendDiscoveryResultsReport(LocalAccountsForEmailReport, DiscoveryJobID, DiscoveryJobName, DiscoveryDescription, DiscoveryType, boolSimulationMode)
                End If

                LocalAccountsDiscovered.Dispose()
                LocalAccountsForEmailReport.Dispose()

                Dim StrTotalTime As String = ""
                Dim lEndTime As Integer = Environment.TickCount
                Dim lTimeDiff As Double = ((lEndTime - dtStartTime) / 1000)
                Dim tTimeDiff As TimeSpan = TimeSpan.FromSeconds(lTimeDiff)
                StrTotalTime = tTimeDiff.Hours.ToString().PadLeft(2, "0"c) & ":" & tTimeDiff.Minutes.ToString().PadLeft(2, "0"c) & ":" & tTimeDiff.Seconds.ToString().PadLeft(2, "0"c)

                UpdateJobStatus(DiscoveryJobID, StrTotalTime)

            Next

        Catch ex As Exception
            Dim ErrorMessage As String = ""
            ' The exception text decides which explanation is logged and emailed. A
            ' System.Management.Automation failure gets a setup hint, the marker thrown above gets
            ' the deleted-list message, and anything else passes its message and stack trace
            ' through.
            If ex.Message.ToString().Contains("System.Management.Automation") Then
                ErrorMessage = "An error has occurred in the Passwordstate Windows Service trying to perform a Password Reset. It appears you may not have PowerShell 3.0 installed on your Passwordstate web server. Please install this and then restart the Passwordstate Windows Service. Also, please refer to the document 'Password_Discovery_Reset_and_Validation_Requirements.pdf' for remote host system requirements as well."
                EventLog.WriteEntry("Error executing 'ProcessLocalAdminAccountsDiscoveryJob' - " & ErrorMessage, EventLogEntryType.Error)
            Else
                If ex.Message.ToString().Contains("Password List Deleted") Then
                    ErrorMessage = "An error has occurred in the Passwordstate Windows Service executing the method 'ProcessDependenciesDiscoveryJob'. Error = It appears the Password List previously associated with this Discovery Job has now been deleted."
                    EventLog.WriteEntry("Error executing 'ProcessDependenciesDiscoveryJob' - " & ErrorMessage, EventLogEntryType.Error)
                Else
                    ErrorMessage = "An error has occurred in the Passwordstate Windows Service executing the method 'ProcessLocalAdminAccountsDiscoveryJob'. Error = " & ex.Message.ToString() & "&stacktrace=" & ex.StackTrace
                    EventLog.WriteEntry("Error executing 'ProcessLocalAdminAccountsDiscoveryJob' - " & ErrorMessage, EventLogEntryType.Error)
                End If
            End If

            Thread.Sleep(1000)  ' force us to sleep a little on a slower polling interval, hopefully to clean up memory and not chew up too much CPU

            Dim EndTimeString As String = ""
            Dim lEndTime1 As Integer = Environment.TickCount
            ' Elapsed time is measured from the start of the job row that failed, including the
            ' one-second pause above.
            Dim lTimeDiff1 As Double = ((lEndTime1 - dtStartTime) / 1000)
            Dim tTimeDiff1 As TimeSpan = TimeSpan.FromSeconds(lTimeDiff1)
            EndTimeString = tTimeDiff1.Hours.ToString().PadLeft(2, "0"c) & ":" & tTimeDiff1.Minutes.ToString().PadLeft(2, "0"c) & ":" & tTimeDiff1.Seconds.ToString().PadLeft(2, "0"c)

            SendFailedDiscoveryEmail(DiscoveryJobID, EndTimeString, DiscoveryJobName, DiscoveryDescription, DiscoveryType, ErrorMessage, boolSimulationMode)
        End Try
    End Sub
#End Region

#Region "Support Methods"
    ''' <summary>
    ''' Returns the ScriptID from ValidationScripts matching the name and inbuilt flag, or 0 when
    ''' none matches. If several rows match, the loop leaves the last one read.
    ''' </summary>
    Public Function GetValidationScriptID(ByVal ScriptName As String, ByVal Inbuilt As Boolean) As Integer
        Dim objScriptID As OleDbDataReader
        Dim ScriptCommand As OleDbCommand
        Dim strSQL As String = ""
        Dim strGetResetSchedule As String = ""
        Dim intScriptID As Integer = 0

        Using sqlConnection1 As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
            sqlConnection1.Open()
            strGetResetSchedule = "SELECT ScriptID "
            strGetResetSchedule = strGetResetSchedule & "FROM [ValidationScripts] "
            If Inbuilt Then
                strGetResetSchedule = strGetResetSchedule & "WHERE (ScriptName = ?) AND (Inbuilt = 1)"
            Else
                strGetResetSchedule = strGetResetSchedule & "WHERE (ScriptName = ?) AND (Inbuilt = 0)"
            End If

            ' The Inbuilt filter is fixed in the SQL text, so only ScriptName is bound as a
            ' parameter.
            ScriptCommand = New OleDbCommand(strGetResetSchedule, sqlConnection1)
            ScriptCommand.Parameters.AddWithValue("ScriptName", ScriptName)
            objScriptID = ScriptCommand.ExecuteReader()
            If objScriptID.HasRows = True Then
                Do While objScriptID.Read()
                    intScriptID = objScriptID("ScriptID")
                Loop
            End If
            ' Returning inside the Using block still disposes the connection, which also closes
            ' the open reader.
            Return intScriptID
        End Using
    End Function

    ''' <summary>
    ''' Same lookup as GetValidationScriptID but against the Scripts table: 0 when nothing matches,
    ''' and the last row's ID when several do.
    ''' </summary>
    Public Function GetScriptID(ByVal ScriptName As String, ByVal Inbuilt As Boolean) As Integer
        Dim objScriptID As OleDbDataReader
        Dim ScriptCommand As OleDbCommand
        Dim strSQL As String = ""
        Dim strGetResetSchedule As String = ""
        Dim intScriptID As Integer = 0

        Using sqlConnection1 As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
            sqlConnection1.Open()
            strGetResetSchedule = "SELECT ScriptID "
            strGetResetSchedule = strGetResetSchedule & "FROM [Scripts] "
            If Inbuilt Then
                strGetResetSchedule = strGetResetSchedule & "WHERE (ScriptName = ?) AND (Inbuilt = 1)"
            Else
                strGetResetSchedule = strGetResetSchedule & "WHERE (ScriptName = ?) AND (Inbuilt = 0)"
            End If

            ScriptCommand = New OleDbCommand(strGetResetSchedule, sqlConnection1)
            ScriptCommand.Parameters.AddWithValue("ScriptName", ScriptName)
            objScriptID = ScriptCommand.ExecuteReader()
            If objScriptID.HasRows = True Then
                Do While objScriptID.Read()
                    intScriptID = objScriptID("ScriptID")
                Loop
            End If
            Return intScriptID
        End Using
    End Function
#End Region

End Class
