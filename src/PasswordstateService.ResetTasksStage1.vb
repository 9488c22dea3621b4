' Loads every queued password reset from the ResetTasksQueue table, decrypts its stored secrets
' and resolves its password and generic field values, then gathers the scripts and dependent reset
' tasks tied to those queued passwords. Three OleDb connections are opened one after another: the
' queue rows come first, then the script texts, then the ResetTasks rows joined to their hosts.
' Script names and bodies are attached to queue rows and dependency rows by matching ScriptID
' against an in-memory script table, so the script query must finish before either matching loop
' runs. Both filled tables are then handed to ProcessPendingResetTasksStage2, while the shared
' boolPasswordResetQueueProcessing flag stays True for the whole pass.
Imports System.Collections
Imports System.DirectoryServices
Imports System.DirectoryServices.AccountManagement
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.SQLite
Imports System.Data.OleDb
Imports System.Diagnostics
Imports System.ServiceProcess
Imports System.Security.Cryptography
Imports System.Web
Imports System.IO.Compression
Imports System.Xml.XPath
Imports Microsoft.VisualBasic
Imports System.Data.SqlTypes
Imports System.Net.Mail
Imports System.Array
Imports System.Runtime.InteropServices
Imports System.Management.Automation
Imports System.Management.Automation.Runspaces
Imports System.Security.Principal
Imports System.Configuration.Install
Imports Microsoft.VisualBasic.Logging
Imports Moserware.Security.Cryptography
Imports Microsoft.Win32
Imports System.Web.Script.Serialization
Imports Newtonsoft
Imports Newtonsoft.Json.Linq


Partial Public Class PasswordstateService
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' Takes no arguments and returns nothing. Its only input is the database reached through
    ''' strDBConnectionString, and its only output is the Stage2 call, which is skipped when the
    ''' queue table holds no rows.
    ''' </summary>
    Public Sub ProcessPendingResetTasksStage1()


        ' The flag stays True through every query and through Stage2; the success path and the
        ' Catch block are the only places that reset it.
        boolPasswordResetQueueProcessing = True

        Try
            Dim strSQLCommand As String = ""

            ' Rows.Add in the reader loop passes its values by position, so adding, removing or
            ' reordering a column here needs the same change there. The Int32, DateTime and
            ' Boolean columns convert incoming values to those types; every other column holds
            ' strings.
            Dim dtResetTasksQueuePendingTasks2 As New DataTable()
            dtResetTasksQueuePendingTasks2 = New DataTable()
            dtResetTasksQueuePendingTasks2.Columns.Add("ResetTaskQueueID").DataType = System.Type.GetType("System.Int32")
            dtResetTasksQueuePendingTasks2.Columns.Add("QueuedAt").DataType = System.Type.GetType("System.DateTime")
            dtResetTasksQueuePendingTasks2.Columns.Add("PasswordID").DataType = System.Type.GetType("System.Int32")
            dtResetTasksQueuePendingTasks2.Columns.Add("Title")
            dtResetTasksQueuePendingTasks2.Columns.Add("UserName")
            dtResetTasksQueuePendingTasks2.Columns.Add("Description")
            dtResetTasksQueuePendingTasks2.Columns.Add("ExpiryDate").DataType = System.Type.GetType("System.DateTime")
            dtResetTasksQueuePendingTasks2.Columns.Add("URL")
            dtResetTasksQueuePendingTasks2.Columns.Add("Password")
            dtResetTasksQueuePendingTasks2.Columns.Add("OldPassword")
            dtResetTasksQueuePendingTasks2.Columns.Add("GenericField1")
            dtResetTasksQueuePendingTasks2.Columns.Add("GenericField2")
            dtResetTasksQueuePendingTasks2.Columns.Add("GenericField3")
            dtResetTasksQueuePendingTasks2.Columns.Add("GenericField4")
            dtResetTasksQueuePendingTasks2.Columns.Add("GenericField5")
            dtResetTasksQueuePendingTasks2.Columns.Add("GenericField6")
            dtResetTasksQueuePendingTasks2.Columns.Add("GenericField7")
            dtResetTasksQueuePendingTasks2.Columns.Add("GenericField8")
            dtResetTasksQueuePendingTasks2.Columns.Add("GenericField9")
            dtResetTasksQueuePendingTasks2.Columns.Add("GenericField10")
            dtResetTasksQueuePendingTasks2.Columns.Add("AccountTypeID")
            dtResetTasksQueuePendingTasks2.Columns.Add("AccountType")
            dtResetTasksQueuePendingTasks2.Columns.Add("Notes")
            dtResetTasksQueuePendingTasks2.Columns.Add("PasswordListID").DataType = System.Type.GetType("System.Int32")
            dtResetTasksQueuePendingTasks2.Columns.Add("PasswordList")
            dtResetTasksQueuePendingTasks2.Columns.Add("TreePath")
            dtResetTasksQueuePendingTasks2.Columns.Add("ADAccount").DataType = System.Type.GetType("System.Boolean")
            dtResetTasksQueuePendingTasks2.Columns.Add("ADDomainNetBIOS")
            dtResetTasksQueuePendingTasks2.Columns.Add("FQDN")
            dtResetTasksQueuePendingTasks2.Columns.Add("ADDomainLDAP")
            dtResetTasksQueuePendingTasks2.Columns.Add("ScheduledReset").DataType = System.Type.GetType("System.Boolean")
            dtResetTasksQueuePendingTasks2.Columns.Add("ScriptID")
            dtResetTasksQueuePendingTasks2.Columns.Add("PrivilegedAccountUserName")
            dtResetTasksQueuePendingTasks2.Columns.Add("PrivilegedAccountPassword")
            dtResetTasksQueuePendingTasks2.Columns.Add("KeyType")
            dtResetTasksQueuePendingTasks2.Columns.Add("PassPhrase")
            dtResetTasksQueuePendingTasks2.Columns.Add("PrivateKey")
            dtResetTasksQueuePendingTasks2.Columns.Add("HostID")
            dtResetTasksQueuePendingTasks2.Columns.Add("HostName")
            dtResetTasksQueuePendingTasks2.Columns.Add("HostType")
            dtResetTasksQueuePendingTasks2.Columns.Add("OperatingSystem")
            dtResetTasksQueuePendingTasks2.Columns.Add("SQLInstanceName")
            dtResetTasksQueuePendingTasks2.Columns.Add("DatabasePortNumber")
            dtResetTasksQueuePendingTasks2.Columns.Add("RemoteConnectionPortNumber")
            dtResetTasksQueuePendingTasks2.Columns.Add("DelayPasswordResetTasks")
            dtResetTasksQueuePendingTasks2.Columns.Add("Dependencies")
            dtResetTasksQueuePendingTasks2.Columns.Add("ScriptName")
            ' ScriptName and Script are not read from the queue query; they start as empty strings
            ' and are filled by the matching loop below.
            dtResetTasksQueuePendingTasks2.Columns.Add("Script")

            ' Lookup table of decrypted scripts, keyed by ScriptID. Both matching loops read it,
            ' and it is disposed after Stage2 returns.
            Dim dtResetTasksQueueScripts As New DataTable()
            dtResetTasksQueueScripts = New DataTable()
            dtResetTasksQueueScripts.Columns.Add("ScriptID").DataType = System.Type.GetType("System.Int32")
            dtResetTasksQueueScripts.Columns.Add("ScriptName")
            dtResetTasksQueueScripts.Columns.Add("Script")

            ' Holds one row per ResetTasks entry belonging to a queued password. ScriptName and
            ' Script start empty and are filled by the second matching loop.
            Dim dtResetTasksQueueDependencies As New DataTable()
            dtResetTasksQueueDependencies = New DataTable()
            dtResetTasksQueueDependencies.Columns.Add("TaskID").DataType = System.Type.GetType("System.Int32")
            dtResetTasksQueueDependencies.Columns.Add("DependencyType")
            dtResetTasksQueueDependencies.Columns.Add("DependencyName")
            dtResetTasksQueueDependencies.Columns.Add("HostID")
            dtResetTasksQueueDependencies.Columns.Add("PasswordID")
            dtResetTasksQueueDependencies.Columns.Add("ScriptID")
            dtResetTasksQueueDependencies.Columns.Add("ScriptName")
            dtResetTasksQueueDependencies.Columns.Add("Script")
            dtResetTasksQueueDependencies.Columns.Add("HostName")
            dtResetTasksQueueDependencies.Columns.Add("SQLInstanceName")
            dtResetTasksQueueDependencies.Columns.Add("DatabasePortNumber")
            dtResetTasksQueueDependencies.Columns.Add("RemoteConnectionPortNumber")
            dtResetTasksQueueDependencies.Columns.Add("OperatingSystem")


            ' The stored connection string is prefixed with the SQLOLEDB provider. The Using block
            ' closes the connection even if a decrypt or extract call throws partway through the
            ' rows.
            Using DBConnection2 As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)

                DBConnection2.Open()

                strSQLCommand = "SELECT * "
                strSQLCommand = strSQLCommand & "FROM [ResetTasksQueue] "
                ' Sorting by PasswordID keeps the queue rows for one password next to each other;
                ' rows with equal PasswordID have no defined order among themselves.
                strSQLCommand = strSQLCommand & "ORDER BY ResetTasksQueue.PasswordID"

                Dim command As New OleDbCommand(strSQLCommand, DBConnection2)
                Dim dataReader As OleDbDataReader = command.ExecuteReader

                ' On an empty queue the table stays empty, and the Count check below skips the
                ' script query, the dependency query and Stage2.
                If dataReader.HasRows Then

                    While dataReader.Read()
                        ' The new Password comes from the queue row's Password column and is
                        ' resolved through ExtractPasswordValue against the Passwords table.
                        ' OldPassword comes from the OldPassword column and is resolved against
                        ' ResetTasksQueue. Each generic field passes through
                        ' ExtractGenericFieldValue with its label and "True". The three
                        ' privileged-account secrets are only decrypted. If any of these calls
                        ' throws, the pass ends in the Catch block, so no row reaches Stage2 in
                        ' that run.
                        dtResetTasksQueuePendingTasks2.Rows.Add(dataReader("ResetTaskQueueID"), _
                            dataReader("QueuedAt"), _
                            dataReader("PasswordID"), _
                            dataReader("Title").ToString(), _
                            dataReader("UserName").ToString(), _
                            dataReader("Description").ToString(), _
                            dataReader("ExpiryDate"), _
                            dataReader("URL").ToString(), _
                            ExtractPasswordValue("Passwords", "PasswordID", dataReader("PasswordID"), "Password", AES_Decrypt(CheckNullByte(dataReader("Password")))), _
                            ExtractPasswordValue("ResetTasksQueue", "PasswordID", dataReader("PasswordID"), "Password", AES_Decrypt(CheckNullByte(dataReader("OldPassword")))), _
                            ExtractGenericFieldValue(dataReader("PasswordID"), dataReader("GenericField1").ToString(), "Generic Field 1", "True"), _
                            ExtractGenericFieldValue(dataReader("PasswordID"), dataReader("GenericField2").ToString(), "Generic Field 2", "True"), _
                            ExtractGenericFieldValue(dataReader("PasswordID"), dataReader("GenericField3").ToString(), "Generic Field 3", "True"), _
                            ExtractGenericFieldValue(dataReader("PasswordID"), dataReader("GenericField4").ToString(), "Generic Field 4", "True"), _
                            ExtractGenericFieldValue(dataReader("PasswordID"), dataReader("GenericField5").ToString(), "Generic Field 5", "True"), _
                            ExtractGenericFieldValue(dataReader("PasswordID"), dataReader("GenericField6").ToString(), "Generic Field 6", "True"), _
                            ExtractGenericFieldValue(dataReader("PasswordID"), dataReader("GenericField7").ToString(), "Generic Field 7", "True"), _
                            ExtractGenericFieldValue(dataReader("PasswordID"), dataReader("GenericField8").ToString(), "Generic Field 8", "True"), _
                            ExtractGenericFieldValue(dataReader("PasswordID"), dataReader("GenericField9").ToString(), "Generic Field 9", "True"), _
                            ExtractGenericFieldValue(dataReader("PasswordID"), dataReader("GenericField10").ToString(), "Generic Field 10", "True"), _
                            dataReader("AccountTypeID").ToString(), _
                            dataReader("AccountType").ToString(), _
                            dataReader("Notes").ToString(), _
                            dataReader("PasswordListID"), _
                            dataReader("PasswordList").ToString(), _
                            dataReader("TreePath").ToString(), _
                            dataReader("ADAccount"), _
                            dataReader("ADDomainNetBIOS").ToString(), _
                            dataReader("FQDN").ToString(), _
                            dataReader("ADDomainLDAP").ToString(), _
                            dataReader("ScheduledReset"), _
                            dataReader("ScriptID"), _
                            dataReader("PrivilegedAccountUserName").ToString(), _
                            AES_Decrypt(CheckNullByte(dataReader("PrivilegedAccountPassword"))), _
                            dataReader("KeyType").ToString(), _
                            AES_Decrypt(CheckNullByte(dataReader("PassPhrase"))), _
                            AES_Decrypt(CheckNullByte(dataReader("PrivateKey"))), _
                            dataReader("HostID").ToString(), _
                            dataReader("HostName").ToString(), _
                            dataReader("HostType").ToString(), _
                            dataReader("OperatingSystem").ToString(), _
                            dataReader("SQLInstanceName").ToString(), _
                            dataReader("DatabasePortNumber").ToString(), _
                            dataReader("RemoteConnectionPortNumber").ToString(), _
                            dataReader("DelayPasswordResetTasks").ToString(), _
                            dataReader("Dependencies").ToString(), _
                            "", _
                            "")
                    End While

                    dataReader.Dispose()
                    command.Dispose()

                End If

            End Using

            ' All later queries join back to ResetTasksQueue, so they are run only when the queue
            ' held at least one row.
            If dtResetTasksQueuePendingTasks2.Rows.Count > 0 Then

                Using DBConnection2 As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)

                    DBConnection2.Open()

                    ' The first half of the UNION returns the script of each queue row whose
                    ' ScriptID is nonzero. The second half returns the scripts of ResetTasks rows
                    ' whose PasswordID is queued. UNION drops duplicate result rows, so a script
                    ' used by both a queue row and a dependency task appears once.
                    strSQLCommand = "Select Scripts.ScriptID, Scripts.ScriptName, Scripts.Script "
                    strSQLCommand = strSQLCommand & "FROM [ResetTasksQueue] "
                    strSQLCommand = strSQLCommand & "INNER JOIN [Scripts] On Scripts.ScriptID = ResetTasksQueue.ScriptID "
                    strSQLCommand = strSQLCommand & "WHERE ResetTasksQueue.ScriptID <> 0 "
                    strSQLCommand = strSQLCommand & "UNION "
                    strSQLCommand = strSQLCommand & "Select Scripts.ScriptID, Scripts.ScriptName, Scripts.Script "
                    strSQLCommand = strSQLCommand & "FROM [ResetTasks] "
                    strSQLCommand = strSQLCommand & "INNER JOIN [Scripts] On Scripts.ScriptID = ResetTasks.ScriptID "
                    ' This join chain matches the one in the dependency query below, which only
                    ' narrows it further by host. As a result, every dependency row's ScriptID has
                    ' a matching row in the lookup table.
                    strSQLCommand = strSQLCommand & "INNER JOIN [ResetTasksQueue] On ResetTasksQueue.PasswordID = ResetTasks.PasswordID"

                    Dim command As New OleDbCommand(strSQLCommand, DBConnection2)
                    Dim dataReader As OleDbDataReader = command.ExecuteReader

                    If dataReader.HasRows Then
                        While dataReader.Read()
                            ' ScriptID is passed as a string, and the Int32 column converts it,
                            ' for example "7" to 7. The script body is decrypted once here and
                            ' reused for every row that refers to it.
                            dtResetTasksQueueScripts.Rows.Add(dataReader("ScriptID").ToString(), dataReader("ScriptName").ToString(), AES_Decrypt(CheckNullByte(dataReader("Script"))))
                        End While
                        dataReader.Dispose()
                        command.Dispose()

                    End If

                End Using


                ' For each queue row, the whole script table is scanned, and the last matching row
                ' wins. For example, a row with ScriptID "7" against script rows 3 and 7 gets the
                ' name and text of row 7. If nothing matches, both fields are set to empty
                ' strings.
                For intResetTaskIndex As Integer = 0 To dtResetTasksQueuePendingTasks2.Rows.Count - 1
                    Dim strScriptName As String = ""
                    Dim strScript As String = ""

                    ' The ID is compared as text. A DBNull ScriptID becomes "", which passes the
                    ' nonzero test, matches no script and leaves ScriptName and Script empty.
                    Dim strScriptID2 = dtResetTasksQueuePendingTasks2.Rows(intResetTaskIndex)("ScriptID").ToString()

                    ' Rows with ScriptID "0" skip the scan and keep the empty strings set by
                    ' Rows.Add.
                    If Not (strScriptID2 = "0") Then
                        For Each rowScripts2 As DataRow In dtResetTasksQueueScripts.Rows
                            Dim strScriptID As String = rowScripts2("ScriptID").ToString()
                            If (strScriptID = strScriptID2) Then
                                strScriptName = rowScripts2("ScriptName").ToString()
                                strScript = rowScripts2("Script").ToString()
                            End If
                        Next
                        dtResetTasksQueuePendingTasks2.Rows(intResetTaskIndex)("ScriptName") = strScriptName
                        dtResetTasksQueuePendingTasks2.Rows(intResetTaskIndex)("Script") = strScript
                    End If

                Next


                Using DBConnection2 As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)

                    DBConnection2.Open()

                    ' Only tasks whose ScriptID exists in Scripts survive the inner join. The join
                    ' to ResetTasksQueue is by PasswordID, so a password queued twice returns each
                    ' of its tasks twice. Host columns come from a left join and are NULL when no
                    ' Hosts row matches.
                    strSQLCommand = "Select ResetTasks.*, Hosts.HostName, Hosts.SQLInstanceName, Hosts.DatabasePortNumber, Hosts.RemoteConnectionPortNumber, Hosts.OperatingSystem "
                    strSQLCommand = strSQLCommand & "FROM [ResetTasks] "
                    strSQLCommand = strSQLCommand & "INNER JOIN [Scripts] On Scripts.ScriptID = ResetTasks.ScriptID "
                    strSQLCommand = strSQLCommand & "INNER JOIN [ResetTasksQueue] On ResetTasksQueue.PasswordID = ResetTasks.PasswordID "
                    strSQLCommand = strSQLCommand & "LEFT OUTER JOIN [Hosts] On Hosts.HostID = ResetTasks.HostID "
                    ' A task is kept if its host is managed or its HostID is 0. A nonzero HostID
                    ' with no Hosts row gives NULL for Unmanaged, which fails both tests, so that
                    ' task is dropped.
                    strSQLCommand = strSQLCommand & "WHERE (Hosts.Unmanaged = 0) OR (ResetTasks.HostID = 0) "
                    ' Stage2 receives each password's tasks together and in ascending OrderIndex,
                    ' because the table keeps this query's row order.
                    strSQLCommand = strSQLCommand & "ORDER BY ResetTasks.PasswordID, ResetTasks.OrderIndex"

                    Dim command As New OleDbCommand(strSQLCommand, DBConnection2)
                    Dim dataReader As OleDbDataReader = command.ExecuteReader

                    If dataReader.HasRows Then
                        While dataReader.Read()
                            ' The host columns come back as DBNull when HostID is 0 or has no
                            ' Hosts row; ToString turns them into empty strings. The two empty
                            ' strings are placeholders for ScriptName and Script.
                            dtResetTasksQueueDependencies.Rows.Add(dataReader("TaskID"), _
                                                                    dataReader("DependencyType").ToString(), _
                                                                    dataReader("DependencyName").ToString(), _
                                                                    dataReader("HostID"), _
                                                                    dataReader("PasswordID"), _
                                                                    dataReader("ScriptID"), _
                                                                    "", "", _
                                                                    dataReader("HostName").ToString(), _
                                                                    dataReader("SQLInstanceName").ToString(), _
                                                                    dataReader("DatabasePortNumber").ToString(), _
                                                                    dataReader("RemoteConnectionPortNumber").ToString(), _
                                                                    dataReader("OperatingSystem").ToString())

                        End While

                        dataReader.Dispose()
                        command.Dispose()

                    End If

                End Using

                ' The matching works the same way as the queue-row loop above. The last script row
                ' with an equal ScriptID supplies the name and text, and a ScriptID of "0" leaves
                ' both empty.
                If dtResetTasksQueueDependencies.Rows.Count > 0 Then
                    For intResetTaskIndex As Integer = 0 To dtResetTasksQueueDependencies.Rows.Count - 1
                        Dim strScriptName As String = ""
                        Dim strScript As String = ""

                        Dim strScriptID2 = dtResetTasksQueueDependencies.Rows(intResetTaskIndex)("ScriptID").ToString()

                        If Not (strScriptID2 = "0") Then
                            For Each rowScripts2 As DataRow In dtResetTasksQueueScripts.Rows
                                Dim strScriptID As String = rowScripts2("ScriptID").ToString()
                                If (strScriptID = strScriptID2) Then
                                    strScriptName = rowScripts2("ScriptName").ToString()
                                    strScript = rowScripts2("Script").ToString()
                                End If
                            Next
                            dtResetTasksQueueDependencies.Rows(intResetTaskIndex)("ScriptName") = strScriptName
                            dtResetTasksQueueDependencies.Rows(intResetTaskIndex)("Script") = strScript
                        End If

                    Next
                End If


                ' Stage2 receives the queue table and the dependency table with scripts already
                ' attached; the script lookup table itself is not passed on.
                ProcessPendingResetTasksStage2(dtResetTasksQueuePendingTasks2, dtResetTasksQueueDependencies)

            End If


            ' The lookup tables are disposed only after Stage2 returns, because the rows passed to
            ' it were filled from them during this pass.
            dtResetTasksQueueScripts.Dispose()
            dtResetTasksQueueScripts = Nothing

            dtResetTasksQueuePendingTasks2.Dispose()
            dtResetTasksQueuePendingTasks2 = Nothing

            ' Clearing the flag is the last step on the success path, so it stays True until
            ' Stage2 has returned.
            boolPasswordResetQueueProcessing = False

        Catch ex As Exception
            ' Resetting the flag here keeps a failed pass from leaving the queue marked as
            ' processing. The logged text names 'ProcessPendingResetTasks()', and the inner
            ' exception is written with its full ToString output, including its stack trace.
            boolPasswordResetQueueProcessing = False
            EventLog.WriteEntry("Error executing 'ProcessPendingResetTasks()' - " & ex.Message.ToString() & ", " & If(ex.InnerException IsNot Nothing, ex.InnerException.ToString(), ""), EventLogEntryType.Error)
        End Try

    End Sub


End Class
