' Sends each queued notification to generic mailboxes, and removes list and password permissions
' whose expiry time has passed; all of it sits in a Windows service class.
' SendGenericMailboxEmails builds one HTML message per DataTable row. It fills in bracketed tokens
' from the row and from class-level settings such as the mail server, site URL, version and
' culture, then sends the message over SMTP. QueryPasswordListPath climbs a list's parent chain
' with a recursive SQL query and rebuilds a backslash-separated path from the rows it gets back.
' The two RemoveTimeBasedAccess methods read expired ACL rows, sort each into user account, Active
' Directory group or local group, and pass it to the removal, password-reset and delta-report
' helpers; when the delta report is on, the ACL snapshot is taken before the removal call. Each
' method catches its own exceptions and writes them to the event log instead of throwing to the
' caller.
Imports System.IO
Imports System.Timers
Imports System.ServiceProcess
Imports System.Threading
Imports System.Security.Cryptography
Imports System.Security.Principal
Imports System.Data
Imports System.Data.OleDb
Imports System.Net
Imports System.Net.Mail
Imports System.DirectoryServices.AccountManagement
Imports System.DirectoryServices
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json
Imports System.Data.SqlClient
Imports System.Management.Automation


Partial Public Class PasswordstateService
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' Sends one copy of each queued notification to that row's generic mailboxes. Each row is sent
    ''' on its own because each one describes access to a different list or password. The copy opens
    ''' with the list of the original recipients, each HTML-encoded by the caller.
    ''' </summary>
    Public Sub SendGenericMailboxEmails(QueuedEmails As DataTable, EmailsSentTo As String)
        Dim strEmailBody As String = ""
        Dim strPassword As String = ""
        Dim strTreePath As String
        Dim intCount As Integer = 0
     
        'Loop through all our queued email so we can send them individually as they have access to different passwords, but through a Generic Mailbox
        For Each row As DataRow In QueuedEmails.Rows
            ' The Try is inside the loop, so a failure on one row is logged and the loop goes on
            ' to the next row. Such failures include a bad address, an SMTP error or an unparsable
            ' date.
            Try

                ' Send email notification
                Dim smtpClient As New SmtpClient()
                ' Timeout is in milliseconds, so each Send call may wait up to five minutes.
                smtpClient.Timeout = 300000
                smtpClient.Host = strMailServer 'Server Name
                ' Port is an Integer, so strMailServerPort is converted implicitly. A non-numeric
                ' setting throws here, and every row then fails and is logged in turn.
                smtpClient.Port = strMailServerPort 
                If boolMailTLS Then
                    smtpClient.EnableSsl = True
                Else
                End If

                ' Explicit credentials are set only when sending through the configured mailbox
                ' account; otherwise the client keeps its default credential behaviour. With a
                ' domain name the login becomes domain, backslash, user, for example
                ' "CORP\mailer".
                If boolMB_SendViaMB = "True" Then
                    If strMB_DomainName <> "" Then
                        smtpClient.UseDefaultCredentials = False
                        smtpClient.Credentials = New NetworkCredential(strMB_DomainName & "\" & strMB_UserName, strMB_Password)
                    Else
                        smtpClient.UseDefaultCredentials = False
                        smtpClient.Credentials = New NetworkCredential(strMB_UserName, strMB_Password)
                    End If
                Else
                End If

                smtpClient.DeliveryMethod = SmtpDeliveryMethod.Network

                Dim Message As New MailMessage

                Dim strTempEmailBody As String = ""
                ' The recipient header is put in front before any token is replaced, so bracketed
                ' token text inside EmailsSentTo is replaced as well as the text in the template
                ' body.
                strTempEmailBody = "<span style=""font-size: 10pt; font-family: verdana, sans-serif;"">"
                strTempEmailBody = strTempEmailBody & "Please be aware the email content below was sent to the following recipients:<br><br>"
                strTempEmailBody = strTempEmailBody & EmailsSentTo & "</span><br><br><br>"
                strTempEmailBody = strTempEmailBody & row.Item("EmailBody").ToString()

                Dim strBulkFromAddress As String = ""
                ' Replace starts at position 1, uses count -1 to replace every occurrence, and
                ' uses vbBinaryCompare, so matching is case-sensitive: "[tofirstname]" would stay
                ' in the body unchanged.
                strTempEmailBody = Replace(strTempEmailBody, "[ToFirstName]", WebUtility.HtmlEncode(row.Item("ToFirstName").ToString()), 1, -1, vbBinaryCompare)
                strTempEmailBody = Replace(strTempEmailBody, "[FromFirstName]", WebUtility.HtmlEncode(row.Item("FromFirstName").ToString()), 1, -1, vbBinaryCompare)
                strTempEmailBody = Replace(strTempEmailBody, "[FromSurname]", WebUtility.HtmlEncode(row.Item("FromSurname").ToString()), 1, -1, vbBinaryCompare)
                ' The site URL, version and additional body text are inserted as they are, without
                ' HTML encoding. The other row values are encoded.
                strTempEmailBody = Replace(strTempEmailBody, "[SiteURL]", strSiteURL, 1, -1, vbBinaryCompare)
                strTempEmailBody = Replace(strTempEmailBody, "[PermissionType]", WebUtility.HtmlEncode(row.Item("PermissionType").ToString()), 1, -1, vbBinaryCompare)

                ' When the list ID is "0", the token becomes just the encoded list name. Otherwise
                ' it becomes the tree path followed by a link to the site URL plus "/plid=" and
                ' the ID.
                Dim strList As String = WebUtility.HtmlEncode(row.Item("PasswordList").ToString())
                If row.Item("PasswordListID").ToString() <> "0" Then
                    strTreePath = ""
                    ' A root path "\" is kept as it is; any other path gets a trailing backslash.
                    ' For example, "\Finance" becomes "\Finance\", so the text reads "\Finance\
                    ' Payroll" before the linked name.
                    If row.Item("TreePath").ToString() <> "\" Then
                        strTreePath = row.Item("TreePath").ToString() & "\"
                    Else
                        strTreePath = row.Item("TreePath").ToString()
                    End If
                    strList = WebUtility.HtmlEncode(strTreePath) & " <a href='" & strSiteURL & "/plid=" & WebUtility.HtmlEncode(row.Item("PasswordListID").ToString()) & "' title=""" & """>" & WebUtility.HtmlEncode(row.Item("PasswordList").ToString()) & "</a> "
                End If
                strTempEmailBody = Replace(strTempEmailBody, "[PasswordList]", strList, 1, -1, vbBinaryCompare)

                Dim strPasswordTitle As String = WebUtility.HtmlEncode(row.Item("PasswordTitle").ToString())
                ' The same rule applies to passwords: ID "0" gives the plain encoded title, and
                ' any other ID wraps the title in a link to the site URL plus "/pid=" and the ID.
                If row.Item("PasswordID").ToString() <> "0" Then
                    strPasswordTitle = "<a href='" & strSiteURL & "/pid=" & WebUtility.HtmlEncode(row.Item("PasswordID").ToString()) & "' title=""" & """>" & WebUtility.HtmlEncode(row.Item("PasswordTitle").ToString()) & "</a>"
                End If
                strTempEmailBody = Replace(strTempEmailBody, "[Password]", strPasswordTitle, 1, -1, vbBinaryCompare)

                strTempEmailBody = Replace(strTempEmailBody, "[Version]", strVersion, 1, -1, vbBinaryCompare)

                ' [UserName] is the sender's first name and surname joined by one space,
                ' HTML-encoded together.
                strTempEmailBody = Replace(strTempEmailBody, "[UserName]", WebUtility.HtmlEncode(row.Item("FromFirstName").ToString() & " " & row.Item("FromSurname").ToString()), 1, -1, vbBinaryCompare)

                strTempEmailBody = Replace(strTempEmailBody, "[AdditionalBodyText]", row.Item("AdditionalBodyText").ToString(), 1, -1, vbBinaryCompare)

                Dim strExpiresAt As String = ""
                ' An empty string here stands for no expiry date, and a DBNull value also gives ""
                ' through ToString.
                If row.Item("AccessExpiresAt").ToString() <> "" Then
                    ' The date format comes from the CultureInfo setting by default, and a
                    ' non-empty UserCultureInfo overrides it. False means the culture's default
                    ' patterns are used, not the user overrides set in Windows.
                    Dim strDateFormat As DateTimeFormatInfo = New CultureInfo(CultureInfo, False).DateTimeFormat
                    If UserCultureInfo <> "" Then
                        strDateFormat = New CultureInfo(UserCultureInfo, False).DateTimeFormat
                    End If

                    ' The format string is built as {0:ShortDatePattern LongTimePattern}. CDate
                    ' parses the stored value's text using the current thread culture, so text
                    ' that does not parse throws and this row's copy is not sent.
                    strExpiresAt = String.Format("{0:" & strDateFormat.ShortDatePattern & " " & strDateFormat.LongTimePattern & "}", CDate(row.Item("AccessExpiresAt").ToString()))

                    ' When access also ends on the next password change, that condition is
                    ' appended to the date, giving "<date> and/or On Next Password Change."
                    If row.Item("AccessExpiresOnPasswordChange").ToString() = "True" Then
                        strExpiresAt = strExpiresAt & " and/or On Next Password Change."
                    End If
                Else
                    ' With no date, the text is "No Expiry Set", unless the expires-on-change flag
                    ' converts to True; then only the password-change wording is used.
                    strExpiresAt = "No Expiry Set"

                    If row.Item("AccessExpiresOnPasswordChange").ToString() Then
                        strExpiresAt = "On Next Password Change."
                    End If
                End If
                strTempEmailBody = Replace(strTempEmailBody, "[ExpiresAt]", strExpiresAt, 1, -1, vbBinaryCompare)

                If boolFormsBasedAuthentication Then
                    strTempEmailBody = Replace(strTempEmailBody, "[AuthenticationMethod]", "Forms Based", 1, -1, vbBinaryCompare)
                Else
                    If row.Item("ToUserID").ToString().Contains("\") Then
                        strTempEmailBody = Replace(strTempEmailBody, "[AuthenticationMethod]", "Active Directory", 1, -1, vbBinaryCompare)
                    Else
                        strTempEmailBody = Replace(strTempEmailBody, "[AuthenticationMethod]", "Local Login", 1, -1, vbBinaryCompare)
                    End If
                End If

                strTempEmailBody = Replace(strTempEmailBody, "[ToUserID]", WebUtility.HtmlEncode(row.Item("ToUserID").ToString()), 1, -1, vbBinaryCompare)

                Message.To.Clear()
                Message.IsBodyHtml = True

                ' The sender is always the configured mailbox's SMTP address, not the person named
                ' in the row. An empty or malformed address makes MailAddress throw when it is
                ' used below.
                strBulkFromAddress = strMB_SMTPAddress

                ' GenericMailboxes is a semicolon-separated list. Empty entries, such as one left
                ' by a trailing ";", are skipped. A malformed entry makes MailAddress throw, and the
                ' error is logged: this row's copy is not sent, and the next row is tried.
                Dim mailboxList() As String = row.Item("GenericMailboxes").ToString().Split(";")

                For Each mailbox In mailboxList
                    If mailbox.Trim() <> "" Then
                        Message.To.Add(New MailAddress(mailbox.Trim()))
                    End If
                Next

                Message.From = New MailAddress(strBulkFromAddress)
                ' The subject comes from the row unchanged, with no token replacement.
                Message.Subject = row.Item("EmailSubject").ToString()
                Message.Body = strTempEmailBody

                smtpClient.Send(Message)
                smtpClient.Dispose()
                smtpClient = Nothing

                ' The counter goes up only after Send returns without an exception.
                intCount = intCount + 1

            Catch ex As Exception
                ' The log entry joins the exception message and the stack trace with the text
                ' "&stacktrace=".
                EventLog.WriteEntry("An error has occurred executing the call 'SendGenericMailboxEmails' - " & ex.Message & "&stacktrace=" & ex.StackTrace, EventLogEntryType.Error)
            End Try
        Next
    End Sub
    
    ''' <summary>
    ''' Returns the path of the list's ancestors only, starting with "\". The list's own name is not
    ''' part of it. If an exception occurs before the path is finished, the value built so far is
    ''' returned, which may be "".
    ''' </summary>
    Public Function QueryPasswordListPath(PasswordListID As Integer, PasswordList As String) As String

        Dim strSQL As String = ""
        Dim intRowCount As Integer = 0
        Dim intIndex As Integer = 0
        Dim intParentListID As Integer = 0
        Dim strListPath As String = ""
      
        Try
            Using sqlConnection As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
                sqlConnection.Open()
                
                ' The anchor selects the requested list, and the recursive part adds the
                ' TreeViewState row whose ID equals each found row's ParentListID, climbing toward
                ' the root. The inner join to PasswordListsACL gives one row per ACL entry, which
                ' DISTINCT collapses. A list with no ACL rows is left out, and the climb stops
                ' there. MAXRECURSION 0 removes SQL Server's default limit of 100 levels.
                strSQL = ";WITH cteTreeViewState(PasswordListID, ParentListID, PasswordList, Folder, ManualFolderPermissions, Permissions, UserID, SecurityGroupID) AS ( " & _
                "SELECT TreeViewState.PasswordListID, TreeViewState.ParentListID, PasswordLists.PasswordList, PasswordLists.Folder, PasswordLists.ManualFolderPermissions, PasswordListsACL.Permissions, PasswordListsACL.UserID, PasswordListsACL.SecurityGroupID " & _
                "FROM [TreeViewState] " & _
                "INNER JOIN [PasswordLists] ON PasswordLists.PasswordListID = TreeViewState.PasswordListID " & _
                "INNER JOIN [PasswordListsACL] ON PasswordListsACL.PasswordListID = TreeViewState.PasswordListID " & _
                "WHERE (TreeViewState.PasswordListID = ?) " & _
                "UNION ALL " & _
                "SELECT a.PasswordListID, a.ParentListID, PasswordLists.PasswordList, PasswordLists.Folder, PasswordLists.ManualFolderPermissions, PasswordListsACL.Permissions, PasswordListsACL.UserID, PasswordListsACL.SecurityGroupID " & _
                "FROM [TreeViewState] AS a " & _
                "INNER JOIN [cteTreeViewState] AS T ON a.PasswordListID = T.ParentListID " & _
                "INNER JOIN [PasswordLists] ON PasswordLists.PasswordListID = a.PasswordListID " & _
                "INNER JOIN [PasswordListsACL] ON PasswordListsACL.PasswordListID = a.PasswordListID " & _
                ") SELECT DISTINCT PasswordListID, ParentListID, PasswordList FROM [cteTreeViewState] OPTION (MAXRECURSION 0);"
                
                Dim smCommand As New OleDbCommand(strSQL, sqlConnection)
                ' CommandTimeout 0 makes the command wait with no limit. OLE DB binds the "?"
                ' placeholder by position, so the parameter's name has no effect on the binding.
                smCommand.CommandTimeout = 0
                smCommand.Parameters.AddWithValue("@PasswordListID", PasswordListID)

                Dim sqlReader As OleDbDataReader = smCommand.ExecuteReader()

                'We had to really mess around with data tables for this to combat OS transient variable limitations, move code into a class which may work better
                Dim TreeViewStatePathList As New List(Of PasswordListPath)()

                If sqlReader.HasRows Then
                    Do While (sqlReader.Read())

                        intRowCount = intRowCount + 1

                        Dim objPasswordListPath As New PasswordListPath()

                        objPasswordListPath.PasswordListID = sqlReader("PasswordListID")
                        objPasswordListPath.PasswordList = sqlReader("PasswordList")
                        objPasswordListPath.ParentListID = sqlReader("ParentListID")
                        TreeViewStatePathList.Add(objPasswordListPath)
                       
                        ' The row for the requested list supplies its parent ID, which is where
                        ' the path building starts.
                        If sqlReader("PasswordListID") = PasswordListID Then
                            intParentListID = sqlReader("ParentListID")
                        End If
                    Loop

                    ' Each outer pass scans every row and prepends the name of the current parent,
                    ' then moves up one level. Running as many passes as there are rows bounds the
                    ' climb. For example, with Payroll(5, parent 3) and Finance(3, parent 0), the
                    ' first pass gives "Finance\" and sets the parent to 0, and later passes find
                    ' nothing more.
                    For intIndex = 0 To intRowCount - 1

                        For Each item As PasswordListPath In TreeViewStatePathList
                            If item.PasswordListID = intParentListID Then
                                strListPath = item.PasswordList & "\" & strListPath
                                intParentListID = item.ParentListID
                            End If
                        Next

                    Next

                End If

                ' A list whose parent is missing from the rows leaves the path empty, which
                ' becomes "\". The Payroll example above becomes "\Finance\".
                If strListPath = PasswordList Then
                    strListPath = "\"
                Else
                    strListPath = "\" & strListPath
                End If
              
                sqlReader.Dispose()
                smCommand.Dispose()
                sqlConnection.Dispose()

            End Using
        Catch ex As Exception
            EventLog.WriteEntry("An error has occurred executing the call 'QueryPasswordListPath' - " & ex.Message & "&stacktrace=" & ex.StackTrace, EventLogEntryType.Error)
        End Try

        Return strListPath
    End Function
    
    ''' <summary>
    ''' Removes every list permission whose expiry has passed. For each removal it recommends a
    ''' password reset and, when enabled, produces a delta permissions report.
    ''' </summary>
    Public Sub RemoveTimeBasedAccessToPasswordList()

        Dim strPasswordListACLID As String = ""
        Dim strPermissions As String = ""
        Dim strSecurityGroupID As String = ""
        Dim strADSecurityGroup As String = ""
        Dim strUserID As String = ""
        Dim intPasswordListID As Integer = 0
        Dim strUserSecurityGroup As String = ""
        Dim strAccountType As String = ""
        Dim strPasswordList As String = ""
        Dim strSQL As String = ""
        Dim strReason As String = ""
      
        Try
            Using sqlConnection As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)

                Dim sqlCommand As New OleDbCommand(strSQL, sqlConnection)

                sqlConnection.Open()

                ' The first half returns user entries, with the name built from first name and
                ' surname and ADSecurityGroup fixed at 0. The second half returns group entries,
                ' with the group name and its real AD flag. A row is returned only when
                ' AccessExpiresAt is earlier than the database server's clock, so a NULL expiry is
                ' never selected.
                strSQL = "SELECT PasswordListsACL.*, COALESCE(UserAccounts.FirstName, '') + ' ' +  COALESCE(UserAccounts.Surname, '') AS UserSecurityGroup, 0 AS ADSecurityGroup, PasswordLists.PasswordList, PasswordLists.Folder  "
                strSQL = strSQL & "FROM [PasswordListsACL] "
                strSQL = strSQL & "INNER JOIN [UserAccounts] ON PasswordListsACL.UserID = UserAccounts.UserID "
                strSQL = strSQL & "INNER JOIN [PasswordLists] ON PasswordListsACL.PasswordListID = PasswordLists.PasswordListID "
                strSQL = strSQL & "WHERE (PasswordListsACL.AccessExpiresAt < GetDate()) "
                strSQL = strSQL & "UNION ALL "
                strSQL = strSQL & "SELECT PasswordListsACL.*, SecurityGroups.SecurityGroupName AS UserSecurityGroup, ADSecurityGroup, PasswordLists.PasswordList, PasswordLists.Folder  "
                strSQL = strSQL & "FROM [PasswordListsACL] "
                strSQL = strSQL & "INNER JOIN [SecurityGroups] ON PasswordListsACL.SecurityGroupID = SecurityGroups.SecurityGroupID "
                strSQL = strSQL & "INNER JOIN [PasswordLists] ON PasswordListsACL.PasswordListID = PasswordLists.PasswordListID "
                strSQL = strSQL & "WHERE (PasswordListsACL.AccessExpiresAt < GetDate()) "
                strSQL = strSQL & "ORDER BY UserSecurityGroup"

                sqlCommand = New OleDbCommand(strSQL, sqlConnection)

                Dim sqlReader As OleDbDataReader = sqlCommand.ExecuteReader()

                If sqlReader.HasRows Then
                    Do While sqlReader.Read()

                        strPasswordListACLID = sqlReader("PasswordListACLID").ToString()
                        strPermissions = sqlReader("Permissions").ToString()
                        strSecurityGroupID = sqlReader("SecurityGroupID").ToString()
                        strADSecurityGroup = sqlReader("ADSecurityGroup").ToString()
                        strUserID = sqlReader("UserID").ToString()
                        ' The list ID is read as text and converted to Integer implicitly.
                        intPasswordListID = sqlReader("PasswordListID").ToString()
                        strUserSecurityGroup = sqlReader("UserSecurityGroup").ToString()
                        strPasswordList = sqlReader("PasswordList").ToString()

                        ' Depending on account type
                        If strUserID <> "" Then
                            strAccountType = "User Account"
                        Else
                            If strADSecurityGroup = "True" Then
                                strAccountType = "Active Directory Security Group"
                            Else
                                strAccountType = "Local Security Group"
                            End If
                        End If

                        Dim dtPasswordListsACL As New DataTable()
                        ' The ACL snapshot is taken before the removal below, and only when the
                        ' delta report is enabled; otherwise an empty table is passed on.
                        If boolDelta_Permissions_Report Then
                            dtPasswordListsACL = QueryPasswordListsACL(intPasswordListID)
                        End If

                        ' Each branch passes its account-type text along with the matching ID.
                        ' User accounts pass UserID with an empty group name, and groups pass
                        ' SecurityGroupID with the group name. Every branch calls
                        ' RecommendPasswordReset with an empty password ID and title, so the
                        ' recommendation is made at list level.
                        Select Case strAccountType
                            Case "User Account"
                                RemoveListAccess(strPasswordListACLID, "User Account", strUserID, intPasswordListID, strPasswordList, "", strPermissions)
                                strReason = "The access which was removed was for the User Account '" & sqlReader("UserSecurityGroup").ToString() & " (" & strUserID & ")'. "
                                RecommendPasswordReset(intPasswordListID, "", strPasswordList, "", sqlReader("Folder"), strReason)
                            Case "Active Directory Security Group"
                                RemoveListAccess(strPasswordListACLID, "Active Directory Security Group", strSecurityGroupID, intPasswordListID, strPasswordList, strUserSecurityGroup, strPermissions)
                                strReason = "The access which was removed was for the Security Group '" & sqlReader("UserSecurityGroup").ToString() & "'. "
                                RecommendPasswordReset(intPasswordListID, "", strPasswordList, "", sqlReader("Folder"), strReason)
                            Case "Local Security Group"
                                RemoveListAccess(strPasswordListACLID, "Local Security Group", strSecurityGroupID, intPasswordListID, strPasswordList, strUserSecurityGroup, strPermissions)
                                strReason = "The access which was removed was for the Security Group '" & sqlReader("UserSecurityGroup").ToString() & "'. "
                                RecommendPasswordReset(intPasswordListID, "", strPasswordList, "", sqlReader("Folder"), strReason)
                        End Select

                        ' Generate reports when permissions have changed
                        If boolDelta_Permissions_Report And sqlReader("Folder") = False Then
                            GenerateDeltaPermissionsReport(intPasswordListID, "", strPasswordList, "", dtPasswordListsACL, False)
                        End If
                        dtPasswordListsACL = Nothing

                    Loop
                End If
              
                sqlReader.Dispose()
                sqlCommand.Dispose()
                sqlConnection.Dispose()

            End Using
        Catch ex As Exception
            ' The Try wraps the whole reading loop. A failure on one row therefore ends processing
            ' for the rest of this run's rows; those rows are still expired and will be selected
            ' again the next time the method runs.
            EventLog.WriteEntry("An error has occurred executing the call 'RemoveTimeBasedAccessToPasswordList' - " & ex.Message & "&stacktrace=" & ex.StackTrace, EventLogEntryType.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Removes every expired permission on passwords that are not deleted. Depending on the entry's
    ''' reset flag, it then either recommends a password reset or resets the password.
    ''' </summary>
    Public Sub RemoveTimeBasedAccessToPasswords()

        Dim strPasswordACLID As String = ""
        Dim strSecurityGroupID As String = ""
        Dim strADSecurityGroup As String = ""
        Dim strPasswordID As String = ""
        Dim intPasswordListID As Integer = 0
        Dim strAccountType As String = ""
        Dim strPassword As String = ""
        Dim strPasswordList As String = ""
        Dim strUserID As String = ""
        Dim strSQL As String = ""
        Dim strReason As String = ""
      
        Try
            Using sqlConnection As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)

                Dim sqlCommand As New OleDbCommand(strSQL, sqlConnection)

                sqlConnection.Open()

                ' The query has the same two halves as the list version and also filters out
                ' deleted passwords. The list ID, name and folder flag are taken from the list the
                ' password belongs to, through the Passwords table.
                strSQL = "SELECT PasswordsACL.*, COALESCE(UserAccounts.FirstName, '') + ' ' +  COALESCE(UserAccounts.Surname, '') AS UserSecurityGroup, 0 AS ADSecurityGroup, Passwords.Title, PasswordLists.PasswordListID, PasswordLists.PasswordList, PasswordLists.Folder "
                strSQL = strSQL & "FROM [PasswordsACL] "
                strSQL = strSQL & "INNER JOIN [UserAccounts] ON PasswordsACL.UserID = UserAccounts.UserID "
                strSQL = strSQL & "INNER JOIN [Passwords] ON PasswordsACL.PasswordID = Passwords.PasswordID "
                strSQL = strSQL & "INNER JOIN [PasswordLists] ON Passwords.PasswordListID = PasswordLists.PasswordListID "
                strSQL = strSQL & "WHERE (PasswordsACL.AccessExpiresAt < GetDate()) AND (Passwords.Deleted = 0) "
                strSQL = strSQL & "UNION ALL "
                strSQL = strSQL & "SELECT PasswordsACL.*, SecurityGroups.SecurityGroupName AS UserSecurityGroup, ADSecurityGroup, Passwords.Title, PasswordLists.PasswordListID, PasswordLists.PasswordList, PasswordLists.Folder "
                strSQL = strSQL & "FROM [PasswordsACL] "
                strSQL = strSQL & "INNER JOIN [SecurityGroups] ON PasswordsACL.SecurityGroupID = SecurityGroups.SecurityGroupID "
                strSQL = strSQL & "INNER JOIN [Passwords] ON PasswordsACL.PasswordID = Passwords.PasswordID "
                strSQL = strSQL & "INNER JOIN [PasswordLists] ON Passwords.PasswordListID = PasswordLists.PasswordListID "
                strSQL = strSQL & "WHERE (PasswordsACL.AccessExpiresAt < GetDate()) AND (Passwords.Deleted = 0) "
                strSQL = strSQL & "ORDER BY UserSecurityGroup"

                sqlCommand = New OleDbCommand(strSQL, sqlConnection)
                Dim sqlReader As OleDbDataReader = sqlCommand.ExecuteReader()

                If sqlReader.HasRows Then
                    Do While (sqlReader.Read())

                        strPasswordACLID = sqlReader("PasswordACLID").ToString()
                        strPasswordID = sqlReader("PasswordID").ToString()
                        strPassword = sqlReader("Title").ToString()
                        intPasswordListID = sqlReader("PasswordListID").ToString()
                        strPasswordList = sqlReader("PasswordList").ToString()
                        strUserID = sqlReader("UserID").ToString()
                        strSecurityGroupID = sqlReader("SecurityGroupID").ToString()
                        strADSecurityGroup = sqlReader("ADSecurityGroup").ToString()

                        ' Depending on account type
                        If strUserID <> "" Then
                            strAccountType = "User Account"
                        Else
                            If strADSecurityGroup = "True" Then
                                strAccountType = "Active Directory Security Group"
                            Else
                                strAccountType = "Local Security Group"
                            End If
                        End If

                        Dim dtPasswordsACL As New DataTable()
                        If boolDelta_Permissions_Report Then
                            ' The snapshot is taken per password, before the removal call, so the
                            ' report receives the permissions as they were before this removal.
                            dtPasswordsACL = QueryPasswordsACL(strPasswordID)
                        End If

                        ' Remove access from this password
                        RemovePasswordAccess(strPasswordACLID, strPasswordID, strPassword, intPasswordListID, strPasswordList, strUserID, strSecurityGroupID)
                        If strUserID <> "" Then
                            strReason = "The access which was removed was for the User Account '" & sqlReader("UserSecurityGroup").ToString() & " (" & strUserID & ")'. "
                        Else
                            strReason = "The access which was removed was for the Security Group '" & sqlReader("UserSecurityGroup").ToString() & "'. "
                        End If

                        ' Set flag if we need to recommend to re-set the password
                        If sqlReader("ResetPasswordAccessExpires").ToString() = "False" Then
                            RecommendPasswordReset(intPasswordListID, strPasswordID, strPasswordList, strPassword, sqlReader("Folder"), strReason)
                        End If

                        ' Generate reports when permissions have changed
                        If boolDelta_Permissions_Report And sqlReader("Folder") = False Then
                            GenerateDeltaPermissionsReport(intPasswordListID, strPasswordID, strPasswordList, strPassword, dtPasswordsACL, False)
                        End If
                        dtPasswordsACL = Nothing

                        ' Reset the password
                        If sqlReader("ResetPasswordAccessExpires").ToString() = "True" Then
                            ' The reset runs after the removal and after the delta report for this
                            ' row, and it passes "Time Based Access" as its reason text.
                            ResetPassword(strPasswordID, False, "Time Based Access", "")
                        End If

                    Loop
                End If
              
                sqlReader.Dispose()
                sqlCommand.Dispose()
                sqlConnection.Dispose()

            End Using
        Catch ex As Exception
            ' As in the list version, one failing row stops the rest of this run, and the rows
            ' that were not processed are picked up again on the next run.
            EventLog.WriteEntry("An error has occurred executing the call 'RemoveTimeBasedAccessToPasswords' - " & ex.Message & "&stacktrace=" & ex.StackTrace, EventLogEntryType.Error)
        End Try
    End Sub
    
End Class
