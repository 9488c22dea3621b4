' Handles the database and reporting side of host discovery in the Passwordstate service. It
' records discovered hosts and password reset tasks, with an audit entry for each, and looks up
' existing hosts, passwords and reset tasks so callers can tell what is already known. It maps
' Active Directory operating system strings to known operating systems and host types. It flags a
' discovery job as in progress or finished. It builds HTML result tables and queues them by email
' to the users the job's access list allows. Every database method opens its own OleDb connection
' from strDBConnectionString with the SQLOLEDB provider, so no connection state is shared between
' calls.
Imports System.Data.OleDb

Partial Public Class PasswordstateService
    Inherits System.ServiceProcess.ServiceBase

#Region "Discovery Functions"

    ''' <summary>
    ''' Inserts one ResetTasks row linking a password and reset script to a host, then writes an
    ''' audit entry. PasswordListID is used only for the audit entry and is not stored in the row.
    ''' DependencyType and DependencyName are cut to 50 and 200 characters before insert, but the
    ''' audit text uses the full values.
    ''' </summary>
    Public Sub AddResetTask(ByVal DependencyType As String, ByVal DependencyName As String, ByVal HostID As String, ByVal HostName As String, ByVal PasswordListID As Integer, ByVal PasswordID As Integer, _
                            ByVal ScriptID As Integer, ByVal ScriptName As String, ByVal TreePathUserName As String)
    
        Dim ValueToEncrypt As String = ""
        Dim SQL As String = ""
        Dim intRecordAffected As Integer = 0
        Dim intIdentity As Integer = 0

        Using conn As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)

            ' The placeholders are positional, so the AddWithValue calls below must stay in the
            ' same order as the column list; OrderIndex is always written as 0.
            SQL = "INSERT INTO [ResetTasks] (DependencyType, DependencyName, HostID, PasswordID, ScriptID, OrderIndex) "
            SQL &= "VALUES (?, ?, ?, ?, ?, ?) "
            Dim cmd As New OleDbCommand(SQL, conn)
            cmd.Parameters.AddWithValue("DependencyType", Left(DependencyType, 50))
            cmd.Parameters.AddWithValue("DependencyName", Left(DependencyName, 200))
            cmd.Parameters.AddWithValue("HostID", HostID)
            cmd.Parameters.AddWithValue("PasswordID", PasswordID)
            cmd.Parameters.AddWithValue("ScriptID", ScriptID)
            cmd.Parameters.AddWithValue("OrderIndex", "0")

            conn.Open()
            intRecordAffected = cmd.ExecuteNonQuery()
            conn.Close()
            cmd.Dispose()

            Dim AuditDescription As String = ""
            
            ' An empty DependencyType means the script is linked to the host directly, so the
            ' audit wording leaves out any dependency.
            If DependencyType <> "" Then
                AuditDescription = "The Passwordstate Windows Service "
                AuditDescription &= "associated a new " & DependencyType & " Dependency called '" & DependencyName & "' and Password Reset Script called '" & ScriptName & "' to Host '" & HostName & "'. Password being used is '" & TreePathUserName & ".'"
            Else
                AuditDescription = "The Passwordstate Windows Service "
                AuditDescription &= "associated the Password Reset Script called '" & ScriptName & "' to Host '" & HostName & "'. Password being used is '" & TreePathUserName & ".'"
            End If

            AddAuditing("Password Reset Task Added", AuditDescription, PasswordListID, PasswordID, HostID)


        End Using


    End Sub

    ''' <summary>
    ''' Returns PasswordID, Title, UserName and HostName for each undeleted password that has this
    ''' user name, is tied to this host through Passwords.HostID, and sits in a list with password
    ''' reset enabled. The outer join to ResetTasks can return the same password once per reset task
    ''' it has, so callers may see repeated PasswordIDs. A password with no matching host row gets
    ''' an empty HostName, because DBNull.ToString() gives an empty string.
    ''' </summary>
    Public Function QueryExistingLocalAdminPasswords(ByVal UserName As String, ByVal HostID As String) As DataTable

        Dim SQL As String = ""
        Dim dt As New DataTable

        dt = New DataTable
        ' Each column is added without a type, so it is a String column and every value below is
        ' stored as text.
        dt.Columns.Add("PasswordID")
        dt.Columns.Add("Title")
        dt.Columns.Add("UserName")
        dt.Columns.Add("HostName")

        Using conn As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)

            conn.Open()

            SQL = "SELECT Passwords.PasswordID, Passwords.Title, Passwords.UserName, Hosts.HostName "
            SQL &= "FROM [Passwords] "
            SQL &= "INNER JOIN [PasswordLists] ON PasswordLists.PasswordListID = Passwords.PasswordListID "
            SQL &= "FULL OUTER JOIN [ResetTasks] ON ResetTasks.PasswordID = Passwords.PasswordID "
            SQL &= "FULL OUTER JOIN [Scripts] ON Scripts.ScriptID = ResetTasks.ScriptID "
            SQL &= "LEFT OUTER JOIN [Hosts] ON Hosts.HostID = Passwords.HostID "
            SQL &= "WHERE (Passwords.Deleted = 0) AND (Passwords.UserName = ?) AND (Passwords.HostID = ?) AND (PasswordLists.PasswordResetEnabled = 1) "


            Dim cmd As New OleDbCommand(SQL, conn)
            cmd.Parameters.AddWithValue("UserName", UserName)
            cmd.Parameters.AddWithValue("HostID", HostID)


            Dim dr As OleDbDataReader = cmd.ExecuteReader()

            If dr.HasRows Then
                Do While dr.Read()
                    dt.Rows.Add(New Object() {dr("PasswordID").ToString(), dr("Title").ToString(), dr("UserName").ToString(), dr("HostName").ToString()})
                Loop

                dr.Dispose()
                cmd.Dispose()

            End If


            
        End Using

        ' AcceptChanges marks the loaded rows as unchanged, so callers see no rows in the Added
        ' state.
        dt.AcceptChanges()
        Return dt

    End Function

    ''' <summary>
    ''' Unlike QueryExistingLocalAdminPasswords, the host is matched by name through
    ''' ResetTasks.HostID. The result is True only if some enabled-list password with this user name
    ''' already has a reset task on a host named HostName. A password tied to the host only through
    ''' Passwords.HostID does not count.
    ''' </summary>
    Public Function QueryLocalAdminAccountExistsForHost(ByVal HostName As String, ByVal UserName As String) As Boolean
        Dim SQL As String = ""
        Dim blnExists As Boolean = False

        Using conn As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)

            conn.Open()

            SQL = "SELECT Passwords.PasswordID "
            SQL &= "FROM [Passwords] "
            SQL &= "INNER JOIN [PasswordLists] ON PasswordLists.PasswordListID = Passwords.PasswordListID "
            SQL &= "FULL OUTER JOIN [ResetTasks] ON ResetTasks.PasswordID = Passwords.PasswordID "
            SQL &= "FULL OUTER JOIN [Hosts] ON Hosts.HostID = ResetTasks.HostID "
            SQL &= "FULL OUTER JOIN [Scripts] ON Scripts.ScriptID = ResetTasks.ScriptID "
            SQL &= "WHERE (Passwords.Deleted = 0) AND (Passwords.UserName = ?) AND (PasswordLists.PasswordResetEnabled = 1) AND (Hosts.HostName = ?) "

            Dim cmd As New OleDbCommand(SQL, conn)
            cmd.Parameters.AddWithValue("UserName", UserName)
            cmd.Parameters.AddWithValue("HostName", HostName)

            Dim dr As OleDbDataReader = cmd.ExecuteReader()

            ' Only whether any row exists matters; no columns are read.
            If dr.HasRows Then
                blnExists = True
                dr.Dispose()
                cmd.Dispose()
            End If
        End Using

        Return blnExists
    End Function

    ''' <summary>
    ''' Returns the OperatingSystem value of the first OSDataTable row whose ADAttribute appears,
    ''' ignoring case, anywhere in the cleaned input. Row order decides ties. It returns an empty
    ''' string when nothing matches, and also when an exception is logged to the event log.
    ''' </summary>
    Public Function ReturnOSMatch(ByVal OperatingSystem As String, ByVal OSDataTable As DataTable) As String

        Dim rtnOSValue As String = ""

        Try
            ' Trademark and registered signs are removed and the text trimmed before matching, so
            ' "Windows Server™ 2019" is compared as "windows server 2019". A row whose ADAttribute
            ' is empty matches any input, because Contains("") is true.
            OperatingSystem = OperatingSystem.Replace("™", "")
            OperatingSystem = OperatingSystem.Replace("®", "")
            OperatingSystem = OperatingSystem.Trim()

            For Each row As DataRow In OSDataTable.Rows
                If OperatingSystem.ToLower().Contains(row("ADAttribute").ToString().ToLower()) Then
                    rtnOSValue = row("OperatingSystem").ToString()
                    Exit For
                End If
            Next
        Catch ex As Exception
            EventLog.WriteEntry("An error has occurred executing the call 'ReturnOSMatch' - " & ex.Message & "&stacktrace=" & ex.StackTrace, EventLogEntryType.Error)
        End Try

        Return rtnOSValue

    End Function

    ''' <summary>
    ''' Needs an exact match, ignoring case, against the OperatingSystem column. It can take the
    ''' value ReturnOSMatch returns from the same table. It returns an empty string if no row
    ''' matches. There is no Try block, so a null OperatingSystem or a missing column throws to the
    ''' caller.
    ''' </summary>
    Public Function ReturnHostType(ByVal OperatingSystem As String, ByVal OSDataTable As DataTable) As String

        Dim rtnOSValue As String = ""

        For Each row As DataRow In OSDataTable.Rows
            If OperatingSystem.ToLower() = row("OperatingSystem").ToString().ToLower() Then
                rtnOSValue = row("HostType").ToString()
                Exit For
            End If
        Next

        Return rtnOSValue

    End Function

    ''' <summary>
    ''' An empty DiscoveryTook marks the job as started (InProgress = 1). Any other value marks it
    ''' finished (InProgress = 0) and stores that value as the job's duration. Callers therefore
    ''' call it once with "" at the start and once with the elapsed text at the end.
    ''' </summary>
    Public Sub UpdateJobStatus(ByVal DiscoveryJobID As String, ByVal DiscoveryTook As String)

        Dim SQL As String = ""
        Dim intRecord As Integer = 0
         
        Using conn As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)

            If DiscoveryTook = "" Then
                ' When we start a Job
                SQL = "UPDATE [DiscoveryJobs] SET InProgress = 1 WHERE DiscoveryJobID = ?"

                Dim cmd As New OleDbCommand(SQL, conn)
                cmd.Parameters.AddWithValue("DiscoveryJobID", DiscoveryJobID)

                conn.Open()
                intRecord = cmd.ExecuteNonQuery()
                conn.Close()
                cmd.Dispose()
                conn.Dispose()
            Else
                ' When we end a Job
                SQL = "UPDATE [DiscoveryJobs] SET InProgress = 0, DiscoveryTook = ? WHERE DiscoveryJobID = ?"

                Dim cmd As New OleDbCommand(SQL, conn)
                cmd.Parameters.AddWithValue("DiscoveryTook", DiscoveryTook)
                cmd.Parameters.AddWithValue("DiscoveryJobID", DiscoveryJobID)

                conn.Open()
                intRecord = cmd.ExecuteNonQuery()
                conn.Close()
                cmd.Dispose()
                conn.Dispose()

            End If


        End Using

    End Sub

    ''' <summary>
    ''' Loads every row of Hosts into a table. The Unmanaged column is Boolean and the others are
    ''' untyped String columns, so HostID is held as text. The DiscoveryJobID parameter does not
    ''' filter the rows, because the SQL has no placeholder for it.
    ''' </summary>
    Public Function QueryExistingHosts(ByVal DiscoveryJobID As Integer) As DataTable
        Dim SQL As String = ""

        Dim dt As New DataTable

        dt = New DataTable
        dt.Columns.Add("HostID")
        dt.Columns.Add("HostName")
        dt.Columns.Add("OperatingSystem")
        dt.Columns.Add("Tag")
        dt.Columns.Add("DiscoveryJobID")
        dt.Columns.Add("HostType")
        dt.Columns.Add("Unmanaged").DataType = GetType(Boolean)

        Using conn As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)

            conn.Open()

            SQL = "SELECT HostID, HostName, OperatingSystem, Tag, DiscoveryJobID, HostType, Unmanaged "
            SQL &= "FROM [Hosts] "


            Dim cmd As New OleDbCommand(SQL, conn)
            cmd.Parameters.AddWithValue("DiscoveryJobID", DiscoveryJobID)
            Dim dr As OleDbDataReader = cmd.ExecuteReader()

            If dr.HasRows Then
                Do While dr.Read()

                    dt.Rows.Add(New Object() {dr("HostID"), dr("HostName").ToString(), dr("OperatingSystem").ToString(), dr("Tag").ToString(), dr("DiscoveryJobID").ToString(), _
                                             dr("HostType").ToString(), dr("Unmanaged")})

                Loop

                dr.Dispose()
                cmd.Dispose()
            End If


        End Using

        dt.AcceptChanges()
        Return dt

    End Function

    ''' <summary>
    ''' Finds hosts by their Tag column, where AddHost may store the host's OU. When RecurseChildOUs
    ''' is exactly the text "True", the match is a LIKE on '%OU%', so the tag only has to contain
    ''' the OU. For example, OU "OU=Servers,DC=corp" also matches the tag
    ''' "OU=Web,OU=Servers,DC=corp". Any other value needs an exact match.
    ''' </summary>
    Public Function QueryExistingHostsByOU(ByVal OU As String, ByVal RecurseChildOUs As String) As DataTable
        Dim SQL As String = ""

        Dim dt As New DataTable

        dt = New DataTable
        dt.Columns.Add("HostID")
        dt.Columns.Add("HostName")
        dt.Columns.Add("OperatingSystem")
        dt.Columns.Add("Tag")
        dt.Columns.Add("ADOU")

        Using conn As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)

            conn.Open()

            SQL = "SELECT HostID, HostName, OperatingSystem, Tag  "
            SQL &= "FROM [Hosts] "
            If RecurseChildOUs = "True" Then
                SQL &= "WHERE (Tag LIKE ?)"
            Else
                SQL &= "WHERE (Tag = ?)"
            End If

            Dim cmd As New OleDbCommand(SQL, conn)
            If RecurseChildOUs = "True" Then
                ' The wildcards are added to the parameter value rather than the SQL text, so the
                ' OU is still passed as a bound parameter.
                cmd.Parameters.AddWithValue("Tag", "%" & OU & "%")
            Else
                cmd.Parameters.AddWithValue("Tag", OU)
            End If
            Dim dr As OleDbDataReader = cmd.ExecuteReader()

            If dr.HasRows Then
                Do While dr.Read()

                    ' The ADOU column gets the OU that was searched for, not a value read from the
                    ' database. This lets callers see which OU query produced each row.
                    dt.Rows.Add(New Object() {dr("HostID"), dr("HostName").ToString(), dr("OperatingSystem").ToString(), dr("Tag").ToString(), OU})

                Loop

                dr.Dispose()
                cmd.Dispose()
            End If


        End Using

        dt.AcceptChanges()
        Return dt

    End Function

    ''' <summary>
    ''' Returns True if at least one row's Field column equals FieldValue. A String column is
    ''' compared as text. Any other column is read as Int32 and compared with FieldValue, which
    ''' Visual Basic converts implicitly. Columns created by Columns.Add without a type are String,
    ''' so tables built by the Query methods above take the text branch for their ID columns.
    ''' </summary>
    Public Shared Function QueryValueExistsInDataTable(ByVal DataTable As DataTable, ByVal Field As String, ByVal FieldValue As String) As Boolean


        Dim blnFound As Boolean = False

        Dim rows
        If DataTable.Columns(Field).DataType = System.Type.GetType("System.String") Then
            rows = From row In DataTable Where row.Field(Of String)(Field) = FieldValue
        Else
            rows = From row In DataTable Where row.Field(Of Int32)(Field) = FieldValue
        End If

        ' The loop body only runs when the query yields a row, so reaching it once is enough to
        ' return True.
        For Each row In rows
            blnFound = True
        Next

        Return blnFound

    End Function

    ''' <summary>
    ''' Inserts a discovered host with a random heartbeat time and writes an audit entry carrying
    ''' the new HostID. SQL Server, MySQL and Oracle flags start False, the database fields start
    ''' null, and the host starts as managed.
    ''' </summary>
    Public Sub AddHost(ByVal HostName As String, ByVal OperatingSystem As String, ByVal Tag As String, ByVal HostType As String, ByVal PopulateTagWithOU As String, ByVal DiscoveryJobID As String, _
                       ByVal RemoteConnectionType As String, ByVal RemoteConnectionPortNumber As String)
        Dim SQL As String = ""
        Dim intID As Integer = 0
        Dim ValueToEncrypt As String = ""
        Dim HeartbeatHour As Integer = 0
        Dim HeartbeatMinute As Integer = 0

        Dim HeartbeatTime As String = ""
        ' Runs before this method's own connection is opened, because GenerateRandomHeartbeatTime
        ' opens a separate connection to read the OS heartbeat window. The returned "HH:mm", for
        ' example "09:05", splits into hour 9 and minute 5 through implicit string-to-integer
        ' conversion.
        HeartbeatTime = GenerateRandomHeartbeatTime(OperatingSystem)
        Dim HeartbeatTimeParts() As String = HeartbeatTime.Split(":")
        HeartbeatHour = HeartbeatTimeParts(0)
        HeartbeatMinute = HeartbeatTimeParts(1)

        Using conn As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)

        ' SET NOCOUNT ON stops the INSERT from returning a row count, so ExecuteScalar reads the
        ' value of SELECT @@IDENTITY, which is the new HostID.
        SQL = "SET NOCOUNT ON "

        SQL &= "INSERT INTO [Hosts] (HostName, HostType, OperatingSystem, SQLServer, SQLInstanceName, MySQLServer, DatabasePortNumber, RemoteConnectionType, RemoteConnectionPortNumber, RemoteConnectionParameters, Unmanaged, OracleServer, Tag, DiscoveryJobID, HeartbeatHour, HeartbeatMinute) "
        SQL &= "VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?)"
        SQL &= "SELECT @@IDENTITY "
        SQL &= "SET NOCOUNT OFF"

        Using cmd As New OleDbCommand(SQL, conn)
        cmd.Parameters.AddWithValue("HostName", Left(HostName, 200))
        cmd.Parameters.AddWithValue("HostType", Left(HostType, 50))
        cmd.Parameters.AddWithValue("OperatingSystem", Left(OperatingSystem, 50))
        cmd.Parameters.AddWithValue("SQLServer", False)
        cmd.Parameters.AddWithValue("SQLInstanceName", DBNull.Value)
        cmd.Parameters.AddWithValue("MySQLServer", False)
        cmd.Parameters.AddWithValue("DatabasePortNumber", DBNull.Value)
        cmd.Parameters.AddWithValue("RemoteConnectionType", Left(RemoteConnectionType, 50))
        cmd.Parameters.AddWithValue("RemoteConnectionPortNumber", RemoteConnectionPortNumber)
        cmd.Parameters.AddWithValue("RemoteConnectionParameters", DBNull.Value)
        cmd.Parameters.AddWithValue("Unmanaged", False)
        cmd.Parameters.AddWithValue("OracleServer", False)
        ' The OU-based tag is stored, cut to 1000 characters, only when PopulateTagWithOU is
        ' exactly "True". Otherwise Tag is null, and QueryExistingHostsByOU will not find the
        ' host.
        If PopulateTagWithOU = "True" Then
            cmd.Parameters.AddWithValue("Tag", Left(Tag, 1000))
        Else
            cmd.Parameters.AddWithValue("Tag", DBNull.Value)
        End If
        cmd.Parameters.AddWithValue("DiscoveryJobID", DiscoveryJobID)
        cmd.Parameters.AddWithValue("HeartbeatHour", HeartbeatHour)
        cmd.Parameters.AddWithValue("HeartbeatMinute", HeartbeatMinute)

        conn.Open()
        ' The identity comes back as a decimal. CLng converts it, and assigning it to the Integer
        ' intID narrows it again.
        intID = CLng(cmd.ExecuteScalar())
        conn.Close()
        cmd.Dispose()
        conn.Dispose()
        End Using
        End Using

        ' Runs after both Using blocks, so the audit write does not overlap the insert connection.
        ' The audit text always says the type is 'Windows', whatever HostType was passed.
        AddAuditing("Host Added", "The Passwordstate Windows Service added a new Host called '" & HostName & "' of Type 'Windows' and Operating System of '" & OperatingSystem & "'.", 0, 0, intID)

    End Sub

    ''' <summary>
    ''' Returns "HH:mm", for example "09:05". AddHost splits this on ":" into hour and minute.
    ''' </summary>
    Public Function GenerateRandomHeartbeatTime(ByVal OperatingSystem As String) As String

        ' When neither OperatingSystem nor a matching OperatingSystems row gives a window, both
        ' hours stay 0 and any hour from 0 to 23 is drawn. If several rows match, the last one
        ' read sets the window.
        Dim Hour As Integer = 0
        Dim Minute As Integer = 0
        Dim AddOneMore As Integer = 0
        Dim HeartbeatStartHour As Integer = 0
        Dim HeartbeatEndHour As Integer = 0

        Dim SQL As String = ""
        Dim rtnTime As String = ""

        Dim rnd As New Random()

        If OperatingSystem <> "" Then
            Using conn As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
                conn.Open()

                SQL = "SELECT HeartbeatStartHour, HeartbeatEndHour "
                SQL &= "FROM [OperatingSystems] "
                SQL &= "WHERE (OperatingSystem = ?)"

                Dim cmd As New OleDbCommand(SQL, conn)
                cmd.Parameters.AddWithValue("OperatingSystem", OperatingSystem)

                Dim dr As OleDbDataReader = cmd.ExecuteReader()

                If dr.HasRows Then
                    While dr.Read()
                        HeartbeatStartHour = dr("HeartbeatStartHour")
                        HeartbeatEndHour = dr("HeartbeatEndHour")
                    End While
                End If
                cmd.Dispose()
            End Using
        End If

        If HeartbeatStartHour = 0 And HeartbeatEndHour = 0 Then
            Hour = rnd.Next(0, 24)
        Else
            ' A start hour later than the end hour means the window wraps past midnight. A coin
            ' flip (Next(0, 2) gives 0 or 1) picks either the late part or the early part. For
            ' example, start 22 and end 4 gives 22–23 or 0–4.
            If HeartbeatStartHour > HeartbeatEndHour Then
                AddOneMore = rnd.Next(0, 2)
                If AddOneMore = 0 Then
                    Hour = rnd.Next(HeartbeatStartHour, 24)
                Else
                    Hour = rnd.Next(0, HeartbeatEndHour + 1)
                End If
            Else
                ' Random.Next excludes its upper bound, so adding 1 makes the end hour possible.
                ' Start 9 and end 17 gives 9 to 17.
                Hour = rnd.Next(HeartbeatStartHour, HeartbeatEndHour + 1)
            End If
        End If

        Minute = rnd.Next(0, 60)

        ' A drawn hour equal to the end hour is moved back one, wrapping 0 to 23. With window
        ' 9–17, a draw of 17 becomes 16. With no window (end hour 0), a draw of 0 becomes 23, so
        ' hour 0 is never returned in that case.
        If Hour = HeartbeatEndHour Then
            Hour = Hour - 1
            If Hour = -1 Then
                Hour = 23
            End If
        End If

        ' The "00" format pads both parts to two digits, which gives the "HH:mm" shape that
        ' AddHost splits on ":".
        rtnTime = Hour.ToString("00") & ":" & Minute.ToString("00")

        Return rtnTime

    End Function

    ''' <summary>
    ''' Builds one HTML body with the job details, an optional simulation notice, and either a
    ''' no-new-hosts note or the hosts table sorted by HostName ascending. It then queues the same
    ''' body once for each recipient from QueryUsersToEmailDiscoveryReportTo. No email is queued if
    ''' that list is empty.
    ''' </summary>
    Public Sub SendNewHostsEmailReport(ByVal DataTable As DataTable, ByVal DiscoveryJobID As String, ByVal JobName As String, ByVal JobDescription As String, ByVal JobType As String, ByVal SimulationMode As Boolean)

        Dim strBody As String = ""

        Dim dtUsersToEmail As New DataTable
        dtUsersToEmail = QueryUsersToEmailDiscoveryReportTo(DiscoveryJobID)

        strBody = "<strong>Discovery Job Name</strong>: " & JobName & "<br />"
        strBody &= "<strong>Description</strong>: " & JobDescription & "<br />"
        strBody &= "<strong>Job Type</strong>: New " & JobType & "<br /><br />"

        If SimulationMode = True Then strBody &= "<span style='color: #CC0033;'><strong>Simulation Mode:</strong> This Discovery Job was run in Simulation Mode, and no data was added/updated in the database.</span><br /><br />"

        If DataTable.Rows.Count = 0 Then
            strBody &= "<span style='color: #CC0033;'><strong>Note:</strong> There were no new Hosts found when executing this Discovery Job.</span><br />"
        Else
            strBody &= FormatNewHostsResultsDataTable(SortDataTable(DataTable, "HostName", "ASC"))
        End If

        For Each objRow As DataRow In dtUsersToEmail.Rows
            QueueEmail("Discovery Job Results", objRow("UserID"), objRow("EmailAddress").ToString(), objRow("FirstName").ToString(), "", "", "", "", "", strBody, 0, 0)
        Next
        dtUsersToEmail.Dispose()

    End Sub

    ''' <summary>
    ''' Finds the enabled users with a non-empty email address who may see the discovery job. A
    ''' DiscoveryJobsACL row with UserID '0' and SecurityGroupID '0' means everyone, and selects
    ''' every such user. Otherwise the result combines members of the listed security groups with
    ''' directly listed users.
    ''' </summary>
    Public Function QueryUsersToEmailDiscoveryReportTo(ByVal DiscoveryJobID As String) As DataTable
        Dim blnEveryone As Boolean = False
        Dim SQL As String = ""
        Dim WhereClause As String = ""
        Dim OrderBy As String = ""
        Dim GroupCount As Integer = 0

        Dim dt As New DataTable

        dt = New DataTable
        dt.Columns.Add("UserID")
        dt.Columns.Add("FirstName")
        dt.Columns.Add("Surname")
        dt.Columns.Add("EmailAddress")

        Using conn As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
            ' This command is built with the still-empty SQL string and is replaced below before
            ' it is executed.
            Dim cmd As New OleDbCommand(SQL, conn)

            conn.Open()

            'First check to see if Everyone has view access - if so, get all user accounts email addresses.  This will save building a query with potentially 100's of UserID's in the WHERE Clause
            SQL = "SELECT UserID, SecurityGroupID "
            SQL &= "FROM [DiscoveryJobsACL] "
            SQL &= "WHERE (DiscoveryJobsACL.DiscoveryJobID = ?) AND (UserID = '0') AND (SecurityGroupID = '0')"

            ' Only whether any matching row exists matters. blnEveryone ends up True if the job's
            ' ACL has the everyone entry.
            cmd = New OleDbCommand(SQL, conn)
            cmd.Parameters.AddWithValue("DiscoveryJobID", DiscoveryJobID)
            Dim dr As OleDbDataReader = cmd.ExecuteReader()

            If dr.HasRows Then
                Do While dr.Read()
                    blnEveryone = True
                Loop
            End If
            dr.Dispose()
            cmd.Dispose()
            conn.Dispose()

        End Using

        Using conn As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)

            Dim cmd As New OleDbCommand(SQL, conn)

            conn.Open()

            If blnEveryone = False Then
                SQL = "SELECT UserAccounts.UserID, UserAccounts.FirstName, UserAccounts.Surname, UserAccounts.EmailAddress "
                SQL &= "FROM [DiscoveryJobsACL] "
                SQL &= "INNER JOIN [SecurityGroupsMembership] ON SecurityGroupsMembership.SecurityGroupID = DiscoveryJobsACL.SecurityGroupID "
                SQL &= "INNER JOIN [UserAccounts] ON UserAccounts.UserID = SecurityGroupsMembership.UserID "
                SQL &= "WHERE (DiscoveryJobsACL.DiscoveryJobID = ?) AND (UserAccounts.Enabled = 1) AND (UserAccounts.EmailAddress IS NOT NULL) AND (UserAccounts.EmailAddress <> '') "
                ' UNION removes duplicates, so a user listed both directly and through a group
                ' gets one email, not two.
                SQL &= "UNION "
                SQL &= "SELECT UserAccounts.UserID, UserAccounts.FirstName, UserAccounts.Surname, UserAccounts.EmailAddress "
                SQL &= "FROM [DiscoveryJobsACL] "
                SQL &= "INNER JOIN UserAccounts ON UserAccounts.UserID = DiscoveryJobsACL.UserID "
                SQL &= "WHERE (DiscoveryJobsACL.DiscoveryJobID = ?) AND (UserAccounts.Enabled = 1) AND (UserAccounts.EmailAddress IS NOT NULL) AND (UserAccounts.EmailAddress <> '')"
                cmd = New OleDbCommand(SQL, conn)
                ' Both halves of the UNION have their own '?' placeholder, and OleDb binds by
                ' position, so the job ID is added twice.
                cmd.Parameters.AddWithValue("DiscoveryJobID", DiscoveryJobID)
                cmd.Parameters.AddWithValue("DiscoveryJobID", DiscoveryJobID)
            Else
                SQL = "SELECT UserAccounts.UserID, UserAccounts.FirstName, UserAccounts.Surname, UserAccounts.EmailAddress "
                SQL &= "FROM [UserAccounts] "
                SQL &= "WHERE (UserAccounts.Enabled = 1) AND (UserAccounts.EmailAddress IS NOT NULL) AND (UserAccounts.EmailAddress <> '') "
                cmd = New OleDbCommand(SQL, conn)
            End If

            Dim dr As OleDbDataReader = cmd.ExecuteReader()

            If dr.HasRows Then
                Do While dr.Read()
                    dt.Rows.Add(New Object() {dr("UserID"), dr("FirstName"), dr("Surname").ToString(), dr("EmailAddress").ToString()})
                Loop
            End If
            dr.Dispose()
            cmd.Dispose()
            conn.Dispose()

        End Using

        Return dt

    End Function

    ''' <summary>
    ''' Returns an HTML table string with one header cell per column, taking each column's name in
    ''' column order, and one row per data row. Data cells are HTML-encoded; header names are
    ''' inserted as they are. BaseColor sets the header background.
    ''' </summary>
    Public Function FormatNewHostsResultsDataTable(ByVal dt As DataTable) As String

        Dim strBody As String = "<table style=""font-size: 10pt; font-family: verdana; border-width: 0 0 1px 1px; border-spacing: 0; border-collapse: collapse; border-style: solid; border-color: #ebebeb;"">"
        strBody = strBody & "<tr>"

        For i As Integer = 0 To (dt.Columns.Count - 1)
            strBody = strBody & "<td style='background-color: " & BaseColor & "; color: #ffffff; margin: 0; padding: 4px; border-width: 1px 1px 0 0; border-style: solid; vertical-align: top; border-color: #ebebeb;'>" & dt.Columns(i).ColumnName & "</td>"
        Next

        strBody = strBody & "</tr>"

        Dim x As Integer = 0

        While x < dt.Rows.Count
            strBody = strBody & "<tr>"

            For j As Integer = 0 To (dt.Columns.Count - 1)
                strBody = strBody & "<td style='margin: 0; padding: 4px; border-width: 1px 1px 0 0; border-style: solid; vertical-align: top; border-color: #ebebeb;'>" & System.Net.WebUtility.HtmlEncode(dt.Rows(x).Item(j).ToString) & "</td>"
            Next

            strBody = strBody & "</tr>"
            x = x + 1
        End While

        strBody = strBody & "</table>"

        Return strBody

    End Function

    ''' <summary>
    ''' Same layout as FormatNewHostsResultsDataTable, except that column index 2 is treated as a
    ''' status. Its cell is red when the text contains "Failure" and green otherwise, so the table's
    ''' third column must hold the status text.
    ''' </summary>
    Public Function FormatLocalAdminDiscoveryResultsDataTable(ByVal dt As DataTable) As String

        Dim strBody As String = "<table style=""font-size: 10pt; font-family: verdana; border-width: 0 0 1px 1px; border-spacing: 0; border-collapse: collapse; border-style: solid; border-color: #ebebeb;"">"
        strBody = strBody & "<tr>"

        For i As Integer = 0 To (dt.Columns.Count - 1)
            strBody = strBody & "<td style='background-color: " & BaseColor & "; color: #ffffff; margin: 0; padding: 4px; border-width: 1px 1px 0 0; border-style: solid; vertical-align: top; border-color: #ebebeb;'>" & dt.Columns(i).ColumnName & "</td>"
        Next

        strBody = strBody & "</tr>"

        Dim x As Integer = 0

        While x < dt.Rows.Count
            strBody = strBody & "<tr>"

            For j As Integer = 0 To (dt.Columns.Count - 1)
                If j = 2 Then
                    ' Column 2 is the status
                    If dt.Rows(x).Item(j).ToString.Contains("Failure") Then
                        strBody = strBody & "<td style='margin: 0; padding: 4px; border-width: 1px 1px 0 0; border-style: solid; vertical-align: top; border-color: #ebebeb; background-color: #ffc7ce; color: #9c0006;'>" & System.Net.WebUtility.HtmlEncode(dt.Rows(x).Item(j).ToString) & "</td>"
                    Else
                        strBody = strBody & "<td style='margin: 0; padding: 4px; border-width: 1px 1px 0 0; border-style: solid; vertical-align: top; border-color: #ebebeb; background-color: #c6efce; color: #007b74;'>" & System.Net.WebUtility.HtmlEncode(dt.Rows(x).Item(j).ToString) & "</td>"
                    End If
                Else
                    strBody = strBody & "<td style='margin: 0; padding: 4px; border-width: 1px 1px 0 0; border-style: solid; vertical-align: top; border-color: #ebebeb;'>" & System.Net.WebUtility.HtmlEncode(dt.Rows(x).Item(j).ToString) & "</td>"
                End If
            Next

            strBody = strBody & "</tr>"
            x = x + 1
        End While

        strBody = strBody & "</table>"

        Return strBody

    End Function

    ''' <summary>
    ''' Same layout again, but the status is column index 4. It turns red for text containing
    ''' "Failure" or "but is linked to a different account" and green for anything else, so callers
    ''' must put the status fifth.
    ''' </summary>
    Public Function FormatDependenciesDiscoveryResultsDataTable(ByVal dt As DataTable) As String

        Dim strBody As String = "<table style=""font-size: 10pt; font-family: verdana; border-width: 0 0 1px 1px; border-spacing: 0; border-collapse: collapse; border-style: solid; border-color: #ebebeb;"">"
        strBody = strBody & "<tr>"

        For i As Integer = 0 To (dt.Columns.Count - 1)
            strBody = strBody & "<td style='background-color: " & BaseColor & "; color: #ffffff; margin: 0; padding: 4px; border-width: 1px 1px 0 0; border-style: solid; vertical-align: top; border-color: #ebebeb;'>" & dt.Columns(i).ColumnName & "</td>"
        Next

        strBody = strBody & "</tr>"

        Dim x As Integer = 0

        While x < dt.Rows.Count
            strBody = strBody & "<tr>"

            For j As Integer = 0 To (dt.Columns.Count - 1)
                If j = 4 Then
                    If dt.Rows(x).Item(j).ToString.Contains("Failure") Or dt.Rows(x).Item(j).ToString.Contains("but is linked to a different account") Then
                        strBody = strBody & "<td style='margin: 0; padding: 4px; border-width: 1px 1px 0 0; border-style: solid; vertical-align: top; border-color: #ebebeb; background-color: #ffc7ce; color: #9c0006;'>" & System.Net.WebUtility.HtmlEncode(dt.Rows(x).Item(j).ToString) & "</td>"
                    Else
                        strBody = strBody & "<td style='margin: 0; padding: 4px; border-width: 1px 1px 0 0; border-style: solid; vertical-align: top; border-color: #ebebeb; background-color: #c6efce; color: #007b74;'>" & System.Net.WebUtility.HtmlEncode(dt.Rows(x).Item(j).ToString) & "</td>"
                    End If
                Else
                    strBody = strBody & "<td style='margin: 0; padding: 4px; border-width: 1px 1px 0 0; border-style: solid; vertical-align: top; border-color: #ebebeb;'>" & System.Net.WebUtility.HtmlEncode(dt.Rows(x).Item(j).ToString) & "</td>"
                End If
            Next

            strBody = strBody & "</tr>"
            x = x + 1
        End While

        strBody = strBody & "</table>"

        Return strBody

    End Function

#End Region

End Class
