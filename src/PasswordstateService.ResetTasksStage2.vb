' Runs the second stage of queued password resets. Each queued account is reset either directly in
' Active Directory or by a PowerShell script filled with its fields, and each linked dependency
' script runs for that account only after the main reset succeeds. Every attempt, main or
' dependency, becomes one row in an in-memory results table keyed by queue ID, with its timing,
' outcome and message. The queue IDs are then used to re-read the full queue records, and each
' results row is joined with its record. The joined rows drive password updates, reset-status
' flags, dependency status, audit events and removal from the queue. The two input tables are
' consumed and disposed here, and any exception ends the whole batch, writes to the event log and
' clears the queue-processing flag.
Imports System.IO
Imports System.Timers
Imports System.ServiceProcess
Imports System.Data.OleDb
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Web
Imports System.Net.Mail
Imports System.DirectoryServices
Imports System.DirectoryServices.AccountManagement
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Text.RegularExpressions
Imports System.Management.Automation
Imports System.Management.Automation.Runspaces
Imports System.Net.Security
Imports Newtonsoft.Json
Imports System.Configuration.Install
Imports Moserware.SecretSplitter
Imports System.Runtime.InteropServices.Marshal
Imports System.Data.SqlClient

Partial Public Class PasswordstateService
    Inherits System.ServiceProcess.ServiceBase


    ''' <summary>
    ''' Takes the queue rows to process and all dependency rows. Dependencies are matched to queue
    ''' rows by PasswordID, not by queue ID, so every dependency whose PasswordID equals a queue
    ''' row's PasswordID runs for it. Both tables are disposed before returning, on success and on
    ''' error, so callers must not use them afterwards.
    ''' </summary>
    Public Sub ProcessPendingResetTasksStage2(ByVal ResetTasksQueueDataTable As DataTable, ByVal DependenciesDataTable As DataTable)

        Dim intAccountID As Integer = 0
        Dim strDisplayNames As String = ""
        Dim intHostID As Integer = 0
        Dim strHostID As String = ""
        Dim strDetailEventMessage As String = ""
        ' Shared by both loops, but rebuilt from TreePath and PasswordList before every use, so a
        ' message never carries the path of an earlier row.
        Dim strFullAccountPathForEmail As String = ""

        ' Holds one row per attempt. A main reset row carries TaskID "0", Dependency False and the
        ' queue row's Dependencies value. A dependency row carries the dependency's TaskID and
        ' host, Dependency True and "0" for the count. The column order here must match the
        ' positional Rows.Add calls below.
        Dim ResetTasksQueueResultsDataTable As New DataTable
        ResetTasksQueueResultsDataTable.Columns.Add("ResetTaskQueueID").DataType = System.Type.GetType("System.Int32")
        ResetTasksQueueResultsDataTable.Columns.Add("ExecutionTime")
        ResetTasksQueueResultsDataTable.Columns.Add("Outcome")
        ResetTasksQueueResultsDataTable.Columns.Add("ScriptName")
        ResetTasksQueueResultsDataTable.Columns.Add("ScriptResults")
        ResetTasksQueueResultsDataTable.Columns.Add("HostID")
        ResetTasksQueueResultsDataTable.Columns.Add("HostName")
        ResetTasksQueueResultsDataTable.Columns.Add("TaskID")
        ResetTasksQueueResultsDataTable.Columns.Add("Dependency").DataType = System.Type.GetType("System.Boolean")
        ResetTasksQueueResultsDataTable.Columns.Add("DependencyType")
        ResetTasksQueueResultsDataTable.Columns.Add("DependencyName")
        ResetTasksQueueResultsDataTable.Columns.Add("DependencyCount") ' This stores the number of Dependencies configured, to use in the JOIN to check if all dependencies have completed successfully, or not

        Try
            ' Each queue row is handled on its own. Its state lives in
            ' boolProcessedSuccessfullyToDate, which starts True; any failed check or reset turns
            ' it False, so later steps for the same row are skipped.
            For Each dr As DataRow In ResetTasksQueueDataTable.Rows

                ' Holds either "Success" or the current row's error text, and is reused for each
                ' dependency run of the same row.
                Dim strMessage As String = ""
                Dim boolProcessedSuccessfullyToDate As Boolean = true

                ' ADAccount is compared with the text "True"; any other value sends the row to the
                ' script branch further down.
                If dr.Item("ADAccount") = "True"  Then ' if (true) this palms off processing of Active Directory Accounts to a different sub rountine

                    ' Timing starts before the optional Active Directory validation, so the
                    ' recorded execution time of an AD reset includes that check.
                    Dim intStartMilliSeconds As Integer = Environment.TickCount()

                    ' With validation off, none of the checks below run, and the row goes straight
                    ' to SynchronizeAccount with boolProcessedSuccessfullyToDate still True.
                    If boolValidateADPasswordsInSync = True
                        Dim result As String = ""
                        ' CheckADAccountExists is given the old password along with the privileged
                        ' credentials. Its result string is matched below, first by exact text and
                        ' then by substring.
                        result = CheckADAccountExists(dr.Item("FQDN").ToString(), dr.Item("ADDomainLDAP").ToString(), dr.Item("UserName").ToString(), dr.Item("OldPassword").ToString(), dr.Item("PrivilegedAccountUserName").ToString(), dr.Item("PrivilegedAccountPassword").ToString(), boolValidateADPasswordsInSync)

                        ' Builds the list path used in messages. A TreePath of "\" with list
                        ' "Servers" gives "\Servers", while "\Infra" with "Servers" gives
                        ' "\Infra\Servers", so the root never gets a doubled backslash.
                        If dr.Item("TreePath").ToString() = "\" Then
                            strFullAccountPathForEmail = dr.Item("TreePath").ToString() + dr.Item("PasswordList").ToString()
                        Else
                            strFullAccountPathForEmail = dr.Item("TreePath").ToString() + "\" + dr.Item("PasswordList").ToString()
                        End If

                        ' Each failure branch adds a Failure row with HostID "0", an empty host
                        ' name and TaskID "0". It leaves boolProcessedSuccessfullyToDate False, so
                        ' both the directory reset and the dependency scripts are skipped for this
                        ' row.
                        If result = "Account cannot be found" Then

                            Dim intEndMilliSeconds As Integer = Environment.TickCount()
                            ' TickCount is in milliseconds, so a difference of 2500 becomes 2.5
                            ' and is stored as "2.5 seconds".
                            Dim TimeTakenToRunScript As Double = (intEndMilliSeconds - intStartMilliSeconds) / 1000 ' convert to seconds

                            boolProcessedSuccessfullyToDate = false
                            strMessage = "The Passwordstate Windows Service could not process a Password Reset for account '" + dr.Item("Title").ToString() + "' (" + strFullAccountPathForEmail + ") as the account could not be found in Active Directory."
                            ' Positional values in order: queue ID, time, outcome, script name,
                            ' message, HostID, host name, TaskID, Dependency, type, name, count.
                            ResetTasksQueueResultsDataTable.Rows.Add(dr.Item("ResetTaskQueueID").ToString(), TimeTakenToRunScript.ToString() & " seconds", "Failure", dr.Item("ScriptName").ToString(), strMessage, "0", "", "0", false, "", "", dr.Item("Dependencies").ToString())
                        Else

                            ' Only an exact "Account cannot be found" is caught by the first test.
                            ' The two other known errors are matched with Contains, so extra text
                            ' around them in the result still counts.
                            If result.ToString().Contains("Could not contact Domain Controller for domain")
                                Dim intEndMilliSeconds As Integer = Environment.TickCount()
                                Dim TimeTakenToRunScript As Double = (intEndMilliSeconds - intStartMilliSeconds) / 1000 ' convert to seconds

                                boolProcessedSuccessfullyToDate = false
                                strMessage = "The Passwordstate Windows Service could not process a Password Reset for account '" + dr.Item("Title").ToString() + "' (" + strFullAccountPathForEmail + ") as the Domain Controller could not be contacted."
                                ResetTasksQueueResultsDataTable.Rows.Add(dr.Item("ResetTaskQueueID").ToString(), TimeTakenToRunScript.ToString() & " seconds", "Failure", dr.Item("ScriptName").ToString(), strMessage, "0", "", "0", false, "", "", dr.Item("Dependencies").ToString())

                            ElseIf result.ToString().Contains("Password for Privileged Account for domain appears to be incorrect")
                                Dim intEndMilliSeconds As Integer = Environment.TickCount()
                                Dim TimeTakenToRunScript As Double = (intEndMilliSeconds - intStartMilliSeconds) / 1000 ' convert to seconds

                                boolProcessedSuccessfullyToDate = false
                                strMessage = "The Passwordstate Windows Service could not process a Password Reset for account '" + dr.Item("Title").ToString() + "' (" + strFullAccountPathForEmail + ") as the Password for Privileged Account for domain appears to be incorrect, so processing cannot continue."
                                ResetTasksQueueResultsDataTable.Rows.Add(dr.Item("ResetTaskQueueID").ToString(), TimeTakenToRunScript.ToString() & " seconds", "Failure", dr.Item("ScriptName").ToString(), strMessage, "0", "", "0", false, "", "", dr.Item("Dependencies").ToString())
                            
                            Else
                                ' I will swallow the error "Forgotten existing password is incorrect with Account", as this could be a Locked Out account and process needs to continue
                                If boolValidateADPasswordsInSync = True
                                    ' Only an exact "Password does not match" stops the row here.
                                    ' Any other result string, including the swallowed error
                                    ' above, leaves the row marked successful, and the reset goes
                                    ' ahead.
                                    If result = "Password does not match" Then
                                        Dim intEndMilliSeconds As Integer = Environment.TickCount()
                                        Dim TimeTakenToRunScript As Double = (intEndMilliSeconds - intStartMilliSeconds) / 1000 ' convert to seconds

                                        boolProcessedSuccessfullyToDate = false
                                        strMessage = "The Passwordstate Windows Service could not process a Password Reset for account '" + dr.Item("Title").ToString() + "' (" + strFullAccountPathForEmail + ") as the current password in Passwordstate does not match what is currently set in Active Directory, so processing cannot continue. This check is based on a setting on the Administration -> System Settings screen."
                                        ResetTasksQueueResultsDataTable.Rows.Add(dr.Item("ResetTaskQueueID").ToString(), TimeTakenToRunScript.ToString() & " seconds", "Failure", dr.Item("ScriptName").ToString(), strMessage, "0", "", "0", false, "", "", dr.Item("Dependencies").ToString())
                                    End If
                                End If
                            End If
                        End If
                    End If

                    ' Reached when validation is off or every check passed. SynchronizeAccount
                    ' receives the new password and the privileged credentials, and returns
                    ' "Success" or an error text.
                    If boolProcessedSuccessfullyToDate = True
                        strMessage = SynchronizeAccount(dr.Item("UserName").ToString(), dr.Item("Password").ToString(), dr.Item("FQDN").ToString(), dr.Item("ADDomainLDAP").ToString(), dr.Item("PrivilegedAccountUserName").ToString(), dr.Item("PrivilegedAccountPassword").ToString())

                        ' The end time is taken after SynchronizeAccount, so the recorded time
                        ' covers validation plus the directory change.
                        Dim intEndMilliSeconds As Integer = Environment.TickCount()
                        Dim TimeTakenToRunScript As Double = (intEndMilliSeconds - intStartMilliSeconds) / 1000 ' convert to seconds

                        ' Only the exact string "Success" counts as a completed reset; anything
                        ' else is kept as the error message.
                        If strMessage = "Success" Then
                            boolProcessedSuccessfullyToDate = True
                            ' AD rows record HostID "0" and an empty host name. The auditing below
                            ' treats HostID "0" as no host.
                            ResetTasksQueueResultsDataTable.Rows.Add(dr.Item("ResetTaskQueueID").ToString(), TimeTakenToRunScript.ToString() & " seconds", "Success", dr.Item("ScriptName").ToString(), "", "0", "", "0", false, "", "", dr.Item("Dependencies").ToString())
                        Else
                            boolProcessedSuccessfullyToDate = false

                            ' An error containing "target of an invocation" is replaced with
                            ' guidance about the privileged account's rights. Any other error text
                            ' is stored unchanged as the script result.
                            If strMessage.Contains("target of an invocation") then
                                strMessage = "It appears the Privileged Account Credential being used for this reset does not have sufficient privileges to change the password. Please refer to the KB Article section Password Resets -> Known Errors in the Help Menu -> User Manual for more information."
                                ResetTasksQueueResultsDataTable.Rows.Add(dr.Item("ResetTaskQueueID").ToString(), TimeTakenToRunScript.ToString() & " seconds", "Failure", dr.Item("ScriptName").ToString(), strMessage, "0", "", "0", false, "", "", dr.Item("Dependencies").ToString())
                            Else
                                ResetTasksQueueResultsDataTable.Rows.Add(dr.Item("ResetTaskQueueID").ToString(), TimeTakenToRunScript.ToString() & " seconds", "Failure", dr.Item("ScriptName").ToString(), strMessage , "0", "", "0", false, "", "", dr.Item("Dependencies").ToString())
                            End If
                        End If

                        ' For ActiveDirectory Accounts, do not process the Dependencies inline from this method. They should be processed later from another method, otherwise they will be handled twice
                        If dr.Item("Dependencies") <> "0" Then
                            ' When the account has dependencies and a non-zero delay, the thread
                            ' sleeps that many seconds; a value of 5 pauses 5000 ms. The sleep
                            ' happens whether or not the directory change succeeded, but the
                            ' shared dependency loop below only runs for this AD row if it did.
                            If dr.Item("DelayPasswordResetTasks").ToString() <> "0" 
                                System.Threading.Thread.Sleep(dr.Item("DelayPasswordResetTasks") * 1000) ' Add in the Password Reset Threshold Setting
                            End If

                        End If

                    End If

                Else

                    ' Non-AD path: the row's own script is filled with the account fields, host
                    ' details and credentials, with an empty dependency name, and then run through
                    ' PowerShell.
                    Dim intStartMilliSeconds As Integer = Environment.TickCount()

                    Dim strModifiedScript AS String = UpdateScriptVariables(dr.Item("Script").ToString(), dr.Item("HostID").ToString(), dr.Item("PasswordID").ToString(), dr.Item("Title").ToString(), dr.Item("UserName").ToString(), dr.Item("URL").ToString(), dr.Item("Password").ToString(), dr.Item("OldPassword").ToString(), dr.Item("GenericField1").ToString(), dr.Item("GenericField2").ToString(), dr.Item("GenericField3").ToString(), dr.Item("GenericField4").ToString(), dr.Item("GenericField5").ToString(), dr.Item("GenericField6").ToString(), dr.Item("GenericField7").ToString(), dr.Item("GenericField8").ToString(), dr.Item("GenericField9").ToString(), dr.Item("GenericField10").ToString(), dr.Item("FQDN").ToString(), dr.Item("PrivilegedAccountUserName").ToString(), dr.Item("PrivilegedAccountPassword").ToString(), dr.Item("ADAccount"), dr.Item("KeyType").ToString(), dr.Item("PassPhrase").ToString(), dr.Item("PrivateKey").ToString(), dr.Item("HostName").ToString(), dr.Item("SQLInstanceName").ToString(), dr.Item("DatabasePortNumber").ToString(), dr.Item("RemoteConnectionPortNumber").ToString(), "", dr.Item("OperatingSystem").ToString())
                    ' RunPowerShellScript returns "Success" or an error text, and only the exact
                    ' string "Success" is treated as success.
                    strMessage = RunPowerShellScript(strModifiedScript)

                    Dim intEndMilliSeconds As Integer = Environment.TickCount()
                    Dim TimeTakenToRunScript As Double = (intEndMilliSeconds - intStartMilliSeconds) / 1000 ' convert to seconds

                    If strMessage = "Success" Then
                        boolProcessedSuccessfullyToDate = true
                        ' Script rows keep the real HostID and host name, so the later audit
                        ' entries can be tied to the host.
                        ResetTasksQueueResultsDataTable.Rows.Add(dr.Item("ResetTaskQueueID").ToString(), TimeTakenToRunScript.ToString() & " seconds", "Success", dr.Item("ScriptName").ToString(), "", dr.Item("HostID").ToString(), dr.Item("HostName").ToString(), "0", false, "", "", dr.Item("Dependencies").ToString())
                    Else
                        boolProcessedSuccessfullyToDate = false
                        ResetTasksQueueResultsDataTable.Rows.Add(dr.Item("ResetTaskQueueID").ToString(), TimeTakenToRunScript.ToString() & " seconds", "Failure", dr.Item("ScriptName").ToString(), strMessage, dr.Item("HostID").ToString(), dr.Item("HostName").ToString(), "0", false, "", "", dr.Item("Dependencies").ToString())
                    End If

                End If

                ' Update ResetTasksQueue dependency hosts if required
                If dr.Item("Dependencies").ToString() <> "0"

                    ' Dependencies run only after a successful main reset. The flag is read once
                    ' here, so a failing dependency does not stop the remaining dependencies from
                    ' running.
                    If boolProcessedSuccessfullyToDate = True
                   
                        ' Every dependency row is scanned for each queue row. A queue item whose
                        ' PasswordID matches three dependency rows produces three more result
                        ' rows.
                        For Each drDependency As DataRow In DependenciesDataTable.Rows

                            ' Matching is on PasswordID alone, and matching dependencies run in
                            ' the order they appear in the dependency table.
                            If drDependency.Item("PasswordID") = dr.item("PasswordID")

                                Dim intStartMilliSeconds As Integer = Environment.TickCount() ' Very important that these are within the inner loop of dependencies
                                ' The dependency script is filled with the main account's fields
                                ' and credentials, but with the dependency's own host, SQL
                                ' instance, ports, name and operating system. One account change
                                ' is therefore pushed to each dependent target.
                                Dim strModifiedScript AS String = UpdateScriptVariables(drDependency.Item("Script").ToString(), drDependency.Item("HostID").ToString(), drDependency.Item("PasswordID").ToString(), dr.Item("Title").ToString(), dr.Item("UserName").ToString(), dr.Item("URL").ToString(), dr.Item("Password").ToString(), dr.Item("OldPassword").ToString(), dr.Item("GenericField1").ToString(), dr.Item("GenericField2").ToString(), dr.Item("GenericField3").ToString(), dr.Item("GenericField4").ToString(), dr.Item("GenericField5").ToString(), dr.Item("GenericField6").ToString(), dr.Item("GenericField7").ToString(), dr.Item("GenericField8").ToString(), dr.Item("GenericField9").ToString(), dr.Item("GenericField10").ToString(), dr.Item("FQDN").ToString(), dr.Item("PrivilegedAccountUserName").ToString(), dr.Item("PrivilegedAccountPassword").ToString(), dr.Item("ADAccount"), dr.Item("KeyType").ToString(), dr.Item("PassPhrase").ToString(), dr.Item("PrivateKey").ToString(), drDependency.Item("HostName").ToString(), drDependency.Item("SQLInstanceName").ToString(), drDependency.Item("DatabasePortNumber").ToString(), drDependency.Item("RemoteConnectionPortNumber").ToString(), drDependency.Item("DependencyName"), drDependency.Item("OperatingSystem").ToString())
                                strMessage = RunPowerShellScript(strModifiedScript)

                                Dim intEndMilliSeconds As Integer = Environment.TickCount()
                                Dim TimeTakenToRunScript As Double = (intEndMilliSeconds - intStartMilliSeconds) / 1000 ' convert to seconds

                                If strMessage = "Success" Then
                                    ' Reassigning the flag here does not affect the loop. After
                                    ' the last dependency, it reflects only that dependency's
                                    ' outcome.
                                    boolProcessedSuccessfullyToDate = true
                                 
                                    ' Dependency rows reuse the parent's ResetTaskQueueID, so the
                                    ' join below attaches them to the same queue record. They
                                    ' carry Dependency True, the dependency's TaskID and "0" for
                                    ' the count.
                                    ResetTasksQueueResultsDataTable.Rows.Add(dr.Item("ResetTaskQueueID").ToString(), TimeTakenToRunScript.ToString() & " seconds", "Success", drDependency.Item("ScriptName").ToString(), "", drDependency.Item("HostID").ToString(), drDependency.Item("HostName").ToString(), drDependency.Item("TaskID").ToString(), true, drDependency.Item("DependencyType").ToString(), drDependency.Item("DependencyName").ToString(), "0")
                                Else
                                    boolProcessedSuccessfullyToDate = false

                                    ResetTasksQueueResultsDataTable.Rows.Add(dr.Item("ResetTaskQueueID").ToString(), TimeTakenToRunScript.ToString() & " seconds", "Failure", drDependency.Item("ScriptName").ToString(), strMessage, drDependency.Item("HostID").ToString(), drDependency.Item("HostName").ToString(), drDependency.Item("TaskID").ToString(), true, drDependency.Item("DependencyType").ToString(), drDependency.Item("DependencyName").ToString(), "0")
                                End If

                            End If

                        Next

                    End If

                End If

            Next

            ' Now we have a trimmed down datatable which has all the row we need to process for the results later
            Dim PasswordResetQueueDataTable As New DataTable
            ' One joined row per results row: the queue record's account and list data, followed
            ' by that attempt's results. The Dependency column here is untyped, so the Boolean
            ' arrives as the text "True" or "False", which is what the comparisons below test.
            PasswordResetQueueDataTable = New DataTable
            PasswordResetQueueDataTable.Columns.Add("ResetTaskQueueID").DataType = System.Type.GetType("System.Int32")
            PasswordResetQueueDataTable.Columns.Add("PasswordID").DataType = System.Type.GetType("System.Int32")
            PasswordResetQueueDataTable.Columns.Add("Title")
            PasswordResetQueueDataTable.Columns.Add("UserName")
            PasswordResetQueueDataTable.Columns.Add("Description")
            PasswordResetQueueDataTable.Columns.Add("ExpiryDate").DataType = System.Type.GetType("System.DateTime")
            PasswordResetQueueDataTable.Columns.Add("URL")
            PasswordResetQueueDataTable.Columns.Add("Password")
            PasswordResetQueueDataTable.Columns.Add("GenericField1")
            PasswordResetQueueDataTable.Columns.Add("GenericField2")
            PasswordResetQueueDataTable.Columns.Add("GenericField3")
            PasswordResetQueueDataTable.Columns.Add("GenericField4")
            PasswordResetQueueDataTable.Columns.Add("GenericField5")
            PasswordResetQueueDataTable.Columns.Add("GenericField6")
            PasswordResetQueueDataTable.Columns.Add("GenericField7")
            PasswordResetQueueDataTable.Columns.Add("GenericField8")
            PasswordResetQueueDataTable.Columns.Add("GenericField9")
            PasswordResetQueueDataTable.Columns.Add("GenericField10")
            PasswordResetQueueDataTable.Columns.Add("AccountTypeID")
            PasswordResetQueueDataTable.Columns.Add("AccountType")
            PasswordResetQueueDataTable.Columns.Add("Notes")
            PasswordResetQueueDataTable.Columns.Add("PasswordListID").DataType = System.Type.GetType("System.Int32")
            PasswordResetQueueDataTable.Columns.Add("PasswordList")       
            PasswordResetQueueDataTable.Columns.Add("TreePath")
            PasswordResetQueueDataTable.Columns.Add("ADAccount").DataType = System.Type.GetType("System.Boolean")
            PasswordResetQueueDataTable.Columns.Add("ADDomainNetBIOS")
            PasswordResetQueueDataTable.Columns.Add("FQDN")
            PasswordResetQueueDataTable.Columns.Add("ADDomainLDAP")
            PasswordResetQueueDataTable.Columns.Add("ScheduledReset").DataType = System.Type.GetType("System.Boolean")
            PasswordResetQueueDataTable.Columns.Add("HostID")
            PasswordResetQueueDataTable.Columns.Add("HostName")
            PasswordResetQueueDataTable.Columns.Add("ScriptName")
            PasswordResetQueueDataTable.Columns.Add("ExecutionTime")
            PasswordResetQueueDataTable.Columns.Add("Outcome")
            PasswordResetQueueDataTable.Columns.Add("ScriptResults")
            PasswordResetQueueDataTable.Columns.Add("Dependency")
            PasswordResetQueueDataTable.Columns.Add("TaskID")
            PasswordResetQueueDataTable.Columns.Add("DependencyType")
            PasswordResetQueueDataTable.Columns.Add("DependencyName")

            Dim SQL As String = ""
            Dim strTemp As String = ""

            ' Builds the IN list from every results row. An ID with two dependencies appears three
            ' times, for example "12,12,12,13" once TrimEnd drops the final comma; repeats do not
            ' change what the IN clause matches.
            For Each dr As DataRow In ResetTasksQueueResultsDataTable.Rows
                strTemp += dr("ResetTaskQueueID") & ","
            Next
            strTemp = strTemp.TrimEnd(","c)

            ' The stored connection string is used with the SQLOLEDB provider prefixed to it.
            Using SQLConnection = New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
                SQLConnection.Open()

                ' Query the DB for the rest of the Queue items information
                SQL = "SELECT ResetTasksQueue.*, Scripts.ScriptName "
                SQL += "FROM [ResetTasksQueue] "
                SQL += "LEFT OUTER JOIN [Scripts] On Scripts.ScriptID = ResetTasksQueue.ScriptID "
                ' Re-reads the full queue records for the processed IDs, with the script name
                ' joined in. Ordering by ID keeps each queue item's joined rows together.
                SQL += "WHERE (ResetTasksQueue.ResetTaskQueueID In (" & strTemp & "))"
                SQL += "ORDER BY ResetTasksQueue.ResetTaskQueueID"

                Using SQLCommand As OleDbCommand = New OleDbCommand(SQL, SQLConnection)
                Using SQLReader As OleDbDataReader = SQLCommand.ExecuteReader()

                ' For each record read, every results row with the same ID is copied into the
                ' joined table. A record with no results row adds nothing, and a results row whose
                ' record is no longer in the queue is dropped.
                If SQLReader.HasRows = True Then

                    Do While (SQLReader.Read())

                        For Each dr As DataRow In ResetTasksQueueResultsDataTable.Rows 
                            If dr.Item("ResetTaskQueueID") = SQLReader.Item("ResetTaskQueueID") Then 
                                ' The password column receives the stored password after
                                ' CheckNullByte, AES_Decrypt and ExtractPasswordValue, and each
                                ' generic field passes through ExtractGenericFieldValue. Script
                                ' name, host, outcome and message come from the results row, so a
                                ' dependency row keeps its own script and host rather than the
                                ' queue record's.
                                PasswordResetQueueDataTable.Rows.Add(SQLReader.Item("ResetTaskQueueID"),
                                                                     SQLReader.Item("PasswordID"),
                                                                     SQLReader.Item("Title").ToString(),
                                                                     SQLReader.Item("UserName").ToString(),
                                                                     SQLReader.Item("Description").ToString(),
                                                                     SQLReader.Item("ExpiryDate"),
                                                                     SQLReader.Item("URL").ToString(),
                                                                     ExtractPasswordValue("Passwords", "PasswordID", SQLReader.Item("PasswordID"), "Password", AES_Decrypt(CheckNullByte(SQLReader.Item("Password")))), 
                                                                     ExtractGenericFieldValue(SQLReader.Item("PasswordID"), SQLReader.Item("GenericField1").ToString(), "Generic Field 1", true),
                                                                     ExtractGenericFieldValue(SQLReader.Item("PasswordID"), SQLReader.Item("GenericField2").ToString(), "Generic Field 2", true),
                                                                     ExtractGenericFieldValue(SQLReader.Item("PasswordID"), SQLReader.Item("GenericField3").ToString(), "Generic Field 3", true),
                                                                     ExtractGenericFieldValue(SQLReader.Item("PasswordID"), SQLReader.Item("GenericField4").ToString(), "Generic Field 4", true),
                                                                     ExtractGenericFieldValue(SQLReader.Item("PasswordID"), SQLReader.Item("GenericField5").ToString(), "Generic Field 5", true),
                                                                     ExtractGenericFieldValue(SQLReader.Item("PasswordID"), SQLReader.Item("GenericField6").ToString(), "Generic Field 6", true),
                                                                     ExtractGenericFieldValue(SQLReader.Item("PasswordID"), SQLReader.Item("GenericField7").ToString(), "Generic Field 7", true),
                                                                     ExtractGenericFieldValue(SQLReader.Item("PasswordID"), SQLReader.Item("GenericField8").ToString(), "Generic Field 8", true),
                                                                     ExtractGenericFieldValue(SQLReader.Item("PasswordID"), SQLReader.Item("GenericField9").ToString(), "Generic Field 9", true),
                                                                     ExtractGenericFieldValue(SQLReader.Item("PasswordID"), SQLReader.Item("GenericField10").ToString(), "Generic Field 10", true),
                                                                     SQLReader.Item("AccountTypeID").ToString(), SQLReader.Item("AccountType").ToString(),
                                                                     SQLReader.Item("Notes").ToString(), SQLReader.Item("PasswordListID"), SQLReader.Item("PasswordList").ToString(),
                                                                     SQLReader.Item("TreePath").ToString(), SQLReader.Item("ADAccount"),
                                                                     SQLReader.Item("ADDomainNetBIOS").ToString(),
                                                                     SQLReader.Item("FQDN").ToString(), SQLReader.Item("ADDomainLDAP").ToString(),
                                                                     SQLReader.Item("ScheduledReset"), dr.Item("HostID").ToString(), dr.Item("HostName").ToString(), dr.Item("ScriptName").ToString(), dr.Item("ExecutionTime"), dr.Item("Outcome"), dr.Item("ScriptResults"), dr.Item("Dependency"), dr.Item("TaskID").ToString(), dr.Item("DependencyType").ToString(), dr.Item("DependencyName").ToString())
                            End If
                        Next
                    Loop
                    SQLReader.Dispose()
                    SQLCommand.Dispose()
                End If
                End Using
                End Using
            End Using

            ' Second pass, one step per joined row. Main rows update the password record or its
            ' reset status, and dependency rows update their task. Every row audits its outcome
            ' and deletes its queue entry, and main rows also audit the removal.
            For Each dr As DataRow In PasswordResetQueueDataTable.Rows

                ' Now, update the Password Record with the Results if Successful
                If dr.Item("Dependency") = "False" And dr.Item("Outcome").ToString().ToLower() = "success" Then

                    ' Only a successful main row writes the password record, using the values just
                    ' re-read from the queue, including the new password. A dependency success
                    ' never writes it.
                    UpdatePassword(dr.Item("PasswordID").ToString(), dr.Item("Title").ToString(), dr.Item("UserName").ToString(), dr.Item("Description").ToString(), dr.Item("GenericField1"), dr.Item("GenericField2"), dr.Item("GenericField3"), dr.Item("GenericField4"), dr.Item("GenericField5"), dr.Item("GenericField6"), dr.Item("GenericField7"), dr.Item("GenericField8"), dr.Item("GenericField9"), dr.Item("GenericField10"), dr.Item("AccountTypeID").ToString(), dr.Item("Notes").ToString(), dr.Item("URL").ToString(), dr.Item("Password"), dr.Item("ExpiryDate"), dr.Item("PasswordList").ToString(), dr.Item("PasswordListID"), true, dr.Item("ScheduledReset"))

                    ' When the record's access is set to expire on a password change, that access
                    ' is removed now that the password is different.
                    If QueryAccessExpiresOnPasswordChange(dr.Item("PasswordID")) = True Then ' Remove this URL, as password has now changed.
                        RemovePasswordAccess("", dr.Item("PasswordID"), dr.Item("Title").ToString(), dr.Item("PasswordListID"), dr.Item("PasswordList").ToString(), "", "")
                    End If

                    ' Passes the new password on, together with the PasswordID, user name and AD
                    ' flag.
                    UpdateSystemSettingsAndPrivilegedAccountsPasswords(dr.Item("PasswordID"), dr.Item("UserName"), dr.Item("Password").ToString(), dr.Item("ADAccount"))

                End If

                ' A failed main row leaves the password record unchanged and calls
                ' UpdatePasswordResetStatus with False instead.
                If dr.Item("Dependency") = "False" And dr.Item("Outcome").ToString().ToLower() <> "success" Then
                    UpdatePasswordResetStatus(dr.Item("PasswordID"), false)
                End If

                ' Holds the audit text for this joined row, and is rebuilt again for the removal
                ' audit further down.
                Dim strOutcome As String = ""

                ' Rebuilt per joined row, because the value left from the first loop belongs to
                ' whichever queue row was handled last.
                If dr.Item("TreePath").ToString() = "\" Then
                    strFullAccountPathForEmail = dr.Item("TreePath").ToString() + dr.Item("PasswordList").ToString()
                Else
                    strFullAccountPathForEmail = dr.Item("TreePath").ToString() + "\" + dr.Item("PasswordList").ToString()
                End If

                ' Construct Successful Auditing Events
                If dr.Item("Outcome").ToString().ToLower() = "success" Then

                    ' Main-row messages name the domain for AD accounts, or the script and host
                    ' otherwise. Dependency messages name the host only when HostID is not "0",
                    ' and add the type and name when DependencyType is set.
                    If dr.Item("Dependency") = "False" Then

                        If dr.Item("ADAccount") = "True" Then
                            strOutcome = "The Passwordstate Windows Service successfully reset the password for '" + dr.Item("UserName").ToString() + "' (" + strFullAccountPathForEmail + ") with the Active Directory domain '" + dr.Item("FQDN").ToString() + "'."
                        Else
                            strOutcome = "The Passwordstate Windows Service successfully processed the Password Reset Script '" + dr.Item("ScriptName").ToString() + "' against Host '" + dr.Item("HostName").ToString() + "' for the account '" + dr.Item("UserName").ToString() + "' (" + strFullAccountPathForEmail + ")."
                        End If
                    Else

                        If dr.Item("HostID").ToString() <> "0" Then
                            strOutcome = "The Passwordstate Windows Service successfully processed the Password Reset Script '" + dr.Item("ScriptName").ToString() + "' against Host '" + dr.Item("HostName").ToString() + "' for the account '" + dr.Item("UserName").ToString() + "'  (" + strFullAccountPathForEmail + ")."
                        Else
                            strOutcome = "The Passwordstate Windows Service successfully processed the Password Reset Script '" + dr.Item("ScriptName").ToString() + "' for the account '" + dr.Item("UserName").ToString() + "' (" + strFullAccountPathForEmail + ")."
                        End If

                        If dr.Item("DependencyType").ToString() <> "" Then
                            strOutcome = strOutcome & " Dependency Type = '" & dr.Item("DependencyType").ToString() & "' and Dependency Name = '" & dr.Item("DependencyName").ToString() & "'."
                        End If

                    End If

                    ' HostID "0" means no host, so the audit entry is written with an empty host
                    ' value. AD main rows always take this path, because their HostID was recorded
                    ' as "0".
                    If dr.Item("HostID").ToString() <> "0" Then 
                        AddAuditing("Password Reset Successful", strOutcome, dr.Item("PasswordListID"), dr.Item("PasswordID"), dr.Item("HostID").ToString()) 
                    Else 
                        AddAuditing("Password Reset Successful", strOutcome, dr.Item("PasswordListID"), dr.Item("PasswordID"), "") 
                    End If

                Else
                    ' Construct Failure Auditing Events
                    If dr.Item("Dependency") = "False" Then
                        If dr.Item("ADAccount") = "True"  Then
                            ' The main-row failure text ends with the stored ScriptResults. For AD
                            ' rows this holds the validation or directory error built in the first
                            ' loop.
                            strOutcome = "The Passwordstate Windows Service failed to reset the password for '" + dr.Item("UserName").ToString() + "' (" + strFullAccountPathForEmail + ") with the Active Directory domain '" + dr.Item("FQDN").ToString() + "'. As a result, no changes have been made to this record in Passwordstate. Error = " + dr.Item("ScriptResults").ToString()
                        Else
                            strOutcome = "The Passwordstate Windows Service failed to process the Password Reset Script '" + dr.Item("ScriptName").ToString() + "' against Host '" + dr.Item("HostName").ToString() + "' for the account '" + dr.Item("UserName").ToString() + "' (" + strFullAccountPathForEmail + "). As a result, no changes have been made to this record in Passwordstate. Error = " + dr.Item("ScriptResults").ToString()
                        End If
                    Else
                        If dr.Item("HostID").ToString() <> "0" Then
                            strOutcome = "The Passwordstate Windows Service failed to process the Password Reset Script '" + dr.Item("ScriptName").ToString() + "' against Host '" + dr.Item("HostName").ToString() + "' for the account '" + dr.Item("UserName").ToString() + "' (" + strFullAccountPathForEmail + ")."
                        Else
                            strOutcome = "The Passwordstate Windows Service failed To process the Password Reset Script '" + dr.Item("ScriptName").ToString() + "' for the account '" + dr.Item("UserName").ToString() + "' (" + strFullAccountPathForEmail + ")."
                        End If

                        ' For dependency failures, the error text is appended only together with
                        ' the dependency type and name.
                        If dr.Item("DependencyType").ToString() <> "" Then
                            strOutcome = strOutcome & " Dependency Type = '" & dr.Item("DependencyType").ToString() & "' and Dependency Name = '" & dr.Item("DependencyName").ToString() & "'. Error = " & dr.Item("ScriptResults").ToString()
                        End If

                    End If

                    If dr.Item("HostID").ToString() <> "0" Then
                        AddAuditing("Password Reset Failed", strOutcome, dr.Item("PasswordListID"), dr.Item("PasswordID"), dr.Item("HostID").ToString())
                    Else
                        AddAuditing("Password Reset Failed", strOutcome, dr.Item("PasswordListID"), dr.Item("PasswordID"), "")
                    End If

                End If

                ' Dependency rows report their outcome against their TaskID: True for success,
                ' False otherwise.
                If dr.Item("Dependency") = "True" Then
                    If dr.Item("Outcome").ToString().ToLower() = "success"
                        UpdateDependencyResetFields(dr.Item("TaskID").ToString(), true)
                    Else
                        UpdateDependencyResetFields(dr.Item("TaskID").ToString(), false)
                    End If
                End If

                ' Now remove password item from the queue
                Using con1 = New OleDb.OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
                    ' The delete runs for every joined row. A queue item with dependencies is
                    ' removed by its first joined row, and the repeats find nothing to delete.
                    SQL = "DELETE FROM [ResetTasksQueue] WHERE (ResetTaskQueueID = ?)"
                    Dim com1 As OleDb.OleDbCommand = New OleDb.OleDbCommand(SQL, con1)
                    ' The ID is passed as a positional OLE DB parameter, matched to the single ?
                    ' in the statement.
                    com1.Parameters.AddWithValue("ResetTaskQueueID", dr.Item("ResetTaskQueueID"))
                    con1.Open()
                    Dim RowCount As Integer = com1.ExecuteNonQuery()
                    con1.Close()
                    com1.Dispose()
                    con1.Dispose()
                End Using

                ' The removal audit is written only for main rows, so each queue item gets exactly
                ' one such entry however many dependencies it had.
                If dr.Item("Dependency") = "False" Then
                    IF dr.Item("ADAccount") = "True" Then
                        ' For AD accounts the removal text names the NetBIOS domain and the FQDN;
                        ' for script accounts it names the host.
                        strOutcome = "The Passwordstate Windows Service removed the account '" + dr.Item("Title").ToString() + "' (Password List = " & strFullAccountPathForEmail & ", UserName = " & dr.Item("UserName").ToString() & ", Description = " & dr.Item("Description").ToString() & ") from the Queue as the Process Reset Task is now complete. This account relates to an Active Directory account on the domain " & dr.Item("ADDomainNetBIOS").ToString() & " (" & dr.Item("FQDN").ToString() & ")"
                    Else
                        strOutcome = "The Passwordstate Windows Service removed the account '" + dr.Item("Title").ToString() + "' (Password List = " & strFullAccountPathForEmail & ", UserName = " & dr.Item("UserName").ToString() & ", Description = " & dr.Item("Description").ToString() & ") from the Queue as the Process Reset Task is now complete. This account relates to the Host " + dr.Item("HostName").ToString() + "."
                    End If

                    If dr.Item("HostID").ToString() <> "0" Then 
                        AddAuditing("Password Reset Removed from Queue", strOutcome, dr.Item("PasswordListID"), dr.Item("PasswordID"), dr.Item("HostID").ToString()) 
                    Else 
                        AddAuditing("Password Reset Removed from Queue", strOutcome, dr.Item("PasswordListID"), dr.Item("PasswordID"), "") 
                    End If
                End If

            Next

            ' Disposes the working tables and both caller-supplied tables. This path never resets
            ' boolPasswordResetQueueProcessing, so the flag stays as the caller left it.
            PasswordResetQueueDataTable.Dispose()

            ' Dispose of tables       
            ResetTasksQueueResultsDataTable.Dispose()
            ResetTasksQueueDataTable.Dispose()
            DependenciesDataTable.Dispose()

        Catch ex As Exception
            boolPasswordResetQueueProcessing = False ' this is used so that the Password Reset Queue Timer is turned on again
            ' Any exception that reaches here ends the batch at that point: later rows are not
            ' processed, and their queue entries are not deleted.
            ResetTasksQueueResultsDataTable.Dispose()
            ResetTasksQueueDataTable.Dispose()
            DependenciesDataTable.Dispose()

            ' Messages mentioning System.Management.Automation are reported as a PowerShell setup
            ' problem with guidance text. All other exceptions are logged with their message and,
            ' if present, the inner exception.
            If ex.Message.ToString().Contains("System.Management.Automation") Then
                strDetailEventMessage = "An error has occurred in the Passwordstate Windows Service trying to perform a Password Reset. It appears you may not have PowerShell 3.0 installed on your Passwordstate web server. Please install this and then restart the Passwordstate Windows Service. Also, please refer to the document 'Password_Discovery_Reset_and_Validation_Requirements.pdf' for remote host system requirements as well."
                EventLog.WriteEntry("Error executing 'ProcessPendingResetTasksStage2' - " & strDetailEventMessage, EventLogEntryType.Error)
            Else
                EventLog.WriteEntry("Error executing 'ProcessPendingResetTasksStage2' - " & ex.Message.ToString() & ", " & If(ex.InnerException Is Nothing, "", ex.InnerException.ToString()), EventLogEntryType.Error)
            End If

        End Try

    End Sub

End Class 
