' Sends license-restriction notices, queues per-user emails into the QueuedEmail table, and
' deletes user accounts and password lists by clearing their dependent rows table by table.
' NotifyLicenseRestrictions passes each licensing administrator to QueueEmail. QueueEmail calls
' QueryIfEmailNotificationsByCategoryForUser, which calls QueryUserHasNotificationGroups to decide
' whether group-based or per-user block rows apply. DeleteUserAccount clears the user's rows
' across many tables and calls DeletePasswordList for each private list the user can access. It
' does this before removing the ACL and account rows. Every method opens its own SQLOLEDB
' connections from the shared strDBConnectionString, and the query and delete methods log
' exceptions to the service event log instead of rethrowing them.
Imports System.Data.OleDb
Imports System.Math
Imports System.IO
Imports Moserware.Security.Cryptography
Imports System.DirectoryServices.AccountManagement
Imports System.Web.Script.Serialization
Imports System.Management.Automation
Imports System.Net.Mail
Imports System.IO.Compression
Imports System.Data.SqlClient
Imports Newtonsoft.Json
Imports System.Security.Cryptography
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Web

Partial Public Class PasswordstateService
    Inherits System.ServiceProcess.ServiceBase


#Region "Declarations"

#End Region


#Region "Notifications"
    ''' <summary>
    ''' Finds every licensing administrator, whether granted the Licensing role directly or through
    ''' a security group, and queues one "License Restriction" email per result row. UNION drops
    ''' identical rows, so a user who qualifies both ways gets one row unless their name or address
    ''' differs between the two branches. There is no Try block, so an exception from the query or
    ''' from QueueEmail reaches the caller.
    ''' </summary>
    Public Sub NotifyLicenseRestrictions(ByVal AdditionalBodyText As String)
        ' This Sub notifies the Licensing Administrators in Passwordstate about license restrictions.

        Dim strConnectionString As String = ""
        Dim strSQL As String = ""
        Dim strSQLConnString As String = ""
        Dim objData As System.Data.OleDb.OleDbDataReader
        Dim intRecCount As Integer = 0

        ' Open database connection, that stays open for lifetime of while loops, until all records have been processed
        Using cnSQL As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
            Dim dbCommand As New OleDbCommand(strSQL, cnSQL)

            cnSQL.Open()

            ' Also send out notifications to Security Groups that have been granted the Licensing permission
            strSQL = "SELECT UserAccounts.UserID, UserAccounts.FirstName, UserAccounts.EmailAddress " & _
                     "FROM [SecurityAdmins] " & _
                     "INNER JOIN [UserAccounts] ON SecurityAdmins.UserID = UserAccounts.UserID " & _
                     "WHERE (SecurityAdmins.Role_Licensing = 1) " & _
                     "UNION " & _
                     "SELECT UserAccounts.UserID, UserAccounts.FirstName, UserAccounts.EmailAddress " & _
                     "FROM [SecurityAdmins] " & _
                     "INNER JOIN [SecurityGroupsMembership] ON SecurityAdmins.SecurityGroupID = SecurityGroupsMembership.SecurityGroupID " & _
                     "INNER JOIN [UserAccounts] ON UserAccounts.UserID = SecurityGroupsMembership.UserID " & _
                     "WHERE(SecurityAdmins.Role_Licensing = 1)"

            dbCommand = New OleDbCommand(strSQL, cnSQL)
            ' The reader keeps cnSQL busy while rows are read. This does not block QueueEmail,
            ' because it opens its own connections for every row it processes.
            objData = dbCommand.ExecuteReader
            If objData.HasRows = True Then
                While objData.Read = True

                    ' The flag is tested inside the loop. When it is False the query still runs
                    ' and every row is read, but nothing is queued.
                    If boolLicense_Restriction = True Then
                        ' Call our routine to queue up emails to be sent
                        QueueEmail("License Restriction", objData.Item("UserID"), objData.Item("EmailAddress").ToString, objData.Item("FirstName").ToString, "", "", "", "", "", AdditionalBodyText, "", "")
                    End If

                End While
            End If
            ' Explicit Dispose calls ahead of End Using are harmless, because disposing an ADO.NET
            ' connection a second time has no effect.
            objData.Dispose()
            dbCommand.Dispose()
            cnSQL.Dispose()
        End Using
    End Sub
#End Region


#Region "Functions for Email Notifications"
    ''' <summary>
    ''' Inserts at most one QueuedEmail row and returns nothing. It skips without error when the
    ''' address or mail server is empty, when the category is blocked for the user, or when the user
    ''' is not an enabled account. Every argument is a string, and callers pass "" for fields they
    ''' do not use.
    ''' </summary>
    Public Sub QueueEmail(ByVal Category As String, ByVal UserID As String, ByVal ToAddress As String, ByVal ToFirstName As String, ByVal PasswordList As String, ByVal PasswordTitle As String, ByVal PermissionType As String, ByVal AccessExpiresAt As String, ByVal AccessExpiresOnPasswordChange As String, ByVal AdditionalBodyText As String, ByVal PasswordListID As String, ByVal PasswordID As String)

        ' DBNull is the default, so an empty AccessExpiresAt string is stored as a database NULL
        ' rather than as a converted date.
        Dim datAccessExpiresAt As Object = System.DBNull.Value
        Dim boolEmailQueued As Boolean = False

        If AccessExpiresAt <> "" Then
            ' CType parses the string with the current culture. An unparsable value throws
            ' InvalidCastException, and with no Try block here that exception goes straight to the
            ' caller.
            datAccessExpiresAt = CType(AccessExpiresAt, Date)
        End If

        ' In VB a Nothing string compares equal to "", so a Nothing address is skipped just like
        ' an empty one. An empty strMailServer turns queuing off for every caller.
        If ToAddress <> "" And strMailServer <> "" Then

            Using cnSQL As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
                cnSQL.Open()

                Dim strSQL As String

                ' Do we queue this email?
                Dim intQueue As Integer = 0
                Dim intSend As Integer = 0

                ' Returns True when a block exists for this category and user. In that case the
                ' Sub exits, and the enclosing Using still disposes cnSQL.
                boolEmailQueued = QueryIfEmailNotificationsByCategoryForUser(UserID, Category)

                If boolEmailQueued = True Then
                    Exit Sub
                End If

                ' Update the QueuedEmail table in the database
                Using cnQueue As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
                    ' A separate connection holds the validation reader, which stays open until
                    ' after the insert has run.
                    cnQueue.Open()

                    ' Ensure that the user is still enabled, before queuing the email
                    strSQL = "SELECT UserID " & _
                             "FROM [UserAccounts] " & _
                             "WHERE (UserID = ?) AND (Enabled = 1)"

                    ' OleDb binds "?" placeholders by position, so the parameter name given to
                    ' AddWithValue is only a label.
                    Dim cmdValidate As New OleDbCommand(strSQL, cnQueue)
                    cmdValidate.Parameters.AddWithValue("UserID", UserID)

                    Dim drValidate As OleDbDataReader = cmdValidate.ExecuteReader
                    ' A row here means the UserID exists with Enabled = 1. A disabled or unknown
                    ' user produces no email and no error.
                    If drValidate.HasRows = True Then

                        ' A third connection is needed because drValidate is still open on
                        ' cnQueue, and a SQLOLEDB connection serves only one active result set at
                        ' a time.
                        Using cnQueued As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)

                            ' There are 15 columns and 15 placeholders. The AddWithValue calls
                            ' below must keep this exact column order, because binding is
                            ' positional.
                            strSQL = "INSERT INTO [QueuedEmail] (Category, ToEmailAddress, ToFirstName, PasswordList, PasswordTitle, PermissionType, AccessExpiresAt, AccessExpiresOnPasswordChange, AdditionalBodyText, FromFirstName, FromSurname, EmailDate, PasswordListID, PasswordID, ToUserID) " & _
                                    "VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?)"

                            Dim ra As Integer
                            Dim cmdInsert As New OleDbCommand(strSQL, cnQueued)
                            ' Left trims values to the widths given here (50, 100, 50, 255 and 50
                            ' characters) and returns "" for Nothing. A 120-character address, for
                            ' example, is stored as its first 100 characters.
                            cmdInsert.Parameters.AddWithValue("Category", Left(Category, 50))
                            cmdInsert.Parameters.AddWithValue("ToEmailAddress", Left(ToAddress, 100))
                            cmdInsert.Parameters.AddWithValue("ToFirstName", Left(ToFirstName, 50))
                            ' PasswordList, AccessExpiresOnPasswordChange, the body text and the
                            ' IDs are passed through without any length cap.
                            cmdInsert.Parameters.AddWithValue("PasswordList", PasswordList)
                            cmdInsert.Parameters.AddWithValue("PasswordTitle", Left(PasswordTitle, 255))
                            cmdInsert.Parameters.AddWithValue("PermissionType", Left(PermissionType, 50))
                            cmdInsert.Parameters.AddWithValue("AccessExpiresAt", datAccessExpiresAt)
                            cmdInsert.Parameters.AddWithValue("AccessExpiresOnPasswordChange", AccessExpiresOnPasswordChange)

                            ' For "Guest Access" grants, the caller's AdditionalBodyText is
                            ' replaced by this fixed sentence.
                            If PermissionType = "Guest Access" Then
                                cmdInsert.Parameters.AddWithValue("AdditionalBodyText", "(Required as you are being granted access to an individual Password)")
                            Else
                                cmdInsert.Parameters.AddWithValue("AdditionalBodyText", AdditionalBodyText)
                            End If

                            ' Every queued row names the service as the sender, whichever caller
                            ' queued it.
                            cmdInsert.Parameters.AddWithValue("FromFirstName", "Passwordstate")
                            cmdInsert.Parameters.AddWithValue("FromSurname", "Windows Service Account")
                            ' Now() is the local time of the machine running the service.
                            cmdInsert.Parameters.AddWithValue("EmailDate", Now())
                            ' These IDs are the values DeletePasswordList later matches in its
                            ' DELETE FROM QueuedEmail WHERE PasswordID. ToUserID is the column
                            ' DeleteUserAccount clears for a deleted user.
                            cmdInsert.Parameters.AddWithValue("PasswordListID", PasswordListID)
                            cmdInsert.Parameters.AddWithValue("PasswordID", PasswordID)
                            cmdInsert.Parameters.AddWithValue("ToUserID", UserID)

                            ' The connection is opened only after all parameters are built. It
                            ' must be open before ExecuteNonQuery runs.
                            cnQueued.Open()
                            ra = cmdInsert.ExecuteNonQuery()
                            cmdInsert.Dispose()
                            cnQueued.Dispose()
                        End Using
                    End If

                    drValidate.Dispose()
                    cmdValidate.Dispose()
                    cnQueue.Dispose()
                End Using
            End Using
        End If
    End Sub


    ''' <summary>
    ''' Returns True when the user has at least one block for Category. Users who belong to any
    ''' email notification group, directly or through a security group, are checked against group
    ''' blocks only; all others are checked against their personal BlockedNotifications rows. If an
    ''' exception occurs it is logged and False is returned, so QueueEmail goes on to queue the
    ''' email.
    ''' </summary>
    Public Function QueryIfEmailNotificationsByCategoryForUser(ByVal UserID As String, ByVal Category As String) As Boolean

        Dim strConnectionString As String = ""
        Dim strSQL As String = ""
        Dim objData As System.Data.OleDb.OleDbDataReader
        Dim boolStatus As Boolean = False
        Dim boolEmailQueued As Boolean = False
        Dim dtExcludeEmail As New DataTable

        dtExcludeEmail = New DataTable
        dtExcludeEmail.Columns.Add("Category")
        dtExcludeEmail.Columns.Add("Description2")
        dtExcludeEmail.Columns.Add("NotificationID")

        Try

            ' Passing "" as the category makes QueryUserHasNotificationGroups report any group
            ' membership at all, not just membership in groups that block this category.
            boolStatus = QueryUserHasNotificationGroups("", UserID)

            Using cnSQL As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
                cnSQL.Open()

                If boolStatus = True Then
                    ' The correlated subquery counts the group block rows that match each
                    ' template's category and reach this user through a direct ACL entry or a
                    ' security group. If EmailTemplates has no row for Category, the reader is
                    ' empty and the result stays False.
                    strSQL = "SELECT EmailTemplates.Category, EmailTemplates.Description2, " & _
                             "(SELECT COUNT(BlockedEmailNotificationGroups.NotificationID) FROM [EmailNotificationGroupsACL] FULL OUTER JOIN [BlockedEmailNotificationGroups] ON BlockedEmailNotificationGroups.EmailNotificationGroupID = EmailNotificationGroupsACL.EmailNotificationGroupID LEFT OUTER JOIN [SecurityGroupsMembership] ON EmailNotificationGroupsACL.SecurityGroupID = SecurityGroupsMembership.SecurityGroupID LEFT OUTER JOIN [SecurityGroups] ON SecurityGroups.SecurityGroupID = SecurityGroupsMembership.SecurityGroupID WHERE (BlockedEmailNotificationGroups.Category = EmailTemplates.Category) AND ((EmailNotificationGroupsACL.UserID = ?) OR (SecurityGroupsMembership.UserID = ?))) As NotificationID " & _
                             "FROM [EmailTemplates] " & _
                             "WHERE (EmailTemplates.Category = ?) "
                Else
                    ' Counts only the per-user blocks recorded in BlockedNotifications for this
                    ' category and user.
                    strSQL = "SELECT EmailTemplates.Category, EmailTemplates.Description2, " & _
                             "(SELECT COUNT(BlockedNotifications.NotificationID) FROM [BlockedNotifications] WHERE (BlockedNotifications.Category = EmailTemplates.Category) AND (BlockedNotifications.UserID = ?)) As NotificationID " & _
                             "FROM [EmailTemplates] " & _
                             "WHERE (EmailTemplates.Category = ?) "
                End If

                Dim dbCommand As New OleDbCommand(strSQL, cnSQL)

                ' The parameters follow the order of the placeholders in the chosen query: UserID
                ' twice then Category for the group query, and UserID then Category for the
                ' per-user query.
                If boolStatus = True Then
                    dbCommand.Parameters.AddWithValue("UserID", UserID)
                    dbCommand.Parameters.AddWithValue("UserID", UserID)
                    dbCommand.Parameters.AddWithValue("Category", Category)
                Else
                    dbCommand.Parameters.AddWithValue("UserID", UserID)
                    dbCommand.Parameters.AddWithValue("Category", Category)
                End If

                objData = dbCommand.ExecuteReader

                If objData.HasRows = True Then
                    While objData.Read = True
                        ' The count is compared as text. For example, a count of 2 gives "2",
                        ' which differs from "0" and sets the flag, while a count of 0 leaves it
                        ' unchanged.
                        If objData.Item("NotificationID").ToString <> "0" Then
                            boolEmailQueued = True
                        End If
                    End While
                End If

                objData.Dispose()
                dbCommand.Dispose()
                cnSQL.Dispose()
            End Using
        Catch ex As Exception
            ' The exception is logged and not rethrown, so the function returns whatever
            ' boolEmailQueued held when the failure happened.
            EventLog.WriteEntry("An error has occurred executing the call 'QueryIfEmailNotificationsByCategoryForUser' - " & ex.Message & "&stacktrace=" & ex.StackTrace, EventLogEntryType.Error)
        End Try

        Return boolEmailQueued
    End Function


    ''' <summary>
    ''' Returns True when any block row exists for the category and user. It combines group blocks,
    ''' reached through direct ACL entries or security group membership, with per-user
    ''' BlockedNotifications rows in one UNION. If an exception occurs, the Catch logs it and the
    ''' function reaches End Function without a Return, so VB returns False.
    ''' </summary>
    Public Function CheckForBlockedNotifications(ByVal Category As String, ByVal UserID As String) As Boolean

        Dim boolBlocked As Boolean = False
        Dim strSQL As String = ""
        Dim objData As System.Data.OleDb.OleDbDataReader

        Try

            Using cnSQL As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
                cnSQL.Open()

                strSQL = "SELECT NotificationID " & _
                         "FROM [BlockedEmailNotificationGroups] " & _
                         "WHERE (Category = ?) AND (EmailNotificationGroupID IN " & _
                         "(SELECT EmailNotificationGroupsACL.EmailNotificationGroupID " & _
                         "FROM [EmailNotificationGroupsACL] " & _
                         "LEFT OUTER JOIN [SecurityGroupsMembership] ON EmailNotificationGroupsACL.SecurityGroupID = SecurityGroupsMembership.SecurityGroupID " & _
                         "LEFT OUTER JOIN [SecurityGroups] ON SecurityGroups.SecurityGroupID = SecurityGroupsMembership.SecurityGroupID " & _
                         "WHERE (EmailNotificationGroupsACL.UserID = ?) OR (SecurityGroupsMembership.UserID = ?))) " & _
                         "UNION " & _
                         "SELECT NotificationID " & _
                         "FROM BlockedNotifications " & _
                         "WHERE (Category = ?) AND (UserID = ?) "

                Dim dbCommand As New OleDbCommand(strSQL, cnSQL)
                ' If(x, "") sends a Nothing argument as an empty string. The five values match the
                ' five placeholders in order: Category, UserID, UserID, Category, UserID.
                dbCommand.Parameters.AddWithValue("Category", If(Category, ""))
                dbCommand.Parameters.AddWithValue("UserID", If(UserID, ""))
                dbCommand.Parameters.AddWithValue("UserID", If(UserID, ""))
                dbCommand.Parameters.AddWithValue("Category", If(Category, ""))
                dbCommand.Parameters.AddWithValue("UserID", If(UserID, ""))
                objData = dbCommand.ExecuteReader

                ' Only the existence of a row matters; the NotificationID values themselves are
                ' never read.
                If objData.HasRows = True Then
                    boolBlocked = True
                End If

                objData.Dispose()
                dbCommand.Dispose()
                cnSQL.Dispose()
            End Using

            Return boolBlocked
        Catch ex As Exception
            EventLog.WriteEntry("An error has occurred executing the call 'CheckForBlockedNotifications' - " & ex.Message & "&stacktrace=" & ex.StackTrace, EventLogEntryType.Error)
        End Try
    End Function


    ''' <summary>
    ''' Returns True when the user appears in EmailNotificationGroupsACL directly or through a
    ''' security group they belong to. A non-empty Category narrows this to groups that also have a
    ''' BlockedEmailNotificationGroups row for that category. The variable boolBlocked holds that
    ''' membership result, and it is False if an exception is logged.
    ''' </summary>
    Public Function QueryUserHasNotificationGroups(ByVal Category As String, ByVal UserID As String) As Boolean
        Dim strConnectionString As String = ""
        Dim strSQL As String = ""
        Dim objData As System.Data.OleDb.OleDbDataReader
        Dim boolBlocked As Boolean = False

        Try

            Using cnSQL As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
                cnSQL.Open()

                strSQL = "SELECT EmailNotificationGroupsACL.EmailNotificationGroupsACLID " & _
                         "FROM [EmailNotificationGroupsACL] " & _
                         "LEFT OUTER JOIN [SecurityGroupsMembership] ON EmailNotificationGroupsACL.SecurityGroupID = SecurityGroupsMembership.SecurityGroupID " & _
                         "LEFT OUTER JOIN [SecurityGroups] ON SecurityGroups.SecurityGroupID = SecurityGroupsMembership.SecurityGroupID " & _
                         "WHERE ((EmailNotificationGroupsACL.UserID = ?) OR (SecurityGroupsMembership.UserID = ?))"
                ' The extra clause and its parameter are added under the same condition. This
                ' keeps the placeholder count equal to the parameter count: two without a
                ' category, three with one.
                If Category <> "" Then
                    strSQL += " AND (EmailNotificationGroupsACL.EmailNotificationGroupID IN (SELECT BlockedEmailNotificationGroups.EmailNotificationGroupID FROM [BlockedEmailNotificationGroups] WHERE (BlockedEmailNotificationGroups.Category = ?)))"
                End If

                Dim dbCommand As New OleDbCommand(strSQL, cnSQL)
                dbCommand.Parameters.AddWithValue("UserID", UserID)
                dbCommand.Parameters.AddWithValue("UserID", UserID)
                If Category <> "" Then
                    dbCommand.Parameters.AddWithValue("Category", Category)
                End If

                objData = dbCommand.ExecuteReader

                If objData.HasRows = True Then
                    boolBlocked = True
                End If

                objData.Dispose()
                dbCommand.Dispose()
                cnSQL.Dispose()
            End Using

        Catch ex As Exception
            EventLog.WriteEntry("An error has occurred executing the call 'QueryUserHasNotificationGroups' - " & ex.Message & "&stacktrace=" & ex.StackTrace, EventLogEntryType.Error)
        End Try


        Return boolBlocked
    End Function

#End Region


#Region "User Account and Password List Deletion"
    ''' <summary>
    ''' Removes a user in a fixed order: first rows in tables keyed by the user's ID, then every
    ''' private password list the user has an ACL entry on, then the ACL, membership and policy
    ''' rows, and finally the UserAccounts row. An audit entry is added at the end. Each step
    ''' commits on its own, so an exception stops the sequence with the earlier deletions already
    ''' applied and no audit entry written.
    ''' </summary>
    Public Sub DeleteUserAccount(ByVal UserID As String, ByVal FirstName As String, ByVal Surname As String)

        Dim strConnectionString As String = ""
        Dim strSQL As String = ""
        Dim ra As Integer = 0

        Try
            CommonDeleteRoutine("EmailNotificationGroupsACL", "UserID", UserID)
            CommonDeleteRoutine("AccessRequests", "UserID", UserID)
            CommonDeleteRoutine("FeaturesACL", "UserID", UserID)
            CommonDeleteRoutine("GridSettings", "UserID", UserID)
            CommonDeleteRoutine("FavoritePasswords", "UserID", UserID)
            CommonDeleteRoutine("TreeViewExpandStatus", "UserID", UserID)
            CommonDeleteRoutine("HandshakeRequests", "UserID", UserID)
            CommonDeleteRoutine("ImportErrors", "UserID", UserID)
            CommonDeleteRoutine("FavoritePasswordLists", "UserID", UserID)
            CommonDeleteRoutine("ValidationScriptsACL", "UserID", UserID)
            CommonDeleteRoutine("ScriptsACL", "UserID", UserID)
            CommonDeleteRoutine("DiscoveryJobsACL", "UserID", UserID)
            CommonDeleteRoutine("RemoteSessionCredentialsACL", "UserID", UserID)
            CommonDeleteRoutine("BrowserExtensionSettings", "UserID", UserID)
            CommonDeleteRoutine("PrivilegedAccountsACL", "UserID", UserID)
            ' QueuedEmail stores the recipient in ToUserID, which is the column QueueEmail fills,
            ' not UserID.
            CommonDeleteRoutine("QueuedEmail", "ToUserID", UserID)

            ' Delete any Private Password Lists the user has access to
            Using cnSQL As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
                cnSQL.Open()

                ' This query finds private lists through PasswordListsACL. It must run before
                ' PasswordListsACL rows are deleted further down, or it would find nothing.
                strSQL = "SELECT PasswordLists.PasswordListID, PasswordLists.PasswordList " & _
                         "FROM [PasswordLists] " & _
                         "INNER JOIN [PasswordListsACL] ON PasswordLists.PasswordListID = PasswordListsACL.PasswordListID " & _
                         "WHERE (PasswordLists.PrivatePasswordList = 1) AND (PasswordListsACL.UserID = ?)"

                Dim cmd As New OleDbCommand(strSQL, cnSQL)
                ' The "@UserID" name has no effect, because OleDb binds the single placeholder by
                ' position.
                cmd.Parameters.AddWithValue("@UserID", UserID)
                Dim dr As OleDbDataReader = cmd.ExecuteReader

                If dr.HasRows = True Then
                    While dr.Read = True
                        ' Each private list with an ACL row for this user is deleted, whatever
                        ' other ACL entries it has. DeletePasswordList opens its own connections,
                        ' so the open reader on cnSQL is not disturbed, and it logs its own
                        ' errors, so one failed list does not stop the loop.
                        DeletePasswordList(CInt(dr.Item("PasswordListID")), CStr(dr.Item("PasswordList")))
                    End While
                End If

                dr.Dispose()
                cmd.Dispose()
                cnSQL.Dispose()
            End Using

            CommonDeleteRoutine("Reports", "UserID", UserID)
            CommonDeleteRoutine("PasswordListColumns", "UserID", UserID)
            CommonDeleteRoutine("PasswordListsACL", "UserID", UserID)
            CommonDeleteRoutine("PasswordsACL", "UserID", UserID)
            CommonDeleteRoutine("SecurityAdmins", "UserID", UserID)
            CommonDeleteRoutine("SecurityGroupsMembership", "UserID", UserID)
            CommonDeleteRoutine("PasswordListTemplatesACL", "UserID", UserID)
            CommonDeleteRoutine("HomePageColumns", "UserID", UserID)
            CommonDeleteRoutine("BlockedNotifications", "UserID", UserID)
            CommonDeleteRoutine("UserAccountPoliciesACL", "UserID", UserID)
            ' UserAccounts goes last, after the rows in the other tables keyed by the user's ID
            ' have been cleared.
            CommonDeleteRoutine("UserAccounts", "UserID", UserID)

            ' Both ID arguments are 0. The message uses the FirstName and Surname supplied by the
            ' caller, not values read from the database.
            AddAuditing("User Account Deleted", "The Passwordstate Windows Service deleted " & FirstName & " " & Surname & "'s (" & UserID & ") account, and any associated Private Password Lists, due either by an Expiring Date being set on the account, or System Settings related to the Active Directory synchronization process.", 0, 0, "")

        Catch ex As Exception
            EventLog.WriteEntry("An error has occurred executing the call 'DeleteUserAccount' - " & ex.Message & "&stacktrace=" & ex.StackTrace, EventLogEntryType.Error)
        End Try
    End Sub


    ''' <summary>
    ''' Deletes a password list in two passes. The first pass clears per-password rows for each
    ''' password in the list. The second clears list-level rows, including the Passwords rows and
    ''' the PasswordLists row itself. It then clears home-page references to the list, calls
    ''' SynchronizeFolderAccess and writes an audit entry. Exceptions are logged and not rethrown,
    ''' which lets a caller looping over several lists move on to the next one.
    ''' </summary>
    Public Sub DeletePasswordList(ByVal intPasswordListID As Integer, ByVal strPasswordList As String)

        Dim strConnectionString As String = ""

        Try
            Dim ra As Integer
            Dim strSQL As String

            ' Delete all records associated with each password in the Password List
            Using cnSQL As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
                cnSQL.Open()

                ' The list's password IDs are read before the Passwords rows are deleted in the
                ' second pass, which happens only after this loop finishes.
                strSQL = "SELECT PasswordID FROM [Passwords] WHERE PasswordListID = ?"
                Dim cmd As New OleDbCommand(strSQL, cnSQL)
                cmd.Parameters.AddWithValue("PasswordListID", intPasswordListID)
                Dim dr As OleDbDataReader = cmd.ExecuteReader

                If dr.HasRows = True Then
                    While dr.Read = True
                        ' A fresh connection is used for each password because dr keeps cnSQL
                        ' busy. Opening and closing around each statement means every DELETE runs
                        ' and commits separately.
                        Using cnDelete As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)

                            strSQL = "DELETE FROM [AccessRequests] WHERE PasswordID = ?"
                            Dim cmdDelete As New OleDbCommand(strSQL, cnDelete)
                            ' The reader's PasswordID value is bound as it comes from the
                            ' database, with no conversion.
                            cmdDelete.Parameters.AddWithValue("PasswordID", dr.Item("PasswordID"))
                            cnDelete.Open()
                            ra = cmdDelete.ExecuteNonQuery()
                            cnDelete.Close()

                            strSQL = "DELETE FROM [FavoritePasswords] WHERE PasswordID = ?"
                            cmdDelete = New OleDbCommand(strSQL, cnDelete)
                            cmdDelete.Parameters.AddWithValue("PasswordID", dr.Item("PasswordID"))
                            cnDelete.Open()
                            ra = cmdDelete.ExecuteNonQuery()
                            cnDelete.Close()

                            strSQL = "DELETE FROM [HandshakeRequests] WHERE PasswordID = ?"
                            cmdDelete = New OleDbCommand(strSQL, cnDelete)
                            cmdDelete.Parameters.AddWithValue("PasswordID", dr.Item("PasswordID"))
                            cnDelete.Open()
                            ra = cmdDelete.ExecuteNonQuery()
                            cnDelete.Close()

                            strSQL = "DELETE FROM [PasswordDocuments] WHERE PasswordID = ?"
                            cmdDelete = New OleDbCommand(strSQL, cnDelete)
                            cmdDelete.Parameters.AddWithValue("PasswordID", dr.Item("PasswordID"))
                            cnDelete.Open()
                            ra = cmdDelete.ExecuteNonQuery()
                            cnDelete.Close()

                            strSQL = "DELETE FROM [PasswordHistory] WHERE PasswordID = ?"
                            cmdDelete = New OleDbCommand(strSQL, cnDelete)
                            cmdDelete.Parameters.AddWithValue("PasswordID", dr.Item("PasswordID"))
                            cnDelete.Open()
                            ra = cmdDelete.ExecuteNonQuery()
                            cnDelete.Close()

                            strSQL = "DELETE FROM [PasswordsACL] WHERE PasswordID = ?"
                            cmdDelete = New OleDbCommand(strSQL, cnDelete)
                            cmdDelete.Parameters.AddWithValue("PasswordID", dr.Item("PasswordID"))
                            cnDelete.Open()
                            ra = cmdDelete.ExecuteNonQuery()
                            cnDelete.Close()

                            ' PrivilegedAccounts rows are kept. Only their reference to the
                            ' password is reset to 0.
                            strSQL = "UPDATE [PrivilegedAccounts] SET PasswordID = 0 WHERE PasswordID = ?"
                            cmdDelete = New OleDbCommand(strSQL, cnDelete)
                            cmdDelete.Parameters.AddWithValue("PasswordID", dr.Item("PasswordID"))
                            cnDelete.Open()
                            ra = cmdDelete.ExecuteNonQuery()
                            cnDelete.Close()

                            ' This removes the queued emails that QueueEmail stored with this
                            ' PasswordID.
                            strSQL = "DELETE FROM [QueuedEmail] WHERE PasswordID = ?"
                            cmdDelete = New OleDbCommand(strSQL, cnDelete)
                            cmdDelete.Parameters.AddWithValue("PasswordID", dr.Item("PasswordID"))
                            cnDelete.Open()
                            ra = cmdDelete.ExecuteNonQuery()
                            cnDelete.Close()

                            strSQL = "DELETE FROM [ResetTasks] WHERE PasswordID = ?"
                            cmdDelete = New OleDbCommand(strSQL, cnDelete)
                            cmdDelete.Parameters.AddWithValue("PasswordID", dr.Item("PasswordID"))
                            cnDelete.Open()
                            ra = cmdDelete.ExecuteNonQuery()
                            cnDelete.Close()

                            strSQL = "DELETE FROM [ResetTasksQueue] WHERE PasswordID = ?"
                            cmdDelete = New OleDbCommand(strSQL, cnDelete)
                            cmdDelete.Parameters.AddWithValue("PasswordID", dr.Item("PasswordID"))
                            cnDelete.Open()
                            ra = cmdDelete.ExecuteNonQuery()
                            cnDelete.Close()

                            strSQL = "DELETE FROM [RemoteSessionCredentials] WHERE PasswordID = ?"
                            cmdDelete = New OleDbCommand(strSQL, cnDelete)
                            cmdDelete.Parameters.AddWithValue("PasswordID", dr.Item("PasswordID"))
                            cnDelete.Open()
                            ra = cmdDelete.ExecuteNonQuery()
                            cnDelete.Close()

                            strSQL = "DELETE FROM [SelfDestruct] WHERE PasswordID = ?"
                            cmdDelete = New OleDbCommand(strSQL, cnDelete)
                            cmdDelete.Parameters.AddWithValue("PasswordID", dr.Item("PasswordID"))
                            cnDelete.Open()
                            ra = cmdDelete.ExecuteNonQuery()
                            cnDelete.Close()

                            cmdDelete.Dispose()
                            cnDelete.Dispose()
                        End Using
                    End While
                End If

                dr.Dispose()
                cmd.Dispose()
                cnSQL.Dispose()
            End Using

            ' Delete all records associated with the Password List itself
            Using cnList As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)

                ' From here on every statement is keyed by the list ID. The same connection is
                ' reopened and closed for each statement, so each one commits separately.
                strSQL = "DELETE FROM [PasswordListsACL] WHERE PasswordListID = ?"
                Dim cmdList As New OleDbCommand(strSQL, cnList)
                cmdList.Parameters.AddWithValue("PasswordListID", intPasswordListID)
                cnList.Open()
                ra = cmdList.ExecuteNonQuery()
                cnList.Close()

                strSQL = "DELETE FROM [PasswordListColumns] WHERE PasswordListID = ?"
                cmdList = New OleDbCommand(strSQL, cnList)
                cmdList.Parameters.AddWithValue("PasswordListID", intPasswordListID)
                cnList.Open()
                ra = cmdList.ExecuteNonQuery()
                cnList.Close()

                strSQL = "DELETE FROM [PasswordListColumnSettings] WHERE PasswordListID = ?"
                cmdList = New OleDbCommand(strSQL, cnList)
                cmdList.Parameters.AddWithValue("PasswordListID", intPasswordListID)
                cnList.Open()
                ra = cmdList.ExecuteNonQuery()
                cnList.Close()

                strSQL = "DELETE FROM [TreeViewState] WHERE PasswordListID = ?"
                cmdList = New OleDbCommand(strSQL, cnList)
                cmdList.Parameters.AddWithValue("PasswordListID", intPasswordListID)
                cnList.Open()
                ra = cmdList.ExecuteNonQuery()
                cnList.Close()

                strSQL = "DELETE FROM [HandshakeRequests] WHERE PasswordListID = ?"
                cmdList = New OleDbCommand(strSQL, cnList)
                cmdList.Parameters.AddWithValue("PasswordListID", intPasswordListID)
                cnList.Open()
                ra = cmdList.ExecuteNonQuery()
                cnList.Close()

                strSQL = "DELETE FROM [PasswordListDocuments] WHERE PasswordListID = ?"
                cmdList = New OleDbCommand(strSQL, cnList)
                cmdList.Parameters.AddWithValue("PasswordListID", intPasswordListID)
                cnList.Open()
                ra = cmdList.ExecuteNonQuery()
                cnList.Close()

                strSQL = "DELETE FROM [LinkedPasswordLists] WHERE PasswordListID = ?"
                cmdList = New OleDbCommand(strSQL, cnList)
                cmdList.Parameters.AddWithValue("PasswordListID", intPasswordListID)
                cnList.Open()
                ra = cmdList.ExecuteNonQuery()
                cnList.Close()

                ' Passwords rows are deleted only here, after the loop above has already read
                ' their IDs and cleared their dependent rows.
                strSQL = "DELETE FROM [Passwords] WHERE PasswordListID = ?"
                cmdList = New OleDbCommand(strSQL, cnList)
                cmdList.Parameters.AddWithValue("PasswordListID", intPasswordListID)
                cnList.Open()
                ra = cmdList.ExecuteNonQuery()
                cnList.Close()

                strSQL = "DELETE FROM [AccessRequests] WHERE PasswordListID = ?"
                cmdList = New OleDbCommand(strSQL, cnList)
                cmdList.Parameters.AddWithValue("PasswordListID", intPasswordListID)
                cnList.Open()
                ra = cmdList.ExecuteNonQuery()
                cnList.Close()

                strSQL = "DELETE FROM [TreeViewExpandStatus] WHERE PasswordListID = ?"
                cmdList = New OleDbCommand(strSQL, cnList)
                cmdList.Parameters.AddWithValue("PasswordListID", intPasswordListID)
                cnList.Open()
                ra = cmdList.ExecuteNonQuery()
                cnList.Close()

                ' Reports are linked to a list through the AuditingPasswordListID column, not
                ' PasswordListID.
                strSQL = "DELETE FROM [Reports] WHERE AuditingPasswordListID = ?"
                cmdList = New OleDbCommand(strSQL, cnList)
                cmdList.Parameters.AddWithValue("AuditingPasswordListID", intPasswordListID)
                cnList.Open()
                ra = cmdList.ExecuteNonQuery()
                cnList.Close()

                strSQL = "DELETE FROM [FavoritePasswordLists] WHERE PasswordListID = ?"
                cmdList = New OleDbCommand(strSQL, cnList)
                cmdList.Parameters.AddWithValue("PasswordListID", intPasswordListID)
                cnList.Open()
                ra = cmdList.ExecuteNonQuery()
                cnList.Close()

                strSQL = "DELETE FROM [ResetTasksQueue] WHERE PasswordListID = ?"
                cmdList = New OleDbCommand(strSQL, cnList)
                cmdList.Parameters.AddWithValue("PasswordListID", intPasswordListID)
                cnList.Open()
                ra = cmdList.ExecuteNonQuery()
                cnList.Close()

                strSQL = "DELETE FROM [SelfDestruct] WHERE PasswordListID = ?"
                cmdList = New OleDbCommand(strSQL, cnList)
                cmdList.Parameters.AddWithValue("PasswordListID", intPasswordListID)
                cnList.Open()
                ra = cmdList.ExecuteNonQuery()
                cnList.Close()

                ' The PasswordLists row is removed after the list-level tables above, which
                ' reference it by PasswordListID.
                strSQL = "DELETE FROM [PasswordLists] WHERE PasswordListID = ?"
                cmdList = New OleDbCommand(strSQL, cnList)
                cmdList.Parameters.AddWithValue("PasswordListID", intPasswordListID)
                cnList.Open()
                ra = cmdList.ExecuteNonQuery()
                cnList.Close()

                ' The list's audit history is deleted before the "Password List Deleted" entry
                ' below is written.
                strSQL = "DELETE FROM [Auditing] WHERE PasswordListID = ?"
                cmdList = New OleDbCommand(strSQL, cnList)
                cmdList.Parameters.AddWithValue("PasswordListID", intPasswordListID)
                cnList.Open()
                ra = cmdList.ExecuteNonQuery()
                cnList.Close()

                ' Any user whose HP_PasswordListID points at the deleted list is reset to 0. Users
                ' with other values are unaffected.
                strSQL = "UPDATE [UserAccounts] SET HP_PasswordListID = 0 WHERE HP_PasswordListID = ?"
                cmdList = New OleDbCommand(strSQL, cnList)
                cmdList.Parameters.AddWithValue("HP_PasswordListID", intPasswordListID)
                cnList.Open()
                ra = cmdList.ExecuteNonQuery()
                cnList.Close()

                cmdList.Dispose()
                cnList.Dispose()

                ' Called with the ID of the list that has just been deleted, after all of its rows
                ' are gone.
                SynchronizeFolderAccess(intPasswordListID)
            End Using

            ' This audit entry is written only if every statement above succeeded, since an
            ' exception jumps straight to the Catch.
            AddAuditing("Password List Deleted", "The Passwordstate Windows Service deleted the Password List '" & strPasswordList & "' and all associated password & history records.", 0, 0, "")

        Catch ex As Exception
            ' The exception is logged and not rethrown, so DeleteUserAccount's loop continues with
            ' its remaining lists.
            EventLog.WriteEntry("An error has occurred executing the call 'DeletePasswordList' - " & ex.Message & "&stacktrace=" & ex.StackTrace, EventLogEntryType.Error)
        End Try
    End Sub
#End Region

End Class
