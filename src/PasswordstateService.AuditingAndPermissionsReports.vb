' Builds report tables from the password database over OleDb: an audit trail, a flat permissions
' listing, and a per-password permissions listing. Each method opens and disposes its own
' connection, made by putting the SQLOLEDB provider in front of strDBConnectionString. Each one
' reads its query row by row and turns raw codes and flags into display text such as "Web", "Yes"
' or a full tree path. ExportEnumeratedPasswordsPermissionsReport walks the password lists and
' calls EnumeratedPermissionsReportDetail once per list, joining the blocks it returns into one
' table. The first two methods catch errors, write them to the event log and return what they have
' built. The last two have no handler, so errors reach the caller.
Partial Public Class PasswordstateService
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' Returns audit rows in one of two shapes. The value "General" gives system-wide events,
    ''' meaning rows with no password list. Any other value, including Nothing or a misspelling,
    ''' gives password-list and template events with list names and paths.
    ''' </summary>
    Public Function QueryAuditing_Admin_Reporting(ByVal strAuditType As String) As DataTable
        Dim strSQL As String = ""
        Dim strSQL13 As String = ""
        Dim strPlatform As String = ""
        Dim strTreePath As String = ""
        Dim dtAuditing As DataTable = New DataTable

        Try

            ' The connection is disposed at End Using even when an exception jumps to the Catch
            ' below.
            Using objConnection13 As System.Data.OleDb.OleDbConnection = New System.Data.OleDb.OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)

                objConnection13.Open()

                ' The comparison is exact and case-sensitive, so "general" takes the password-list
                ' branch.
                If strAuditType = "General" Then
                    strSQL13 = "SELECT Auditing.* "
                    strSQL13 = strSQL13 + "FROM [Auditing] "
                    ' Rows for deleted password lists are left out here because the other branch
                    ' reports them.
                    strSQL13 = strSQL13 + "WHERE (PasswordListID IS NULL) AND (Auditing.Activity <> 'Password List Deleted') "
                    strSQL13 = strSQL13 + "ORDER BY AuditDate"

                    dtAuditing = New DataTable
                    ' Typing AuditDate as DateTime lets callers sort and format it as a date, not
                    ' as text.
                    dtAuditing.Columns.Add("AuditDate").DataType = GetType(DateTime)
                    dtAuditing.Columns.Add("UserID")
                    dtAuditing.Columns.Add("FirstName")
                    dtAuditing.Columns.Add("Surname")
                    dtAuditing.Columns.Add("Activity")
                    dtAuditing.Columns.Add("Description")
                    dtAuditing.Columns.Add("IPAddress")
                    dtAuditing.Columns.Add("Platform")
                    dtAuditing.Columns.Add("HAInstance")

                    Dim command8 As New System.Data.OleDb.OleDbCommand(strSQL13, objConnection13)
                    ' The reader holds the connection until it is disposed, so no other command
                    ' can run on this connection in the meantime.
                    Dim reader8 As System.Data.OleDb.OleDbDataReader = command8.ExecuteReader

                    ' When the query returns nothing, the loop is skipped and the table keeps its
                    ' columns with zero rows.
                    If reader8.HasRows Then
                        ' Always call Read before accessing data.
                        While reader8.Read()

                            ' Codes 0–4 map to platform names. Any other value leaves the
                            ' name empty for that row.
                            strPlatform = ""
                            Select Case reader8("Platform")
                                Case "0"
                                    strPlatform = "Web"
                                Case "1"
                                    strPlatform = "Mobile"
                                Case "2"
                                    strPlatform = "API"
                                Case "3"
                                    strPlatform = "Windows Service"
                                Case "4"
                                    strPlatform = "Browser Extension"
                            End Select

                            ' The values must follow the column order set up above. FirstName,
                            ' Surname and the other text fields go through ToString, so a NULL
                            ' becomes an empty string, while AuditDate and UserID go in as read.
                            dtAuditing.Rows.Add(New Object() {reader8("AuditDate"), reader8("UserID"), reader8("FirstName").ToString(), reader8("Surname").ToString(), reader8("Activity").ToString(), reader8("Description").ToString(), reader8("IPAddress").ToString(), strPlatform, reader8("HAInstance").ToString()})

                        End While
                    End If

                    ' Marks every added row as Unchanged, so callers that check row state see no
                    ' pending inserts.
                    dtAuditing.AcceptChanges()

                    ' The reader is closed before End Using closes its connection.
                    reader8.Dispose()
                Else
                    ' A password-list audit report includes the list name and tree path, joined
                    ' from PasswordLists.
                    strSQL13 = "SELECT PasswordLists.PasswordList, PasswordLists.TreePath, Auditing.* "
                    strSQL13 = strSQL13 + "FROM [Auditing] "
                    ' A FULL OUTER JOIN keeps audit rows whose list no longer exists, such as
                    ' "Password List Deleted" entries, with NULL list name and path.
                    strSQL13 = strSQL13 + "FULL OUTER JOIN [PasswordLists] ON Auditing.PasswordListID = PasswordLists.PasswordListID "
                    ' SQL evaluates AND before OR. So a row qualifies if it belongs to a
                    ' non-private list, or is a list deletion, or is a template add/update/delete,
                    ' or is an access change whose description mentions "Password List Template".
                    strSQL13 = strSQL13 + "WHERE (PasswordLists.PrivatePasswordList = 0) AND (Auditing.PasswordListID IS NOT NULL) Or (Auditing.Activity = 'Password List Deleted') "
                    strSQL13 = strSQL13 + "OR (Auditing.Activity = 'Template Updated') OR (Auditing.Activity = 'Template Added') OR (Auditing.Activity = 'Template Deleted') OR ((Auditing.Description LIKE '%Password List Template%') AND ((Auditing.Activity = 'Access Granted') OR (Auditing.Activity = 'Access Removed') OR (Auditing.Activity = 'Access Updated'))) "
                    ' Rows are grouped by list name, and each list's events are in date order.
                    ' Rows with no list name, such as deleted lists or templates, come first
                    ' because SQL Server sorts NULL before any value in ascending order.
                    strSQL13 = strSQL13 + "ORDER BY PasswordLists.PasswordList, AuditDate"

                    ' This table has more columns than the general report: list name, tree path
                    ' and list and password IDs.
                    dtAuditing = New DataTable
                    dtAuditing.Columns.Add("PasswordList")
                    dtAuditing.Columns.Add("AuditDate").DataType = GetType(DateTime)
                    dtAuditing.Columns.Add("UserID")
                    dtAuditing.Columns.Add("FirstName")
                    dtAuditing.Columns.Add("Surname")
                    dtAuditing.Columns.Add("Activity")
                    dtAuditing.Columns.Add("TreePath")
                    dtAuditing.Columns.Add("Description")
                    dtAuditing.Columns.Add("IPAddress")
                    dtAuditing.Columns.Add("PasswordListID")
                    dtAuditing.Columns.Add("PasswordID")
                    dtAuditing.Columns.Add("Platform")
                    dtAuditing.Columns.Add("HAInstance")

                    Dim command13 As New System.Data.OleDb.OleDbCommand(strSQL13, objConnection13)
                    Dim reader13 As System.Data.OleDb.OleDbDataReader = command13.ExecuteReader

                    If reader13.HasRows Then
                        ' Always call Read before accessing data.
                        While reader13.Read()

                            strPlatform = ""
                            ' Uses the same 0–4 platform code mapping as the general branch. Any
                            ' other code leaves strPlatform empty.
                            Select Case reader13("Platform")
                                Case "0"
                                    strPlatform = "Web"
                                Case "1"
                                    strPlatform = "Mobile"
                                Case "2"
                                    strPlatform = "API"
                                Case "3"
                                    strPlatform = "Windows Service"
                                Case "4"
                                    strPlatform = "Browser Extension"
                            End Select

                            ' An empty or NULL TreePath (DBNull.ToString gives "") gives an empty
                            ' path, even if the list name is known.
                            If (reader13("TreePath").ToString <> "") Then
                                ' A root path "\" already ends in a separator. So TreePath "\" and
                                ' list "Finance" give "\Finance", not "\\Finance".
                                If (reader13("TreePath") = "\") Then
                                    strTreePath = reader13("TreePath").ToString() + reader13("PasswordList").ToString()
                                Else
                                    ' A nested path needs a separator added: TreePath "\IT" and
                                    ' list "Servers" give "\IT\Servers".
                                    strTreePath = reader13("TreePath").ToString() + "\" + reader13("PasswordList").ToString()
                                End If
                            Else
                                ' Clears the path so a value from the previous row is not carried
                                ' into this one.
                                strTreePath = ""
                            End If

                            ' PasswordList, PasswordListID and PasswordID go in raw, so they can
                            ' be DBNull for deleted-list and template rows.
                            dtAuditing.Rows.Add(New Object() {reader13("PasswordList"), reader13("AuditDate"), reader13("UserID"), reader13("FirstName").ToString(), reader13("Surname").ToString(), reader13("Activity").ToString(), strTreePath, reader13("Description").ToString(), reader13("IPAddress").ToString(), reader13("PasswordListID"), reader13("PasswordID"), strPlatform, reader13("HAInstance").ToString()})

                        End While
                    End If

                    dtAuditing.AcceptChanges()

                    reader13.Dispose()
                End If

            End Using
        Catch ex As Exception
            ' Only the message is logged. The caller gets whatever rows were added before the
            ' failure, or an empty table with no columns if the failure came first.
            EventLog.WriteEntry("The following error has occurred when executing the process QueryAuditing_Admin_Reporting() - " & ex.Message.ToString, EventLogEntryType.Error)
        End Try

        ' The caller always gets a table and never an exception, so callers cannot tell a failed
        ' query from an empty one.
        Return dtAuditing
    End Function

    ''' <summary>
    ''' Lists every explicit permission on non-folder password lists and on individual passwords,
    ''' for users and for security groups. There is one row per permission entry, and private lists
    ''' are filtered out while reading.
    ''' </summary>
    Public Function ExportPermissionsReport() As DataTable
        Dim strSQL As String = ""
        Dim strMobileAccess As String = ""

        Dim dtHolding As DataTable = New DataTable
        dtHolding = New DataTable
        dtHolding.Columns.Add("PasswordList")
        dtHolding.Columns.Add("TreePath")
        dtHolding.Columns.Add("Title")
        dtHolding.Columns.Add("User or Security Group")
        dtHolding.Columns.Add("UserID")
        dtHolding.Columns.Add("Guest")
        dtHolding.Columns.Add("View")
        dtHolding.Columns.Add("Modify")
        dtHolding.Columns.Add("Admin")
        dtHolding.Columns.Add("Mobile Access")
        ' Only Expires At is typed as DateTime. Every other column holds text, including the
        ' Yes/blank permission flags.
        dtHolding.Columns.Add("Expires At").DataType = GetType(DateTime)
        dtHolding.Columns.Add("Expires On Password Change")
        dtHolding.Columns.Add("AccessNotes")

        Try

            Dim strView As String = ""
            Dim strModify As String = ""
            Dim strAdmin As String = ""
            Dim strGuest As String = ""
            Dim strPermission As String = ""
            Dim strADSG As String = ""
            Dim strAccessExpiresOnPasswordChange As String = ""

            Using objConnection As System.Data.OleDb.OleDbConnection = New System.Data.OleDb.OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
                objConnection.Open()

                ' The query has four parts joined by UNION ALL: list permissions for users, list
                ' permissions for groups, password permissions for users, and password permissions
                ' for groups. Each part fills in constants ('' or 0) for columns it lacks, so all
                ' four line up column for column.
                strSQL = "SELECT PasswordLists.PasswordListID, PasswordLists.PasswordList, PasswordLists.TreePath, PasswordLists.PrivatePasswordList, '' As Title, COALESCE(UserAccounts.FirstName, '') + ' ' +  COALESCE(UserAccounts.Surname, '') AS UserSecurityGroup, PasswordListsACL.UserID, PasswordListsACL.Permissions, PasswordListsACL.AccessExpiresAt, PasswordListsACL.MobileAccess, '' As AccessExpiresOnPasswordChange, 0 AS ADSecurityGroup, PasswordListsACL.AccessNotes "
                strSQL += "FROM [PasswordListsACL] "
                strSQL += "INNER JOIN [UserAccounts] ON PasswordListsACL.UserID = UserAccounts.UserID "
                strSQL += "INNER JOIN [PasswordLists] ON PasswordListsACL.PasswordListID = PasswordLists.PasswordListID "
                ' Folder = 0 keeps only real password lists, so folders and their permissions
                ' never appear.
                strSQL += "WHERE (PasswordLists.Folder = 0) "
                ' UNION ALL keeps duplicates. A user who has both a direct entry and a group entry
                ' appears once for each entry.
                strSQL += "UNION ALL "
                strSQL += "SELECT PasswordLists.PasswordListID, PasswordLists.PasswordList, PasswordLists.TreePath, PasswordLists.PrivatePasswordList, '' As Title, SecurityGroups.SecurityGroupName AS UserSecurityGroup, PasswordListsACL.UserID, PasswordListsACL.Permissions, PasswordListsACL.AccessExpiresAt, PasswordListsACL.MobileAccess, '' As AccessExpiresOnPasswordChange, ADSecurityGroup, PasswordListsACL.AccessNotes "
                strSQL += "FROM [PasswordListsACL] "
                strSQL += "INNER JOIN [SecurityGroups] ON PasswordListsACL.SecurityGroupID = SecurityGroups.SecurityGroupID "
                strSQL += "INNER JOIN [PasswordLists] ON PasswordListsACL.PasswordListID = PasswordLists.PasswordListID "
                strSQL += "WHERE (PasswordLists.Folder = 0) "
                strSQL += "UNION ALL "
                ' Password-level rows carry the password Title. List-level rows use '' as Title,
                ' so in the final ORDER BY they sort ahead of that list's password rows.
                strSQL += "SELECT PasswordLists.PasswordListID, PasswordLists.PasswordList, PasswordLists.TreePath, PasswordLists.PrivatePasswordList, Passwords.Title, COALESCE(UserAccounts.FirstName, '') + ' ' +  COALESCE(UserAccounts.Surname, '') AS UserSecurityGroup, PasswordsACL.UserID, PasswordsACL.Permissions, PasswordsACL.AccessExpiresAt, '' AS MobileAccess, PasswordsACL.AccessExpiresOnPasswordChange, 0 AS ADSecurityGroup, PasswordsACL.AccessNotes "
                strSQL += "FROM [PasswordsACL] "
                strSQL += "INNER JOIN [UserAccounts] ON PasswordsACL.UserID = UserAccounts.UserID "
                strSQL += "INNER JOIN [Passwords] ON PasswordsACL.PasswordID = Passwords.PasswordID "
                strSQL += "INNER JOIN [PasswordLists] on Passwords.PasswordListID = PasswordLists.PasswordListID "
                strSQL += "WHERE (PasswordLists.Folder = 0) AND (Passwords.Deleted = 0) "
                strSQL += "UNION ALL "
                strSQL += "SELECT PasswordLists.PasswordListID, PasswordLists.PasswordList, PasswordLists.TreePath, PasswordLists.PrivatePasswordList, Passwords.Title, SecurityGroups.SecurityGroupName AS UserSecurityGroup, PasswordsACL.UserID, PasswordsACL.Permissions, PasswordsACL.AccessExpiresAt, '' AS MobileAccess, PasswordsACL.AccessExpiresOnPasswordChange, ADSecurityGroup, PasswordsACL.AccessNotes "
                strSQL += "FROM [PasswordsACL] "
                strSQL += "INNER JOIN [SecurityGroups] ON PasswordsACL.SecurityGroupID = SecurityGroups.SecurityGroupID "
                strSQL += "INNER JOIN [Passwords] ON PasswordsACL.PasswordID = Passwords.PasswordID "
                strSQL += "INNER JOIN [PasswordLists] on Passwords.PasswordListID = PasswordLists.PasswordListID "
                strSQL += "WHERE (PasswordLists.Folder = 0) AND (Passwords.Deleted = 0) "
                ' The ORDER BY applies to the whole union and uses the output column aliases.
                strSQL += "ORDER BY PasswordList, Title, UserSecurityGroup"

                Dim command As New System.Data.OleDb.OleDbCommand(strSQL, objConnection)
                Dim reader As System.Data.OleDb.OleDbDataReader = command.ExecuteReader

                ' With no rows, the table returns with headers only.
                If reader.HasRows Then
                    ' Always call Read before accessing data.
                    While reader.Read()
                        strView = ""
                        strModify = ""
                        strAdmin = ""
                        strGuest = ""
                        strADSG = ""
                        strAccessExpiresOnPasswordChange = ""

                        ' ToString turns a NULL permission into "", which matches none of the
                        ' cases below.
                        strPermission = reader("Permissions").ToString()

                        ' Exactly one of the four flags becomes "Yes" for the codes G, V, M and A.
                        ' Any other code leaves all four blank.
                        Select Case strPermission
                            Case "G"
                                strGuest = "Yes"
                            Case "V"
                                strView = "Yes"
                            Case "M"
                                strModify = "Yes"
                            Case "A"
                                strAdmin = "Yes"
                        End Select

                        ' Only a value that reads as True gives "Yes". Password-level rows have ''
                        ' in this column, so their Mobile Access stays blank.
                        If reader("MobileAccess") = "True" Then
                            strMobileAccess = "Yes"
                        Else
                            strMobileAccess = ""
                        End If

                        ' Group entries have no UserID, so their name gets a " (SG)" marker:
                        ' "Domain Admins" becomes "Domain Admins (SG)". User names come from
                        ' FirstName + ' ' + Surname, so a missing surname leaves a trailing space.
                        If reader("UserID").ToString = "" Then
                            strADSG = reader("UserSecurityGroup").ToString + " (SG)"
                        Else
                            strADSG = reader("UserSecurityGroup").ToString
                        End If

                        ' List-level rows have '' in this column, so only password-level entries
                        ' can show "Yes" here.
                        If reader("AccessExpiresOnPasswordChange").ToString = "True" Then
                            strAccessExpiresOnPasswordChange = "Yes"
                        End If

                        ' Private lists are dropped here, row by row, not in the SQL, so their
                        ' entries are read but never added.
                        If (reader("PrivatePasswordList") = True) Then
                            ' Do not include password lists that are marked private
                        Else
                            ' Tree path, title, UserID, expiry and notes are copied as read. A
                            ' DBNull expiry stays null in the DateTime column.
                            dtHolding.Rows.Add(New Object() {reader("PasswordList"), reader("TreePath"), reader("Title"), strADSG, reader("UserID"), strGuest, strView, strModify, strAdmin, strMobileAccess, reader("AccessExpiresAt"), strAccessExpiresOnPasswordChange, reader("AccessNotes")})
                        End If

                        strView = ""
                        strModify = ""
                        strAdmin = ""
                        strGuest = ""
                        strMobileAccess = ""
                        strADSG = ""
                        strAccessExpiresOnPasswordChange = ""
                    End While
                End If

                reader.Dispose()
                command.Dispose()

            End Using
        Catch ex As Exception
            ' The message and stack trace are logged. The caller gets the rows added before the
            ' failure.
            EventLog.WriteEntry("An error has occurred executing the call 'ExportPermissionsReport' - " & ex.Message & "&stacktrace=" & ex.StackTrace, EventLogEntryType.Error)
        End Try

        ' The column set is built before the Try, so even after an error the table has all
        ' thirteen headers.
        Return dtHolding
    End Function

    ''' <summary>
    ''' Builds a per-password permissions export for every non-private, non-folder list. Each list
    ''' adds one block from EnumeratedPermissionsReportDetail: a header row, detail or placeholder
    ''' rows, and two blank rows.
    ''' </summary>
    Public Function ExportEnumeratedPasswordsPermissionsReport() As DataTable
        Dim strSQL As String = ""
        Dim strMobileAccess As String = ""
        Dim strSQLPasswordLists As String = ""
        Dim intPasswordListID As Integer = 0
        Dim dtPasswords As DataTable = New DataTable
        dtPasswords.Columns.Add("PasswordID")
        dtPasswords.Columns.Add("PasswordList")
        dtPasswords.Columns.Add("TreePath")
        dtPasswords.Columns.Add("Title")
        dtPasswords.Columns.Add("UserName")
        dtPasswords.Columns.Add("Description")
        dtPasswords.Columns.Add("UserID")
        dtPasswords.Columns.Add("UserWithPermissions")
        dtPasswords.Columns.Add("View")
        dtPasswords.Columns.Add("Modify")
        dtPasswords.Columns.Add("Admin")
        dtPasswords.Columns.Add("Mobile Access")
        ' Unlike in the detail table, Expires At is untyped here, so it can hold the header text
        ' "Expires At" and blank strings copied from each block.
        dtPasswords.Columns.Add("Expires At")
        dtPasswords.Columns.Add("Expires On Password Change")
        dtPasswords.Columns.Add("AccessNotes")

        ' There is no Try here. A failure in this query or in any per-list call reaches the caller
        ' after the connection is disposed.
        Using objConnection As System.Data.OleDb.OleDbConnection = New System.Data.OleDb.OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
            objConnection.Open()

            ' Filtering out private lists and folders here means the detail method is never called
            ' for them.
            strSQLPasswordLists = "SELECT * FROM [PasswordLists] WHERE (PrivatePasswordList = 0) AND (Folder = 0) "
            strSQLPasswordLists += "ORDER BY PasswordList"

            Dim commandSQLPasswordLists As New System.Data.OleDb.OleDbCommand(strSQLPasswordLists, objConnection)
            Dim readerSQLPasswordLists As System.Data.OleDb.OleDbDataReader = commandSQLPasswordLists.ExecuteReader

            If readerSQLPasswordLists.HasRows Then
                ' Lists are handled in name order, so blocks appear alphabetically by list.
                While readerSQLPasswordLists.Read()

                    Dim dtHolding As DataTable = New DataTable
                    ' The detail method opens its own connection, so the reader still open on this
                    ' connection is not disturbed.
                    dtHolding = EnumeratedPermissionsReportDetail(CInt(readerSQLPasswordLists("PasswordListID")), readerSQLPasswordLists("PasswordList").ToString(), readerSQLPasswordLists("TreePath").ToString())

                    For Each rowCurrent As DataRow In dtHolding.Rows
                        ' Every row of the block is copied by column name, including its header
                        ' row, any placeholder and the two blank rows. The result repeats a header
                        ' row at the start of each list's block.
                        dtPasswords.Rows.Add(New Object() {rowCurrent("PasswordID"), rowCurrent("PasswordList"), rowCurrent("TreePath"), rowCurrent("Title"), rowCurrent("UserName"), rowCurrent("Description"), rowCurrent("UserID"), rowCurrent("UserWithPermissions"), rowCurrent("View"), rowCurrent("Modify"), rowCurrent("Admin"), rowCurrent("Mobile Access"), rowCurrent("Expires At"), rowCurrent("Expires On Password Change"), rowCurrent("AccessNotes")})
                    Next

                    ' Accepting after each list leaves every copied row Unchanged.
                    dtPasswords.AcceptChanges()

                End While
            End If

            ' Disposed only after the last list, because the reader drives the loop.
            readerSQLPasswordLists.Dispose()
            commandSQLPasswordLists.Dispose()

        End Using

        ' If no list qualifies, the table has its fifteen columns and no rows.
        Return dtPasswords
    End Function

    ''' <summary>
    ''' Returns one list's block for the enumerated report. PasswordList and TreePath are used as
    ''' given for the placeholder row and, for PasswordList, for every detail row.
    ''' </summary>
    Public Function EnumeratedPermissionsReportDetail(ByVal PasswordListID As Integer, ByVal PasswordList As String, ByVal TreePath As String) As DataTable
        Dim strSQL As String = ""
        Dim strMobileAccess As String = ""
        Dim dtOutput As DataTable = New DataTable

        ' dtFinal is the returned block. Its columns are all untyped so that a text header row and
        ' blank rows can sit in every column, including Expires At.
        Dim dtFinal As DataTable = New DataTable
        Dim dtPasswords As DataTable = New DataTable
        Dim dtHolding As DataTable = New DataTable
        Dim drImportRow As DataRow
        Dim strGroup As String = ""

        dtFinal.Columns.Add("PasswordID")
        dtFinal.Columns.Add("PasswordList")
        dtFinal.Columns.Add("TreePath")
        dtFinal.Columns.Add("Title")
        dtFinal.Columns.Add("UserName")
        dtFinal.Columns.Add("Description")
        dtFinal.Columns.Add("UserID")
        dtFinal.Columns.Add("UserWithPermissions")
        dtFinal.Columns.Add("View")
        dtFinal.Columns.Add("Modify")
        dtFinal.Columns.Add("Admin")
        dtFinal.Columns.Add("Mobile Access")
        dtFinal.Columns.Add("Expires At")
        dtFinal.Columns.Add("Expires On Password Change")
        dtFinal.Columns.Add("AccessNotes")

        ' The first row holds the column names as data, so the block starts with a visible header
        ' when exported.
        dtFinal.Rows.Add(New Object() {"PasswordID", "PasswordList", "TreePath", "Title", "UserName", "Description", "UserID", "UserWithPermissions", "View", "Modify", "Admin", "Mobile Access", "Expires At", "Expires On Password Change", "AccessNotes"})
        dtFinal.AcceptChanges()

        ' The first part expands each direct user permission on the list to one row per
        ' non-deleted password in the list, because Passwords is joined on the list ID.
        strSQL = "SELECT PasswordLists.PasswordListID, Passwords.*, PasswordLists.PasswordList, PasswordLists.TreePath, COALESCE(UserAccounts.FirstName, '') + ' ' +  COALESCE(UserAccounts.Surname, '') AS UserWithPermissions, PasswordListsACL.UserID, PasswordListsACL.Permissions, PasswordListsACL.AccessExpiresAt, PasswordListsACL.MobileAccess, '' As AccessExpiresOnPasswordChange, PasswordListsACL.AccessNotes, LinkID "
        strSQL += "FROM [PasswordListsACL] "
        strSQL += "INNER JOIN [UserAccounts] ON PasswordListsACL.UserID = UserAccounts.UserID "
        strSQL += "INNER JOIN [PasswordLists] ON PasswordListsACL.PasswordListID = PasswordLists.PasswordListID "
        ' This join repeats the list-level entry for each password: a View permission on a list
        ' with 3 passwords gives 3 rows.
        strSQL += "INNER JOIN [Passwords] ON PasswordLists.PasswordListID = Passwords.PasswordListID "
        ' Guest ('G') entries are excluded in every part, which is why the Select Case below has
        ' no Guest case.
        strSQL += "WHERE (PasswordLists.Folder = 0) AND (PasswordListsACL.Permissions <> 'G') AND (PasswordLists.PrivatePasswordList = 0) AND (Passwords.Deleted = 0) "
        strSQL += "AND (PasswordLists.PasswordListID = " & PasswordListID & ") "
        ' UNION, unlike UNION ALL, merges rows that are identical in every column. A user granted
        ' the same access both directly and through a group then appears once.
        strSQL += "UNION "
        strSQL += "SELECT PasswordLists.PasswordListID, Passwords.*, PasswordLists.PasswordList, PasswordLists.TreePath, COALESCE(UserAccounts.FirstName, '') + ' ' +  COALESCE(UserAccounts.Surname, '') AS UserWithPermissions, UserAccounts.UserID, PasswordListsACL.Permissions, PasswordListsACL.AccessExpiresAt, PasswordListsACL.MobileAccess, '' As AccessExpiresOnPasswordChange, PasswordListsACL.AccessNotes, LinkID "
        strSQL += "FROM [PasswordListsACL] "
        strSQL += "INNER JOIN [SecurityGroups] ON PasswordListsACL.SecurityGroupID = SecurityGroups.SecurityGroupID "
        strSQL += "INNER JOIN [PasswordLists] ON PasswordListsACL.PasswordListID = PasswordLists.PasswordListID "
        strSQL += "INNER JOIN [Passwords] ON PasswordLists.PasswordListID = Passwords.PasswordListID "
        ' Group permissions are expanded to each member. A group of 2 with Modify on a list of 3
        ' passwords gives 6 rows, and with the 3 direct-user rows above the block has 9 detail
        ' rows.
        strSQL += "INNER JOIN [SecurityGroupsMembership] ON SecurityGroups.SecurityGroupID = SecurityGroupsMembership.SecurityGroupID "
        strSQL += "INNER JOIN [UserAccounts] ON SecurityGroupsMembership.UserID = UserAccounts.UserID "
        strSQL += "WHERE (PasswordLists.Folder = 0) AND (PasswordListsACL.Permissions <> 'G') AND (PasswordLists.PrivatePasswordList = 0) AND (Passwords.Deleted = 0) "
        strSQL += "AND (PasswordLists.PasswordListID = " & PasswordListID & ") "
        strSQL += "UNION "
        ' The last two parts add permissions set on single passwords, for direct users and then
        ' for each group member. These rows carry AccessExpiresOnPasswordChange but have '' for
        ' MobileAccess.
        strSQL += "SELECT PasswordLists.PasswordListID, Passwords.*, PasswordLists.PasswordList, PasswordLists.TreePath, COALESCE(UserAccounts.FirstName, '') + ' ' +  COALESCE(UserAccounts.Surname, '') AS UserWithPermissions, PasswordsACL.UserID, PasswordsACL.Permissions, PasswordsACL.AccessExpiresAt, '' AS MobileAccess, PasswordsACL.AccessExpiresOnPasswordChange, PasswordsACL.AccessNotes, LinkID "
        strSQL += "FROM [PasswordsACL] "
        strSQL += "INNER JOIN [UserAccounts] ON PasswordsACL.UserID = UserAccounts.UserID "
        strSQL += "INNER JOIN [Passwords] ON PasswordsACL.PasswordID = Passwords.PasswordID "
        strSQL += "INNER JOIN [PasswordLists] on Passwords.PasswordListID = PasswordLists.PasswordListID "
        strSQL += "WHERE (PasswordLists.Folder = 0) AND (PasswordsACL.Permissions <> 'G') AND (PasswordLists.PrivatePasswordList = 0) AND (Passwords.Deleted = 0) "
        strSQL += "AND (PasswordLists.PasswordListID = " & PasswordListID & ") "
        strSQL += "UNION "
        strSQL += "SELECT PasswordLists.PasswordListID, Passwords.*, PasswordLists.PasswordList, PasswordLists.TreePath, COALESCE(UserAccounts.FirstName, '') + ' ' +  COALESCE(UserAccounts.Surname, '') AS UserWithPermissions, UserAccounts.UserID, PasswordsACL.Permissions, PasswordsACL.AccessExpiresAt, '' AS MobileAccess, PasswordsACL.AccessExpiresOnPasswordChange, PasswordsACL.AccessNotes, LinkID "
        strSQL += "FROM [PasswordsACL] "
        strSQL += "INNER JOIN [SecurityGroups] ON PasswordsACL.SecurityGroupID = SecurityGroups.SecurityGroupID "
        strSQL += "INNER JOIN [Passwords] ON PasswordsACL.PasswordID = Passwords.PasswordID "
        strSQL += "INNER JOIN [PasswordLists] on Passwords.PasswordListID = PasswordLists.PasswordListID "
        strSQL += "INNER JOIN [SecurityGroupsMembership] ON SecurityGroups.SecurityGroupID = SecurityGroupsMembership.SecurityGroupID "
        strSQL += "INNER JOIN [UserAccounts] ON SecurityGroupsMembership.UserID = UserAccounts.UserID "
        strSQL += "WHERE (PasswordLists.Folder = 0) AND (PasswordsACL.Permissions <> 'G') AND (PasswordLists.PrivatePasswordList = 0) AND (Passwords.Deleted = 0) "
        strSQL += "AND (PasswordLists.PasswordListID = " & PasswordListID & ") "
        ' Within the list, rows sort by password Title and then UserID, so each password's users
        ' are grouped together.
        strSQL += "ORDER BY PasswordList, Title, UserID"

        Using objConnection As System.Data.OleDb.OleDbConnection = New System.Data.OleDb.OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
            objConnection.Open()

            ' dtOutput collects the typed detail rows before they are copied under the header row
            ' in dtFinal.
            dtOutput.Columns.Add("PasswordID")
            dtOutput.Columns.Add("PasswordList")
            dtOutput.Columns.Add("TreePath")
            dtOutput.Columns.Add("Title")
            dtOutput.Columns.Add("UserName")
            dtOutput.Columns.Add("Description")
            dtOutput.Columns.Add("UserID")
            dtOutput.Columns.Add("UserWithPermissions")
            dtOutput.Columns.Add("View")
            dtOutput.Columns.Add("Modify")
            dtOutput.Columns.Add("Admin")
            dtOutput.Columns.Add("Mobile Access")
            ' Expires At is DateTime here. When rows move into dtFinal the value is stored as text
            ' in its untyped column.
            dtOutput.Columns.Add("Expires At").DataType = GetType(DateTime)
            dtOutput.Columns.Add("Expires On Password Change")
            dtOutput.Columns.Add("AccessNotes")

            Dim strView As String = ""
            Dim strModify As String = ""
            Dim strAdmin As String = ""
            Dim strAccessExpiresOnPasswordChange As String = ""

            Dim command As New System.Data.OleDb.OleDbCommand(strSQL, objConnection)
            Dim reader As System.Data.OleDb.OleDbDataReader = command.ExecuteReader

            If reader.HasRows Then
                ' Always call Read before accessing data.
                While reader.Read()

                    ' One of View, Modify or Admin becomes "Yes" for V, M or A. Any other code
                    ' leaves all three blank.
                    Select Case reader("Permissions").ToString()
                        Case "V"
                            strView = "Yes"
                        Case "M"
                            strModify = "Yes"
                        Case "A"
                            strAdmin = "Yes"
                    End Select

                    ' strMobileAccess is set in both branches, so it needs no reset at the end of
                    ' the row.
                    If reader("MobileAccess") = "True" Then
                        strMobileAccess = "Yes"
                    Else
                        strMobileAccess = ""
                    End If

                    ' Only password-level rows can carry "True" here. List-level rows have '' and
                    ' stay blank.
                    If reader("AccessExpiresOnPasswordChange").ToString = "True" Then
                        strAccessExpiresOnPasswordChange = "Yes"
                    End If

                    ' UserName and Description come from the Passwords.* columns, and Title is the
                    ' password's title.
                    dtOutput.Rows.Add(New Object() {reader("PasswordID"), PasswordList, reader("TreePath").ToString(), reader("Title").ToString(), reader("UserName"), reader("Description").ToString(), reader("UserID").ToString(), reader("UserWithPermissions"), strView, strModify, strAdmin, strMobileAccess, reader("AccessExpiresAt"), strAccessExpiresOnPasswordChange, reader("AccessNotes")})

                    ' These flags are set only on a match, so they are cleared here to keep one
                    ' row's "Yes" from carrying into the next.
                    strView = ""
                    strModify = ""
                    strAdmin = ""
                    strAccessExpiresOnPasswordChange = ""

                End While
            End If

            ' Marks the detail rows Unchanged before they are copied.
            dtOutput.AcceptChanges()

            reader.Dispose()
            command.Dispose()
        End Using

        ' ImportRow adds each detail row after the header row and keeps the column values under
        ' matching names.
        For Each drImportRow In dtOutput.Rows
            dtFinal.ImportRow(drImportRow)
        Next

        dtFinal.AcceptChanges()

        ' A count of 1 means only the header row exists. A placeholder row with the list name and
        ' tree path is added, so lists without qualifying permissions still show in the export.
        If dtFinal.Rows.Count = 1 Then
            dtFinal.Rows.Add(New Object() {"", PasswordList, TreePath, "", "", "", "", "", "", "", "", "", "", "", ""})
        End If

        dtFinal.AcceptChanges()

        ' Two blank rows close the block, so blocks joined by
        ' ExportEnumeratedPasswordsPermissionsReport stay visually apart.
        dtFinal.Rows.Add(New Object() {"", "", "", "", "", "", "", "", "", "", "", "", "", "", ""})
        dtFinal.Rows.Add(New Object() {"", "", "", "", "", "", "", "", "", "", "", "", "", "", ""})

        dtFinal.AcceptChanges()

        ' The 3-password example above returns 12 rows: the header, 9 detail rows and 2 blank
        ' rows. A list with no entries returns 4 rows.
        Return dtFinal

    End Function

End Class
