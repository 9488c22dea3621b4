' Runs the discovery jobs of a Windows service: it finds computers in Active Directory, finds
' local administrator accounts on a host through a PowerShell script, stores new accounts as
' password records, and emails the results. DiscoverHosts reads computers from LDAP, filtered by
' operating system and last logon. QueryHostsToProcess reads managed hosts from the Hosts table.
' QueryHostForLocalAdminAccountDiscovery runs the script for one host, parses its JSON output and
' calls AddPassword for each account not already stored, unless simulation mode is on. Each query
' opens its own OLE DB connection from strDBConnectionString, and parameterized queries bind their
' values by position.
Imports System.Data.OleDb
Imports System.DirectoryServices
Imports Newtonsoft.Json

Partial Public Class PasswordstateService
    Inherits System.ServiceProcess.ServiceBase

#Region " Local Administrator Account Discovery Functions "

    ''' <summary>
    ''' Returns one row per outcome (HostName, UserName, Results): a script failure, a "nothing
    ''' found" note, or one row for each newly found account. Accounts that already have stored
    ''' passwords for this host produce no row. The result row is added in simulation mode too, even
    ''' though nothing is written. InitialPassword is overwritten for each account when
    ''' GenRandomPassword is set, so every new account gets its own generated value.
    ''' </summary>
    Public Function QueryHostForLocalAdminAccountDiscovery(ByVal HostID As String, ByVal HostName As String, ByVal OperatingSystem As String, ByVal Script As String, ByVal PasswordListID As String, ByVal InitialPassword As String, ByVal WindowsAccountsScriptID As String, ByVal PasswordList As String, ByVal EnablePasswordResetSchedule As String, ByVal PasswordResetSchedule As String, ByVal AddDaysToExpiryDate As String, ByVal AccountTypeID As String, ByVal ScriptName As String, ByVal TreePath As String, ByVal Title As String, ByVal Description As String, ByVal SimulationMode As Boolean, ByVal PrivilegedAccountID As Integer, ByVal PasswordResetEnabled As Boolean, ByVal RequiresCheckOut As Boolean, ByVal ChangeOnCheckin As Boolean, ByVal CheckInSchedule As String, ByVal ValidationScriptID As Integer, ByVal PasswordGeneratorID As Integer, ByVal GenRandomPassword As Boolean, ByVal PerformResetPassword As Boolean) As DataTable

        Dim ReturnValue As String = ""
        Dim NewPasswordTitle As String = ""
        Dim Descrip As String = ""
        Dim ExistingHostID As String = ""

        Dim DiscoveredAccountsDT As New DataTable
        Dim PasswordsDT As New DataTable
        Dim DiscoveredLocalAdminAccounts As DataTable

        ' The earlier New DataTable instance is replaced here, so only these columns exist on the
        ' returned table.
        DiscoveredAccountsDT = New DataTable
        DiscoveredAccountsDT.Columns.Add("HostName")
        DiscoveredAccountsDT.Columns.Add("UserName")
        DiscoveredAccountsDT.Columns.Add("Results")

        ' The column layout here is provisional, because the loop below replaces PasswordsDT with
        ' whatever QueryExistingLocalAdminPasswords returns.
        PasswordsDT = New DataTable
        PasswordsDT.Columns.Add("PasswordID")
        PasswordsDT.Columns.Add("Title")
        PasswordsDT.Columns.Add("UserName")
        PasswordsDT.Columns.Add("HostName")

        ' Run the discovery script
        Script = Replace(Script, "[HostName]", HostName)
        ReturnValue = ""
        ReturnValue = RunPowerShellScript(Script)

        ' The script reports errors as text starting with "failure:". The prefix is matched
        ' case-insensitively, and the whole message goes into the Results column with an empty
        ' UserName.
        If Left(ReturnValue.ToLower(), 8) = "failure:" Then
            DiscoveredAccountsDT.Rows.Add(HostName, "", ReturnValue.ToString())
        Else
            If ReturnValue.ToString() <> "" Then

                ' Turn JSON into Datatable
                DiscoveredLocalAdminAccounts = JsonConvert.DeserializeObject(Of DataTable)(ReturnValue)

                For Each Account As DataRow In DiscoveredLocalAdminAccounts.Rows

                    ' The variable is cleared for each account. It receives the new PasswordID
                    ' that AddPassword returns, not a host ID.
                    ExistingHostID = ""

                    PasswordsDT = QueryExistingLocalAdminPasswords(Account("UserName").ToString(), HostID)
                    ' An empty result means no stored password matches this user name on this
                    ' HostID. Only such accounts are treated as new.
                    If PasswordsDT.Rows.Count = 0 Then

                        Dim localHostName As String = ""

                        ' Upper and lower case forms are equal only when the name has no letters,
                        ' as with an IP address such as 10.0.0.5. That value is kept whole so it
                        ' is not cut at its first dot.
                        If HostName.ToUpper() = HostName.ToLower() Then
                            localHostName = HostName
                        Else
                            ' For a name such as srv01.corp.local, the first dot-separated label
                            ' gives srv01. That short form is used only in the title.
                            Dim parts As String() = HostName.Split(New Char() {"."c})
                            localHostName = parts(0)
                        End If

                        ' The title uses the short host name, while the description below uses the
                        ' full HostName. For Title "[HostName]\[UserName]", this gives
                        ' "srv01\Administrator".
                        NewPasswordTitle = Title.Replace("[UserName]", Account("UserName").ToString()).Replace("[HostName]", localHostName)
                        Descrip = Description.Replace("[UserName]", Account("UserName").ToString()).Replace("[HostName]", HostName)

                        If SimulationMode = False Then

                            If GenRandomPassword Then
                                ' A new password is drawn for this account from the given
                                ' generator and list before the record is created, so AddPassword
                                ' and ResetPassword receive the same value.
                                InitialPassword = GetRandomPassword(PasswordGeneratorID, PasswordListID)
                            End If

                            ' The string "0" is passed as ADDomainID. AccountTypeID and
                            ' PasswordListID are strings here and convert implicitly to
                            ' AddPassword's Integer parameters, so a non-numeric value fails at
                            ' this call.
                            ExistingHostID = AddPassword("0", HostID, HostName, OperatingSystem, NewPasswordTitle, Account("UserName").ToString(), AccountTypeID, InitialPassword, PasswordList, PasswordListID, EnablePasswordResetSchedule, PasswordResetSchedule, AddDaysToExpiryDate, PasswordResetEnabled, Descrip, PrivilegedAccountID, WindowsAccountsScriptID, RequiresCheckOut, ChangeOnCheckin, CheckInSchedule, ValidationScriptID)

                            If PerformResetPassword Then
                                ' The reset runs only after the record exists, because it is
                                ' addressed by the PasswordID that AddPassword returned.
                                ResetPassword(ExistingHostID, False, "Account Discovery", InitialPassword)
                            End If

                        End If

                        Dim path As String = ""
                        Dim listPath As String = ""

                        ' A root TreePath of "\" already ends in a separator. With list "Servers",
                        ' the root gives "\Servers", while TreePath "\IT" gives "\IT\Servers".
                        If TreePath = "\" Then
                            path = TreePath + PasswordList + " -> " + Account("UserName").ToString()
                            listPath = TreePath + PasswordList
                        Else
                            path = TreePath + "\" + PasswordList + " -> " + Account("UserName").ToString()
                            listPath = TreePath + "\" + PasswordList
                        End If

                        DiscoveredAccountsDT.Rows.Add(HostName, Account("UserName").ToString(), "New Local Administrator Account found and added to the Password List " + listPath + ". The appropriate Password Reset Script has also be associated with this record.")

                    End If

                Next

            Else
                ' An empty script output counts as no accounts found, and a single informational
                ' row is returned.
                DiscoveredAccountsDT.Rows.Add(HostName, "", "There were no new Local Admin Accounts found when executing this Discovery Job.")
            End If

        End If

        Return DiscoveredAccountsDT

    End Function

    ''' <summary>
    ''' Returns managed hosts (Unmanaged = 0), ordered by name. HostsFilter is an optional substring
    ''' match on HostName or Tag. OperatingSystems is a colon-separated list of exact OS names, for
    ''' example "Windows Server 2019:Windows 10". An empty OperatingSystems string still yields one
    ''' placeholder, bound to "", so only hosts with an empty OperatingSystem match.
    ''' </summary>
    Public Function QueryHostsToProcess(ByVal HostsFilter As String, ByVal OperatingSystems As String) As DataTable

        Dim ReturnValue As String = ""
        Dim sql As String = ""

        Dim Hosts As DataTable = New DataTable
        ' HostID is typed Integer so that later comparisons and sorts are numeric; the other two
        ' columns stay strings.
        Hosts.Columns.Add("HostID").DataType = GetType(Integer)
        Hosts.Columns.Add("HostName")
        Hosts.Columns.Add("OperatingSystem")

        Using conn As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)

            conn.Open()

            sql = "SELECT Hosts.HostID, Hosts.HostName, Hosts.OperatingSystem "
            sql = sql + "FROM [Hosts] "
            sql = sql + "WHERE (Hosts.Unmanaged = 0) "

            If HostsFilter <> "" Then
                ' The same filter value is bound twice, once for each LIKE placeholder, in the
                ' order they appear.
                sql = sql + " AND (Hosts.HostName LIKE ? OR Hosts.Tag LIKE ?) "
            End If

            sql = sql + " AND ("

            Dim OSList As String() = OperatingSystems.Split(":"c)
            For i As Integer = 0 To OSList.Count - 1
                ' One "?" is added for each OS name, and each is bound below in the same order,
                ' because OLE DB ignores parameter names and binds by position.
                sql = sql + "(Hosts.OperatingSystem = ?) OR "
            Next

            ' This trims the trailing "OR " from the last alternative. For two names, "(… = ?) OR
            ' (… = ?) OR " becomes "(… = ?) OR (… = ?) ", which the next line closes with ")".
            sql = sql.Substring(0, sql.Length - 3)
            sql = sql + ") "
            sql = sql + "ORDER BY Hosts.HostName"

            Dim mySQLCommand As New OleDbCommand(sql, conn)

            If HostsFilter <> "" Then
                ' The % wildcards on both sides make the LIKE a contains match. Any % or _ inside
                ' HostsFilter also act as wildcards.
                mySQLCommand.Parameters.AddWithValue("HostName", "%" & HostsFilter & "%")
                mySQLCommand.Parameters.AddWithValue("Tag", "%" & HostsFilter & "%")
            End If

            ' These must be added after the two filter parameters, because their placeholders come
            ' later in the SQL text.
            For i As Integer = 0 To OSList.Count - 1
                mySQLCommand.Parameters.AddWithValue("OperatingSystem" & i, OSList(i))
            Next

            Dim myReader As OleDbDataReader = mySQLCommand.ExecuteReader()

            If myReader.HasRows Then
                Do While myReader.Read()
                    Hosts.Rows.Add(myReader("HostID"), myReader("HostName").ToString(), myReader("OperatingSystem").ToString())
                Loop
            End If

        End Using

        Return Hosts

    End Function

#End Region

#Region " Send Email Report Functions "

    ''' <summary>
    ''' Builds one HTML body and queues it unchanged for every recipient linked to the job. Despite
    ''' its name, SendToList holds the message body, not addresses. Rows are sorted by HostName
    ''' before formatting, so the results table must have a HostName column.
    ''' </summary>
    Public Sub SendDiscoveryResultsReport(ByVal DataTable As DataTable, ByVal DiscoveryJobID As String, ByVal JobName As String, ByVal JobDescription As String, ByVal JobType As String, ByVal SimulationMode As Boolean)

        Dim SendToList As String = ""
        Dim DT As New DataTable

        DT = QueryUsersToEmailDiscoveryReportTo(DiscoveryJobID)

        SendToList = "<strong>Discovery Job Name</strong>: " + JobName + "<br />"
        SendToList = SendToList + "<strong>Description</strong>: " + JobDescription + "<br />"
        ' "New " is prefixed to the job type, which gives, for example, "New Local Admin
        ' Accounts".
        SendToList = SendToList + "<strong>Job Type</strong>: New " + JobType + "<br /><br />"

        If SimulationMode Then
            SendToList = SendToList + "<span style='color: #CC0033;'><strong>Simulation Mode:</strong> This Discovery Job was run in Simulation Mode, and no data was added/updated in the database.</span><br /><br />"
        End If

        ' Only the exact string "Local Admin Accounts" selects the account formatter. Any other
        ' JobType is reported as a dependencies job.
        If JobType = "Local Admin Accounts" Then
            If DataTable.Rows.Count = 0 Then
                SendToList = SendToList + "<span style='color: #CC0033;'><strong>Note:</strong> There were no new Local Admin Accounts found when executing this Discovery Job.</span><br />"
            Else
                SendToList = SendToList + FormatLocalAdminDiscoveryResultsDataTable(SortDataTable(DataTable, "HostName", "ASC"))
            End If
        Else
            If DataTable.Rows.Count = 0 Then
                SendToList = SendToList + "<span style='color: #CC0033;'><strong>Note:</strong> There were no new Dependencies found when executing this Discovery Job.</span><br />"
            Else
                SendToList = SendToList + FormatDependenciesDiscoveryResultsDataTable(SortDataTable(DataTable, "HostName", "ASC"))
            End If
        End If

        For Each row2 As DataRow In DT.Rows
            ' Each call passes the recipient's UserID, address and first name with the shared
            ' body. The empty strings and zeros fill QueueEmail's remaining arguments.
            QueueEmail("Discovery Job Results", row2("UserID"), row2("EmailAddress").ToString(), row2("FirstName").ToString(), "", "", "", "", "", SendToList, 0, 0)
        Next

        DT.Dispose()

    End Sub

    ''' <summary>
    ''' Queues an error report to the job's recipients and then records the job status with the
    ''' elapsed time. The status update runs only after every email has been queued, so an exception
    ''' while queuing skips it.
    ''' </summary>
    Public Sub SendFailedDiscoveryEmail(ByVal DiscoveryJobID As String, ByVal DiscoveryTook As String, ByVal JobName As String, ByVal JobDescription As String, ByVal JobType As String, ByVal ErrorMessage As String, ByVal SimulationMode As Boolean)

        Dim SendToList As String = ""
        Dim DT As New DataTable

        DT = QueryUsersToEmailDiscoveryReportTo(DiscoveryJobID)

        SendToList = "<strong>Error</strong>: It appears an error has occured executing a Discovery Job. Please review the detail below for more information.<br /><br />"
        SendToList = SendToList + "<strong>Discovery Job Name</strong>: " + JobName + "<br />"
        SendToList = SendToList + "<strong>Description</strong>: " + JobDescription + "<br />"
        SendToList = SendToList + "<strong>Job Type</strong>: New " + JobType + "<br /><br />"
        SendToList = SendToList + "<strong>Error</strong>: " + ErrorMessage + "<br /><br />"

        If SimulationMode Then
            SendToList = SendToList + "<span style='color: #CC0033;'><strong>Simulation Mode:</strong> This Discovery Job was run in Simulation Mode, and no data was added/updated in the database.</span><br /><br />"
        End If

        For Each row2 As DataRow In DT.Rows
            QueueEmail("Discovery Job Results", row2("UserID"), row2("EmailAddress").ToString(), row2("FirstName").ToString(), "", "", "", "", "", SendToList, 0, 0)
        Next

        ' This is the only place in this file where the job status is updated. The success path in
        ' SendDiscoveryResultsReport does not call it.
        UpdateJobStatus(DiscoveryJobID, DiscoveryTook)

        DT.Dispose()

    End Sub

#End Region

#Region " Shared Discovery Functions "

    ''' <summary>
    ''' Looks up a discovery script by name and decrypts it from the binary Script column. When no
    ''' row matches it returns "", and when several match, the last row read wins.
    ''' </summary>
    Public Function QueryDiscoveryJobScript(ByVal ScriptName As String) As String

        Dim ReturnValue As String = ""
        Dim sql As String = ""

        Using conn As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)

            conn.Open()

            sql = "SELECT Script "
            sql = sql + "FROM [DiscoveryScripts] "
            sql = sql + "WHERE (ScriptName = ?) "

            Dim mySQLCommand As New OleDbCommand(sql, conn)
            mySQLCommand.Parameters.AddWithValue("ScriptName", ScriptName)
            Dim myReader As OleDbDataReader = mySQLCommand.ExecuteReader()

            If myReader.HasRows Then
                Do While myReader.Read()
                    ' The column is cast directly to Byte(), so a NULL Script value throws here
                    ' instead of returning "".
                    ReturnValue = AES_Decrypt(DirectCast(myReader("Script"), Byte()))
                Loop
                myReader.Dispose()
                mySQLCommand.Dispose()
            End If

        End Using

        Return ReturnValue

    End Function

    ''' <summary>
    ''' Maps a job type to an account type ID. "Hosts" returns "0" without touching the database,
    ''' "Local Admin Accounts" looks up 'Windows', and any other value looks up 'Active Directory'.
    ''' If no row matches, the result stays "0".
    ''' </summary>
    Public Function QueryAppropriateAccountTypeID(ByVal JobType As String) As String

        Dim ReturnValue As String = ""
        Dim sql As String = ""
        Dim AccountTypeID As String = "0"

        If JobType = "Hosts" Then
            Return AccountTypeID
        End If

        Using conn As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)

            conn.Open()

            sql = "SELECT AccountTypeID "
            sql = sql + "FROM [AccountTypes] "

            If JobType = "Local Admin Accounts" Then
                sql = sql + "WHERE (AccountType = 'Windows') "
            Else  ' Active Directory Job Type
                sql = sql + "WHERE (AccountType = 'Active Directory') "
            End If

            Dim mySQLCommand As New OleDbCommand(sql, conn)
            Dim myReader As OleDbDataReader = mySQLCommand.ExecuteReader()

            If myReader.HasRows Then
                Do While myReader.Read()
                    ' If several rows share the account type name, the last one read is returned.
                    AccountTypeID = myReader("AccountTypeID").ToString()
                Loop
                myReader.Dispose()
                mySQLCommand.Dispose()
            End If

        End Using

        Return AccountTypeID

    End Function

    ''' <summary>
    ''' Same lookup by an arbitrary type name, but only managed types (Managed = 1) count. For an
    ''' unmanaged or unknown type it returns "0".
    ''' </summary>
    Public Function QueryAccountTypeID(ByVal AccountType As String) As String

        Dim ReturnValue As String = ""
        Dim sql As String = ""
        Dim AccountTypeID As String = "0"

        Using conn As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)

            conn.Open()

            sql = "SELECT AccountTypeID "
            sql = sql + "FROM [AccountTypes] "
            sql = sql + "WHERE (AccountType = ?) AND (Managed = 1)"

            Dim mySQLCommand As New OleDbCommand(sql, conn)
            mySQLCommand.Parameters.AddWithValue("AccountType", AccountType)
            Dim myReader As OleDbDataReader = mySQLCommand.ExecuteReader()

            If myReader.HasRows Then
                Do While myReader.Read()
                    AccountTypeID = myReader("AccountTypeID").ToString()
                Loop
                myReader.Dispose()
                mySQLCommand.Dispose()
            End If

        End Using

        Return AccountTypeID

    End Function

    ''' <summary>
    ''' Returns the script name for a Scripts.ScriptID, or "" when no script has that ID.
    ''' </summary>
    Public Function QueryPasswordResetScriptName(ByVal ScriptID As String) As String

        Dim ReturnValue As String = ""
        Dim sql As String = ""
        Dim ScriptName As String = ""

        Using conn As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)

            conn.Open()

            sql = "SELECT ScriptName "
            sql = sql + "FROM [Scripts] "
            sql = sql + "WHERE (ScriptID = ?) "

            Dim mySQLCommand As New OleDbCommand(sql, conn)
            mySQLCommand.Parameters.AddWithValue("ScriptID", ScriptID)
            Dim myReader As OleDbDataReader = mySQLCommand.ExecuteReader()

            If myReader.HasRows Then
                Do While myReader.Read()
                    ScriptName = myReader("ScriptName").ToString()
                Loop
                myReader.Dispose()
                mySQLCommand.Dispose()
            End If

        End Using

        Return ScriptName

    End Function

#End Region

#Region " Active Directory Host Discovery Functions "

    ''' <summary>
    ''' Searches LDAP for computer objects and returns HostName, OperatingSystem, Tag (the object's
    ''' OU path) and HostType. A computer is kept only if its operatingsystem attribute maps to one
    ''' of the colon-separated OperatingSystems names. If LastLogonDate is given, its
    ''' lastlogontimestamp must also be on or after that date. A computer with no lastlogontimestamp
    ''' passes the date check.
    ''' </summary>
    Public Function DiscoverHosts(ByVal FQDN As String, ByVal OU As String, ByVal RecurseChildOUs As String, ByVal OperatingSystems As String, ByVal LastLogonDate As String, ByVal PrivilegedAccountUserName As String, ByVal PrivilegedAccountPassword As String) As DataTable

        Dim DirectoryEntries As DataTable = New DataTable
        DirectoryEntries = New DataTable
        DirectoryEntries.Columns.Add("HostName")
        DirectoryEntries.Columns.Add("OperatingSystem")
        DirectoryEntries.Columns.Add("Tag")
        DirectoryEntries.Columns.Add("HostType")

        Dim OSDT As New DataTable
        ' This table of OS names, host types and AD attributes is used to translate each
        ' computer's raw operatingsystem value and to look up its host type.
        OSDT = QueryWindowsLinuxOperatingSystems()

        Dim Host As String = ""
        Dim OS As String = ""
        Dim DiscoveredHostName As String = ""
        Dim ValidOS As Boolean = False
        Dim ValidLogonDate As Boolean = True
        Dim searchRoot As String = ""
        Dim HostType As String = ""

        If OU <> "" Then
            searchRoot = "LDAP://" + FQDN + "/" + OU
        Else
            searchRoot = "LDAP://" + FQDN
        End If

        Using directoryEntry As DirectoryEntry = New DirectoryEntry(searchRoot, PrivilegedAccountUserName, PrivilegedAccountPassword, AuthenticationTypes.Secure)
            Using search As DirectorySearcher = New DirectorySearcher(directoryEntry)

                search.SizeLimit = 0 ' 0 = unlimited, which means use PageSize instead
                ' A non-zero PageSize makes the searcher request paged results, so domains with
                ' more computers than the server's per-query limit are still returned in full.
                search.PageSize = 1000

                ' Only the exact string "False" limits the search to direct children. Any other
                ' value, including "false", searches the whole subtree.
                If RecurseChildOUs = "False" Then
                    search.SearchScope = SearchScope.OneLevel
                Else
                    search.SearchScope = SearchScope.Subtree
                End If

                search.Filter = "(objectClass=computer)"

                Using results As SearchResultCollection = search.FindAll()

                    For Each result In results

                        ' These flags are reset for each computer so one entry's result cannot
                        ' leak into the next. DiscoveredHostName is not reset here.
                        OS = ""
                        ValidOS = False
                        ValidLogonDate = True
                        HostType = ""

                        Using resultEntry As DirectoryEntry = result.GetDirectoryEntry()
                        Host = resultEntry.Name.ToString()
                        ' The entry name comes back as "CN=PC01". The prefix is removed, leaving
                        ' "PC01".
                        If Host.StartsWith("CN=") Then
                            Host = Host.Remove(0, "CN=".Length)
                        End If

                        Dim ResultProperties As ResultPropertyCollection = result.Properties

                        For Each propertyName As String In ResultProperties.PropertyNames

                            ' Only these four attributes affect the result, and all other
                            ' properties are skipped. The attributes are visited in the order
                            ' PropertyNames returns them.
                            If propertyName.ToString().ToLower() = "lastlogontimestamp" Or propertyName.ToString().ToLower() = "dnshostname" Or propertyName.ToString().ToLower() = "name" Or propertyName.ToString().ToLower() = "operatingsystem" Then

                                For Each propValue As Object In ResultProperties(propertyName)

                                    If propertyName.ToString().ToLower() = "operatingsystem" Then
                                        ' The raw AD value is first translated through OSDT, so
                                        ' the filter compares against the translated name, not the
                                        ' directory text.
                                        OS = ReturnOSMatch(propValue.ToString(), OSDT)

                                        Dim OSList As String() = OperatingSystems.Split(":"c)
                                        ValidOS = False
                                        For i As Integer = 0 To OSList.Count - 1
                                            ' The comparison is case-insensitive. When a match is
                                            ' found, the host type comes from the same OSDT row
                                            ' lookup.
                                            If OSList(i).ToString().ToLower() = OS.ToString().ToLower() Then
                                                ValidOS = True
                                                HostType = ReturnHostType(OS, OSDT)
                                            End If
                                        Next
                                    End If

                                    ' Both dnshostname and name write DiscoveredHostName, so
                                    ' whichever is visited last decides the stored name. An empty
                                    ' dnshostname leaves the current value unchanged.
                                    If propertyName.ToString().ToLower() = "dnshostname" Then
                                        If propValue.ToString() <> "" Then
                                            DiscoveredHostName = propValue.ToString().ToLower()
                                        End If
                                    Else
                                        If propertyName.ToString().ToLower() = "name" Then
                                            DiscoveredHostName = Host.ToLower()
                                        End If
                                    End If

                                    If propertyName.ToString().ToLower() = "lastlogontimestamp" Then

                                        ' The attribute is a Windows FILETIME (100-nanosecond
                                        ' ticks since 1601). FromFileTime turns it into local
                                        ' time, and it is formatted with the current culture and
                                        ' parsed back by CDate below.
                                        Dim dt As String = DateTime.FromFileTime(propValue).ToString()

                                        If LastLogonDate.ToString() <> "" Then
                                            If CDate(dt) >= CDate(LastLogonDate) Then
                                                ValidLogonDate = True
                                            Else
                                                ' An old logon clears the host name as well as
                                                ' failing the date check, so the row below is
                                                ' skipped.
                                                DiscoveredHostName = ""
                                                ValidLogonDate = False
                                            End If
                                        Else
                                            ValidLogonDate = True
                                        End If

                                    End If

                                Next

                            End If

                        Next

                        ' Both conditions must hold. A computer with no operatingsystem attribute
                        ' never sets ValidOS, so it is never added.
                        If ValidOS And ValidLogonDate Then
                            Dim OUTag As String = ""
                            ' The full ADsPath and the "CN=…" name are passed, so the Tag becomes
                            ' the container path after the computer's own RDN.
                            OUTag = ReturnOUFromPath(resultEntry.Path.ToString(), resultEntry.Name.ToString())
                            DirectoryEntries.Rows.Add(DiscoveredHostName, OS, OUTag, HostType)
                        End If
                        End Using

                    Next

                End Using
            End Using

            ' This marks every added row as unchanged, so the table has no pending changes for any
            ' later comparison or update.
            DirectoryEntries.AcceptChanges()

        End Using

        OSDT.Dispose()
        Return DirectoryEntries

    End Function

    ''' <summary>
    ''' Loads the operating systems of the Windows, Linux and Unix host types, restricted by the
    ''' subquery's non-empty ADAttribute condition, along with each one's host type name.
    ''' DiscoverHosts uses this table to translate directory values.
    ''' </summary>
    Public Function QueryWindowsLinuxOperatingSystems() As DataTable

        Dim ReturnValue As String = ""
        Dim sql As String = ""

        Dim OperatingSystems As DataTable = New DataTable
        OperatingSystems = New DataTable
        OperatingSystems.Columns.Add("OperatingSystemID").DataType = GetType(Integer)
        OperatingSystems.Columns.Add("OperatingSystem")
        OperatingSystems.Columns.Add("HostTypeID").DataType = GetType(Integer)
        OperatingSystems.Columns.Add("HostType")
        OperatingSystems.Columns.Add("ADAttribute")

        Using conn As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)

            conn.Open()

            sql = "SELECT OperatingSystems.*, HostTypes.HostType "
            sql = sql + "FROM [OperatingSystems] "
            sql = sql + "INNER JOIN [HostTypes] ON HostTypes.HostTypeID = OperatingSystems.HostTypeID "
            sql = sql + "WHERE OperatingSystems.HostTypeID IN (SELECT HostTypeID FROM [HostTypes] WHERE (HostType = 'Windows' OR HostType = 'Linux' OR HostType = 'Unix') AND (ADAttribute <> '')) "
            sql = sql + "ORDER BY OperatingSystem"

            Dim mySQLCommand As New OleDbCommand(sql, conn)
            Dim myReader As OleDbDataReader = mySQLCommand.ExecuteReader()

            If myReader.HasRows Then
                Do While myReader.Read()
                    OperatingSystems.Rows.Add(myReader("OperatingSystemID"), myReader("OperatingSystem"), myReader("HostTypeID"), myReader("HostType"), myReader("ADAttribute"))
                Loop
                myReader.Dispose()
                mySQLCommand.Dispose()
            End If

        End Using

        Return OperatingSystems

    End Function

    Public Function ReturnOUFromPath(ByVal Path As String, ByVal CN As String) As String

        Dim ReturnValue As String = ""

        Dim index As Integer = Path.IndexOf(CN)
        If Not index = -1 Then
            Dim length As Integer = CN.Length
            ReturnValue = Path.Remove(0, index + length + 1)
        End If

        Return ReturnValue

    End Function

#End Region

#Region " Shared Add Password Function "

    ''' <summary>
    ''' Creates a discovered password record in three steps: insert the row and read its identity,
    ''' store the encrypted password under that ID, then write history and an audit entry. The steps
    ''' use separate connections and no transaction. The new PasswordID is returned, implicitly
    ''' converted to String.
    ''' </summary>
    Public Function AddPassword(ByVal ADDomainID As String, ByVal HostID As String, ByVal HostName As String, ByVal OperatingSystem As String, ByVal Title As String, ByVal UserName As String, ByVal AccountTypeID As Integer, ByVal InitialPassword As String, ByVal PasswordList As String, ByVal PasswordListID As Integer, ByVal EnablePasswordResetSchedule As Boolean, ByVal PasswordResetSchedule As String, ByVal AddDaysToExpiryDate As String, ByVal PasswordResetEnabled As Boolean, ByVal Description As String, ByVal PrivilegedAccountID As Integer, ByVal ScriptID As Integer, ByVal RequiresCheckOut As Boolean, ByVal ChangeOnCheckin As Boolean, ByVal CheckInSchedule As String, ByVal ValidationScriptID As Integer) As String

        Dim HostExists As String = ""
        Dim PasswordID As Integer = 0
        Dim RowsAffected As Integer = 0
        Dim sql As String = ""

        ' AddDaysToExpiryDate is a string converted implicitly to a number of days, for example
        ' "30" gives now plus 30 days. This value is also passed to the history entry when the
        ' reset schedule is off.
        Dim ExpiryDate As Object = Now.AddDays(AddDaysToExpiryDate)
        Dim Heartbeat As String = GenerateRandomHeartbeatTime(OperatingSystem)

        Using conn As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)

            ' NOCOUNT suppresses the INSERT's row-count message, so ExecuteScalar reads the SELECT
            ' @@IDENTITY result instead.
            sql = "SET NOCOUNT ON "
            sql = sql + "INSERT INTO [Passwords] (Title, UserName, Description, AccountTypeID, AllowExport, ExpiryDate, EnablePasswordResetSchedule, PasswordResetSchedule, AddDaysToExpiryDate, PasswordResetEnabled, AddedFromDiscovery, PasswordListID, GUID, PrivilegedAccountID, ScriptID, RequiresCheckOut, ChangeOnCheckin, CheckInSchedule, ValidationScriptID, HostID, ADDomainID, HeartbeatEnabled, HeartbeatSchedule) "
            sql = sql + "VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?) "
            sql = sql + "SELECT @@IDENTITY "
            sql = sql + "SET NOCOUNT OFF"

            Dim mySQLCommand As New OleDbCommand(sql, conn)

            ' Title, UserName and Description are cut to their first 255 characters before
            ' binding. The audit text below still uses the untruncated values.
            mySQLCommand.Parameters.AddWithValue("Title", Left(Title, 255))
            mySQLCommand.Parameters.AddWithValue("UserName", Left(UserName, 255))
            mySQLCommand.Parameters.AddWithValue("Description", Left(Description, 255))
            mySQLCommand.Parameters.AddWithValue("AccountTypeID", AccountTypeID)
            ' Parameters are bound by position, so this sequence must match the 23 columns in the
            ' INSERT list exactly, including the four schedule values in both branches.
            mySQLCommand.Parameters.AddWithValue("AllowExport", True)

            If EnablePasswordResetSchedule = True Then
                mySQLCommand.Parameters.AddWithValue("ExpiryDate", ExpiryDate)
                mySQLCommand.Parameters.AddWithValue("EnablePasswordResetSchedule", EnablePasswordResetSchedule)
                mySQLCommand.Parameters.AddWithValue("PasswordResetSchedule", PasswordResetSchedule)
                mySQLCommand.Parameters.AddWithValue("AddDaysToExpiryDate", AddDaysToExpiryDate)
            Else
                ' With the reset schedule disabled, all four schedule columns are stored as NULL
                ' rather than as the supplied values.
                mySQLCommand.Parameters.AddWithValue("ExpiryDate", DBNull.Value)
                mySQLCommand.Parameters.AddWithValue("EnablePasswordResetSchedule", DBNull.Value)
                mySQLCommand.Parameters.AddWithValue("PasswordResetSchedule", DBNull.Value)
                mySQLCommand.Parameters.AddWithValue("AddDaysToExpiryDate", DBNull.Value)
            End If

            mySQLCommand.Parameters.AddWithValue("PasswordResetEnabled", PasswordResetEnabled)
            mySQLCommand.Parameters.AddWithValue("AddedFromDiscovery", True)
            mySQLCommand.Parameters.AddWithValue("PasswordListID", PasswordListID)
            ' The GUID column receives a hash produced from the password list ID, not a random
            ' GUID.
            mySQLCommand.Parameters.AddWithValue("GUID", GenerateHMACHash(PasswordListID))
            mySQLCommand.Parameters.AddWithValue("PrivilegedAccountID", PrivilegedAccountID)
            mySQLCommand.Parameters.AddWithValue("ScriptID", ScriptID)
            mySQLCommand.Parameters.AddWithValue("RequiresCheckOut", RequiresCheckOut)
            mySQLCommand.Parameters.AddWithValue("ChangeOnCheckin", ChangeOnCheckin)
            mySQLCommand.Parameters.AddWithValue("CheckInSchedule", CheckInSchedule)
            mySQLCommand.Parameters.AddWithValue("ValidationScriptID", ValidationScriptID)
            mySQLCommand.Parameters.AddWithValue("HostID", HostID)
            mySQLCommand.Parameters.AddWithValue("ADDomainID", ADDomainID)
            mySQLCommand.Parameters.AddWithValue("HeartbeatEnabled", True)
            mySQLCommand.Parameters.AddWithValue("HeartbeatSchedule", Heartbeat)

            conn.Open()
            ' The identity comes back from the scalar query and is converted to the Integer
            ' PasswordID.
            PasswordID = CLng(mySQLCommand.ExecuteScalar())
            conn.Close()

            mySQLCommand.Dispose()

        End Using

        Using conn As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)

            ' The password is written only after the row exists, because its stored value includes
            ' the new PasswordID. Matching on PasswordListID as well limits the update to that
            ' list.
            sql = "UPDATE [Passwords] SET Password = ? WHERE (PasswordID = ?) AND (PasswordListID = ?)"

            Dim mySQLCommand As New OleDbCommand(sql, conn)
            ' The ID and the password are joined with "¿" before encryption. For ID 42 and
            ' password "abc", the plaintext is "42¿abc".
            mySQLCommand.Parameters.AddWithValue("Password", AES_Encrypt(PasswordID & "¿" & InitialPassword))
            mySQLCommand.Parameters.AddWithValue("PasswordID", PasswordID)
            mySQLCommand.Parameters.AddWithValue("PasswordListID", PasswordListID)

            conn.Open()
            RowsAffected = mySQLCommand.ExecuteNonQuery
            conn.Close()

            mySQLCommand.Dispose()

        End Using

        ' History receives the same "ID¿password" string, unencrypted at this point, together with
        ' the list name and expiry date.
        AddPasswordHistory(Title, UserName, Description, DBNull.Value, DBNull.Value, DBNull.Value, DBNull.Value, DBNull.Value, DBNull.Value, DBNull.Value, DBNull.Value, DBNull.Value, DBNull.Value, AccountTypeID, "", "", PasswordID & "¿" & InitialPassword, ExpiryDate, PasswordList, PasswordID)

        Dim AuditDetails As String = ""
        Dim SubAuditDetails As String = ""

        ' The audit text always names a Local Admin Account Discovery Job, whichever job called
        ' this method.
        AuditDetails = "The Passwordstate Windows Service added the new Password '" & UserName & "' (" & PasswordList & ") as a result of a Local Admin Account Discovery Job. "
        SubAuditDetails = "(Title = " & Title
        SubAuditDetails = SubAuditDetails & ", UserName = " & UserName
        SubAuditDetails = SubAuditDetails & ", Description = " & Description
        AuditDetails = AuditDetails & SubAuditDetails & ")."

        ' The audit row is linked to the list, the new password and the host.
        AddAuditing("Password Added", AuditDetails, PasswordListID, PasswordID, HostID)

        Return PasswordID

    End Function

#End Region

End Class
