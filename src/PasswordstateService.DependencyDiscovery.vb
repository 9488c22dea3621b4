' Runs scheduled account-dependency discovery jobs and the password-reset timer. For each job row,
' ProcessDependenciesDiscoveryJob fills a PowerShell discovery script with the job's privileged
' credentials and timeouts. It runs that script against each selected host through
' QueryHostForDependencyDiscovery and collects the per-host result rows for an optional report
' email. QueryHostForDependencyDiscovery classifies each discovered account as local Windows or
' Active Directory. It then uses DependencyExistsForHost, QueryExistingDependencyPassword and
' QueryPasswordDetails to report a conflict, link a stored password, or create a new one, and adds
' reset tasks only outside simulation mode. Failures go to the event log and to a failure email.
Imports System.ServiceProcess
Imports System.Threading
Imports System.Data.OleDb
Imports System.Timers
Imports Moserware.Security.Cryptography
Imports System.Security.Cryptography
Imports System.IO
Imports System.Diagnostics
Imports System.Runtime.InteropServices
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports System.DirectoryServices
Imports System.DirectoryServices.AccountManagement
Imports System.Runtime.InteropServices.Marshal
Imports Newtonsoft.Json
Imports System.Linq

Partial Public Class PasswordstateService
    Inherits System.ServiceProcess.ServiceBase


    #Region "Scheduled Dependencies Discovery Methods"

    ''' <summary>
    ''' Each row of DataTable is one discovery job, and the columns read below must exist in it.
    ''' Jobs run in row order. The single Try wraps the whole loop, so an exception in one job skips
    ''' every later job in the same call, and the failure email describes the job that was in
    ''' progress.
    ''' </summary>
    Public Sub ProcessDependenciesDiscoveryJob(ByVal DataTable As DataTable)
        Dim DiscoveryJobName As String = ""
        Dim DiscoveryJobDescription As String = ""
        Dim DiscoveryJobType As String = ""
        Dim strPasswordListID As String = ""
        Dim intStartTime As Integer = 0
        Dim boolSimulationMode As Boolean = False
        Dim ADValidateScriptID As Integer = 0
        Dim WindowsValidateScriptID As Integer = 0
        Dim ResetScriptID As Integer = 0
        Dim DiscoveryJobID As Integer = 0

        ' The columns defined here are only a starting shape; each job replaces the table with
        ' whatever QueryHostsToProcess returns, which must supply HostID, HostName and
        ' OperatingSystem.
        Dim HostsToProcess As DataTable = New DataTable()
        HostsToProcess = New DataTable()
        HostsToProcess.Columns.Add("HostID").DataType = GetType(Integer)
        HostsToProcess.Columns.Add("HostName")
        HostsToProcess.Columns.Add("OperatingSystem")

        ' Holds the rows for one host only: each host's call to QueryHostForDependencyDiscovery
        ' replaces it, so its rows are copied into EmailResultsTable before the next host is
        ' processed.
        Dim ResultsTable As DataTable = New DataTable()
        ResultsTable = New DataTable()
        ResultsTable.Columns.Add("HostName")
        ResultsTable.Columns.Add("DependencyType")
        ResultsTable.Columns.Add("DependencyName")
        ResultsTable.Columns.Add("UserName")
        ResultsTable.Columns.Add("Results")

        ' Created once, before the job loop, and fed by every host of the job; this is the table
        ' handed to the report email.
        Dim EmailResultsTable As DataTable = New DataTable()
        EmailResultsTable = New DataTable()
        EmailResultsTable.Columns.Add("HostName")
        EmailResultsTable.Columns.Add("DependencyType")
        EmailResultsTable.Columns.Add("DependencyName")
        EmailResultsTable.Columns.Add("UserName")
        EmailResultsTable.Columns.Add("Results")

        ' These script IDs are looked up once per call and shared by every job and host. They are
        ' passed on as the reset script and the two validation scripts for newly created password
        ' records.
        ADValidateScriptID = GetValidationScriptID("Validate Password for Active Directory Account", True)
        WindowsValidateScriptID = GetValidationScriptID("Validate Password for Windows Account", True)
        ResetScriptID = GetScriptID("Reset Windows Password", True)

        Try

            For Each DataRow As DataRow In DataTable.Rows

                ' The start tick is taken per job, so both the success and the failure durations
                ' measure only the current job.
                intStartTime = Environment.TickCount
                DiscoveryJobID = DataRow.Item("DiscoveryJobID")

                UpdateJobStatus(DiscoveryJobID, "")  ' So we can see the next run time in the UI

                strPasswordListID = DataRow.Item("PasswordListID")
                boolSimulationMode = DataRow.Item("SimulationMode")

                ' The hosts filter and the operating-system list come from the job row as text and
                ' are interpreted by QueryHostsToProcess.
                HostsToProcess = QueryHostsToProcess(DataRow.Item("HostsFilter").ToString(), DataRow.Item("OperatingSystems").ToString())
                DiscoveryJobName = DataRow.Item("JobName").ToString()
                DiscoveryJobDescription = DataRow.Item("JobDescription").ToString()
                DiscoveryJobType = DataRow.Item("JobType").ToString()

                ' A list ID of "0" marks a job whose password list is gone. The exception text
                ' must stay exactly "Password List Deleted", because the Catch block recognises
                ' this case by searching the message for that string.
                If DataRow.Item("PasswordListID").ToString() = "0" Then
                    Throw New System.Exception("Password List Deleted")
                End If

                ' With no matching hosts, the discovery script is never built or run, but the
                ' report and the duration update below still happen.
                If HostsToProcess.Rows.Count > 0 Then

                    ' Placeholders shared by all hosts are filled once per job. [HostName] is left
                    ' in place so that QueryHostForDependencyDiscovery can fill it separately for
                    ' each host.
                    Dim DiscoveryScript As String = QueryDiscoveryJobScript("Discover Account Dependencies")
                    DiscoveryScript = Replace(DiscoveryScript, "[PrivilegedAccountUserName]", DataRow.Item("PrivilegedAccountUserName").ToString())
                    DiscoveryScript = Replace(DiscoveryScript, "[PrivilegedAccountPassword]", DataRow.Item("PrivilegedAccountPassword").ToString())
                    DiscoveryScript = Replace(DiscoveryScript, "[Dependencies]", DataRow.Item("DiscoverDependencies").ToString())
                    DiscoveryScript = Replace(DiscoveryScript, "[OpenTimeout]", OpenTimeout)
                    DiscoveryScript = Replace(DiscoveryScript, "[OperationTimeout]", OperationTimeout)

                    ' Every job-level setting is passed to each host as plain text or values, and
                    ' the callee converts the text with CInt or CBool where it needs numbers or
                    ' flags.
                    For Each HostRow As DataRow In HostsToProcess.Rows
                        ResultsTable = QueryHostForDependencyDiscovery(HostRow.Item("HostID").ToString(), HostRow.Item("HostName").ToString(), HostRow.Item("OperatingSystem").ToString(), DiscoveryScript, DataRow.Item("PasswordListID").ToString(), DataRow.Item("InitialPassword").ToString(), DataRow.Item("WindowsServicesScriptID").ToString(), DataRow.Item("IISAppPoolsScriptID").ToString(), DataRow.Item("ScheduledTasksScriptID").ToString(), DataRow.Item("PasswordList").ToString(), DataRow.Item("EnablePasswordResetSchedule").ToString(), DataRow.Item("PasswordResetSchedule").ToString(), DataRow.Item("AddDaysToExpiryDate").ToString(), DataRow.Item("TreePath").ToString(), DataRow.Item("Title").ToString(), DataRow.Item("Description").ToString(), boolSimulationMode, DataRow.Item("PrivilegedAccountID"), ResetScriptID, ADValidateScriptID, WindowsValidateScriptID, DataRow.Item("PasswordResetEnabled"), DataRow.Item("RequiresCheckOut"), DataRow.Item("ChangeOnCheckin"), DataRow.Item("CheckInSchedule"), DataRow.Item("WindowsAccountTypeID").ToString(), DataRow.Item("ADAccountTypeID").ToString(), DataRow.Item("ADDomainID").ToString(), DataRow.Item("ADDomainNetBIOS").ToString(), DataRow.Item("FQDN").ToString())

                        ' Copying is needed because the next host replaces ResultsTable, which
                        ' would otherwise lose this host's rows.
                        For Each EmailRow As DataRow In ResultsTable.Rows
                            EmailResultsTable.Rows.Add(EmailRow.Item("HostName").ToString(), EmailRow.Item("DependencyType").ToString(), EmailRow.Item("DependencyName").ToString(), EmailRow.Item("UserName").ToString(), EmailRow.Item("Results").ToString())
                        Next
                    Next

                End If

                ' The report depends only on the boolDiscoveryJobResults field, so it is sent even
                ' when no hosts matched and the table has no rows.
                If boolDiscoveryJobResults = True Then
                    SendDiscoveryResultsReport(EmailResultsTable, DiscoveryJobID, DiscoveryJobName, DiscoveryJobDescription, DiscoveryJobType, boolSimulationMode)
                End If

                ResultsTable.Dispose()
                EmailResultsTable.Dispose()

                ' Worked example: 3,725,000 ms elapsed gives 3725 s, which formats as 01:02:05.
                ' Only the Hours component is shown, so whole days are dropped; 90,000 s (one day
                ' and one hour) formats as 01:00:00.
                Dim strDuration As String = ""
                Dim intStopTime As Integer = Environment.TickCount
                Dim intElapsedTime As Double = (intStopTime - intStartTime) / 1000
                Dim t As TimeSpan = TimeSpan.FromSeconds(intElapsedTime)
                strDuration = t.Hours.ToString().PadLeft(2, "0"c) + ":" + t.Minutes.ToString().PadLeft(2, "0"c) + ":" + t.Seconds.ToString().PadLeft(2, "0"c)

                UpdateJobStatus(DiscoveryJobID, strDuration)  ' Now also update the duration to complete this job, so we can see it in the UI

            Next

        Catch ex As System.Exception

            ' The tables are released here as well, because an exception skips the Dispose calls
            ' in the loop.
            ResultsTable.Dispose()
            EmailResultsTable.Dispose()

            Dim strExceptionError As String = ""
            ' The error is classified by message text into three cases. The first is a message
            ' naming the PowerShell automation assembly. The second is the deleted-list exception
            ' thrown above. The third is any other error, whose message is reported with its stack
            ' trace appended after "&stacktrace=".
            If ex.Message.ToString().Contains("System.Management.Automation") Then
                strExceptionError = "An error has occurred in the Passwordstate Windows Service trying to perform a Password Reset. It appears you may not have PowerShell 3.0 installed on your Passwordstate web server. Please install this and then restart the Passwordstate Windows Service. Also, please refer to the document 'Password_Discovery_Reset_and_Validation_Requirements.pdf' for remote host system requirements as well."
                EventLog.WriteEntry("Error executing 'ProcessDependenciesDiscoveryJob' - " + strExceptionError, EventLogEntryType.Error)
            Else
                If ex.Message.ToString().Contains("Password List Deleted") Then
                    strExceptionError = "An error has occurred in the Passwordstate Windows Service executing the method 'ProcessDependenciesDiscoveryJob'. Error = It appears the Password List previously associated with this Discovery Job has now been deleted."
                    EventLog.WriteEntry("Error executing 'ProcessDependenciesDiscoveryJob' - " + strExceptionError, EventLogEntryType.Error)
                Else
                    strExceptionError = "An error has occurred in the Passwordstate Windows Service executing the method 'ProcessDependenciesDiscoveryJob'. Error = " + ex.Message.ToString() + "&stacktrace=" + ex.StackTrace
                    EventLog.WriteEntry("Error executing 'ProcessDependenciesDiscoveryJob' - " + strExceptionError, EventLogEntryType.Error)
                End If
            End If
            Thread.Sleep(1000)  ' This is to prevent runaway emails being sent to a mail server

            ' The duration runs from the start tick of the job that failed. If the very first row
            ' fails before its start tick is set, the start value is 0.
            Dim strDuration As String = ""
            Dim intStopTime As Integer = Environment.TickCount
            Dim intElapsedTime As Double = (intStopTime - intStartTime) / 1000
            Dim ts As TimeSpan = TimeSpan.FromSeconds(intElapsedTime)
            strDuration = ts.Hours.ToString().PadLeft(2, "0"c) + ":" + ts.Minutes.ToString().PadLeft(2, "0"c) + ":" + ts.Seconds.ToString().PadLeft(2, "0"c)

            ' DiscoveryJobID, the job name, description, type and simulation flag hold whatever
            ' the failing job had assigned before the exception. Fields not yet read for that job
            ' keep the previous job's values.
            SendFailedDiscoveryEmail(DiscoveryJobID, strDuration, DiscoveryJobName, DiscoveryJobDescription, DiscoveryJobType, strExceptionError, boolSimulationMode)

        End Try

    End Sub


    ''' <summary>
    ''' Runs the prepared discovery script against one host and returns a table with one row for
    ''' each outcome to report. Outcomes can be a script failure, a conflicting dependency, a link
    ''' to a stored password, or a new password. Accounts that cannot be classified produce no row
    ''' at all.
    ''' </summary>
    Public Function QueryHostForDependencyDiscovery(HostID As String, HostName As String, OperatingSystem As String, Script As String, PasswordListID As String, InitialPassword As String, WindowsServicesScriptID As String, IISAppPoolsScriptID As String, ScheduledTasksScriptID As String, PasswordList As String, EnablePasswordResetSchedule As String, PasswordResetSchedule As String, AddDaysToExpiryDate As String, TreePath As String, Title As String, Description As String, SimulationMode As Boolean, PrivilegedAccountID As Integer, ScriptID As String, ADValidationScriptID As String, WindowsValidationScriptID As String, PasswordResetEnabled As Boolean, RequiresCheckOut As Boolean, ChangeOnCheckin As Boolean, CheckInSchedule As String, WindowsAccountTypeID As String, ADAccountTypeID As String, ADDomainID As String, ADDomainNetBIOS As String, FQDN As String) As DataTable

        Dim strStoredPasswordID As String = ""
        Dim UserName As String = ""
        Dim PasswordResetScriptName As String = ""
        Dim PasswordName As String = ""
        Dim PasswordDescription As String = ""
        Dim AccountType As String = ""
        Dim AccountTypeID As String = ""
        ' AccountType, AccountTypeID and ValidationScriptID are set together by whichever
        ' classification rule matches first, and are cleared at the end of each loop pass.
        Dim ValidationScriptID As String = "0"
        Dim ResultsTable As DataTable = New DataTable()

        ResultsTable = New DataTable()
        ResultsTable.Columns.Add("HostName")
        ResultsTable.Columns.Add("DependencyType")
        ResultsTable.Columns.Add("DependencyName")
        ResultsTable.Columns.Add("UserName")
        ResultsTable.Columns.Add("Results")


        Script = Replace(Script, "[HostName]", HostName)
        Dim strResults As String = ""
        ' The script output is expected to be either text starting with "Failure:" or a JSON array
        ' of dependency objects.
        strResults = RunPowerShellScript(Script)

        ' The prefix test lowercases the output, so "FAILURE:" also counts. The "No Dependencies"
        ' check that follows is case-sensitive, so any other failure text is reported as it
        ' stands.
        If Left(strResults.ToLower(), 8) = "failure:" Then
            If strResults.Contains("Failure: No Dependencies found on Host") Then
                ResultsTable.Rows.Add(HostName, "", "", "", "No Dependencies found on Host '" + HostName + "'.")
            Else
                ResultsTable.Rows.Add(HostName, "", "", "", strResults.ToString())
            End If
        Else

            ' Each JSON object becomes a row. The loop below reads the UserName, DependencyType
            ' and DependencyName columns, so all three must be present in the script output.
            Dim DataTable As DataTable = JsonConvert.DeserializeObject(Of DataTable)(strResults)

            For Each DataRow As DataRow In DataTable.Rows

                strStoredPasswordID = ""
                ' Doubled backslashes collapse to one, so "CORP\\svc" becomes "CORP\svc" before
                ' the prefix tests below split on a single backslash.
                UserName = DataRow("UserName").ToString().Replace("\\", "\")

                ' Classification runs as a chain of rules, and each later rule runs only while
                ' AccountType is still empty. The order is: a ".\" prefix, then the host-name
                ' prefix, then UPN with FQDN, then a NetBIOS or FQDN prefix, and finally a host
                ' name with no letters. Example: ".\svc" becomes a Windows account named "svc".
                If UserName.Contains(".\") Then
                    AccountType = "Windows"
                    AccountTypeID = WindowsAccountTypeID
                    ValidationScriptID = WindowsValidationScriptID
                    UserName = UserName.Replace(".\", "")
                End If


                If AccountType = "" Then

                    ' If the account's prefix is the name of the host we are querying, it's a local Windows account
                    Dim HostNameToLookFor As String = ""

                    ' Only the first label of a dotted host name is compared, so
                    ' "web01.corp.local" is matched as "web01".
                    If HostName.Contains(".") Then
                        Dim items() As String = HostName.Split("."c)
                        HostNameToLookFor = items(0)
                    Else
                        HostNameToLookFor = HostName
                    End If

                    If UserName.Contains("\") Then
                        Dim items() As String = UserName.Split("\"c)

                        ' The comparison ignores case, so the account "WEB01\svc" on host
                        ' "web01.corp.local" becomes a local Windows account named "svc".
                        If HostNameToLookFor.ToString().ToLower() = items(0).ToString().ToLower() Then
                            AccountType = "Windows"
                            AccountTypeID = WindowsAccountTypeID
                            ValidationScriptID = WindowsValidationScriptID
                            UserName = items(1).ToString()
                        End If
                    End If

                End If


                If AccountType = "" Then
                    If UserName.Contains("@") Then
                        Dim items() As String = UserName.Split("@"c)

                        If items(1).ToString().ToLower() = FQDN.ToLower() Then
                            AccountType = "Active Directory"
                            AccountTypeID = ADAccountTypeID
                            ValidationScriptID = ADValidationScriptID
                            UserName = items(0).ToString()
                        End If
                    End If
                End If


                If AccountType = "" Then
                    If UserName.Contains("\") Then
                        Dim items() As String = UserName.Split("\"c)

                        ' Example: "CORP\svc" with the NetBIOS name "CORP" becomes Active
                        ' Directory "svc". If that does not match, the same prefix is tried
                        ' against the FQDN, so "corp.local\svc" also matches.
                        If items(0).ToString().ToLower() = ADDomainNetBIOS.ToLower() Then
                            AccountType = "Active Directory"
                            AccountTypeID = ADAccountTypeID
                            ValidationScriptID = ADValidationScriptID
                            UserName = items(1).ToString()
                        End If

                        If AccountType = "" Then
                            If items(0).ToString().ToLower() = FQDN.ToLower() Then
                                AccountType = "Active Directory"
                                AccountTypeID = ADAccountTypeID
                                ValidationScriptID = ADValidationScriptID
                                UserName = items(1).ToString()
                            End If
                        End If
                    End If
                End If


                ' Below condition covers the scenario where a Windows Service account is running under a local Windows account on a host not joined to a domain
                If AccountType = "" Then
                    If HostName.ToUpper() = HostName.ToLower() Then
                        If UserName.Contains("\") Then
                            Dim items() As String = UserName.Split("\"c)

                            AccountType = "Windows"
                            AccountTypeID = WindowsAccountTypeID
                            ValidationScriptID = WindowsValidationScriptID
                            UserName = items(1).ToString()
                        End If
                    End If
                End If


                ' Accounts that no rule matched, such as a bare name with no prefix, are skipped
                ' silently and add no row to the results.
                If AccountType <> "" Then

                    If AccountType = "Active Directory" Then
                        ' Domain accounts are matched by domain ID. Passing "0" makes
                        ' QueryExistingDependencyPassword filter by host ID instead, which is how
                        ' local accounts are scoped to one host.
                        strStoredPasswordID = QueryExistingDependencyPassword(UserName, ADDomainID, HostID)
                    Else
                        strStoredPasswordID = QueryExistingDependencyPassword(UserName, "0", HostID)
                    End If

                    ' This branch reports a row only when the dependency already has a reset task
                    ' and the discovered account has no stored password. When both exist, nothing
                    ' is reported for the dependency.
                    If DependencyExistsForHost(HostName, DataRow("DependencyType").ToString(), DataRow("DependencyName").ToString()) Then
                        ' Dependency already exists in Passwordstate, so we won't perform password reset or record for this dependency

                        If strStoredPasswordID = "" Then
                            Dim strSQLClause As String = ""
                            Dim strResultsMessage As String = ""

                            ' The query repeats the DependencyExistsForHost join to find which
                            ' password the existing reset task points at. The command first built
                            ' with empty text is replaced once the query text is ready.
                            Using SQLConnection = New OleDbConnection("Provider=SQLOLEDB;" + strDBConnectionString)

                                Dim SQLCommand As OleDbCommand = New OleDbCommand(strSQLClause, SQLConnection)

                                SQLConnection.Open()

                                strSQLClause = "SELECT Hosts.HostID, Passwords.PasswordID, Passwords.UserName, Passwords.Title, PasswordLists.PasswordList, PasswordLists.TreePath "
                                strSQLClause &= "FROM [Hosts] "
                                strSQLClause &= "INNER JOIN [ResetTasks] ON ResetTasks.HostID = Hosts.HostID "
                                strSQLClause &= "INNER JOIN [Passwords] ON Passwords.PasswordID = ResetTasks.PasswordID "
                                strSQLClause &= "INNER JOIN [PasswordLists] ON PasswordLists.PasswordListID = Passwords.PasswordListID "
                                strSQLClause &= "WHERE (Hosts.HostName = ?) AND (ResetTasks.DependencyType = ?) AND (ResetTasks.DependencyName = ?) AND (PasswordLists.PasswordResetEnabled = 1)"

                                SQLCommand = New OleDbCommand(strSQLClause, SQLConnection)
                                ' OLE DB binds "?" placeholders by position, so these parameters
                                ' must be added in the same order as the WHERE clause: host name,
                                ' type, name.
                                SQLCommand.Parameters.AddWithValue("HostName", HostName)
                                SQLCommand.Parameters.AddWithValue("DependencyType", DataRow("DependencyType").ToString())
                                SQLCommand.Parameters.AddWithValue("DependencyName", DataRow("DependencyName").ToString())
                                Dim SQLDataReader As OleDbDataReader = SQLCommand.ExecuteReader()

                                If SQLDataReader.HasRows Then

                                    ' If several reset tasks match, each pass overwrites the
                                    ' message, so only the last row read is reported.
                                    While SQLDataReader.Read()

                                        Dim PasswordLocation As String = ""
                                        ' A root tree path "\" is joined without an extra
                                        ' separator, giving "\Servers". A nested path such as
                                        ' "\IT" gets one added, giving "\IT\Servers".
                                        If SQLDataReader.Item("TreePath").ToString() = "\" Then
                                            PasswordLocation = SQLDataReader.Item("TreePath").ToString() + SQLDataReader.Item("PasswordList").ToString()
                                        Else
                                            PasswordLocation = SQLDataReader.Item("TreePath").ToString() + "\" + SQLDataReader.Item("PasswordList").ToString()
                                        End If

                                        strResultsMessage = "The Dependency of type '" + DataRow("DependencyType").ToString() + "' called '" + DataRow("DependencyName").ToString() + "' already exists in the Passwordstate database, but is linked to a different account. The account it is linked to is Title = '" + SQLDataReader.Item("Title").ToString() + ", UserName = '" + SQLDataReader.Item("UserName").ToString() + "' (" + PasswordLocation + ")."

                                    End While

                                End If

                                SQLDataReader.Dispose()
                                SQLCommand.Dispose()

                            End Using

                            ' The row is added even when the query returned nothing, in which case
                            ' its Results text is empty.
                            ResultsTable.Rows.Add(HostName, DataRow("DependencyType").ToString(), DataRow("DependencyName").ToString(), UserName, strResultsMessage)
                        End If

                    Else

                        ' The account is already stored but this dependency is new, so the
                        ' existing password record is reused and no new record is created.
                        If strStoredPasswordID <> "" Then
                            ' Scenario here is where the same domain accounts are being used for dependencies, and a new domain account isn't required to be created.

                            Dim strPasswordDetails As String = QueryPasswordDetails(CInt(strStoredPasswordID))
                            ' QueryPasswordDetails always joins three values with "¿", so the
                            ' array has indexes 0 to 2: list ID, list name, and the full path
                            ' including the list name.
                            Dim strItems() As String = strPasswordDetails.Split("¿"c)
                            Dim strPasswordListID As String = strItems(0)
                            Dim strPasswordList As String = strItems(1)
                            Dim strTreePath As String = strItems(2)

                            Dim strPasswordLocation As String = ""
                            ' Example: a path "\IT\Servers" and user "svc" give "\IT\Servers ->
                            ' svc".
                            strPasswordLocation = strTreePath + " -> " + UserName

                            If SimulationMode = False Then

                                ' A reset task is added only for the exact type strings "Windows
                                ' Service", "IIS Application Pool" and "Scheduled Task". Each uses
                                ' its own job-level script ID, and any other type gets no task.
                                If DataRow("DependencyType").ToString() = "" Then
                                    ' No password reset task is added for a dependency without a type
                                Else

                                    If DataRow("DependencyType").ToString() = "Windows Service" Then
                                        PasswordResetScriptName = QueryPasswordResetScriptName(WindowsServicesScriptID)
                                        AddResetTask(DataRow("DependencyType").ToString(), DataRow("DependencyName").ToString(), HostID, HostName, CInt(strPasswordListID), CInt(strStoredPasswordID), CInt(WindowsServicesScriptID), PasswordResetScriptName, strPasswordLocation)
                                    End If

                                    If DataRow("DependencyType").ToString() = "IIS Application Pool" Then
                                        PasswordResetScriptName = QueryPasswordResetScriptName(IISAppPoolsScriptID)
                                        AddResetTask(DataRow("DependencyType").ToString(), DataRow("DependencyName").ToString(), HostID, HostName, CInt(strPasswordListID), CInt(strStoredPasswordID), CInt(IISAppPoolsScriptID), PasswordResetScriptName, strPasswordLocation)
                                    End If

                                    If DataRow("DependencyType").ToString() = "Scheduled Task" Then
                                        PasswordResetScriptName = QueryPasswordResetScriptName(ScheduledTasksScriptID)
                                        AddResetTask(DataRow("DependencyType").ToString(), DataRow("DependencyName").ToString(), HostID, HostName, CInt(strPasswordListID), CInt(strStoredPasswordID), CInt(ScheduledTasksScriptID), PasswordResetScriptName, strPasswordLocation)
                                    End If

                                End If

                            End If

                            ' This row is reported in both simulation and live runs. It shows the
                            ' discovered user name as returned by the script, for example
                            ' "CORP\svc", rather than the stripped name.
                            ResultsTable.Rows.Add(HostName, DataRow("DependencyType").ToString(), DataRow("DependencyName").ToString(), DataRow("UserName").ToString(), "New Dependency has been found which is using a Password already stored in the Password List " + strTreePath + ". New Dependency has been added and the appropriate Password Reset Script has also be associated with it.")

                        Else

                            ' This is the scenario where the account we've found doesn't exist in our Password Lists, so we need to create a new password record here
                            PasswordName = Title.Replace("[UserName]", DataRow("UserName").ToString()).Replace("[HostName]", HostName)
                            ' The Title and Description templates receive the discovered user name
                            ' before stripping, for example "CORP\svc", together with the full
                            ' host name.
                            PasswordDescription = Description.Replace("[UserName]", DataRow("UserName").ToString()).Replace("[HostName]", HostName)
                            ' The [DomainOrHostDescription] placeholder is filled according to the
                            ' account type chosen above.
                            If AccountType = "Active Directory" Then
                                PasswordDescription = PasswordDescription.Replace("[DomainOrHostDescription]", "Active Directory Domain")
                            Else
                                PasswordDescription = PasswordDescription.Replace("[DomainOrHostDescription]", "Local Windows")
                            End If

                            If SimulationMode = False Then

                                If AccountType = "Active Directory" Then
                                    ' Domain records carry the domain ID with host ID "0", and
                                    ' pass "0" where local records pass the reset script ID. Local
                                    ' records carry "0" for the domain and pass the host ID, host
                                    ' name and operating system instead.
                                    strStoredPasswordID = AddPassword(ADDomainID, "0", "", HostName, PasswordName, UserName, CInt(AccountTypeID), InitialPassword, PasswordList, CInt(PasswordListID), CBool(EnablePasswordResetSchedule), PasswordResetSchedule, AddDaysToExpiryDate, PasswordResetEnabled, PasswordDescription, PrivilegedAccountID, "0", RequiresCheckOut, ChangeOnCheckin, CheckInSchedule, ValidationScriptID)

                                Else
                                    strStoredPasswordID = AddPassword("0", HostID, HostName, OperatingSystem, PasswordName, UserName, CInt(AccountTypeID), InitialPassword, PasswordList, CInt(PasswordListID), CBool(EnablePasswordResetSchedule), PasswordResetSchedule, AddDaysToExpiryDate, PasswordResetEnabled, PasswordDescription, PrivilegedAccountID, ScriptID, RequiresCheckOut, ChangeOnCheckin, CheckInSchedule, ValidationScriptID)

                                End If

                            End If

                            ' Location 1 names the account for the reset task. Location 2 names
                            ' only the list and is used in the result message. Both follow the
                            ' same root-path rule as above.
                            Dim strPasswordLocation1 As String = ""
                            Dim strPasswordLocation2 As String = ""
                            If TreePath = "\" Then
                                strPasswordLocation1 = TreePath + PasswordList + " -> " + UserName
                                strPasswordLocation2 = TreePath + PasswordList
                            Else
                                strPasswordLocation1 = TreePath + "\" + PasswordList + " -> " + UserName
                                strPasswordLocation2 = TreePath + "\" + PasswordList
                            End If

                            ' A password ID is present here only in a live run where AddPassword
                            ' returned one. In simulation it stays empty, so no reset task can be
                            ' added.
                            If strStoredPasswordID <> "" Then

                                ' A typeless dependency still gets its password record in a live
                                ' run, but it gets no reset task and no result row.
                                If DataRow("DependencyType").ToString() = "" Then
                                    ' No password reset task is added for a dependency without a type
                                Else

                                    If DataRow("DependencyType").ToString() = "Windows Service" Then
                                        PasswordResetScriptName = QueryPasswordResetScriptName(WindowsServicesScriptID)
                                        AddResetTask(DataRow("DependencyType").ToString(), DataRow("DependencyName").ToString(), HostID, HostName, CInt(PasswordListID), CInt(strStoredPasswordID), CInt(WindowsServicesScriptID), PasswordResetScriptName, strPasswordLocation1)
                                    End If

                                    If DataRow("DependencyType").ToString() = "IIS Application Pool" Then
                                        PasswordResetScriptName = QueryPasswordResetScriptName(IISAppPoolsScriptID)
                                        AddResetTask(DataRow("DependencyType").ToString(), DataRow("DependencyName").ToString(), HostID, HostName, CInt(PasswordListID), CInt(strStoredPasswordID), CInt(IISAppPoolsScriptID), PasswordResetScriptName, strPasswordLocation1)
                                    End If

                                    If DataRow("DependencyType").ToString() = "Scheduled Task" Then
                                        PasswordResetScriptName = QueryPasswordResetScriptName(ScheduledTasksScriptID)
                                        AddResetTask(DataRow("DependencyType").ToString(), DataRow("DependencyName").ToString(), HostID, HostName, CInt(PasswordListID), CInt(strStoredPasswordID), CInt(ScheduledTasksScriptID), PasswordResetScriptName, strPasswordLocation1)
                                    End If

                                    ResultsTable.Rows.Add(HostName, DataRow("DependencyType").ToString(), DataRow("DependencyName").ToString(), DataRow("UserName").ToString(), "New Dependency and domain account found, and added to Passwordstate in the Password List " + strPasswordLocation2 + ". The appropriate Password Reset Script has also be associated with the new record.")

                                End If

                            Else

                                ' In simulation the success message is reported as if the record
                                ' and task had been added, again only for dependencies that have a
                                ' type.
                                If SimulationMode = True Then

                                    If DataRow("DependencyType").ToString() = "" Then
                                        ' No result is reported for a dependency without a type
                                    Else
                                        ResultsTable.Rows.Add(HostName, DataRow("DependencyType").ToString(), DataRow("DependencyName").ToString(), DataRow("UserName").ToString(), "New Dependency and domain account found, and added to Passwordstate in the Password List " + strPasswordLocation2 + ". The appropriate Password Reset Script has also be associated with the new record.")
                                    End If

                                End If

                            End If

                        End If

                    End If

                End If

                ' Reset the values for the next dependency
                strStoredPasswordID = ""
                ' Clearing AccountType is required because every classification rule runs only
                ' while it is empty. Without this reset, the previous dependency's type would
                ' carry over and no rule would be tried.
                AccountType = ""
                AccountTypeID = "0"
                ValidationScriptID = "0"

            Next

        End If

        ' Script failures return a single row. Otherwise the table has at most one row per
        ' discovered dependency.
        Return ResultsTable

    End Function


    ''' <summary>
    ''' Returns True if the host already has a reset task with this exact dependency type and name,
    ''' linked to a password in a list whose password resets are enabled.
    ''' </summary>
    Public Function DependencyExistsForHost(HostName As String, DependencyType As String, DependencyName As String) As Boolean

        Dim boolDependencyExists As Boolean = False
        Dim strSQLClause As String = ""

        Using SQLConnection = New OleDbConnection("Provider=SQLOLEDB;" + strDBConnectionString)

            Dim SQLCommand As OleDbCommand = New OleDbCommand(strSQLClause, SQLConnection)

            SQLConnection.Open()

            strSQLClause = "SELECT Hosts.HostID "
            strSQLClause &= "FROM [Hosts] "
            strSQLClause &= "INNER JOIN [ResetTasks] ON ResetTasks.HostID = Hosts.HostID "
            strSQLClause &= "INNER JOIN [Passwords] ON Passwords.PasswordID = ResetTasks.PasswordID "
            strSQLClause &= "INNER JOIN [PasswordLists] ON PasswordLists.PasswordListID = Passwords.PasswordListID "
            strSQLClause &= "WHERE (Hosts.HostName = ?) AND (ResetTasks.DependencyType = ?) AND (ResetTasks.DependencyName = ?) AND (PasswordLists.PasswordResetEnabled = 1)"

            SQLCommand = New OleDbCommand(strSQLClause, SQLConnection)
            ' Parameters are bound in order of the "?" placeholders: host name, type, name.
            SQLCommand.Parameters.AddWithValue("HostName", HostName)
            SQLCommand.Parameters.AddWithValue("DependencyType", DependencyType)
            SQLCommand.Parameters.AddWithValue("DependencyName", DependencyName)

            Dim SQLDataReader As OleDbDataReader = SQLCommand.ExecuteReader()

            If SQLDataReader.HasRows Then
                boolDependencyExists = True
            End If

            SQLDataReader.Dispose()
            SQLCommand.Dispose()
            SQLConnection.Dispose()

        End Using

        Return boolDependencyExists

    End Function

    ''' <summary>
    ''' Returns the ID of a non-deleted password for this user name in a reset-enabled list, or an
    ''' empty string when none matches. ADDomainID "0" switches the filter from domain to host.
    ''' </summary>
    Public Function QueryExistingDependencyPassword(UserName As String, ADDomainID As String, HostID As String) As String

        Dim strSQLClause As String = ""
        Dim strStoredPasswordID As String = ""

        Using SQLConnection = New OleDbConnection("Provider=SQLOLEDB;" + strDBConnectionString)

            SQLConnection.Open()

            strSQLClause = "SELECT Passwords.PasswordID "
            strSQLClause &= "FROM [Passwords] "
            strSQLClause &= "INNER JOIN [PasswordLists] ON PasswordLists.PasswordListID = Passwords.PasswordListID "

            If ADDomainID <> "0" Then
                strSQLClause &= "WHERE (Passwords.Deleted = 0) AND (Passwords.UserName = ?) AND (Passwords.ADDomainID = ?) AND (PasswordLists.PasswordResetEnabled = 1) "
            Else
                strSQLClause &= "WHERE (Passwords.Deleted = 0) AND (Passwords.UserName = ?) AND (Passwords.HostID = ?) AND (PasswordLists.PasswordResetEnabled = 1) "
            End If

            Dim SQLCommand As OleDbCommand = New OleDbCommand(strSQLClause, SQLConnection)
            SQLCommand.Parameters.AddWithValue("UserName", UserName)

            ' The second parameter must match whichever WHERE clause was chosen above, because
            ' placeholders bind by position.
            If ADDomainID <> "0" Then
                SQLCommand.Parameters.AddWithValue("ADDomainID", ADDomainID)
            Else
                SQLCommand.Parameters.AddWithValue("HostID", HostID)
            End If

            Dim SQLDataReader As OleDbDataReader = SQLCommand.ExecuteReader()

            If SQLDataReader.HasRows Then

                ' The query has no ORDER BY, so when several passwords match, the ID returned is
                ' whichever row the reader yields last.
                While SQLDataReader.Read()

                    strStoredPasswordID = SQLDataReader.Item("PasswordID").ToString()

                End While

                SQLDataReader.Dispose()
                SQLCommand.Dispose()

            End If

        End Using

        Return strStoredPasswordID

    End Function

    ''' <summary>
    ''' Returns list ID, list name and full tree path joined with "¿". For example, list 12 named
    ''' "Servers" under "\IT" gives "12¿Servers¿\IT\Servers". With no matching row it returns "¿¿".
    ''' </summary>
    Public Function QueryPasswordDetails(PasswordID As Integer) As String

        Dim strSQLClause As String = ""
        Dim strPasswordListID As String = ""
        Dim strTreePath As String = ""
        Dim strPasswordList As String = ""

        Using SQLConnection = New OleDbConnection("Provider=SQLOLEDB;" + strDBConnectionString)

            SQLConnection.Open()

            strSQLClause = "SELECT Passwords.PasswordListID, PasswordLists.TreePath, PasswordLists.PasswordList "
            strSQLClause &= "FROM [Passwords] "
            strSQLClause &= "INNER JOIN [PasswordLists] ON PasswordLists.PasswordListID = Passwords.PasswordListID "
            strSQLClause &= "WHERE (Passwords.PasswordID = ?) "

            Dim SQLCommand As OleDbCommand = New OleDbCommand(strSQLClause, SQLConnection)
            SQLCommand.Parameters.AddWithValue("PasswordID", PasswordID)

            Dim SQLDataReader As OleDbDataReader = SQLCommand.ExecuteReader()

            If SQLDataReader.HasRows Then

                While SQLDataReader.Read()

                    strPasswordListID = SQLDataReader.Item("PasswordListID").ToString()
                    strPasswordList = SQLDataReader.Item("PasswordList").ToString()

                    ' The root path "\" gets no extra separator, matching the location format used
                    ' in QueryHostForDependencyDiscovery.
                    If SQLDataReader.Item("TreePath").ToString() = "\" Then
                        strTreePath = SQLDataReader.Item("TreePath").ToString() + SQLDataReader.Item("PasswordList").ToString()
                    Else
                        strTreePath = SQLDataReader.Item("TreePath").ToString() + "\" + SQLDataReader.Item("PasswordList").ToString()
                    End If

                End While

                SQLDataReader.Dispose()
                SQLCommand.Dispose()

            End If

        End Using

        Return strPasswordListID + "¿" + strPasswordList + "¿" + strTreePath

    End Function

    #End Region

    #Region "Scheduled Password Resets Processing Methods"

    ''' <summary>
    ''' On every tick, nothing runs while maintenance mode is enabled. Otherwise stage 1 of the
    ''' pending reset queue runs only when boolPasswordResetQueueProcessing is False. Scheduled
    ''' resets and then check-in resets run on every tick regardless of that flag.
    ''' </summary>
    Private Sub PasswordResetTimer_Elapsed(ByVal sender As Object, ByVal e As ElapsedEventArgs) Handles PasswordResetTimer.Elapsed

        If MainenanceModeEnabled = False Then

            ' Scheduled Password Reset Processing
            If boolPasswordResetQueueProcessing = False Then
                ProcessPendingResetTasksStage1()
            End If

            ProcessScheduledPasswordResets()

            ' Process the password resets that are required on check in
            ProcessCheckInPasswordResets()

        End If

    End Sub

    #End Region

End Class
