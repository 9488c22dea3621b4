' Emails reports and alerts built from the audit trail to security administrators, and supplies
' the audit query helpers those messages rely on. The excessive-activity report first counts, per
' user, recent password views, copies and exports on shared lists. For each user over the
' threshold it loads the email template, then mails every enabled administrator with an address,
' listing that user's events through QueryExcessiveActivityEvents. The AD sync alert sends a fixed
' HTML message to administrators who hold the security-groups role. QueryAuditing,
' BuildAuditingWhereClause and QueryPasswordListAccess chain together to limit recent audit rows
' to the lists a user has 'A' permission on. All database access opens its own OleDb connection
' from strDBConnectionString, and errors are written to the event log instead of being thrown to
' the caller.
Imports System.Net
Imports System.Threading
Imports System.ServiceProcess
Imports System.Configuration.Install
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography
Imports System.Text.RegularExpressions
Imports System.IO
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.ComponentModel
Imports Moserware.Security.Cryptography
Imports System.Data.SqlTypes
Imports System.Net.Mail
Imports System.Management.Automation
Imports System.Management.Automation.Runspaces
Imports System.Web.Security
Imports System.Globalization

Partial Public Class PasswordstateService
    Inherits ServiceBase

    ''' <summary>
    ''' Sends one round of report emails for every user whose qualifying audit events in the last
    ''' ExcessiveMinutes reach ExcessiveEvents. The whole run sits inside one Try, so the first
    ''' exception stops every remaining email and is only logged.
    ''' </summary>
    Public Sub SendExcessiveActivityReport()
        Dim strProxy As String = ""
        ' One timestamp is captured and shared by the count query and every detail query, so the
        ' two agree on where the time window ends.
        Dim CurrentDateTime As DateTime = Now()
        Dim SQL As String = ""
        Dim boolError As Boolean = False
        Dim strError As String = ""
        Dim strEventLogError As String = ""

        Try
            ' With no mail server configured the method does nothing: no query runs and no email
            ' is sent.
            If strMailServer = "" Then
                Exit Try
            End If

            Using conn As OleDbConnection = New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
                conn.Open()

                SQL = "SELECT Auditing.UserID, COUNT(AuditID) As NoEvents "
                SQL = SQL & "FROM [Auditing] "
                SQL = SQL & "INNER JOIN [PasswordLists] ON PasswordLists.PasswordListID = Auditing.PasswordListID "
                ' DATEADD with n subtracts minutes from the parameter. For example,
                ' ExcessiveMinutes = 10 and a run at 14:00 counts events from 13:50 onward.
                ' Private lists and the three bulk report descriptions are left out, so running
                ' those reports does not count toward the threshold.
                SQL = SQL & "WHERE (PasswordLists.PrivatePasswordList = 0) AND (Auditing.AuditDate >= DATEADD(n, -" & ExcessiveMinutes & ", ?)) AND (Auditing.Activity = 'Password Copied to Clipboard' or Auditing.Activity = 'Password Viewed' or Auditing.Activity = 'Passwords Exported') AND "
                SQL = SQL & "(Auditing.Description NOT LIKE '%All Passwords Report%') AND (Auditing.Description NOT LIKE '%Password Reuse Report%') AND (Auditing.Description NOT LIKE '%All Password History Report%') "
                SQL = SQL & "GROUP BY Auditing.UserID"

                Dim cmd As OleDbCommand = New OleDbCommand(SQL, conn)
                ' OLE DB binds ? placeholders by position, so this single value fills the only ?
                ' in the statement. The parameter name is ignored.
                cmd.Parameters.AddWithValue("@AuditDate", CurrentDateTime)
                Dim dr As OleDbDataReader = cmd.ExecuteReader

                If dr.HasRows Then
                    While dr.Read
                        ' Example: ExcessiveEvents = 20 and a user with 25 counted events gets a
                        ' report, while a user with 19 is skipped.
                        If dr("NoEvents") >= ExcessiveEvents Then

                            ' A separate connection is opened because the outer reader still holds
                            ' conn open while this query runs.
                            Using conn_ As OleDbConnection = New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
                            conn_.Open()
                            ' Every template row in the category triggers a full round of emails
                            ' to all admins. If no row exists, no email is sent for this user.
                            SQL = "SELECT * From EmailTemplates WHERE Category = ?"
                            Dim cmd_ As OleDbCommand = New OleDbCommand(SQL, conn_)
                            cmd_.Parameters.AddWithValue("@Category", "Excessive Activity Report")
                            Dim dr_ As OleDbDataReader = cmd_.ExecuteReader
                            If dr_.HasRows Then
                                While dr_.Read

                                    ' A new SMTP client is configured for each template row. The
                                    ' timeout is in milliseconds.
                                    Dim SMTPClient_ As SmtpClient = New SmtpClient
                                    SMTPClient_.Timeout = 300000 	'5 mins
                                    SMTPClient_.Host = strMailServer
                                    SMTPClient_.Port = strMailServerPort
                                    If boolMailTLS = True Then
                                        SMTPClient_.EnableSsl = True
                                    End If


                                    'We will do our own email sending - either anonymously, or with specific credentials
                                    If boolMB_SendViaMB = CType("True", Boolean) Then
                                        If strMB_DomainName <> "" Then
                                            SMTPClient_.UseDefaultCredentials = False
                                            SMTPClient_.Credentials = New NetworkCredential(strMB_DomainName + "\" + strMB_UserName, strMB_Password)
                                        Else
                                            SMTPClient_.UseDefaultCredentials = False
                                            SMTPClient_.Credentials = New NetworkCredential(strMB_UserName, strMB_Password)
                                        End If
                                    End If

                                    SMTPClient_.DeliveryMethod = SmtpDeliveryMethod.Network

                                    ' One message object is reused for every admin. Its
                                    ' recipients, body and subject are overwritten on each pass.
                                    Dim mailMessage_ As MailMessage = New MailMessage()

                                    ' get all local admins
                                    Using connADs_NoPWIDs As OleDbConnection = New OleDbConnection("Provider=SQLOLEDB;" + strDBConnectionString)
                                        connADs_NoPWIDs.Open()

                                        ' The UNION combines admins assigned directly and admins
                                        ' who are members of an admin security group. UNION also
                                        ' removes duplicates, so an admin who qualifies both ways
                                        ' gets one email.
                                        SQL = "SELECT UserAccounts.UserID, UserAccounts.FirstName, UserAccounts.Surname, UserAccounts.EmailAddress, UserAccounts.CultureInfo "
                                        SQL = SQL & "FROM [SecurityAdmins] "
                                        SQL = SQL & "INNER JOIN [UserAccounts] ON UserAccounts.UserID = SecurityAdmins.UserID "
                                        SQL = SQL & "WHERE (UserAccounts.EmailAddress <> '') AND (UserAccounts.Enabled = 1) "
                                        SQL = SQL & "UNION "
                                        SQL = SQL & "SELECT UserAccounts.UserID, UserAccounts.FirstName, UserAccounts.Surname, UserAccounts.EmailAddress, UserAccounts.CultureInfo "
                                        SQL = SQL & "FROM [SecurityAdmins] "
                                        SQL = SQL & "INNER JOIN [SecurityGroups] ON SecurityAdmins.SecurityGroupID = SecurityGroups.SecurityGroupID "
                                        SQL = SQL & "INNER JOIN [SecurityGroupsMembership] ON SecurityGroups.SecurityGroupID = SecurityGroupsMembership.SecurityGroupID "
                                        SQL = SQL & "INNER JOIN [UserAccounts] ON UserAccounts.UserID = SecurityGroupsMembership.UserID "
                                        SQL = SQL & "WHERE (UserAccounts.EmailAddress <> '') AND (UserAccounts.Enabled = 1)"

                                        Dim cmd_NoPWIDs As OleDbCommand = New OleDbCommand(SQL, connADs_NoPWIDs)
                                        Dim dr_NoPWIDs As OleDbDataReader = cmd_NoPWIDs.ExecuteReader

                                        If dr_NoPWIDs.HasRows Then
                                            While dr_NoPWIDs.Read

                                                ' Admins who have blocked this notification type are
                                                ' skipped before any message is built.
                                                If CheckForBlockedNotifications("Excessive Activity Report", dr_NoPWIDs("UserID").ToString()) = True Then
                                                    Continue While
                                                End If

                                                ' Clearing the list keeps the previous admin's
                                                ' address from remaining on the reused message.
                                                mailMessage_.To.Clear()
                                                mailMessage_.IsBodyHtml = True
                                                mailMessage_.To.Add(New MailAddress(dr_NoPWIDs("EmailAddress").ToString()))
                                                mailMessage_.From = New MailAddress(strMB_SMTPAddress)

                                                ' The body is copied again from the template row for
                                                ' each admin, so the placeholders are still present
                                                ' to be replaced with this admin's values.
                                                Dim EmailBody_ As String = CStr(dr_("EmailBody"))
                                                ' Only the first name is HTML-encoded. The site URL
                                                ' and version are inserted as they are.
                                                EmailBody_ = Replace(EmailBody_, "[ToFirstName]", WebUtility.HtmlEncode(dr_NoPWIDs("FirstName").ToString()))
                                                EmailBody_ = Replace(EmailBody_, "[SiteURL]", strSiteURL)
                                                EmailBody_ = Replace(EmailBody_, "[Version]", strVersion)

                                                ' UserCultureInfo is class-level state. It is set
                                                ' here from the recipient admin's record and read
                                                ' below to format dates in the table.
                                                UserCultureInfo = dr_NoPWIDs("CultureInfo").ToString()

                                                Dim dtExcessiveEvents As DataTable = New DataTable()
                                                ' The flagged user's events are queried again for
                                                ' each admin. The flagged user comes from the outer
                                                ' reader, not from the admin row.
                                                dtExcessiveEvents = QueryExcessiveActivityEvents(dr("UserID"), CurrentDateTime)

                                                Dim strExcessiveEvents As String = ""

                                                ' If the detail query returns no rows, including
                                                ' when it failed and logged an error, no table is
                                                ' built and the fallback text below is used.
                                                If dtExcessiveEvents.Rows.Count > 0 Then
                                                    strExcessiveEvents = "<strong>Excessive Audit Activities Report</strong><br />"
                                                    strExcessiveEvents = strExcessiveEvents & "<table>"

                                                    strExcessiveEvents = strExcessiveEvents & "<tr>"
                                                    strExcessiveEvents = strExcessiveEvents & "<td valign=""top"" style=""font-family: 'verdana','sans-serif'; font-size: 0.7em;""><strong>Date</strong></td>"
                                                    strExcessiveEvents = strExcessiveEvents & "<td valign=""top"">&nbsp;&nbsp;&nbsp;</td>"
                                                    strExcessiveEvents = strExcessiveEvents & "<td valign=""top"" style=""font-family: 'verdana','sans-serif'; font-size: 0.7em;""><strong>First Name</strong></td>"
                                                    strExcessiveEvents = strExcessiveEvents & "<td valign=""top"">&nbsp;&nbsp;&nbsp;</td>"
                                                    strExcessiveEvents = strExcessiveEvents & "<td valign=""top"" style=""font-family: 'verdana','sans-serif'; font-size: 0.7em;""><strong>Surname</strong></td>"
                                                    strExcessiveEvents = strExcessiveEvents & "<td valign=""top"">&nbsp;&nbsp;&nbsp;</td>"
                                                    strExcessiveEvents = strExcessiveEvents & "<td valign=""top"" style=""font-family: 'verdana','sans-serif'; font-size: 0.7em;""><strong>IP Address</strong></td>"
                                                    strExcessiveEvents = strExcessiveEvents & "<td valign=""top"">&nbsp;&nbsp;&nbsp;</td>"
                                                    strExcessiveEvents = strExcessiveEvents & "<td valign=""top"" style=""font-family: 'verdana','sans-serif'; font-size: 0.7em;""><strong>Activity</strong></td>"
                                                    strExcessiveEvents = strExcessiveEvents & "<td valign=""top"">&nbsp;&nbsp;&nbsp;</td>"
                                                    strExcessiveEvents = strExcessiveEvents & "<td valign=""top"" style=""font-family: 'verdana','sans-serif'; font-size: 0.7em;""><strong>Description</strong></td>"
                                                    strExcessiveEvents = strExcessiveEvents & "</tr>"

                                                    For Each row As DataRow In dtExcessiveEvents.Rows
                                                        ' The class-level CultureInfo value is the default.
                                                        ' A non-empty culture on the recipient admin's
                                                        ' record replaces it.
                                                        Dim DateFormat As DateTimeFormatInfo = New CultureInfo(CultureInfo, False).DateTimeFormat
                                                        If UserCultureInfo <> "" Then
                                                            DateFormat = New CultureInfo(UserCultureInfo, False).DateTimeFormat
                                                        End If

                                                        strExcessiveEvents = strExcessiveEvents & "<tr>"
                                                        ' The format string joins the culture's short date
                                                        ' and long time patterns. For example, en-US gives
                                                        ' M/d/yyyy h:mm:ss tt.
                                                        strExcessiveEvents = strExcessiveEvents & "<td valign=""top"" style=""font-family: 'verdana','sans-serif'; font-size: 0.7em;"">" & String.Format("{0:" + DateFormat.ShortDatePattern + " " + DateFormat.LongTimePattern + "}", CType(row("AuditDate"), DateTime)) & "</td>"
                                                        strExcessiveEvents = strExcessiveEvents & "<td valign=""top"">&nbsp;&nbsp;&nbsp;</td>"
                                                        ' Every text cell from the audit row is
                                                        ' HTML-encoded, because the values are placed into
                                                        ' an HTML body.
                                                        strExcessiveEvents = strExcessiveEvents & "<td valign=""top"" style=""font-family: 'verdana','sans-serif'; font-size: 0.7em;"">" & WebUtility.HtmlEncode(row("FirstName").ToString()) & "</td>"
                                                        strExcessiveEvents = strExcessiveEvents & "<td valign=""top"">&nbsp;&nbsp;&nbsp;</td>"
                                                        strExcessiveEvents = strExcessiveEvents & "<td valign=""top"" style=""font-family: 'verdana','sans-serif'; font-size: 0.7em;"">" & WebUtility.HtmlEncode(row("Surname").ToString()) & "</td>"
                                                        strExcessiveEvents = strExcessiveEvents & "<td valign=""top"">&nbsp;&nbsp;&nbsp;</td>"
                                                        strExcessiveEvents = strExcessiveEvents & "<td valign=""top"" style=""font-family: 'verdana','sans-serif'; font-size: 0.7em;"">" & WebUtility.HtmlEncode(row("IPAddress").ToString()) & "</td>"
                                                        strExcessiveEvents = strExcessiveEvents & "<td valign=""top"">&nbsp;&nbsp;&nbsp;</td>"
                                                        strExcessiveEvents = strExcessiveEvents & "<td valign=""top"" style=""font-family: 'verdana','sans-serif'; font-size: 0.7em;"">" & WebUtility.HtmlEncode(row("Activity").ToString()) & "</td>"
                                                        strExcessiveEvents = strExcessiveEvents & "<td valign=""top"">&nbsp;&nbsp;&nbsp;</td>"
                                                        strExcessiveEvents = strExcessiveEvents & "<td valign=""top"" style=""font-family: 'verdana','sans-serif'; font-size: 0.7em;"">" & WebUtility.HtmlEncode(row("Description").ToString()) & "</td>"
                                                        strExcessiveEvents = strExcessiveEvents & "</tr>"
                                                    Next

                                                    strExcessiveEvents = strExcessiveEvents & "</table>"
                                                End If

                                                ' An empty string means no rows were found, so the
                                                ' placeholder gets a short notice instead of an
                                                ' empty table.
                                                If strExcessiveEvents = "" Then
                                                    strExcessiveEvents = "<strong>No Excessive Activities reported.</strong>"
                                                End If

                                                ' The table (or the notice) fills the
                                                ' [AdditionalBodyText] placeholder in the template.
                                                EmailBody_ = Replace(EmailBody_, "[AdditionalBodyText]", strExcessiveEvents)

                                                mailMessage_.Subject = CStr(dr_("EmailSubject"))
                                                mailMessage_.Body = EmailBody_


                                                Dim strAuditDescription As String = ""
                                                ' The audit description is plain text, so the name
                                                ' and address are not HTML-encoded.
                                                strAuditDescription = "An email was sent to " & dr_NoPWIDs("FirstName").ToString() & " " & dr_NoPWIDs("Surname").ToString() + " (" + dr_NoPWIDs("EmailAddress").ToString() + ") of Type = '" & dr_("Category").ToString() & "'."
                                                ' The audit entry is written before Send. A send
                                                ' that throws still leaves this entry, and the
                                                ' exception then ends the whole report through the
                                                ' outer Catch.
                                                AddAuditing("Email Sent", strAuditDescription, 0, 0, "")

                                                SMTPClient_.Send(mailMessage_)
                                            End While
                                        End If

                                        ' These references are released after the admin loop. If
                                        ' another template row follows, a new client and message
                                        ' are created for it.
                                        mailMessage_ = Nothing
                                        SMTPClient_ = Nothing

                                        dr_NoPWIDs.Dispose()
                                        cmd_NoPWIDs.Dispose()
                                        connADs_NoPWIDs.Dispose()
                                    End Using

                                End While
                            End If

                            dr_.Dispose()
                            cmd_.Dispose()
                            End Using
                        End If
                    End While
                End If

                dr.Dispose()
                cmd.Dispose()
                conn.Dispose()
            End Using

        Catch ex As Exception
            ' Any failure in the query, template or send steps ends up here and is only logged.
            EventLog.WriteEntry("An error has occurred sending the Excessive Activities Report - " & ex.Message & "&stacktrace=" & ex.StackTrace, EventLogEntryType.Error)
        End Try
    End Sub


    ''' <summary>
    ''' Alerts admins that the AD sync was still running when its next scheduled start came around.
    ''' The message is fixed HTML, not a template, and no audit entry or blocked-notification check
    ''' is made.
    ''' </summary>
    Public Sub SendADSyncInProgressAlert()
        Dim strProxy As String = ""
        Dim CurrentDateTime As DateTime = Now()
        Dim SQL As String = ""
        Dim boolError As Boolean = False
        Dim strError As String = ""
        Dim strEventLogError As String = ""

        Try
            ' With no mail server configured, no client is built and nothing is sent.
            If strMailServer = "" Then
                Exit Try
            End If


            ' Unlike the report, this method configures the client once and uses it for every
            ' recipient.
            Dim SMTPClient_ As SmtpClient = New SmtpClient
            SMTPClient_.Timeout = 300000 	'5 mins
            SMTPClient_.Host = strMailServer
            SMTPClient_.Port = strMailServerPort
            If boolMailTLS = True Then
                SMTPClient_.EnableSsl = True
            End If

            'We will do our own email sending - either anonymously, or with specific credentials
            If boolMB_SendViaMB = CType("True", Boolean) Then
                If strMB_DomainName <> "" Then
                    SMTPClient_.UseDefaultCredentials = False
                    SMTPClient_.Credentials = New NetworkCredential(strMB_DomainName + "\" + strMB_UserName, strMB_Password)
                Else
                    SMTPClient_.UseDefaultCredentials = False
                    SMTPClient_.Credentials = New NetworkCredential(strMB_UserName, strMB_Password)
                End If
            End If

            SMTPClient_.DeliveryMethod = SmtpDeliveryMethod.Network

            Dim mailMessage_ As MailMessage = New MailMessage()

            Using conn As OleDbConnection = New OleDbConnection("Provider=SQLOLEDB;" + strDBConnectionString)
                conn.Open()

                ' get all local admins
                SQL = "SELECT UserAccounts.UserID, UserAccounts.FirstName, UserAccounts.Surname, UserAccounts.EmailAddress, UserAccounts.CultureInfo "
                SQL = SQL & "FROM [SecurityAdmins] "
                SQL = SQL & "INNER JOIN [UserAccounts] ON UserAccounts.UserID = SecurityAdmins.UserID "
                ' Only admins with the Role_SecurityGroups flag are included, both in the direct
                ' part and in the group-membership part of the UNION.
                SQL = SQL & "WHERE (UserAccounts.EmailAddress <> '') AND (UserAccounts.Enabled = 1) AND (SecurityAdmins.Role_SecurityGroups = 1) "
                SQL = SQL & "UNION "
                SQL = SQL & "SELECT UserAccounts.UserID, UserAccounts.FirstName, UserAccounts.Surname, UserAccounts.EmailAddress, UserAccounts.CultureInfo "
                SQL = SQL & "FROM [SecurityAdmins] "
                SQL = SQL & "INNER JOIN [SecurityGroups] ON SecurityAdmins.SecurityGroupID = SecurityGroups.SecurityGroupID "
                SQL = SQL & "INNER JOIN [SecurityGroupsMembership] ON SecurityGroups.SecurityGroupID = SecurityGroupsMembership.SecurityGroupID "
                SQL = SQL & "INNER JOIN [UserAccounts] ON UserAccounts.UserID = SecurityGroupsMembership.UserID "
                SQL = SQL & "WHERE (UserAccounts.EmailAddress <> '') AND (UserAccounts.Enabled = 1) AND (SecurityAdmins.Role_SecurityGroups = 1)"

                Dim cmd As OleDbCommand = New OleDbCommand(SQL, conn)
                Dim dr As OleDbDataReader = cmd.ExecuteReader

                If dr.HasRows Then
                    While dr.Read
                        ' The reused message has its recipients cleared so each admin gets a
                        ' separate email.
                        mailMessage_.To.Clear()
                        mailMessage_.IsBodyHtml = True
                        mailMessage_.To.Add(New MailAddress(dr("EmailAddress").ToString()))
                        mailMessage_.From = New MailAddress(strMB_SMTPAddress)

                        Dim strBody As String = ""

                        strBody = "<span style=""font-family: 'verdana','sans-serif'; font-size: 0.8em;"">"
                        ' Only the first name is encoded. The version and site URL are added to
                        ' the HTML as they are.
                        strBody = strBody & "Hi " & WebUtility.HtmlEncode(dr("FirstName").ToString()) & ",<br><br>"
                        strBody = strBody & "It appears the Active Directory synchronization process, executed by the Passwordstate Windows Service, was still running the next time the synchronization schedule was reached.<br><br>"
                        strBody = strBody & "This could indicate there is an issue in executing this process, which may need to be investigated - you can check the Application Event Log on your Passwordstate web server to see if there are any errors reported.<br><br>"
                        strBody = strBody & "It is recommended that you restart the Passwordstate Windows Service, which is non-disruptive to your Passwordstate users, to see if the issue reoccurs. If it does, please contact Example Software Ltd and report any errors found in the Application Event Log.<br><br><br>"
                        strBody = strBody & "Passwordstate [" & strVersion & "] - Secure Password Management.<br>"


                        strBody = strBody & strSiteURL

                        strBody = strBody & "</span>"

                        mailMessage_.Subject = "Passwordstate AD Sync Process Alert"
                        mailMessage_.Body = strBody

                        ' A send failure jumps to the Catch, so admins later in the result set
                        ' receive nothing.
                        SMTPClient_.Send(mailMessage_)
                    End While
                End If

                mailMessage_ = Nothing
                SMTPClient_ = Nothing
                dr.Dispose()
                cmd.Dispose()
                conn.Dispose()
            End Using

        Catch ex As Exception
            EventLog.WriteEntry("An error has occurred sending the SendADSyncInProgressAlert - " & ex.Message & "&stacktrace=" & ex.StackTrace, EventLogEntryType.Error)
        End Try
    End Sub


    ''' <summary>
    ''' Returns a user's individual events for the same window and activity types that the count
    ''' query uses. Unlike the count query, it does not exclude the three bulk report descriptions,
    ''' so the listed rows can outnumber the counted ones.
    ''' </summary>
    Public Function QueryExcessiveActivityEvents(ByVal UserID As String, ByVal CurrentDateTime As DateTime) As DataTable
        Dim SQL As String = ""
        Dim strSQL As String = ""
        Dim dsSecureString As DataView = Nothing
        Dim dt As New DataTable
        Dim strLeft As String = ""
        Dim strWhere As String = ""
        Dim strOrder As String = ""
        dt = New DataTable

        ' The schema is added before the Try, so callers always get these columns, even when the
        ' query fails and the table is empty.
        dt.Columns.Add("AuditID").DataType = GetType(Int32)
        dt.Columns.Add("AuditDate").DataType = GetType(DateTime)
        dt.Columns.Add("UserID")
        dt.Columns.Add("FirstName")
        dt.Columns.Add("Surname")
        dt.Columns.Add("Activity")
        dt.Columns.Add("Description")
        dt.Columns.Add("IPAddress")

        Try
            Using conn As OleDbConnection = New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
                conn.Open()
                strSQL = "SELECT Auditing.* "
                strSQL = strSQL & "FROM [Auditing] "
                strSQL = strSQL & "INNER JOIN [PasswordLists] ON PasswordLists.PasswordListID = Auditing.PasswordListID "
                ' The window is ExcessiveMinutes back from CurrentDateTime, computed the same way
                ' as in the report's count query. Rows are ordered by AuditID.
                strSQL = strSQL & "WHERE (PasswordLists.PrivatePasswordList = 0) AND (Auditing.UserID = ?) AND (Auditing.AuditDate >= DATEADD(n, -" & ExcessiveMinutes & ", ?)) AND (Auditing.Activity = 'Password Copied to Clipboard' or Auditing.Activity = 'Password Viewed' or Auditing.Activity = 'Passwords Exported') "
                strSQL = strSQL & "ORDER BY Auditing.AuditID"

                Dim cmd As OleDbCommand = New OleDbCommand(strSQL, conn)
                ' Parameters are bound in the order of the ? placeholders: user first, then date.
                ' A Nothing user ID is sent as an empty string.
                cmd.Parameters.AddWithValue("@UserID", If(UserID, ""))
                cmd.Parameters.AddWithValue("@AuditDate", CurrentDateTime)
                Dim dr As OleDbDataReader = cmd.ExecuteReader

                If dr.HasRows Then
                    While dr.Read
                        ' The values are given in the same order as the columns defined above, and
                        ' text fields are converted with ToString.
                        dt.Rows.Add(dr("AuditID"), dr("AuditDate"), dr("UserID").ToString(), dr("FirstName").ToString(), dr("Surname").ToString(), dr("Activity").ToString(), dr("Description").ToString(), dr("IPAddress").ToString())
                    End While
                End If

                ' AcceptChanges marks the loaded rows as unchanged, so the table carries no
                ' pending row states.
                dt.AcceptChanges()
                dr.Dispose()
                cmd.Dispose()
                conn.Dispose()
            End Using

        Catch ex As Exception
            ' On an error the table returns with whatever rows had been loaded before the failure.
            EventLog.WriteEntry("An error has occurred executing the call 'QueryExcessiveActivityEvents' - " & ex.Message & "&stacktrace=" & ex.StackTrace, EventLogEntryType.Error)
        End Try

        Return dt
    End Function



    ''' <summary>
    ''' Returns audit rows from the past day for either a user's accessible password lists or for
    ''' entries with no list. Email Sent activity is left out, and rows are newest first.
    ''' </summary>
    Public Function QueryAuditing(ByVal UserID As String, ByVal QueryType As String) As DataTable
        Dim SQL As String = ""
        Dim strSQL As String = ""
        Dim dsSecureString As DataView = Nothing
        Dim dt As New DataTable
        Dim strLeft As String = ""
        Dim strWhere As String = ""
        Dim strOrder As String = ""
        dt = New DataTable

        dt.Columns.Add("AuditID").DataType = GetType(Int32)
        dt.Columns.Add("AuditDate").DataType = GetType(DateTime)
        dt.Columns.Add("UserID")
        dt.Columns.Add("FirstName")
        dt.Columns.Add("Surname")
        dt.Columns.Add("Activity")
        dt.Columns.Add("Description")
        dt.Columns.Add("IPAddress")

        Try
            Using conn As OleDbConnection = New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
                conn.Open()

                ' For Password Lists, the filter becomes an OR of the lists the user holds 'A'
                ' permission on, and rows from the export-all report are excluded.
                If QueryType = "Password Lists" Then
                    strWhere = "WHERE ("
                    strWhere += BuildAuditingWhereClause(UserID)
                    strWhere += ") "
                    strWhere += "AND NOT (Description LIKE '%Export All Passwords Report%') "
                Else
                    ' For any other QueryType, only audit entries that have no password list are
                    ' returned.
                    strWhere = "WHERE (PasswordListID IS NULL) "
                End If

                ' Despite its name, strOrder holds the rest of the WHERE conditions. The window
                ' runs from one day before the database server's clock up to that same clock, not
                ' CurrentDateTime.
                strOrder += "AND (Activity <> 'Email Sent') AND ((AuditDate <= GetDate()) AND (AuditDate >= DATEADD(day, -1, GetDate()))) "

                strSQL = strWhere + strOrder

                SQL = "SELECT * "
                SQL = SQL & "FROM [Auditing] "
                SQL = SQL & strSQL
                SQL = SQL & "ORDER BY AuditDate DESC"

                Dim cmd As OleDbCommand = New OleDbCommand(SQL, conn)
                Dim dr As OleDbDataReader = cmd.ExecuteReader

                If dr.HasRows Then
                    While dr.Read
                        dt.Rows.Add(dr("AuditID"), dr("AuditDate"), dr("UserID").ToString(), dr("FirstName").ToString(), dr("Surname").ToString(), dr("Activity").ToString(), dr("Description").ToString(), dr("IPAddress").ToString())
                    End While
                End If

                dt.AcceptChanges()
                dr.Dispose()
                cmd.Dispose()
                conn.Dispose()
            End Using

        Catch ex As Exception
            EventLog.WriteEntry("An error has occurred executing the call 'QueryAuditing' - " & ex.Message & "&stacktrace=" & ex.StackTrace, EventLogEntryType.Error)
        End Try

        Return dt
    End Function


    ''' <summary>
    ''' Builds an OR of list IDs that the user has 'A' access to. For example, lists 3 and 7 give
    ''' (PasswordListID = 3) OR (PasswordListID = 7) with a trailing space.
    ''' </summary>
    Public Function BuildAuditingWhereClause(ByVal UserID As String) As String
        Dim SQL As String = ""
        Dim strSQL As String = ""
        Dim Ctr As Integer = 0
        Dim dt_PasswordListAccess As DataTable

        Try
            dt_PasswordListAccess = QueryPasswordListAccess(UserID)

            If dt_PasswordListAccess.Rows.Count > 0 Then
                For Each dr As DataRow In dt_PasswordListAccess.Rows
                    ' OR is added before every term except the first, so the expression never
                    ' starts with OR.
                    If Ctr > 0 Then
                        strSQL += "OR "
                    End If

                    ' The ID is concatenated directly into the SQL text. It comes from an Int32
                    ' column of the table that QueryPasswordListAccess returns.
                    strSQL += "(PasswordListID = " & dr("PasswordListID") & ") "

                    Ctr = Ctr + 1
                Next
            Else
                ' When the user has no qualifying lists, this single term keeps the clause that
                ' QueryAuditing wraps in parentheses from being empty.
                strSQL += "(PasswordListID = 0)"
            End If

            dt_PasswordListAccess.Dispose()

        Catch ex As Exception
            EventLog.WriteEntry("An error has occurred executing the call 'BuildAuditingWhereClause' - " & ex.Message & "&stacktrace=" & ex.StackTrace, EventLogEntryType.Error)
        End Try

        Return strSQL
    End Function

    ''' <summary>
    ''' Lists the distinct non-folder password lists where the user holds 'A' permission, either
    ''' directly on the list's ACL or through membership of a security group on that ACL. Results
    ''' are sorted by list name.
    ''' </summary>
    Public Function QueryPasswordListAccess(ByVal UserID As String) As DataTable
        Dim SQL As String = ""
        Dim dsSecureString As DataView = Nothing
        Dim dt As New DataTable

        Try
            dt.Columns.Add("PasswordListID").DataType = GetType(Int32)
            dt.Columns.Add("PasswordList")

            Using conn As OleDbConnection = New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
                conn.Open()

                ' DISTINCT collapses the repeated rows that appear when a user reaches the same
                ' list through both a direct ACL entry and one or more groups.
                SQL = "SELECT Distinct PasswordLists.PasswordListID, PasswordLists.PasswordList "
                SQL = SQL & "FROM [PasswordListsACL] "
                SQL = SQL & "INNER JOIN PasswordLists ON PasswordListsACL.PasswordListID = PasswordLists.PasswordListID "
                SQL = SQL & "LEFT OUTER JOIN SecurityGroupsMembership ON PasswordListsACL.SecurityGroupID = SecurityGroupsMembership.SecurityGroupID "
                SQL = SQL & "LEFT OUTER JOIN SecurityGroups ON SecurityGroups.SecurityGroupID = SecurityGroupsMembership.SecurityGroupID "
                SQL = SQL & "FULL OUTER JOIN TreeViewState ON TreeViewState.PasswordListID = PasswordLists.PasswordListID "
                SQL = SQL & "WHERE (Permissions = 'A') AND (PasswordLists.Folder = 0) AND ((PasswordListsACL.UserID = ?) OR (SecurityGroupsMembership.UserID = ?)) "
                SQL = SQL & "ORDER BY PasswordLists.PasswordList"

                Dim cmd As OleDbCommand = New OleDbCommand(SQL, conn)
                ' The statement has two positional ? placeholders, both for the user. OLE DB
                ' ignores the parameter names, so the value is added twice, once for each.
                cmd.Parameters.AddWithValue("UserID", UserID)
                cmd.Parameters.AddWithValue("UserID", UserID)
                Dim dr As OleDbDataReader = cmd.ExecuteReader

                If dr.HasRows Then
                    While dr.Read
                        dt.Rows.Add(dr("PasswordListID"), dr("PasswordList").ToString())
                    End While
                End If

                dt.AcceptChanges()
                dr.Dispose()
                cmd.Dispose()
                conn.Dispose()
            End Using

        Catch ex As Exception
            EventLog.WriteEntry("An error has occurred executing the call 'QueryPasswordListAccess' - " & ex.Message & "&stacktrace=" & ex.StackTrace, EventLogEntryType.Error)
        End Try

        ' On an error the table returns with its columns and any rows loaded before the failure.
        ' BuildAuditingWhereClause then treats an empty table as no access.
        Return dt
    End Function


End Class
