' Handles expiry housekeeping for passwords, user accounts and heartbeat schedules against SQL
' Server through OleDb, and every query opens its own connection from strDBConnectionString.
' QueryExpiringPasswords gathers the passwords a user can reach through four ACL routes into one
' DataTable keyed by PasswordID, and uses AccessPermissionGreater to keep the highest permission
' when a password turns up more than once. QueryExpiringUserAccounts walks the expired accounts
' and either disables each one through DisableUserAccount or, before deleting it, calls
' SendPasswordResetReminder, which hands each affected Password List to RecommendPasswordReset so
' the list administrators get queued emails. CheckIfHeartbeatScheduleNeedsUpdating fills in
' missing heartbeat schedules one password at a time. Most methods catch exceptions and write them
' to the service's EventLog; DisableUserAccount, EnableUserAccount and SendPasswordResetReminder
' do not, so their errors reach whoever called them.
Partial Public Class PasswordstateService
    Inherits System.ServiceProcess.ServiceBase


#Region "Queries / Updates"

    ''' <summary>
    ''' Builds one user's expiring-password list in four passes: direct Password List ACL, direct
    ''' password ACL, group Password List ACL and group password ACL. The first pass adds rows as
    ''' they are read. The later passes merge by PasswordID and raise Permissions when the new row
    ''' ranks higher. On any exception the error is logged and the rows gathered so far are
    ''' returned, so a failure can yield a partial table instead of an exception.
    ''' </summary>
    Public Function QueryExpiringPasswords(UserID As String, ExpiringPasswordsPeriod As Integer, QueryExpiredPasswords As Boolean) As DataTable

        Dim sSQL As String = ""
        Dim sSubSQL As String = ""
        Dim boolRowExists As Boolean = False

        ' Column order must match the argument order of every Rows.Add call below, and the
        ' PasswordList column receives the full tree path, not the bare list name.
        Dim dtExpiringPasswords As New DataTable
        ' PasswordListID, PasswordID and ExpiryDate are typed, so Rows.Add converts the reader
        ' values into Int32 and DateTime. Columns added without a type default to String.
        dtExpiringPasswords.Columns.Add("PasswordListID").DataType = GetType(System.Int32)
        dtExpiringPasswords.Columns.Add("PasswordList")
        dtExpiringPasswords.Columns.Add("PasswordID").DataType = GetType(System.Int32)
        dtExpiringPasswords.Columns.Add("Title")
        dtExpiringPasswords.Columns.Add("Description")
        dtExpiringPasswords.Columns.Add("ExpiryDate").DataType = GetType(System.DateTime)
        dtExpiringPasswords.Columns.Add("UserID")
        dtExpiringPasswords.Columns.Add("Permissions")

        Try

            '*************************************************************************************************************************************
            Using SQLConnection As OleDb.OleDbConnection = New OleDb.OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)

                SQLConnection.Open()

                ' First pass: lists the user holds a direct ACL entry on.
                sSQL = "SELECT Passwords.PasswordID, Passwords.Title, Passwords.Description, PasswordLists.PasswordList, PasswordLists.TreePath, Passwords.ExpiryDate, Passwords.PasswordListID, PasswordListsACL.UserID, PasswordListsACL.Permissions "
                sSQL = sSQL & "FROM [PasswordListsACL] "
                sSQL = sSQL & "INNER JOIN [Passwords] ON PasswordListsACL.PasswordListID = Passwords.PasswordListID "
                sSQL = sSQL & "LEFT OUTER JOIN [PasswordLists] ON Passwords.PasswordListID = PasswordLists.PasswordListID "
                sSQL = sSQL & "LEFT OUTER JOIN [PasswordHistory] ON Passwords.PasswordID = PasswordHistory.PasswordID "
                sSQL = sSQL & "FULL OUTER JOIN [AccountTypes] ON Passwords.AccountTypeID = AccountTypes.AccountTypeID "

                ' ExpiringPasswordsPeriod is a day count added to the server's current time. With
                ' True the window has no lower bound, so already-expired passwords are included;
                ' with False only passwords expiring between now and now plus the period are
                ' returned. Example with period 7: a password that expired 3 days ago comes back
                ' only with True, one expiring in 5 days comes back either way, and one expiring
                ' in 10 days never does.
                If QueryExpiredPasswords = True Then
                    ' Only UserID is a parameter; the period is an Integer, so its text is a plain
                    ' number. A negative period such as -3 moves the upper bound into the past,
                    ' which with False leaves an empty window.
                    sSQL = sSQL & "WHERE (PasswordListsACL.UserID = ?) AND (Passwords.ExpiryDate IS NOT NULL) AND (Passwords.ExpiryDate <= DATEADD(day, " & ExpiringPasswordsPeriod.ToString & ", GetDate())) AND (Passwords.Deleted = 0) "
                Else
                    sSQL = sSQL & "WHERE (PasswordListsACL.UserID = ?) AND (Passwords.ExpiryDate IS NOT NULL) AND ((Passwords.ExpiryDate <= DATEADD(day, " & ExpiringPasswordsPeriod.ToString & ", GetDate())) AND (Passwords.ExpiryDate >= GetDate())) AND (Passwords.Deleted = 0) "
                End If

                ' The LEFT JOIN to PasswordHistory yields one row per history entry, and grouping
                ' on every selected column folds those rows back to one row per password and
                ' permission.
                sSQL = sSQL & "GROUP BY Passwords.PasswordID, Passwords.Title, Passwords.Description, PasswordLists.PasswordList, PasswordLists.TreePath, Passwords.ExpiryDate, Passwords.PasswordListID, PasswordListsACL.UserID, PasswordListsACL.Permissions "
                sSQL = sSQL & "ORDER BY Passwords.Title"

                Dim SQLCommand As OleDb.OleDbCommand = New OleDb.OleDbCommand(sSQL, SQLConnection)

                ' OleDb placeholders are positional, so this single ? takes UserID, and the
                ' parameter name plays no part in matching.
                SQLCommand.Parameters.AddWithValue("UserID", UserID)

                Dim SQLDataReader As OleDb.OleDbDataReader = SQLCommand.ExecuteReader()
                Dim TreePath As String

                If SQLDataReader.HasRows = True Then
                    Do While SQLDataReader.Read()

                        TreePath = ""
                        ' Joins TreePath and list name with exactly one backslash. A root TreePath
                        ' of "\" with list Finance gives "\Finance", while "\IT\Servers" gives
                        ' "\IT\Servers\Finance".
                        If SQLDataReader("TreePath").ToString = "\" Then
                            TreePath = SQLDataReader("TreePath").ToString & SQLDataReader("PasswordList").ToString
                        Else
                            TreePath = SQLDataReader("TreePath").ToString & "\" & SQLDataReader("PasswordList").ToString
                        End If

                        ' No duplicate check in this pass: it seeds the table that the later
                        ' passes merge into.
                        dtExpiringPasswords.Rows.Add(SQLDataReader("PasswordListID"), TreePath, SQLDataReader("PasswordID"), SQLDataReader("Title"), SQLDataReader("Description"), SQLDataReader("ExpiryDate"), SQLDataReader("UserID"), SQLDataReader("Permissions"))
                    Loop
                End If

                ' Marks the seeded rows Unchanged; the later passes edit Permissions in place on
                ' these same rows.
                dtExpiringPasswords.AcceptChanges()

                SQLDataReader.Dispose()
                SQLCommand.Dispose()
                SQLConnection.Dispose()

            End Using


            '*************************************************************************************************************************************
            Using SQLConnection As OleDb.OleDbConnection = New OleDb.OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)

                SQLConnection.Open()

                ' Second pass: direct ACL entries on single passwords. It has no GROUP BY, so the
                ' PasswordHistory join can return the same password several times; the PasswordID
                ' merge below absorbs those repeats because an equal permission changes nothing.
                sSQL = "SELECT Passwords.PasswordID, Passwords.Title, Passwords.Description, PasswordLists.PasswordList, PasswordLists.TreePath, Passwords.ExpiryDate, Passwords.PasswordListID, PasswordsACL.UserID, PasswordsACL.Permissions "
                sSQL = sSQL & "FROM [PasswordsACL] "
                sSQL = sSQL & "INNER JOIN [Passwords] ON PasswordsACL.PasswordID = Passwords.PasswordID "
                sSQL = sSQL & "LEFT OUTER JOIN [PasswordLists] ON Passwords.PasswordListID = PasswordLists.PasswordListID "
                sSQL = sSQL & "LEFT OUTER JOIN [PasswordHistory] ON Passwords.PasswordID = PasswordHistory.PasswordID "
                sSQL = sSQL & "FULL OUTER JOIN [AccountTypes] ON Passwords.AccountTypeID = AccountTypes.AccountTypeID "

                If QueryExpiredPasswords = True Then
                    sSQL = sSQL & "WHERE (PasswordsACL.UserID = ?) AND (Passwords.ExpiryDate IS NOT NULL) AND (Passwords.ExpiryDate <= DATEADD(day, " & ExpiringPasswordsPeriod.ToString & ", GetDate())) AND (Passwords.Deleted = 0) "
                Else
                    sSQL = sSQL & "WHERE (PasswordsACL.UserID = ?) AND (Passwords.ExpiryDate IS NOT NULL) AND ((Passwords.ExpiryDate <= DATEADD(day, " & ExpiringPasswordsPeriod.ToString & ", GetDate()))  AND (Passwords.ExpiryDate >= GetDate())) AND (Passwords.Deleted = 0) "
                End If

                sSQL = sSQL & "ORDER BY Passwords.Title"

                Dim SQLCommand As OleDb.OleDbCommand = New OleDb.OleDbCommand(sSQL, SQLConnection)

                SQLCommand.Parameters.AddWithValue("UserID", UserID)

                Dim SQLDataReader As OleDb.OleDbDataReader = SQLCommand.ExecuteReader()
                Dim TreePath As String

                If SQLDataReader.HasRows = True Then
                    Do While SQLDataReader.Read()

                        ' Scans the whole table for each reader row and does not stop at the first
                        ' hit, so every row already holding this PasswordID has its Permissions
                        ' checked.
                        For Each objDataRow As DataRow In dtExpiringPasswords.Rows
                            If objDataRow("PasswordID") = SQLDataReader("PasswordID") Then
                                ' Keeps the higher rank of G < R < M < A. For example, an existing
                                ' R row read again with M becomes M, while a later G leaves it at
                                ' R.
                                If AccessPermissionGreater(SQLDataReader("Permissions"), objDataRow("Permissions")) = True Then
                                    objDataRow("Permissions") = SQLDataReader("Permissions")
                                End If
                                boolRowExists = True
                            End If
                        Next

                        ' Only add if we haven't already got this password ID in our table
                        If boolRowExists = False Then

                            TreePath = ""
                            If SQLDataReader("TreePath").ToString = "\" Then
                                TreePath = SQLDataReader("TreePath").ToString & SQLDataReader("PasswordList").ToString
                            Else
                                TreePath = SQLDataReader("TreePath").ToString & "\" & SQLDataReader("PasswordList").ToString
                            End If

                            ' Reached only for a PasswordID not yet in the table. Title and
                            ' Description go through ToString here, so a NULL is stored as an
                            ' empty string, unlike the first pass, which stores the raw reader
                            ' value.
                            dtExpiringPasswords.Rows.Add(SQLDataReader("PasswordListID"), TreePath, SQLDataReader("PasswordID"), SQLDataReader("Title").ToString, SQLDataReader("Description").ToString, SQLDataReader("ExpiryDate"), SQLDataReader("UserID"), SQLDataReader("Permissions"))
                        End If

                        dtExpiringPasswords.AcceptChanges()
                        ' The flag is declared once for the whole method and shared by all passes,
                        ' so it must be cleared after every reader row or the next password would
                        ' be treated as already present.
                        boolRowExists = False

                    Loop
                End If

                SQLDataReader.Dispose()
                SQLCommand.Dispose()
                SQLConnection.Dispose()

            End Using


            '*************************************************************************************************************************************
            Using SQLConnection As OleDb.OleDbConnection = New OleDb.OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)

                SQLConnection.Open()

                ' Third pass: Password List ACL entries held by security groups, resolved to
                ' members through SecurityGroupsMembership. The UserID filter applies to the
                ' membership row, not to the ACL row.
                sSQL = "SELECT Passwords.PasswordID, Passwords.Title, Passwords.Description, PasswordLists.PasswordList, PasswordLists.TreePath, Passwords.ExpiryDate, Passwords.PasswordListID, SecurityGroupsMembership.UserID, PasswordListsACL.Permissions, SecurityGroupsMembership.SecurityGroupID "
                sSQL = sSQL & "FROM [PasswordListsACL] "
                sSQL = sSQL & "INNER JOIN [Passwords] ON PasswordListsACL.PasswordListID = Passwords.PasswordListID "
                sSQL = sSQL & "LEFT OUTER JOIN [PasswordLists] ON Passwords.PasswordListID = PasswordLists.PasswordListID "
                sSQL = sSQL & "LEFT OUTER JOIN [PasswordHistory] ON Passwords.PasswordID = PasswordHistory.PasswordID "
                sSQL = sSQL & "LEFT OUTER JOIN [SecurityGroupsMembership] ON PasswordListsACL.SecurityGroupID = SecurityGroupsMembership.SecurityGroupID "
                sSQL = sSQL & "FULL OUTER JOIN [AccountTypes] ON Passwords.AccountTypeID = AccountTypes.AccountTypeID "

                If QueryExpiredPasswords = True Then
                    sSQL = sSQL & "WHERE (SecurityGroupsMembership.UserID = ?) AND (Passwords.ExpiryDate IS NOT NULL) AND (Passwords.ExpiryDate <= DATEADD(day, " & ExpiringPasswordsPeriod.ToString & ", GetDate())) AND (Passwords.Deleted = 0) "
                Else
                    sSQL = sSQL & "WHERE (SecurityGroupsMembership.UserID = ?) AND (Passwords.ExpiryDate IS NOT NULL) AND ((Passwords.ExpiryDate <= DATEADD(day, " & ExpiringPasswordsPeriod.ToString & ", GetDate())) AND (Passwords.ExpiryDate >= GetDate())) AND (Passwords.Deleted = 0) "
                End If

                ' SecurityGroupID is part of the grouping, so a user in two groups that both have
                ' entries on the list yields one row per group, and the merge loop keeps the
                ' higher permission.
                sSQL = sSQL & "GROUP BY Passwords.PasswordID, Passwords.Title, Passwords.Description, PasswordLists.PasswordList, PasswordLists.TreePath, Passwords.ExpiryDate, Passwords.PasswordListID, SecurityGroupsMembership.UserID, PasswordListsACL.Permissions, SecurityGroupsMembership.SecurityGroupID "
                sSQL = sSQL & "ORDER BY Passwords.Title"

                Dim SQLCommand As OleDb.OleDbCommand = New OleDb.OleDbCommand(sSQL, SQLConnection)

                SQLCommand.Parameters.AddWithValue("UserID", UserID)

                Dim SQLDataReader As OleDb.OleDbDataReader = SQLCommand.ExecuteReader()
                Dim TreePath As String

                If SQLDataReader.HasRows = True Then
                    Do While SQLDataReader.Read()

                        For Each objDataRow As DataRow In dtExpiringPasswords.Rows
                            If objDataRow("PasswordID") = SQLDataReader("PasswordID") Then

                                If AccessPermissionGreater(SQLDataReader("Permissions"), objDataRow("Permissions")) = True Then
                                    objDataRow("Permissions") = SQLDataReader("Permissions")
                                End If
                                boolRowExists = True

                            End If
                        Next

                        ' Only add if we haven't already got this password ID in our table
                        If boolRowExists = False Then

                            ' For now we don't want to add any "Granted" via Groups
                            If SQLDataReader("Permissions") <> "G" Then 'Permissions of "G" == Granted
                                ' Only a new PasswordID whose group permission is not G is added.
                                ' A G row for a password already in the table still goes through
                                ' the merge above, where it never outranks R, M or A.
                                TreePath = ""
                                If SQLDataReader("TreePath").ToString = "\" Then
                                    TreePath = SQLDataReader("TreePath").ToString & SQLDataReader("PasswordList").ToString
                                Else
                                    TreePath = SQLDataReader("TreePath").ToString & "\" & SQLDataReader("PasswordList").ToString
                                End If

                                dtExpiringPasswords.Rows.Add(SQLDataReader("PasswordListID"), TreePath, SQLDataReader("PasswordID"), SQLDataReader("Title").ToString, SQLDataReader("Description").ToString, SQLDataReader("ExpiryDate"), SQLDataReader("UserID"), SQLDataReader("Permissions"))
                            End If
                        End If

                        dtExpiringPasswords.AcceptChanges()
                        boolRowExists = False

                    Loop
                End If

                SQLDataReader.Dispose()
                SQLCommand.Dispose()
                SQLConnection.Dispose()

            End Using


            '*************************************************************************************************************************************
            Using SQLConnection As OleDb.OleDbConnection = New OleDb.OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)

                SQLConnection.Open()

                ' Fourth pass: per-password ACL entries held by groups. It merges exactly like the
                ' third pass, and G-only rows are again not added as new entries.
                sSQL = "SELECT Passwords.PasswordID, Passwords.Title, Passwords.Description, PasswordLists.PasswordList, PasswordLists.TreePath, Passwords.ExpiryDate, Passwords.PasswordListID, SecurityGroupsMembership.UserID, PasswordsACL.Permissions, SecurityGroupsMembership.SecurityGroupID "
                sSQL = sSQL & "FROM [PasswordsACL] "
                sSQL = sSQL & "INNER JOIN [Passwords] ON PasswordsACL.PasswordID = Passwords.PasswordID "
                sSQL = sSQL & "LEFT OUTER JOIN [PasswordLists] ON Passwords.PasswordListID = PasswordLists.PasswordListID "
                sSQL = sSQL & "LEFT OUTER JOIN [PasswordHistory] ON Passwords.PasswordID = PasswordHistory.PasswordID "
                sSQL = sSQL & "LEFT OUTER JOIN [SecurityGroupsMembership] ON PasswordsACL.SecurityGroupID = SecurityGroupsMembership.SecurityGroupID "
                sSQL = sSQL & "FULL OUTER JOIN [AccountTypes] ON Passwords.AccountTypeID = AccountTypes.AccountTypeID "

                If QueryExpiredPasswords = True Then
                    sSQL = sSQL & "WHERE (SecurityGroupsMembership.UserID = ?) AND (Passwords.ExpiryDate IS NOT NULL) AND (Passwords.ExpiryDate <= DATEADD(day, " & ExpiringPasswordsPeriod.ToString & ", GetDate())) AND (Passwords.Deleted = 0) "
                Else
                    sSQL = sSQL & "WHERE (SecurityGroupsMembership.UserID = ?) AND (Passwords.ExpiryDate IS NOT NULL) AND ((Passwords.ExpiryDate <= DATEADD(day, " & ExpiringPasswordsPeriod.ToString & ", GetDate())) AND (Passwords.ExpiryDate >= GetDate())) AND (Passwords.Deleted = 0) "
                End If

                sSQL = sSQL & "GROUP BY Passwords.PasswordID, Passwords.Title, Passwords.Description, PasswordLists.PasswordList, PasswordLists.TreePath, Passwords.ExpiryDate, Passwords.PasswordListID, SecurityGroupsMembership.UserID, PasswordsACL.Permissions, SecurityGroupsMembership.SecurityGroupID "
                sSQL = sSQL & "ORDER BY Passwords.Title"

                Dim SQLCommand As OleDb.OleDbCommand = New OleDb.OleDbCommand(sSQL, SQLConnection)

                SQLCommand.Parameters.AddWithValue("UserID", UserID)

                Dim SQLDataReader As OleDb.OleDbDataReader = SQLCommand.ExecuteReader()
                Dim TreePath As String

                If SQLDataReader.HasRows = True Then
                    Do While SQLDataReader.Read()

                        For Each objDataRow As DataRow In dtExpiringPasswords.Rows
                            If objDataRow("PasswordID") = SQLDataReader("PasswordID") Then

                                If AccessPermissionGreater(SQLDataReader("Permissions"), objDataRow("Permissions")) = True Then
                                    objDataRow("Permissions") = SQLDataReader("Permissions")
                                End If
                                boolRowExists = True

                            End If
                        Next

                        ' Only add if we haven't already got this password ID in our table
                        If boolRowExists = False Then

                            ' For now we don't want to add any "Granted" via Groups
                            If SQLDataReader("Permissions") <> "G" Then 'Permissions of "G" == Granted
                            TreePath = ""
                            If SQLDataReader("TreePath").ToString = "\" Then
                                TreePath = SQLDataReader("TreePath").ToString & SQLDataReader("PasswordList").ToString
                            Else
                                TreePath = SQLDataReader("TreePath").ToString & "\" & SQLDataReader("PasswordList").ToString
                            End If

                            dtExpiringPasswords.Rows.Add(SQLDataReader("PasswordListID"), TreePath, SQLDataReader("PasswordID"), SQLDataReader("Title").ToString, SQLDataReader("Description").ToString, SQLDataReader("ExpiryDate"), SQLDataReader("UserID"), SQLDataReader("Permissions"))
                            End If
                        End If

                        dtExpiringPasswords.AcceptChanges()
                        boolRowExists = False

                    Loop
                End If

                SQLDataReader.Dispose()
                SQLCommand.Dispose()
                SQLConnection.Dispose()

            End Using


            ' The sort applies only to DefaultView. The Rows collection keeps insertion order:
            ' pass by pass, each pass ordered by Title.
            dtExpiringPasswords.DefaultView.Sort = "Title"
            dtExpiringPasswords.AcceptChanges()

        Catch ex As Exception
            ' Logs the failure and falls through to the Return, so the caller receives the table
            ' either way.
            EventLog.WriteEntry("An error has occurred executing the call 'QueryExpiringPasswords' - " & ex.Message & "&stacktrace=" & ex.StackTrace, EventLogEntryType.Error)
        End Try

        Return dtExpiringPasswords

    End Function


    ''' <summary>
    ''' Ranks permission codes by their position in PermissionArray and returns True only when
    ''' PermissionA is strictly higher than PermissionB.
    ''' </summary>
    Public Function AccessPermissionGreater(PermissionA As String, PermissionB As String) As Boolean

        Dim boolGreater As Boolean = False
        Dim intPermissionA As Integer = 0
        Dim intPermissionB As Integer = 0

        Try

            ' G = Granted
            ' R = Read
            ' M = Modify
            ' A = Administrator
            Dim PermissionArray() As String = {"G", "R", "M", "A"}

            ' IndexOf is an exact, case-sensitive match, so any other code, including lower-case
            ' "a", gets -1 and ranks below G. Examples: A vs M gives 3 > 2, so True; M vs M gives
            ' False; X vs G gives -1 > 0, so False.
            intPermissionA = Array.IndexOf(PermissionArray, PermissionA)
            intPermissionB = Array.IndexOf(PermissionArray, PermissionB)

            If intPermissionA > intPermissionB Then
                boolGreater = True
            End If


        Catch ex As Exception
            ' On any error boolGreater stays False, so callers keep the permission they already
            ' hold.
            EventLog.WriteEntry("An error has occurred executing the call 'AccessPermissionGreater' - " & ex.Message & "&stacktrace=" & ex.StackTrace, EventLogEntryType.Error)
        End Try

        Return boolGreater

    End Function


    ''' <summary>
    ''' Acts on every user account whose ExpiryDate has passed. An ExpiryType of "Disabled" switches
    ''' the account off; any other ExpiryType, even a NULL one, sends password-reset reminders to
    ''' the administrators of the user's lists and then deletes the account.
    ''' </summary>
    Public Sub QueryExpiringUserAccounts()

        Dim sSQL As String = ""
        Dim strResetText As String = ""

        Try

            '*************************************************************************************************************************************
            Using SQLConnection As OleDb.OleDbConnection = New OleDb.OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)

                SQLConnection.Open()

                ' Rows with a NULL ExpiryDate never match, because a comparison with NULL is not
                ' true.
                sSQL = "SELECT * FROM [UserAccounts] WHERE (ExpiryDate <= GetDate())"

                Dim SQLCommand As OleDb.OleDbCommand = New OleDb.OleDbCommand(sSQL, SQLConnection)
                Dim SQLDataReader As OleDb.OleDbDataReader = SQLCommand.ExecuteReader()

                If SQLDataReader.HasRows = True Then
                    Do While SQLDataReader.Read()

                        If SQLDataReader("ExpiryType") = "Disabled" Then

                            ' Already-disabled accounts are skipped, so an expired account of the
                            ' Disabled type is selected again on every run but nothing changes.
                            If SQLDataReader("Enabled") = True Then
                                ' Called while this reader is still open; DisableUserAccount opens
                                ' its own connection for its update. Enabled is passed straight
                                ' through and is True on this path.
                                DisableUserAccount(SQLDataReader("UserID").ToString, SQLDataReader("FirstName").ToString, SQLDataReader("Surname").ToString, SQLDataReader("EmailAddress").ToString, SQLDataReader("Enabled"))
                            End If

                        Else
                            strResetText = "The access which was removed was for the User Account '" & SQLDataReader("FirstName").ToString & " " & SQLDataReader("Surname").ToString & " (" & SQLDataReader("UserID").ToString & ")' as their account was set to expire in Passwordstate. "
                            ' An empty SecurityGroupID selects the per-user query in
                            ' SendPasswordResetReminder, covering lists the user reaches directly
                            ' or through groups. That query reads the user's ACL and membership
                            ' rows, so it runs before DeleteUserAccount.
                            SendPasswordResetReminder("", SQLDataReader("UserID"), strResetText)
                            DeleteUserAccount(SQLDataReader("UserID").ToString, SQLDataReader("FirstName").ToString, SQLDataReader("Surname").ToString)
                        End If

                    Loop
                End If

                SQLDataReader.Dispose()
                SQLCommand.Dispose()
                SQLConnection.Dispose()

            End Using


        Catch ex As Exception
            ' An exception from any account, including one thrown out of DisableUserAccount or
            ' SendPasswordResetReminder, ends the loop here. Accounts not yet reached still match
            ' this query on a later call.
            EventLog.WriteEntry("An error has occurred executing the call 'QueryExpiringUserAccounts' - " & ex.Message & "&stacktrace=" & ex.StackTrace, EventLogEntryType.Error)
        End Try

    End Sub


    ''' <summary>
    ''' Gives each heartbeat-enabled password that has a NULL or empty HeartbeatSchedule a value
    ''' from GenerateRandomHeartbeatTime, generated per password from its host's operating system.
    ''' </summary>
    Public Sub CheckIfHeartbeatScheduleNeedsUpdating()

        Dim sSQL As String = ""
        Dim intRecordCount As Integer = 0

        Try

            Using SQLConnection As OleDb.OleDbConnection = New OleDb.OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)

                SQLConnection.Open()

                sSQL = "SELECT Passwords.PasswordID, Hosts.OperatingSystem "
                sSQL = sSQL & "FROM [Passwords] "
                ' The LEFT JOIN keeps passwords that have no host; their OperatingSystem is
                ' DBNull, and its ToString returns an empty string.
                sSQL = sSQL & "LEFT OUTER JOIN [Hosts] ON Hosts.HostID = Passwords.HostID "
                sSQL = sSQL & "WHERE (Passwords.HeartbeatEnabled = 1) AND ((Passwords.HeartbeatSchedule IS NULL) OR (Passwords.HeartbeatSchedule = '')) "

                Dim SQLCommand As OleDb.OleDbCommand = New OleDb.OleDbCommand(sSQL, SQLConnection)
                Dim SQLDataReader As OleDb.OleDbDataReader = SQLCommand.ExecuteReader()

                If SQLDataReader.HasRows = True Then
                    Do While SQLDataReader.Read()

                        Dim strRandomHeartbeatTime As String = ""
                        strRandomHeartbeatTime = GenerateRandomHeartbeatTime(SQLDataReader("OperatingSystem").ToString)

                        ' Each update uses a second connection because the first one is occupied
                        ' by the open reader. Each UPDATE commits on its own, so an error partway
                        ' through leaves the earlier passwords already scheduled.
                        Using SQLConnection2 As OleDb.OleDbConnection = New OleDb.OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
                            sSQL = "UPDATE [Passwords] SET HeartbeatSchedule = ? WHERE PasswordID = ?"
                            Dim SQLCommand2 As OleDb.OleDbCommand = New OleDb.OleDbCommand(sSQL, SQLConnection2)
                            SQLCommand2.Parameters.AddWithValue("HeartbeatSchedule", strRandomHeartbeatTime)
                            SQLCommand2.Parameters.AddWithValue("PasswordID", SQLDataReader("PasswordID"))
                            SQLConnection2.Open()
                            intRecordCount = SQLCommand2.ExecuteNonQuery
                            SQLCommand2.Dispose()
                        End Using

                    Loop
                End If

                SQLDataReader.Dispose()
                SQLCommand.Dispose()

            End Using

        Catch ex As Exception
            EventLog.WriteEntry("An error has occurred executing the call 'CheckIfHeartbeatScheduleNeedsUpdating' - " & ex.Message & "&stacktrace=" & ex.StackTrace, EventLogEntryType.Error)
        End Try

    End Sub


    ''' <summary>
    ''' Disables the account only when the caller reports it as currently enabled; with False it
    ''' does nothing and never opens the connection. There is no exception handling here, so
    ''' database or email-queue errors go to the caller.
    ''' </summary>
    Public Sub DisableUserAccount(UserID As String, strFirstName As String, strSurname As String, EmailAddress As String, Enabled As Boolean)

        Dim sSQL As String = ""
        Dim intReturnValue As Integer = 0

        Using SQLConnection As OleDb.OleDbConnection = New OleDb.OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)

            If Enabled = True Then

                ' Send User Account Disabled Email
                If boolUser_Account_Disabled = True And EmailAddress.ToString <> "" Then
                    ' The email is queued before the UPDATE, and only when the
                    ' boolUser_Account_Disabled setting is on and an address is present. The audit
                    ' entry is written only after the UPDATE returns.
                    QueueEmail("User Account Disabled", UserID, EmailAddress.ToString, strFirstName, "", "", "", "", "", "", "", "")
                End If

                sSQL = "UPDATE [UserAccounts] SET Enabled = 0 WHERE UserID = ?"
                Dim SQLCommand As OleDb.OleDbCommand = New OleDb.OleDbCommand(sSQL, SQLConnection)
                SQLCommand.Parameters.AddWithValue("UserID", UserID)
                SQLConnection.Open()
                intReturnValue = SQLCommand.ExecuteNonQuery
                SQLCommand.Dispose()

                AddAuditing("User Account Disabled", "Passwordstate Windows Service disabled the User Account '" & strFirstName & " " & strSurname & "(" & UserID & ")'.", 0, 0, "")

            End If


        End Using

    End Sub

    ''' <summary>
    ''' Re-enables an account only when QueryIfLicensesAvailable(1) returns True; otherwise it
    ''' returns with no update, email or audit. It does not check the current state, and its order
    ''' is update, then email, then audit.
    ''' </summary>
    Public Sub EnableUserAccount(UserID As String, strFirstName As String, strSurname As String, EmailAddress As String)
        Dim sSQL As String = ""
        Dim intReturnValue As Integer = 0

        If QueryIfLicensesAvailable(1) = True Then

            Using SQLConnection As OleDb.OleDbConnection = New OleDb.OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)

                sSQL = "UPDATE [UserAccounts] SET Enabled = 1 WHERE UserID = ?"
                Dim SQLCommand As OleDb.OleDbCommand = New OleDb.OleDbCommand(sSQL, SQLConnection)
                SQLCommand.Parameters.AddWithValue("UserID", UserID)
                SQLConnection.Open()
                intReturnValue = SQLCommand.ExecuteNonQuery
                SQLCommand.Dispose()
                ' The connection is disposed early; QueueEmail and AddAuditing below are not
                ' passed this connection.
                SQLConnection.Dispose()


                ' Send User Account Enabled Email
                If boolUser_Account_Enabled = True And EmailAddress.ToString <> "" Then
                    QueueEmail("User Account Enabled", UserID, EmailAddress.ToString, strFirstName, "", "", "", "", "", "", "", "")
                End If

                AddAuditing("User Account Enabled", "Passwordstate Windows Service enabled the User Account '" & strFirstName & " " & strSurname & "(" & UserID & ")'.", 0, 0, "")

            End Using

        End If


    End Sub


    ''' <summary>
    ''' Finds the Password Lists affected by a group or a user and has RecommendPasswordReset notify
    ''' each list's administrators, with AdditionalBodyText added to every email. A non-empty
    ''' SecurityGroupID takes precedence, and UserID is then ignored.
    ''' </summary>
    Public Sub SendPasswordResetReminder(SecurityGroupID As String, UserID As String, AdditionalBodyText As String)

        Dim sSQL As String = ""
        Dim sSubSQL As String = ""
        Dim strRecipients As String = ""
        Dim intReturnValue As Integer = 0

        Using SQLConnection As OleDb.OleDbConnection = New OleDb.OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
            ' A placeholder command on the still-empty query text; both branches replace it before
            ' anything is executed.
            Dim SQLCommand As OleDb.OleDbCommand = New OleDb.OleDbCommand(sSubSQL, SQLConnection)

            SQLConnection.Open()

            ' If SecurityGroupID is passed through, we're a defaulter, and want to send a Reset Password Reminder to all members
            If SecurityGroupID <> "" Then
                ' Group mode: the distinct lists the group holds ACL entries on, folders included.
                ' RecommendPasswordReset later skips the rows whose Folder is true.
                sSubSQL = "SELECT DISTINCT PasswordListsACL.PasswordListID, PasswordLists.PasswordList, PasswordLists.Folder "
                sSubSQL = sSubSQL & "FROM [SecurityGroupsMembership] "
                sSubSQL = sSubSQL & "INNER JOIN [PasswordListsACL] ON SecurityGroupsMembership.SecurityGroupID = PasswordListsACL.SecurityGroupID "
                sSubSQL = sSubSQL & "INNER JOIN [PasswordLists] ON PasswordLists.PasswordListID = PasswordListsACL.PasswordListID "
                sSubSQL = sSubSQL & "WHERE (SecurityGroupsMembership.SecurityGroupID = ?) "

                SQLCommand = New OleDb.OleDbCommand(sSubSQL, SQLConnection)
                SQLCommand.Parameters.AddWithValue("SecurityGroupID", SecurityGroupID)

            Else
                ' User mode: lists reached through any of the user's groups, unioned with lists
                ' the user holds a direct entry on, folders excluded. UNION drops duplicate rows,
                ' so a list reached both ways is handled once.
                sSubSQL = "SELECT PasswordListsACL.PasswordListID, PasswordLists.PasswordList, PasswordLists.Folder "
                sSubSQL = sSubSQL & "FROM [SecurityGroupsMembership] "
                sSubSQL = sSubSQL & "INNER JOIN [PasswordListsACL] ON SecurityGroupsMembership.SecurityGroupID = PasswordListsACL.SecurityGroupID "
                sSubSQL = sSubSQL & "INNER JOIN [PasswordLists] ON PasswordLists.PasswordListID = PasswordListsACL.PasswordListID "
                sSubSQL = sSubSQL & "WHERE (SecurityGroupsMembership.UserID = ?) AND (PasswordLists.Folder = 0) "
                sSubSQL = sSubSQL & "UNION "
                sSubSQL = sSubSQL & "SELECT PasswordListsACL.PasswordListID, PasswordLists.PasswordList, PasswordLists.Folder "
                sSubSQL = sSubSQL & "FROM [UserAccounts] "
                sSubSQL = sSubSQL & "INNER JOIN [PasswordListsACL] ON UserAccounts.UserID = PasswordListsACL.UserID "
                sSubSQL = sSubSQL & "INNER JOIN [PasswordLists] ON PasswordLists.PasswordListID = PasswordListsACL.PasswordListID "
                sSubSQL = sSubSQL & "WHERE (UserAccounts.UserID = ?) AND (PasswordLists.Folder = 0)"

                SQLCommand = New OleDb.OleDbCommand(sSubSQL, SQLConnection)
                ' The two ? placeholders are positional, one in each half of the UNION, so UserID
                ' is bound twice.
                SQLCommand.Parameters.AddWithValue("UserID", UserID)
                SQLCommand.Parameters.AddWithValue("UserID", UserID)
            End If


            Dim SQLDataReader As OleDb.OleDbDataReader = SQLCommand.ExecuteReader()
            If SQLDataReader.HasRows = True Then
                Do While SQLDataReader.Read()
                    ' An empty PasswordID and Title make each call send the list-level email
                    ' rather than the per-password one.
                    RecommendPasswordReset(SQLDataReader("PasswordListID"), "", SQLDataReader("PasswordList"), "", SQLDataReader("Folder"), AdditionalBodyText)
                Loop
            End If

            SQLDataReader.Dispose()
            SQLCommand.Dispose()
            SQLConnection.Dispose()

        End Using

    End Sub

    ''' <summary>
    ''' Queues a Password Reset Recommended email to every enabled user with permission A on a
    ''' Password List, whether the permission comes through a security group or a direct entry. When
    ''' Folder is True nothing happens. An empty PasswordID sends the list form; otherwise the
    ''' password form, which also carries Title and PasswordID. Errors are logged, not rethrown.
    ''' </summary>
    Public Sub RecommendPasswordReset(PasswordListID As String, PasswordID As String, PasswordList As String, Title As String, Folder As Boolean, AdditionalBodyText As String)

        Dim sSQL As String = ""
        Dim sSubSQL As String = ""
        Dim strRecipients As String = ""
        Dim intReturnValue As Integer = 0

        Try

            ' Then we're a defaulter and need to send a reminder - for the whole of a Password List
            If Folder = False Then
                Using SQLConnection As OleDb.OleDbConnection = New OleDb.OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
                    Dim SQLCommand As OleDb.OleDbCommand = New OleDb.OleDbCommand(sSubSQL, SQLConnection)
                    SQLConnection.Open()

                    ' The UNION removes duplicates, so an administrator who holds A both through a
                    ' group and directly is queued one email.
                    sSubSQL = "SELECT UserAccounts.UserID, UserAccounts.FirstName, UserAccounts.Surname, UserAccounts.EmailAddress "
                    sSubSQL = sSubSQL & "FROM [PasswordListsACL] "
                    sSubSQL = sSubSQL & "INNER JOIN [SecurityGroupsMembership] ON SecurityGroupsMembership.SecurityGroupID = PasswordListsACL.SecurityGroupID "
                    sSubSQL = sSubSQL & "INNER JOIN [UserAccounts] ON UserAccounts.UserID = SecurityGroupsMembership.UserID "
                    sSubSQL = sSubSQL & "WHERE (PasswordListsACL.Permissions = 'A') AND (PasswordListsACL.PasswordListID = ?) AND (UserAccounts.Enabled = 1) "
                    sSubSQL = sSubSQL & "UNION "
                    sSubSQL = sSubSQL & "SELECT UserAccounts.UserID, UserAccounts.FirstName, UserAccounts.Surname, UserAccounts.EmailAddress "
                    sSubSQL = sSubSQL & "FROM [PasswordListsACL] "
                    sSubSQL = sSubSQL & "INNER JOIN UserAccounts ON UserAccounts.UserID = PasswordListsACL.UserID "
                    sSubSQL = sSubSQL & "WHERE (PasswordListsACL.Permissions = 'A') AND (PasswordListsACL.PasswordListID = ?) AND (UserAccounts.Enabled = 1)"

                    SQLCommand = New OleDb.OleDbCommand(sSubSQL, SQLConnection)
                    SQLCommand.Parameters.AddWithValue("PasswordListID", PasswordListID)
                    ' Bound twice for the two positional placeholders, one in each half of the
                    ' UNION.
                    SQLCommand.Parameters.AddWithValue("PasswordListID", PasswordListID)

                    Dim SQLDataReader As OleDb.OleDbDataReader = SQLCommand.ExecuteReader()

                    If SQLDataReader.HasRows = True Then
                        Do While SQLDataReader.Read()

                            ' Each kind of email is also gated by its own setting flag; with that
                            ' flag off the loop still runs but queues nothing.
                            If PasswordID = "" Then
                                ' Queue a Password Reset Recommended - Password List email for this administrator

                                If boolPassword_Reset_Recommended_Password_List = True Then QueueEmail("Password Reset Recommended - Password List", SQLDataReader("UserID"), SQLDataReader("EmailAddress").ToString, SQLDataReader("FirstName").ToString, PasswordList, "", "", "", "", AdditionalBodyText, PasswordListID, "")

                            Else

                                ' Queue a Password Reset Recommended - Password email for this administrator
                                If boolPassword_Reset_Recommended_Password = True Then QueueEmail("Password Reset Recommended - Password", SQLDataReader("UserID"), SQLDataReader("EmailAddress").ToString, SQLDataReader("FirstName").ToString, PasswordList, Title, "", "", "", AdditionalBodyText, PasswordListID, PasswordID)

                            End If

                        Loop
                    End If

                    SQLDataReader.Dispose()
                    SQLCommand.Dispose()
                    SQLConnection.Dispose()

                End Using
            End If


        Catch ex As Exception
            EventLog.WriteEntry("An error has occurred executing the call 'RecommendPasswordReset' - " & ex.Message & "&stacktrace=" & ex.StackTrace, EventLogEntryType.Error)
        End Try

    End Sub

#End Region


End Class
