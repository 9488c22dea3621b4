' Works out and applies permissions for password lists nested under a folder, queues
' access-granted and access-removed emails for a security group's lists, checks client licence
' capacity, and tests whether a user holds security-admin rights. Every query opens its own OleDb
' connection from the shared strDBConnectionString with the SQLOLEDB provider prefixed. Most
' methods catch exceptions and write them to the event log rather than rethrowing, so callers get
' default results such as False or a partly filled table. The table returned by
' ReturnHighestPermissionsNestedPasswordLists has the same UserID and SecurityGroupID columns that
' RemoveErroneousFolderPermissions matches against.
Imports System
Imports System.Data
Imports System.ServiceProcess
Imports System.Timers
Imports Microsoft.Win32
Imports System.Text.RegularExpressions
Imports System.ComponentModel
Imports System.Net.Mail
Imports System.Diagnostics
Imports System.Security.Cryptography
Imports System.Data.OleDb
Imports System.DirectoryServices
Imports System.Linq
Imports System.Xml.XPath
Imports System.Web.Script.Serialization
Imports Newtonsoft.Json

Partial Public Class PasswordstateService
    Inherits ServiceBase

#Region "Nested Password Lists"

    ''' <summary>
    ''' Returns one row per distinct (UserID, SecurityGroupID) pair found on any non-folder list
    ''' anywhere below PasswordListID, carrying the highest permission seen for that pair. On an
    ''' exception, the table is returned as far as it was filled, possibly with columns only.
    ''' </summary>
    Private Function ReturnHighestPermissionsNestedPasswordLists(ByVal PasswordListID As Integer) As DataTable
        Dim strSQL As String = ""
        Dim intReturnValue As Integer = 0
        Dim boolMatchFound As Boolean = False
        Dim boolPermissionMatchFound As Boolean = False

        ' Raw query results, with one row per ACL entry per nested list. Columns added by name
        ' alone are String-typed, and null IDs stay DBNull.
        Dim NestedPermissionsTable As New DataTable()
        NestedPermissionsTable.Columns.Add("ParentListID")
        NestedPermissionsTable.Columns.Add("Permissions")
        NestedPermissionsTable.Columns.Add("UserID")
        NestedPermissionsTable.Columns.Add("SecurityGroupID")

        ' Merged result with the same four columns. ParentListID is whichever parent the pair was
        ' first seen under.
        Dim HighestPermissionsTable As New DataTable()
        HighestPermissionsTable.Columns.Add("ParentListID")
        HighestPermissionsTable.Columns.Add("Permissions")
        HighestPermissionsTable.Columns.Add("UserID")
        HighestPermissionsTable.Columns.Add("SecurityGroupID")

        Try
            ' This query is used to identify highest permission for each row in the TreeViewState table
            ' MAXRECURSION is set to 0 here to specify No limit is set for how deep nested Password Lists can go, rather than the default of 100 if not specified
            Using SQLcon As New OleDb.OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
                SQLcon.Open()

                ' The anchor selects direct children of the parameter and the recursive part adds
                ' children of rows already found. Each level inner-joins PasswordListsACL, so a
                ' list with no ACL rows contributes nothing and stops the descent below it. A list
                ' with several ACL rows repeats its children once per row, which DISTINCT then
                ' removes. Folder = 0 drops folders from the output, but they are still walked
                ' through.
                strSQL = ";WITH cteTreeViewState(PasswordListID, ParentListID, PasswordList, Folder, Permissions, UserID, SecurityGroupID) AS ( " &
                         "SELECT TreeViewState.PasswordListID, TreeViewState.ParentListID, PasswordLists.PasswordList, PasswordLists.Folder, PasswordListsACL.Permissions, PasswordListsACL.UserID, PasswordListsACL.SecurityGroupID " &
                         "FROM [TreeViewState] " &
                         "INNER JOIN [PasswordLists] ON PasswordLists.PasswordListID = TreeViewState.PasswordListID " &
                         "INNER JOIN [PasswordListsACL] ON PasswordListsACL.PasswordListID = TreeViewState.PasswordListID " &
                         "WHERE (TreeViewState.ParentListID = ?) " &
                         "UNION ALL " &
                         "SELECT a.PasswordListID, a.ParentListID, PasswordLists.PasswordList, PasswordLists.Folder, PasswordListsACL.Permissions, PasswordListsACL.UserID, PasswordListsACL.SecurityGroupID " &
                         "FROM [TreeViewState] AS a " &
                         "INNER JOIN [cteTreeViewState] AS T ON a.ParentListID = T.PasswordListID " &
                         "INNER JOIN [PasswordLists] ON PasswordLists.PasswordListID = a.PasswordListID " &
                         "INNER JOIN [PasswordListsACL] ON PasswordListsACL.PasswordListID = a.PasswordListID ) " &
                         "SELECT DISTINCT PasswordListID, ParentListID, PasswordList, Folder, Permissions, UserID, SecurityGroupID " &
                         "FROM [cteTreeViewState] " &
                         "WHERE (Folder = 0) " &
                         "ORDER BY UserID, SecurityGroupID " &
                         "OPTION (MAXRECURSION 0);"

                Dim SQLcmd As OleDbCommand = New OleDbCommand(strSQL, SQLcon)
                ' A timeout of 0 makes the command wait without limit, which suits deep trees.
                SQLcmd.CommandTimeout = 0
                ' OleDb binds parameters by position and ignores the name. This binds the single ?
                ' in the anchor query.
                SQLcmd.Parameters.AddWithValue("@PasswordListID", PasswordListID)
                Dim SQLreader As OleDbDataReader

                SQLreader = SQLcmd.ExecuteReader()

                While SQLreader.Read()
                    NestedPermissionsTable.Rows.Add(SQLreader("ParentListID"), SQLreader("Permissions"), SQLreader("UserID"), SQLreader("SecurityGroupID"))
                    NestedPermissionsTable.AcceptChanges()
                End While
                SQLreader.Dispose()
                SQLcmd.Dispose()
                SQLcon.Dispose()
            End Using

            ' Loop through highest permissions identified above, and add into new table
            For Each NestedPermissionsTableRow As DataRow In NestedPermissionsTable.Rows
                ' Linear search for an existing row with the same pair. Comparing via ToString
                ' lets DBNull match DBNull, since both become "".
                For Each HighestPermissionsTableRow As DataRow In HighestPermissionsTable.Rows
                    If HighestPermissionsTableRow("UserID").ToString() = NestedPermissionsTableRow("UserID").ToString() And HighestPermissionsTableRow("SecurityGroupID").ToString() = NestedPermissionsTableRow("SecurityGroupID").ToString() Then
                        ' Example: rows (user 5, no group, "V") then (user 5, no group, "M"). The
                        ' first is inserted as is. For the second, the stored "V" is replaced only
                        ' if AccessPermissionGreater("M", "V") returns True.
                        If AccessPermissionGreater(NestedPermissionsTableRow("Permissions"), HighestPermissionsTableRow("Permissions")) Then
                            HighestPermissionsTableRow("Permissions") = NestedPermissionsTableRow("Permissions")
                        End If
                        ' Set even when no upgrade happens, so that a pair already present is
                        ' never added a second time.
                        boolPermissionMatchFound = True
                    End If
                Next
                If boolPermissionMatchFound = False Then
                    HighestPermissionsTable.Rows.Add(NestedPermissionsTableRow("ParentListID"), NestedPermissionsTableRow("Permissions"), NestedPermissionsTableRow("UserID"), NestedPermissionsTableRow("SecurityGroupID"))
                End If
                HighestPermissionsTable.AcceptChanges()
                ' Reset for the next raw row. Without this, every row after the first match would
                ' be skipped.
                boolPermissionMatchFound = False
            Next

            NestedPermissionsTable = Nothing

        Catch ex As Exception
            ' The partly built table is still returned below, so callers cannot tell a failure
            ' from a shallow tree.
            EventLog.WriteEntry("An error has occurred executing the call 'ReturnHighestPermissionsNestedPasswordLists' - " & ex.Message & "&stacktrace=" & ex.StackTrace, EventLogEntryType.Error)
        End Try

        Return HighestPermissionsTable
    End Function

    ''' <summary>
    ''' Overwrites the existing ACL row for this list, keyed by the user when UserID's text is
    ''' non-empty and by the group otherwise. DBNull gives "" here. No row is created if none
    ''' matches. MobileAccess is reset to boolMobileAccessPermissionsDefault, and the GUID hash is
    ''' recomputed from the new values.
    ''' </summary>
    Private Sub UpdateFolderSyncPermissions(ByVal Permissions As String, ByVal UserID As Object, ByVal SecurityGroupID As Object, ByVal PasswordListID As Integer)
        Dim strSQL As String = ""
        Dim intReturnValue As Integer = 0

        Try
            Using SQLcon As New OleDb.OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)

                ' The SET also writes UserID, SecurityGroupID and PasswordListID, so the non-key
                ' ID column of the matched row takes whatever value was passed in.
                strSQL = "UPDATE [PasswordListsACL] SET Permissions = ?, MobileAccess = ?, UserID = ?, SecurityGroupID = ?, PasswordListID = ?, GUID = ? "
                If UserID.ToString = "" Then
                    strSQL = strSQL & "WHERE (PasswordListID = ?) AND (SecurityGroupID = ?)"
                Else
                    strSQL = strSQL & "WHERE (PasswordListID = ?) AND (UserID = ?)"
                End If

                Dim SQLcmd As OleDbCommand = New OleDbCommand(strSQL, SQLcon)
                ' The parameters must be added in exactly the order of the ? marks: six SET
                ' values, then PasswordListID, then the key ID. OleDb ignores the names, so
                ' reordering these lines would silently write values into the wrong columns.
                SQLcmd.Parameters.AddWithValue("Permissions", Permissions)
                SQLcmd.Parameters.AddWithValue("MobileAccess", boolMobileAccessPermissionsDefault)
                SQLcmd.Parameters.AddWithValue("UserID", UserID)
                SQLcmd.Parameters.AddWithValue("SecurityGroupID", SecurityGroupID)
                SQLcmd.Parameters.AddWithValue("PasswordListID", PasswordListID)
                If Not (UserID.ToString = "") Then
                    ' Example: user 12, list 40, "V", default False gives
                    ' GenerateHMACHash("1240VFalseFalse"). Booleans concatenate as "True" or
                    ' "False".
                    SQLcmd.Parameters.AddWithValue("GUID", GenerateHMACHash(UserID & PasswordListID & Permissions & "False" & boolMobileAccessPermissionsDefault))
                Else
                    SQLcmd.Parameters.AddWithValue("GUID", GenerateHMACHash(SecurityGroupID & PasswordListID & Permissions & "False" & boolMobileAccessPermissionsDefault))
                End If
                SQLcmd.Parameters.AddWithValue("PasswordListID", PasswordListID)
                If UserID.ToString = "" Then
                    SQLcmd.Parameters.AddWithValue("SecurityGroupID", SecurityGroupID)
                Else
                    SQLcmd.Parameters.AddWithValue("UserID", UserID)
                End If

                SQLcon.Open()
                intReturnValue = SQLcmd.ExecuteNonQuery()
                SQLcon.Close()

            End Using

        Catch ex As Exception
            EventLog.WriteEntry("An error has occurred executing the call 'UpdateFolderSyncPermissions' - " & ex.Message & "&stacktrace=" & ex.StackTrace, EventLogEntryType.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes every ACL row of the list whose (UserID, SecurityGroupID) pair, compared as text, is
    ''' absent from highestPermissionsDataTable. An empty table therefore removes all of the list's
    ''' ACL rows.
    ''' </summary>
    Private Sub RemoveErroneousFolderPermissions(ByVal PasswordListID As Integer, ByVal highestPermissionsDataTable As DataTable)
        Dim strSQL As String = ""
        Dim intReturnValue As Integer = 0
        Dim boolMatchFound As Boolean = False

        Try
            Using SQLcon As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
                SQLcon.Open()

                strSQL = "SELECT PasswordListACLID, Permissions, UserID, SecurityGroupID " &
                         "FROM [PasswordListsACL] " &
                         "WHERE (PasswordListID = ?)"

                Dim SQLcmd As OleDbCommand = New OleDbCommand(strSQL, SQLcon)
                SQLcmd.Parameters.AddWithValue("@PasswordListID", PasswordListID)

                Dim SQLreader As OleDbDataReader = SQLcmd.ExecuteReader()

                While SQLreader.Read()
                    ' The whole table is scanned for each ACL row. DBNull and "" compare equal
                    ' because both sides go through ToString.
                    For Each row As DataRow In highestPermissionsDataTable.Rows
                        If row("UserID").ToString = SQLreader("UserID").ToString And row("SecurityGroupID").ToString = SQLreader("SecurityGroupID").ToString Then
                            boolMatchFound = True
                        End If
                    Next

                    If boolMatchFound = False Then
                        ' Delete the permission from the SQL table, as it is not in the highest permissions table
                        Using SQLcon2 As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
                            ' The delete runs on a second connection because the first one is
                            ' still busy streaming SQLreader, and OleDb will not run another
                            ' command on it while the reader is open.
                            strSQL = "DELETE FROM [PasswordListsACL] WHERE (PasswordListACLID = ?)"

                            Dim SQLcmd2 As OleDbCommand = New OleDbCommand(strSQL, SQLcon2)
                            ' The key comes from the reader's current row, so only that single ACL
                            ' entry is removed.
                            SQLcmd2.Parameters.AddWithValue("PasswordListACLID", SQLreader("PasswordListACLID"))

                            SQLcon2.Open()
                            intReturnValue = SQLcmd2.ExecuteNonQuery()
                            SQLcon2.Close()
                            SQLcmd2.Dispose()
                            SQLcon2.Dispose()
                        End Using

                    End If
                    ' Reset before the next ACL row is tested.
                    boolMatchFound = False
                End While
                SQLreader.Dispose()
                SQLcmd.Dispose()
                SQLcon.Dispose()
            End Using

        Catch ex As Exception
            EventLog.WriteEntry("An error has occurred executing the call 'RemoveErroneousFolderPermissions' - " & ex.Message & "&stacktrace=" & ex.StackTrace, EventLogEntryType.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Looks up the user's first name and email address, then queues one "Access to Password List
    ''' Granted" email for each list the group has an ACL row on. Emails are queued only when
    ''' boolAccess_to_Password_List_Granted is True. If no account is found, the emails are still
    ''' queued, with an empty recipient and first name.
    ''' </summary>
    Private Sub SendEmailNotificationsForNewSecurityGroupAccess(ByVal SecurityGroupID As Integer, ByVal UserID As String)
        Dim strPlaceHolders As String = ""
        Dim strSQL As String = ""
        Dim strFirstName As String = ""
        Dim strRecipient As String = ""
        Dim boolIncludePassword As Boolean = False
        Dim strPermissionDescription As String = ""
        Dim dtAccessExpires As Object = DBNull.Value

        Try
            Using SQLcon As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
                SQLcon.Open()

                strSQL = "SELECT FirstName, EmailAddress " &
                         "FROM [UserAccounts] " &
                         "WHERE (UserID = ?)"

                Dim SQLcmd2 As OleDbCommand = New OleDbCommand(strSQL, SQLcon)
                SQLcmd2.Parameters.AddWithValue("UserID", UserID)
                Dim SQLreader2 As OleDbDataReader

                SQLreader2 = SQLcmd2.ExecuteReader()

                ' If several rows come back, the last one's values are kept.
                If SQLreader2.HasRows Then
                    While SQLreader2.Read()
                        strFirstName = SQLreader2("FirstName").ToString()
                        strRecipient = SQLreader2("EmailAddress").ToString()
                    End While
                End If

                SQLreader2.Dispose()
                SQLcmd2.Dispose()
                ' Only the first connection is closed here. The list query below uses its own
                ' connection inside the same outer Using.
                SQLcon.Dispose()

                ' Cursor through all Password Lists the Security Group now has access too, and send email
                Using SQLcon3 As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
                    SQLcon3.Open()

                    strSQL = "SELECT PasswordListsACL.PasswordListACLID, PasswordListsACL.PasswordListID, PasswordLists.PasswordList, PasswordLists.Description, PasswordListsACL.Permissions, PasswordListsACL.AccessExpiresAt "
                    strSQL = strSQL & "FROM [SecurityGroups] "
                    strSQL = strSQL & "INNER JOIN [PasswordListsACL] ON SecurityGroups.SecurityGroupID = PasswordListsACL.SecurityGroupID "
                    strSQL = strSQL & "INNER JOIN [PasswordLists] ON PasswordLists.PasswordListID = PasswordListsACL.PasswordListID "
                    strSQL = strSQL & "WHERE (SecurityGroups.SecurityGroupID = ?) "
                    strSQL = strSQL & "ORDER BY PasswordLists.PasswordList"

                    Dim SQLcmd3 As OleDbCommand = New OleDbCommand(strSQL, SQLcon3)
                    SQLcmd3.Parameters.AddWithValue("SecurityGroupID", SecurityGroupID)
                    Dim SQLreader3 As OleDbDataReader

                    SQLreader3 = SQLcmd3.ExecuteReader()

                    If SQLreader3.HasRows Then
                        While SQLreader3.Read()
                            ' Get Permission type description for email notifications
                            Select Case SQLreader3("Permissions")
                                Case "G"
                                    strPermissionDescription = "Guest Access"
                                Case "V"
                                    strPermissionDescription = "View Access"
                                Case "M"
                                    strPermissionDescription = "Modify Access"
                                Case "A"
                                    strPermissionDescription = "List Administrator Access"
                            End Select

                            ' A null expiry becomes DBNull, whose ToString passes "" to
                            ' QueueEmail. A real date is passed as text in the current culture's
                            ' format.
                            If Not SQLreader3("AccessExpiresAt").ToString() = "" Then
                                dtAccessExpires = CDate(SQLreader3("AccessExpiresAt"))
                            Else
                                dtAccessExpires = DBNull.Value
                            End If

                            If boolAccess_to_Password_List_Granted = True Then
                                ' Only the list name, the permission text, the expiry and the list
                                ' ID vary from one queued email to the next.
                                QueueEmail("Access to Password List Granted", UserID, strRecipient, strFirstName, SQLreader3("PasswordList"), "", strPermissionDescription, dtAccessExpires.ToString(), "", "", SQLreader3("PasswordListID"), "")
                            End If
                        End While
                    End If
                    SQLreader3.Dispose()
                    SQLcmd3.Dispose()
                    SQLcon3.Dispose()

                End Using

            End Using
        Catch ex As Exception
            EventLog.WriteEntry("An error has occurred executing the call 'SendEmailNotificationsForNewSecurityGroupAccess' - " & ex.Message & "&stacktrace=" & ex.StackTrace, EventLogEntryType.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Same lookups as the granted-access method, but without a Try block, so database errors
    ''' propagate to the caller. It reports the lists the group holds in PasswordListsACL at the
    ''' time of the call, and queues emails only when boolAccess_to_Password_List_Removed is True.
    ''' </summary>
    Private Sub SendEmailNotificationsForRemovedSecurityGroupAccess(ByVal SecurityGroupID As Integer, ByVal UserID As String)
        Dim strPlaceHolders As String = ""
        Dim strSQL As String = ""
        Dim strFirstName As String = ""
        Dim strRecipient As String = ""
        Dim boolIncludePassword As Boolean = False
        Dim strPermissionDescription As String = ""
        Dim dtAccessExpires As Object = DBNull.Value

        Using SQLcon As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
            SQLcon.Open()

            strSQL = "SELECT FirstName, EmailAddress " &
                     "FROM [UserAccounts] " &
                     "WHERE (UserID = ?)"

            Dim SQLcmd2 As OleDbCommand = New OleDbCommand(strSQL, SQLcon)
            SQLcmd2.Parameters.AddWithValue("UserID", UserID)
            Dim SQLreader2 As OleDbDataReader

            SQLreader2 = SQLcmd2.ExecuteReader()

            If SQLreader2.HasRows Then
                While SQLreader2.Read()
                    strFirstName = SQLreader2("FirstName").ToString()
                    strRecipient = SQLreader2("EmailAddress").ToString()
                End While
            End If

            SQLreader2.Dispose()
            SQLcmd2.Dispose()
            SQLcon.Dispose()

            ' Cursor through all Password Lists the Security Group was removed from, and send email
            Using SQLcon3 As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
                SQLcon3.Open()

                strSQL = "SELECT PasswordListsACL.PasswordListACLID, PasswordListsACL.PasswordListID, PasswordLists.PasswordList, PasswordLists.Description, PasswordListsACL.Permissions, PasswordListsACL.AccessExpiresAt "
                strSQL = strSQL & "FROM [SecurityGroups] "
                strSQL = strSQL & "INNER JOIN [PasswordListsACL] ON SecurityGroups.SecurityGroupID = PasswordListsACL.SecurityGroupID "
                strSQL = strSQL & "INNER JOIN [PasswordLists] ON PasswordLists.PasswordListID = PasswordListsACL.PasswordListID "
                strSQL = strSQL & "WHERE (SecurityGroups.SecurityGroupID = ?) "
                strSQL = strSQL & "ORDER BY PasswordLists.PasswordList"

                Dim SQLcmd3 As OleDbCommand = New OleDbCommand(strSQL, SQLcon3)
                SQLcmd3.Parameters.AddWithValue("SecurityGroupID", SecurityGroupID)
                Dim SQLreader3 As OleDbDataReader

                SQLreader3 = SQLcmd3.ExecuteReader()

                If SQLreader3.HasRows Then
                    While SQLreader3.Read()
                        ' Get Permission type description for email notifications
                        Select Case SQLreader3("Permissions")
                            Case "G"
                                strPermissionDescription = "Guest Access"
                            Case "V"
                                strPermissionDescription = "View Access"
                            Case "M"
                                strPermissionDescription = "Modify Access"
                            Case "A"
                                strPermissionDescription = "List Administrator Access"
                        End Select

                        ' The expiry is parsed here, but the queued email below passes "" in its
                        ' place.
                        If Not SQLreader3("AccessExpiresAt").ToString() = "" Then
                            dtAccessExpires = CDate(SQLreader3("AccessExpiresAt"))
                        End If

                        If boolAccess_to_Password_List_Removed = True Then
                            QueueEmail("Access to Password List Removed", UserID, strRecipient, strFirstName, SQLreader3("PasswordList"), "", strPermissionDescription, "", "", "", SQLreader3("PasswordListID"), "")
                        End If
                    End While
                End If
                SQLreader3.Dispose()
                SQLcmd3.Dispose()
                SQLcon3.Dispose()

            End Using

        End Using
    End Sub

#End Region

#Region "Licensing"

    ''' <summary>
    ''' True when the licence count is 0, meaning unlimited, or when enabled users plus
    ''' intNoNewAccounts fit within it. Example: 50 licences and 48 users give True for 2 new
    ''' accounts (50 &lt;= 50) and False for 3. Any error returns False.
    ''' </summary>
    Public Function QueryIfLicensesAvailable(ByVal intNoNewAccounts As Integer) As Boolean
        Dim strSQL As String = ""
        Dim boolLicenesAvailable As Boolean = False

        Try
            ' Both queries run before the test, and an exception from either lands in the Catch
            ' below.
            Dim intLicenses As Integer = QueryNumberOfLicenses()
            Dim intUsers As Integer = QueryNumberOfUsers()

            If intLicenses = 0 Or (intUsers + intNoNewAccounts) <= intLicenses Then
                boolLicenesAvailable = True
            Else
                boolLicenesAvailable = False
            End If

        Catch ex As Exception
            EventLog.WriteEntry("An error has occurred executing the call 'CheckLicenseCountForCSVImport' - " & ex.Message & "&stacktrace=" & ex.StackTrace, EventLogEntryType.Error)
        End Try

        Return boolLicenesAvailable
    End Function

    ''' <summary>
    ''' Reads the Client Access Licenses row and returns 0 when TrialPeriod is non-empty. Having no
    ''' such row also returns 0, so it is treated as unlimited. A null NoLicenses or a value above
    ''' Int16's range throws, and the exception reaches the caller's Catch.
    ''' </summary>
    Private Function QueryNumberOfLicenses() As Integer

        Dim strSQL As String = ""

        Using SQLcon As New OleDb.OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
            SQLcon.Open()

            Dim strLicenseType As String
            Dim intNoLicenses As Integer
            Dim intReturnValue, intReturnValue3 As Integer
            intReturnValue = 0
            intReturnValue3 = 0

            strLicenseType = "SELECT NoLicenses, TrialPeriod FROM [Licenses] WHERE (LicenseType = 'Client Access Licenses')"
            Dim SQLcmd3 As OleDbCommand = New OleDbCommand(strLicenseType, SQLcon)
            Dim SQLreader3 As OleDbDataReader
            SQLreader3 = SQLcmd3.ExecuteReader()

            If SQLreader3.HasRows Then
                While SQLreader3.Read()
                    If Not SQLreader3("TrialPeriod").ToString() = "" Then
                        ' Trial period - unlimited accounts.
                        intNoLicenses = Convert.ToInt16(0)
                    Else
                        intNoLicenses = Convert.ToInt16(SQLreader3("NoLicenses"))
                    End If
                End While
            End If

            SQLreader3.Dispose()
            SQLcmd3.Dispose()

            SQLcon.Dispose()

            ' Returning inside Using still disposes the connection.
            Return intNoLicenses
        End Using
    End Function

    ''' <summary>
    ''' Counts enabled accounts. COUNT always yields exactly one row, so the loop assigns once.
    ''' </summary>
    Private Function QueryNumberOfUsers() As Integer

        Dim strSQL As String = ""

        Using SQLcon As New OleDb.OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
            SQLcon.Open()

            Dim intNoUsers As Integer

            strSQL = "SELECT Count(UserID) As NoUsers FROM [UserAccounts] WHERE Enabled = 1"
            Dim SQLcmd As OleDbCommand = New OleDbCommand(strSQL, SQLcon)
            Dim SQLreader As OleDbDataReader
            SQLreader = SQLcmd.ExecuteReader()

            If SQLreader.HasRows Then
                While SQLreader.Read()
                    intNoUsers = CInt(SQLreader("NoUsers"))
                End While
            End If

            SQLreader.Dispose()
            SQLcmd.Dispose()

            SQLcon.Dispose()

            Return intNoUsers
        End Using
    End Function

#End Region

#Region "Security Admins"

    ''' <summary>
    ''' True when the user has a direct SecurityAdmins row, or belongs to a group that has one. When
    ''' strRole is non-empty, the Role_ column for that role must also equal 1, so "Tags" checks
    ''' Role_Tags. An empty role accepts any admin row.
    ''' </summary>
    Public Function QueryIfSecurityAdmin(ByVal strUserID As String, ByVal strRole As String) As Boolean
        Dim strSQL As String = ""
        Dim boolPermissionGranted As Boolean = False

        Try
            ' The role is part of a column name, so only allow letters, digits and underscores
            If Not strRole = "" AndAlso Not Regex.IsMatch(strRole, "^[A-Za-z0-9_]+$") Then
                ' Exit Function still runs the Finally block, so a rejected role returns False.
                Exit Function
            End If

            Using SQLcon As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
                SQLcon.Open()

                strSQL = "SELECT SecurityAdmins.* "
                strSQL = strSQL & "FROM [SecurityAdmins] "
                If Not strRole = "" Then
                    strSQL = strSQL & "WHERE (SecurityAdmins.UserID IS NOT NULL) AND (SecurityAdmins.UserID = ?) AND (Role_" & strRole & " = 1) "
                Else
                    strSQL = strSQL & "WHERE (SecurityAdmins.UserID IS NOT NULL) AND (SecurityAdmins.UserID = ?) "
                End If
                ' Duplicates from UNION ALL do not matter, because only HasRows is checked.
                strSQL = strSQL & "UNION ALL "

                strSQL = strSQL & "SELECT SecurityAdmins.* "
                strSQL = strSQL & "FROM [SecurityAdmins] "
                strSQL = strSQL & "INNER JOIN [SecurityGroups] ON SecurityAdmins.SecurityGroupID = SecurityGroups.SecurityGroupID "
                strSQL = strSQL & "INNER JOIN [SecurityGroupsMembership] ON SecurityGroups.SecurityGroupID = SecurityGroupsMembership.SecurityGroupID "
                If Not strRole = "" Then
                    strSQL = strSQL & "WHERE (SecurityGroupsMembership.UserID = ?) AND (Role_" & strRole & " = 1)"
                Else
                    strSQL = strSQL & "WHERE (SecurityGroupsMembership.UserID = ?)"
                End If

                Dim SQLcmd As OleDbCommand = New OleDbCommand(strSQL, SQLcon)
                ' Each half of the union has its own ? mark, so the same user ID is bound twice,
                ' in order.
                SQLcmd.Parameters.AddWithValue("@UserID", strUserID)
                SQLcmd.Parameters.AddWithValue("@UserID", strUserID)

                Dim SQLreader As OleDbDataReader
                SQLreader = SQLcmd.ExecuteReader()

                ' Any single row is enough, so no rows are read.
                If SQLreader.HasRows Then
                    boolPermissionGranted = True
                End If

                SQLreader.Dispose()
                SQLcmd.Dispose()

                SQLcon.Dispose()
            End Using

        Catch ex As Exception
            EventLog.WriteEntry("An error has occurred executing the call 'QueryIfSecurityAdmin' - " & ex.Message & "&stacktrace=" & ex.StackTrace, EventLogEntryType.Error)
        Finally
            ' Assigned in Finally so that normal completion, an early exit and a logged exception
            ' all return the flag, which is False unless a row was found.
            QueryIfSecurityAdmin = boolPermissionGranted
        End Try
    End Function

#End Region

End Class
