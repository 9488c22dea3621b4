' Records audit rows and delivers queued notification emails for the Windows service.
' SendAllQueuedEmails reads each queued email, joined to its recipient account, its template and
' an optional password list, into a DataTable. It then deletes the queue rows up to the highest ID
' it read and passes the table to two methods. SendEmail fills each template's placeholders and
' sends one SMTP message per row, writing an audit row through AddAuditing before each send.
' QueueGenericEmails groups rows by category and send time and hands each group to
' SendGenericMailboxEmails for the shared mailboxes set on the template. CommonDeleteRoutine is a
' standalone parameterised delete; errors are written to the event log.
Imports System
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.SQLite
Imports System.Data.SqlClient
Imports System.Linq
Imports System.Net
Imports System.Net.Mail
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Text
Imports System.DirectoryServices
Imports System.DirectoryServices.AccountManagement
Imports Moserware.Security.Cryptography
Imports System.Management.Automation
Imports System.Runtime.InteropServices
Imports System.Globalization

Partial Public Class PasswordstateService
    Inherits System.ServiceProcess.ServiceBase


    ''' <summary>
    ''' Deletes every row of strTable whose strFieldName column equals strFieldValue. Any exception
    ''' is logged to the event log, and the caller is not told whether a row was removed.
    ''' </summary>
    Public Sub CommonDeleteRoutine(strTable As String, strFieldName As String, strFieldValue As String)
        Dim i As Integer
        Dim strSQL As New StringBuilder()
        Dim strActionPerformed As String = ""

        Try
            Using conn As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
                ' Only the table name is bracket-quoted, with each "]" doubled, so a table called
                ' a]b becomes [a]]b]. The field name is inserted exactly as passed.
                strSQL.Append("DELETE FROM [" & Replace(strTable, "]", "]]") & "] WHERE (" & strFieldName & " = ?)")
                Dim cmd As New OleDbCommand(strSQL.ToString, conn)
                ' OleDb binds "?" markers by the order parameters are added, not by name, so the
                ' name given here is only a label.
                cmd.Parameters.AddWithValue(strFieldName, strFieldValue)
                conn.Open()

                i = cmd.ExecuteNonQuery
                cmd.Dispose()
                conn.Dispose()
            End Using
        Catch ex As Exception
            EventLog.WriteEntry("An error has occurred executing the call 'CommonDeleteRoutine' - " & ex.Message & "&stacktrace=" & ex.StackTrace, EventLogEntryType.Error)
        End Try

    End Sub


    ''' <summary>
    ''' Inserts one Auditing row attributed to a fixed service identity, stamped with the current
    ''' time and this machine's IPv4 address. Activity is cut to 50 characters and Description to
    ''' 1000 so they fit their columns. Zero IDs and an empty HostID are stored as NULL. Failures
    ''' inside the Try are logged, not thrown.
    ''' </summary>
    Public Sub AddAuditing(strActivity As String, strDescription As String, intPasswordListID As Integer, intPasswordID As Integer, HostID As String)
        Dim strSQL As New StringBuilder()
        Dim strActionPerformed As String = ""
        Dim i As Integer = 0
        Dim identity As Integer = 0
        Dim strWhichUserID As String = ""
        Dim AuditDate As Object = Now
        Dim PasswordListID As Object = Nothing
        Dim PasswordID As Object = Nothing

        Dim thisHostEntry As IPHostEntry = Dns.GetHostEntry(Dns.GetHostName())
        ' This runs before the Try. A host with no IPv4 address gives an empty IP address.
        Dim IPAddress As String = If(thisHostEntry.AddressList.FirstOrDefault(Function(ip) ip.AddressFamily = AddressFamily.InterNetwork)?.ToString, "")

        Try
            Using conn As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
                ' NOCOUNT suppresses the row-count message from the INSERT, so ExecuteScalar
                ' receives the SELECT @@IDENTITY value as its first result.
                strSQL.Append("SET NOCOUNT ON ")
                strSQL.Append("INSERT INTO [Auditing] (AuditDate, UserID, FirstName, Surname, Activity, Description, IPAddress, PasswordListID, PasswordID, Platform, HostID) ")
                strSQL.Append("VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?) ")
                strSQL.Append("SELECT @@IDENTITY ")
                strSQL.Append("SET NOCOUNT OFF")

                Dim cmd2 As New OleDbCommand(strSQL.ToString, conn)
                ' Values fill the eleven "?" markers strictly in the order they are added here.
                ' That order must match the column list above, or values land in the wrong
                ' columns.
                cmd2.Parameters.AddWithValue("AuditDate", AuditDate)
                cmd2.Parameters.AddWithValue("UserID", "WindowsService")
                cmd2.Parameters.AddWithValue("FirstName", "Windows Service")
                cmd2.Parameters.AddWithValue("Surname", "Account")
                cmd2.Parameters.AddWithValue("Activity", Left(strActivity, 50))
                cmd2.Parameters.AddWithValue("Description", Left(strDescription, 1000))
                cmd2.Parameters.AddWithValue("IPAddress", Left(IPAddress, 50))

                'These two parameters need Nothing/DBNull instead of Zero
                If intPasswordListID <> Nothing Then
                    PasswordListID = intPasswordListID
                Else
                    PasswordListID = DBNull.Value
                End If
                ' In Visual Basic, comparing an Integer with Nothing compares it with 0. A
                ' PasswordID of 0 therefore becomes NULL, and 57 stays 57; the same rule applies
                ' to PasswordListID above.
                If intPasswordID <> Nothing Then
                    PasswordID = intPasswordID
                Else
                    PasswordID = DBNull.Value
                End If

                cmd2.Parameters.AddWithValue("PasswordListID", PasswordListID)
                cmd2.Parameters.AddWithValue("PasswordID", PasswordID)
                cmd2.Parameters.AddWithValue("Platform", 3)

                ' A Nothing string also equals "" in Visual Basic, so both an empty and a missing
                ' HostID are stored as NULL.
                If HostID = "" Then
                    cmd2.Parameters.AddWithValue("HostID", DBNull.Value)
                Else
                    cmd2.Parameters.AddWithValue("HostID", HostID)
                End If

                conn.Open()
                identity = CLng(cmd2.ExecuteScalar())
                cmd2.Dispose()
                conn.Dispose()
            End Using
        Catch ex As Exception
            EventLog.WriteEntry("An error has occurred executing the call 'AddAuditing' - " & ex.Message & "&stacktrace=" & ex.StackTrace, EventLogEntryType.Error)
        End Try

    End Sub


    ''' <summary>
    ''' Drains the email queue in one pass: read, delete what was read, then send. Rows are copied
    ''' into the DataTable in the column order declared below, because Rows.Add fills columns by
    ''' position.
    ''' </summary>
    Public Sub SendAllQueuedEmails()
        Dim strSQL As New StringBuilder()
        Dim strActionPerformed As String = ""
        Dim i As Integer = 0
        Dim intQueuedEmailID As Integer = 0
        Dim p_QueuedEmailsDataTable As DataTable = New DataTable
        p_QueuedEmailsDataTable = New DataTable
        p_QueuedEmailsDataTable.Columns.Add("Category")
        p_QueuedEmailsDataTable.Columns.Add("ToEmailAddress")
        p_QueuedEmailsDataTable.Columns.Add("ToFirstName")
        p_QueuedEmailsDataTable.Columns.Add("PasswordList")
        p_QueuedEmailsDataTable.Columns.Add("PasswordTitle")
        p_QueuedEmailsDataTable.Columns.Add("PermissionType")
        p_QueuedEmailsDataTable.Columns.Add("AccessExpiresAt")
        p_QueuedEmailsDataTable.Columns.Add("AccessExpiresOnPasswordChange").DataType = GetType(Boolean)
        p_QueuedEmailsDataTable.Columns.Add("AdditionalBodyText")
        p_QueuedEmailsDataTable.Columns.Add("FromFirstName")
        p_QueuedEmailsDataTable.Columns.Add("FromSurname")
        p_QueuedEmailsDataTable.Columns.Add("EmailDate").DataType = GetType(Date)
        p_QueuedEmailsDataTable.Columns.Add("PasswordListID")
        p_QueuedEmailsDataTable.Columns.Add("PasswordID")
        p_QueuedEmailsDataTable.Columns.Add("ToUserID")
        p_QueuedEmailsDataTable.Columns.Add("ToSurname")
        p_QueuedEmailsDataTable.Columns.Add("EmailSubject")
        p_QueuedEmailsDataTable.Columns.Add("EmailBody")
        p_QueuedEmailsDataTable.Columns.Add("TreePath")

        Try
            Using conn As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
                conn.Open()
                strSQL.Append("SELECT QueuedEmail.QueuedEmailID, QueuedEmail.Category, QueuedEmail.ToEmailAddress, QueuedEmail.ToFirstName, QueuedEmail.PasswordList, QueuedEmail.PasswordTitle, QueuedEmail.PermissionType, QueuedEmail.AccessExpiresAt, QueuedEmail.AccessExpiresOnPasswordChange, ")
                ' Milliseconds are stripped from EmailDate, so 10:15:03.120 and 10:15:03.870 both
                ' become 10:15:03.000. QueueGenericEmails relies on this to treat emails queued in
                ' the same second as one batch.
                strSQL.Append("QueuedEmail.AdditionalBodyText, QueuedEmail.FromFirstName, QueuedEmail.FromSurname, DATEADD(ms, -DATEPART(ms, EmailDate), EmailDate) AS EmailDate, ")
                strSQL.Append("QueuedEmail.PasswordListID, QueuedEmail.PasswordID, QueuedEmail.ToUserID, UserAccounts.Surname As ToSurname, EmailTemplates.EmailSubject, EmailTemplates.EmailBody, PasswordLists.TreePath ")
                strSQL.Append("FROM [QueuedEmail] ")
                ' The inner joins drop queued rows with no matching user account or template. Such
                ' rows are not read, but they are still removed by the delete below if their ID is
                ' below the highest ID read.
                strSQL.Append("INNER JOIN [UserAccounts] ON UserAccounts.UserID = QueuedEmail.ToUserID ")
                strSQL.Append("INNER JOIN [EmailTemplates] ON EmailTemplates.Category = QueuedEmail.Category ")
                ' The outer join keeps emails that have no password list; their TreePath is
                ' DBNull, and ToString turns it into "".
                strSQL.Append("LEFT OUTER JOIN [PasswordLists] ON PasswordLists.PasswordListID = QueuedEmail.PasswordListID ")
                strSQL.Append("ORDER BY QueuedEmailID")
                Dim cmd As New OleDbCommand(strSQL.ToString, conn)
                Dim dr As OleDbDataReader = cmd.ExecuteReader()
                If dr.HasRows Then
                    Do While dr.Read
                        p_QueuedEmailsDataTable.Rows.Add(dr("Category"), dr("ToEmailAddress"), dr("ToFirstName"), dr("PasswordList"), dr("PasswordTitle"), dr("PermissionType"), dr("AccessExpiresAt"), dr("AccessExpiresOnPasswordChange"), dr("AdditionalBodyText"), dr("FromFirstName"), dr("FromSurname"), dr("EmailDate"), dr("PasswordListID"), dr("PasswordID"), dr("ToUserID"), dr("ToSurname"), dr("EmailSubject"), dr("EmailBody"), dr("TreePath").ToString())
                        ' Because of the ORDER BY, the last value left here is the highest
                        ' QueueEmailID read, and the delete below uses it as its cutoff.
                        intQueuedEmailID = dr("QueuedEmailID")
                    Loop
                    dr.Dispose()
                    cmd.Dispose()
                End If
            End Using
            If p_QueuedEmailsDataTable.Rows.Count > 0 Then
                Using conn As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
                    strSQL = New StringBuilder()
                    ' With IDs 4, 7 and 9 read, rows with ID 9 or less are deleted. A row queued
                    ' with a higher ID during this pass survives for the next call. The delete
                    ' runs before sending, so a failed send is not retried.
                    strSQL.Append("DELETE FROM [QueuedEmail] WHERE (QueuedEmailID <= " & intQueuedEmailID & ")")
                    Dim cmd As New OleDbCommand(strSQL.ToString, conn)
                    conn.Open()
                    i = cmd.ExecuteNonQuery
                    cmd.Dispose()
                    conn.Dispose()
                End Using
            End If

            ' Both consumers read the same table: individual messages go out first, then the
            ' shared-mailbox summaries.
            If p_QueuedEmailsDataTable.Rows.Count > 0 Then
                SendEmail(p_QueuedEmailsDataTable)
                QueueGenericEmails(p_QueuedEmailsDataTable)
            End If

            p_QueuedEmailsDataTable.Dispose()
            p_QueuedEmailsDataTable = Nothing

        Catch ex As Exception
            EventLog.WriteEntry("An error has occurred executing the call 'SendAllQueuedEmails' - " & ex.Message & "&stacktrace=" & ex.StackTrace, EventLogEntryType.Error)
        End Try

    End Sub


    ''' <summary>
    ''' Sends one HTML email per queued row, with a new SmtpClient for each row built from the
    ''' service's mail settings. The timeout is 300000 ms, five minutes. A failure on one row is
    ''' logged with its address, and the loop continues with the next row.
    ''' </summary>
    Public Sub SendEmail(QueuedEmails As DataTable)
        Dim strSQL As New StringBuilder()
        Dim strActionPerformed As String = ""
        Dim i As Integer = 0
        Dim strToEmailAddress As String = ""

        ' Each row has its own Try, so an error on one row is logged and the next row is tried.
        ' strToEmailAddress then still names the row that failed.
        For Each row As DataRow In QueuedEmails.Rows
            Try
                Dim smtpClient = New SmtpClient()
                smtpClient.Timeout = 300000
                smtpClient.Host = strMailServer
                smtpClient.Port = strMailServerPort

                If boolMailTLS = True Then
                    smtpClient.EnableSsl = True
                Else
                    ' Do nothing
                End If

                If boolMB_SendViaMB = "True" Then
                    If strMB_DomainName <> "" Then
                        smtpClient.UseDefaultCredentials = False
                        smtpClient.Credentials = New Net.NetworkCredential(strMB_DomainName & "\" & strMB_UserName, strMB_Password)
                    Else
                        smtpClient.UseDefaultCredentials = False
                        smtpClient.Credentials = New Net.NetworkCredential(strMB_UserName, strMB_Password)
                    End If
                Else
                End If
                smtpClient.DeliveryMethod = SmtpDeliveryMethod.Network

                Dim msg As MailMessage = New MailMessage
                Dim strTempEmailBody As String = row("EmailBody").ToString
                Dim strFromEmailAddress As String = ""
                ' Row values are HTML-encoded because the body is sent as HTML. SiteURL, Version
                ' and AdditionalBodyText (HTML that the service builds) are inserted as they stand.
                strTempEmailBody = Replace(strTempEmailBody, "[ToFirstName]", WebUtility.HtmlEncode(row("ToFirstName").ToString))
                strTempEmailBody = Replace(strTempEmailBody, "[FromFirstName]", WebUtility.HtmlEncode(row("FromFirstName").ToString))
                strTempEmailBody = Replace(strTempEmailBody, "[FromSurname]", WebUtility.HtmlEncode(row("FromSurname").ToString))
                strTempEmailBody = Replace(strTempEmailBody, "[SiteURL]", strSiteURL)
                strTempEmailBody = Replace(strTempEmailBody, "[PermissionType]", WebUtility.HtmlEncode(row("PermissionType").ToString))

                'Need to deal with multiple data hierarchy
                Dim strPasswordListname As String = WebUtility.HtmlEncode(row("PasswordList").ToString)
                ' A non-"0" ID turns the list name into a link. A NULL ID gives "", which is not
                ' "0", so it also takes this path.
                If row("PasswordListID").ToString <> "0" Then
                    Dim strTreePath As String = ""
                    ' A tree path of \Finance\Team becomes "\Finance\Team\" followed by the linked
                    ' list name. A root path of "\" is used as is, so no double backslash appears.
                    If row("TreePath").ToString <> "\" Then
                        strTreePath = row("TreePath").ToString & "\"
                    Else
                        strTreePath = row("TreePath").ToString
                    End If
                    strPasswordListname = WebUtility.HtmlEncode(strTreePath) & "<a href='" & strSiteURL & "/plid=" & WebUtility.HtmlEncode(row("PasswordListID").ToString) & "' title=" & Chr(34) & Chr(34) & ">" & WebUtility.HtmlEncode(row("PasswordList").ToString) & "</a> "
                End If
                strTempEmailBody = Replace(strTempEmailBody, "[PasswordList]", strPasswordListname)

                Dim strPasswordTitle As String = WebUtility.HtmlEncode(row("PasswordTitle").ToString)
                ' As with the list, a PasswordID other than "0" replaces the plain encoded title
                ' with a link to "/pid=" plus the ID under the site URL.
                If row("PasswordID").ToString <> "0" Then
                    strPasswordTitle = "<a href='" & strSiteURL & "/pid=" & WebUtility.HtmlEncode(row("PasswordID").ToString) & "' title=" & Chr(34) & Chr(34) & ">" & WebUtility.HtmlEncode(row("PasswordTitle").ToString) & "</a>"
                End If
                strTempEmailBody = Replace(strTempEmailBody, "[Password]", strPasswordTitle)

                strTempEmailBody = Replace(strTempEmailBody, "[Version]", strVersion)
                strTempEmailBody = Replace(strTempEmailBody, "[UserName]", WebUtility.HtmlEncode(row("FromFirstName").ToString & " " & row("FromSurname").ToString))
                strTempEmailBody = Replace(strTempEmailBody, "[AdditionalBodyText]", row("AdditionalBodyText").ToString)

                Dim strAccessExpiresAt As String = ""
                ' The expiry date uses the service CultureInfo setting, or UserCultureInfo when
                ' that is set, joining its short date and long time patterns; for en-US this gives
                ' "M/d/yyyy h:mm:ss tt". With no date, the text is "No Expiry Set", or "On Next
                ' Password Change." when the flag is on.
                If row("AccessExpiresAt").ToString <> "" Then
                    Dim DateTimeFormat As DateTimeFormatInfo = New CultureInfo(CultureInfo, False).DateTimeFormat

                    ' Get a specific DateTimeFormatInfo from CultureInfo
                    If UserCultureInfo <> "" Then
                        DateTimeFormat = New CultureInfo(UserCultureInfo, False).DateTimeFormat
                    End If

                    strAccessExpiresAt = String.Format("{0:" & DateTimeFormat.ShortDatePattern & " " & DateTimeFormat.LongTimePattern & "}", CDate(row("AccessExpiresAt").ToString))

                    If row("AccessExpiresOnPasswordChange").ToString = "True" Then
                        strAccessExpiresAt = strAccessExpiresAt & " and/or On Next Password Change."
                    End If
                Else
                    strAccessExpiresAt = "No Expiry Set"
                    ' The row text "True" or "False" is converted to Boolean here by Visual
                    ' Basic's implicit conversion.
                    If row("AccessExpiresOnPasswordChange").ToString Then
                        strAccessExpiresAt = "On Next Password Change."
                    End If
                End If

                strTempEmailBody = Replace(strTempEmailBody, "[ExpiresAt]", strAccessExpiresAt)

                If boolFormsBasedAuthentication Then
                    strTempEmailBody = Replace(strTempEmailBody, "[AuthenticationMethod]", "Forms Based")
                Else
                    If row("ToUserID").ToString.Contains("\") Then
                        strTempEmailBody = Replace(strTempEmailBody, "[AuthenticationMethod]", "Active Directory")
                    Else
                        If row("ToUserID").ToString <> "" Then
                            strTempEmailBody = Replace(strTempEmailBody, "[AuthenticationMethod]", "Local Login")
                        End If
                    End If
                End If

                strTempEmailBody = Replace(strTempEmailBody, "[ToUserID]", WebUtility.HtmlEncode(row("ToUserID").ToString))

                ' Now send the email
                msg.[To].Clear()
                msg.IsBodyHtml = True
                strFromEmailAddress = strMB_SMTPAddress
                strToEmailAddress = row("ToEmailAddress").ToString
                msg.[To].Add(New System.Net.Mail.MailAddress(strToEmailAddress))
                msg.From = New System.Net.Mail.MailAddress(strFromEmailAddress)
                msg.Subject = row("EmailSubject").ToString
                msg.Body = strTempEmailBody

                Dim strMailItems As String = ""
                If row("ToFirstName").ToString <> "" Then
                    strMailItems = "An email was sent to " & row("ToFirstName").ToString & " " & row("ToSurname").ToString & " (" & row("ToEmailAddress").ToString & ") of Type = '" & row("Category").ToString & "'."
                Else
                    strMailItems = "An email was sent to " & row("ToEmailAddress").ToString & " of Type = '" & row("Category").ToString & "'."
                End If

                If row("PasswordList").ToString <> "" Then
                    strMailItems = strMailItems & " Password List = " & row("PasswordList").ToString & "."
                Else
                    strMailItems = strMailItems & " Password List = NA."
                End If

                If row("PasswordTitle").ToString <> "" Then
                    strMailItems = strMailItems & " Password = " & row("PasswordTitle").ToString & "."
                Else
                    strMailItems = strMailItems & " Password = NA."
                End If

                ' The audit row is written before Send, so it exists even if sending then fails.
                ' The IDs are passed as 0 so they are stored as NULL.
                AddAuditing("Email Sent", strMailItems, 0, 0, "")

                ' The Finally disposes the message and client whether Send succeeds or throws. A
                ' send exception then reaches the row's outer Catch.
                Try
                    smtpClient.Send(msg)
                Finally
                    msg.Dispose()
                    smtpClient.Dispose()
                End Try
                smtpClient = Nothing
                i = i + 1
            Catch ex As Exception
                ' The "mailbox unavailable" case is recognised by the SMTP error text alone,
                ' case-insensitively, and gets a shorter log entry without a stack trace.
                If ex.Message.ToString.ToLower.Contains("mailbox unavailable") Then
                    EventLog.WriteEntry("An error has occurred executing the call 'SendEmail'. It appears the mailbox " & strToEmailAddress & " is unavailable, or no longer exists.", EventLogEntryType.Error)
                Else
                    EventLog.WriteEntry("An error has occurred executing the call 'SendEmail' - " & ex.Message & "&stacktrace=" & ex.StackTrace & ", To Email Address was: " & strToEmailAddress, EventLogEntryType.Error)
                End If
            End Try
        Next

    End Sub


    ''' <summary>
    ''' Sends one summary per batch to the generic mailboxes configured on each email template. A
    ''' batch is a run of consecutive rows that share a Category and an EmailDate. Only the first
    ''' row of a batch is stored as the template source, and each recipient is added as a line in
    ''' strToEmailAddresses.
    ''' </summary>
    Public Sub QueueGenericEmails(QueuedEmails As DataTable)
        Dim strSQL As New StringBuilder()
        Dim strActionPerformed As String = ""
        Dim i As Integer = 0

        Dim p_GenericEmailsDataTable As DataTable = New DataTable
        p_GenericEmailsDataTable = New DataTable
        p_GenericEmailsDataTable.Columns.Add("Category")
        p_GenericEmailsDataTable.Columns.Add("ToEmailAddress")
        p_GenericEmailsDataTable.Columns.Add("ToFirstName")
        p_GenericEmailsDataTable.Columns.Add("PasswordList")
        p_GenericEmailsDataTable.Columns.Add("PasswordTitle")
        p_GenericEmailsDataTable.Columns.Add("PermissionType")
        p_GenericEmailsDataTable.Columns.Add("AccessExpiresAt")
        p_GenericEmailsDataTable.Columns.Add("AccessExpiresOnPasswordChange").DataType = GetType(Boolean)
        p_GenericEmailsDataTable.Columns.Add("AdditionalBodyText")
        p_GenericEmailsDataTable.Columns.Add("FromFirstName")
        p_GenericEmailsDataTable.Columns.Add("FromSurname")
        p_GenericEmailsDataTable.Columns.Add("EmailDate").DataType = GetType(Date)
        p_GenericEmailsDataTable.Columns.Add("PasswordListID")
        p_GenericEmailsDataTable.Columns.Add("PasswordID")
        p_GenericEmailsDataTable.Columns.Add("ToUserID")
        p_GenericEmailsDataTable.Columns.Add("ToSurname")
        p_GenericEmailsDataTable.Columns.Add("EmailSubject")
        p_GenericEmailsDataTable.Columns.Add("EmailBody")
        p_GenericEmailsDataTable.Columns.Add("GenericMailBoxes")
        p_GenericEmailsDataTable.Columns.Add("TreePath")

        Dim p_GenericMailBoxesDataTable As DataTable = New DataTable
        p_GenericMailBoxesDataTable = New DataTable
        p_GenericMailBoxesDataTable.Columns.Add("Category")
        p_GenericMailBoxesDataTable.Columns.Add("GenericMailboxes")

        ' This lookup runs outside the Try below, so a database error here goes to the caller.
        ' SendAllQueuedEmails catches it there.
        Using conn As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
            Dim cmd As New OleDbCommand(strSQL.ToString, conn)
            conn.Open()

            strSQL.Append("SELECT Category, GenericMailboxes ")
            strSQL.Append("FROM [EmailTemplates] ")
            strSQL.Append("WHERE (GenericMailboxes <> '')")
            cmd = New OleDbCommand(strSQL.ToString, conn)
            Dim dr As OleDbDataReader = cmd.ExecuteReader()
            If dr.HasRows Then
                Do While dr.Read
                    p_GenericMailBoxesDataTable.Rows.Add(dr("Category"), dr("GenericMailboxes"))
                Loop
            End If
            dr.Dispose()
            cmd.Dispose()
        End Using

        Dim strToEmailAddresses As String = ""

        Try

            If p_GenericMailBoxesDataTable.Rows.Count > 0 Then

                For Each row As DataRow In QueuedEmails.Rows
                    Dim GenericMailBoxes = CheckIfGenericMailboxExists(p_GenericMailBoxesDataTable, row("Category").ToString)

                    If GenericMailBoxes <> "" Then
                        ' Take rows A@10:15:03, A@10:15:03 and B@10:15:03. The first starts batch
                        ' A, and the second only adds a line to it. The third sends A with two
                        ' lines and starts B, and B is sent after the loop. The table holds one
                        ' batch at a time, so a key that reappears later forms a new batch.
                        If GenericEmailAlreadyStored(p_GenericEmailsDataTable, row("Category").ToString, row("EmailDate").ToString) Then
                            ' Each recipient line has the form "* First Surname - address
                            ' (UserID)<br>". It is HTML-encoded as a whole, and only the trailing
                            ' <br> stays raw markup.
                            strToEmailAddresses = strToEmailAddresses & "* " & WebUtility.HtmlEncode(row("ToFirstName").ToString & " " & row("ToSurname").ToString & " - " & row("ToEmailAddress").ToString & " (" & row("ToUserID").ToString & ")") & "<br>"
                        Else
                            If p_GenericEmailsDataTable.Rows.Count > 0 Then
                                SendGenericMailboxEmails(p_GenericEmailsDataTable, strToEmailAddresses)
                                p_GenericEmailsDataTable.Rows.Clear()
                                p_GenericEmailsDataTable.AcceptChanges()
                            End If
                            strToEmailAddresses = "* " & WebUtility.HtmlEncode(row("ToFirstName").ToString & " " & row("ToSurname").ToString & " - " & row("ToEmailAddress").ToString & " (" & row("ToUserID").ToString & ")") & "<br>"
                            ' The new row is stored together with the category's mailbox list, in
                            ' the same column order as the table defined above.
                            p_GenericEmailsDataTable.Rows.Add(row("Category"), row("ToEmailAddress"), row("ToFirstName"), row("PasswordList"), row("PasswordTitle"), row("PermissionType"), row("AccessExpiresAt"), row("AccessExpiresOnPasswordChange"), row("AdditionalBodyText"), row("FromFirstName"), row("FromSurname"), row("EmailDate"), row("PasswordListID"), row("PasswordID"), row("ToUserID"), row("ToSurname"), row("EmailSubject"), row("EmailBody"), GenericMailBoxes, row("TreePath").ToString)
                            p_GenericEmailsDataTable.AcceptChanges()
                        End If
                    End If
                Next

                ' Check for stored emails in the last Category to send emails for
                If p_GenericEmailsDataTable.Rows.Count > 0 Then
                    SendGenericMailboxEmails(p_GenericEmailsDataTable, strToEmailAddresses)
                End If
            End If

            p_GenericEmailsDataTable.Dispose()
            p_GenericMailBoxesDataTable.Dispose()

        Catch ex As Exception
            EventLog.WriteEntry("An error has occurred executing the call 'SendEmail' - " & ex.Message & "&stacktrace=" & ex.StackTrace, EventLogEntryType.Error)
        End Try

    End Sub


    ''' <summary>
    ''' Scans every stored row and returns True if any row has both this Category and this
    ''' EmailDate; an empty table gives False. The items are Objects, so = is Visual Basic's
    ''' late-bound comparison against the passed strings.
    ''' </summary>
    Public Function GenericEmailAlreadyStored(GenericEmailsDataTable As System.Data.DataTable, Category As String, EmailDate As String) As Boolean
        Dim blnExists As Boolean = False
        For intCount As Integer = GenericEmailsDataTable.Rows.Count - 1 To 0 Step -1
            If GenericEmailsDataTable.Rows(intCount).Item("Category") = Category And GenericEmailsDataTable.Rows(intCount).Item("EmailDate") = EmailDate Then
                blnExists = True
            End If
        Next
        Return blnExists
    End Function


    ''' <summary>
    ''' Returns the GenericMailboxes text of the last row whose Category matches, or "" if none
    ''' matches. The query is deferred and only runs when the For Each below enumerates it.
    ''' </summary>
    Public Function CheckIfGenericMailboxExists(GenericEmailsDataTable As System.Data.DataTable, Category As String) As String
        ' Using an "Anonymous (Lambda) Functions" as per 13. here - https://www.codeproject.com/Articles/13150/Working-with-NET-DataTables#20
        Dim MailboxResult = From r As System.Data.DataRow In GenericEmailsDataTable
                            Where r("Category").ToString = Category

        Dim GenericMailBoxes As String = ""
        For Each row In MailboxResult
            GenericMailBoxes = row("GenericMailboxes").ToString
        Next

        If MailboxResult IsNot Nothing Then
            MailboxResult = Nothing
        End If

        Return GenericMailBoxes
    End Function


End Class
