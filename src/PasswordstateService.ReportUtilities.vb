' Builds and delivers scheduled report output for the service. The three *_Admin functions each
' query the database over OLE DB into a DataTable. ConvertDataTableToHTML, or DataTableToCSV with
' CleanCSVString applied to each field, turns that table into text. SendHTMLReport embeds that
' text in a mail body, and SendCSVReport attaches it as a .csv file. CheckSecurityAdminRole
' decides from SecurityAdmins rows whether a user may run a report type, and
' ClearExecuteReportAtValue nulls a report's ExecuteReportAt column. All of them share the
' class-level connection string and mail settings; the mail, role-check and report-query methods
' catch and log their own errors, while ClearExecuteReportAtValue lets them propagate.
Imports System.IO
Imports System.Text
Imports System.Net.Mail
Imports System.Net
Imports System.Text.Encoding


Partial Public Class PasswordstateService
    Inherits System.ServiceProcess.ServiceBase


#Region "Utility / Reporting Methods"

    ''' <summary>
    ''' Sets ExecuteReportAt to NULL on the Reports row with this ReportID. It has no Try, so a
    ''' connection or SQL failure propagates to the caller, and an unknown ReportID simply updates
    ''' zero rows.
    ''' </summary>
    Public Sub ClearExecuteReportAtValue(ByVal ReportID As String)
        Dim SQL As String = ""
        Dim intRecordsAffected As Integer = 0

        Using objConnection As New System.Data.OleDb.OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
            ' OLE DB binds ? markers by position, so the two parameters below must be added in
            ' this order: the value first, then ReportID.
            SQL = "UPDATE [Reports] SET ExecuteReportAt = ? WHERE ReportID = ?"

            Dim objECommand As New System.Data.OleDb.OleDbCommand(SQL, objConnection)
            objECommand.Parameters.AddWithValue("ExecuteReportAt", DBNull.Value)
            objECommand.Parameters.AddWithValue("ReportID", ReportID)
            objConnection.Open()
            intRecordsAffected = objECommand.ExecuteNonQuery()
            objConnection.Close()
            objECommand.Dispose()
            objConnection.Dispose()
        End Using

    End Sub

    ''' <summary>
    ''' Renders the column names and every cell as an inline-styled HTML table for an email body,
    ''' HTML-encoding all text. Output size is capped by MaxReportSize, measured in kilobytes.
    ''' </summary>
    Public Function ConvertDataTableToHTML(ByVal dt As DataTable) As String
        Dim boolSizeReached As Boolean = False
        Dim html As String = "<table style='font-size: 10pt; font-family: verdana; border-width: 0 0 1px 1px; border-spacing: 0; border-collapse: collapse; border-style: solid; border-color: #ebebeb;'>"

        'add header row
        html &= "<tr>"
        For i As Integer = 0 To dt.Columns.Count - 1
            ' Header cells use BaseColor as background with white text, and column names are
            ' encoded the same way as data.
            html &= "<td style='background-color: " & BaseColor & "; color: #ffffff; margin: 0; padding: 4px; border-width: 1px 1px 0 0; border-style: solid; vertical-align: top; border-color: #ebebeb;'>" & WebUtility.HtmlEncode(dt.Columns(i).ColumnName) & "</td>"
        Next
        html &= "</tr>"

        'add rows
        For i As Integer = 0 To dt.Rows.Count - 1
            html &= "<tr>"
            For j As Integer = 0 To dt.Columns.Count - 1
                ' Each cell goes through ToString, so a DBNull prints as empty.
                ' WebUtility.HtmlEncode turns characters such as < and & into entities, so cell
                ' content cannot add markup.
                html &= "<td style='margin: 0; padding: 4px; border-width: 1px 1px 0 0; border-style: solid; vertical-align: top; border-color: #ebebeb;'>" & WebUtility.HtmlEncode(dt.Rows(i)(j).ToString()) & "</td>"
            Next
            html &= "</tr>"

            ' The size check runs after each full row, so the row that crosses the limit is kept
            ' and the table can exceed the cap by one row. For example, MaxReportSize 500 gives a
            ' limit of 512000 bytes; if the HTML is at 511900 bytes and the next row adds 300,
            ' that row is included and the loop then stops.
            If (ASCIIEncoding.ASCII.GetByteCount(html) > MaxReportSize * 1024) Then
                boolSizeReached = True
                ' Setting the counter to the row count makes the For loop's next test fail, so the
                ' loop ends without Exit For and the closing tag is still appended below.
                i = dt.Rows.Count
            End If
        Next

        html &= "</table>"

        ' The truncation notice goes in a separate second table, so the data table above stays
        ' well formed.
        If boolSizeReached Then
            html &= "<table style='font-size: 10pt; font-family: verdana; border-width: 0 0 1px 1px; border-spacing: 0; border-collapse: collapse; border-style: solid; border-color: #ebebeb;'>"
            html &= "<tr>"
            html &= "<td style='color: #CC0033; margin: 0; padding: 4px; border-width: 1px 1px 0 0; border-style: solid; vertical-align: top; border-color: #ebebeb;'>The maximum allowed size of the report has been reached, resulting in the report being truncated. Please consider using the CSV attachment option instead. <br><br>The Maximum Report Size value can also be modified on the screen Administration -> System Settings -> Miscellaneous Tab, if needed.</td>"
            html &= "</tr>"
            html &= "</table>"
        End If

        Return html
    End Function

    ''' <summary>
    ''' Returns "SecurityAdmins:Allowed", for example "True:False". The first part is False only
    ''' when the user has no SecurityAdmins row, either direct or through a security group. The
    ''' second part says whether the report type may be run. If an exception occurs, it is logged
    ''' and the report type is denied.
    ''' </summary>
    Public Function CheckSecurityAdminRole(ByVal ReportType As String, ByVal UserID As String) As String
        ' Both flags start as "True", and only the branches below turn them to "False".
        Dim ReportTypeAllowed As String = "True"
        Dim Security_Admins As String = "True"

        Try
            Using objConnection As New System.Data.OleDb.OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
                objConnection.Open()

                Dim SQL As String = "SELECT SecurityAdmins.* "
                SQL &= "FROM [SecurityAdmins] "
                SQL &= "WHERE (SecurityAdmins.UserID IS NOT NULL) AND (SecurityAdmins.UserID = ?) "
                SQL &= "UNION ALL "
                SQL &= "SELECT SecurityAdmins.* "
                SQL &= "FROM [SecurityAdmins] "
                SQL &= "INNER JOIN [SecurityGroups] ON SecurityAdmins.SecurityGroupID = SecurityGroups.SecurityGroupID "
                SQL &= "INNER JOIN [SecurityGroupsMembership] ON SecurityGroups.SecurityGroupID = SecurityGroupsMembership.SecurityGroupID "
                SQL &= "WHERE (SecurityGroupsMembership.UserID = ?)"
                Dim objECommand As New System.Data.OleDb.OleDbCommand(SQL, objConnection)
                ' The same UserID is added twice because each ? in the UNION query is bound by
                ' position: one for direct entries and one for group membership.
                objECommand.Parameters.AddWithValue("@UserID", UserID)
                objECommand.Parameters.AddWithValue("@UserID", UserID)
                Dim objEReader As System.Data.OleDb.OleDbDataReader = objECommand.ExecuteReader()

                ' A user may match several rows, a direct entry plus one per group. Any row that
                ' lacks the needed role sets the result to False, and no later row sets it back,
                ' so the strictest row wins. For example, report type 3 is denied when a direct
                ' row has Role_Reporting True and a group row has it False.
                If objEReader.HasRows Then
                    While objEReader.Read()
                        ' Types 0, 1 and 13 need no role. Type 2 needs Role_Auditing, and types 3
                        ' to 10 and 14 need Role_Reporting. Any other type code stays allowed when
                        ' rows exist.
                        If ReportType = "0" Or ReportType = "1" Or ReportType = "13" Then
                            ReportTypeAllowed = "True"
                        End If

                        If ReportType = "2" And objEReader("Role_Auditing") = False Then
                            ReportTypeAllowed = "False"
                        End If

                        If (ReportType = "3" Or ReportType = "4" Or ReportType = "5" Or ReportType = "6" Or ReportType = "7" Or ReportType = "8" Or ReportType = "9" Or ReportType = "10" Or ReportType = "14") And objEReader("Role_Reporting") = False Then
                            ReportTypeAllowed = "False"
                        End If
                    End While
                Else
                    ' Without any SecurityAdmins row, only types 0, 1 and 13 are allowed, and the
                    ' first part of the result becomes "False".
                    If ReportType = "0" Or ReportType = "1" Or ReportType = "13" Then
                        ReportTypeAllowed = "True"
                    Else
                        ReportTypeAllowed = "False"
                    End If

                    Security_Admins = "False"
                End If

                'Clean Up
                objEReader.Dispose()
                objECommand.Dispose()
            End Using
        Catch ex As Exception
            ' On failure the first part keeps whatever value it had reached, so a caller can get
            ' "True:False" even if the lookup never finished.
            EventLog.WriteEntry("An error has occurred executing the call 'HasSecurityAdminRole' - " & ex.Message & "&stacktrace=" & ex.StackTrace, EventLogEntryType.Error)
            ReportTypeAllowed = "False"
        End Try

        Return Security_Admins & ":" & ReportTypeAllowed

    End Function

    ''' <summary>
    ''' Mails ReportingData as inline HTML to one recipient plus optional comma-separated CC
    ''' addresses. Nothing is sent when strMailServer is empty, and any failure is only logged, so
    ''' the caller cannot tell whether the message went out.
    ''' </summary>
    Public Sub SendHTMLReport(ByVal ReportName As String, ByVal Description As String, ByVal CCEmailAddresses As String, ByVal FileName As String, ByVal AppendDate As Boolean, ByVal ReportingData As String, ByVal ToEmailAddress As String, ByVal ToFirstName As String)
        Try
            'Send Email Code
            If Not strMailServer = "" Then
                Using smtpClient As New Mail.SmtpClient()
                ' Timeout is in milliseconds, so 300000 is five minutes, which allows time for
                ' large report bodies.
                smtpClient.Timeout = 300000
                smtpClient.Host = strMailServer
                smtpClient.Port = strMailServerPort
                If boolMailTLS Then
                    smtpClient.EnableSsl = True
                End If

                If boolMB_SendViaMB = True Then
                    If Not strMB_DomainName = "" Then
                        smtpClient.UseDefaultCredentials = False
                        smtpClient.Credentials = New NetworkCredential(strMB_DomainName & "\" & strMB_UserName, strMB_Password)
                    Else
                        smtpClient.UseDefaultCredentials = False
                        smtpClient.Credentials = New NetworkCredential(strMB_UserName, strMB_Password)
                    End If
                End If
                smtpClient.DeliveryMethod = SmtpDeliveryMethod.Network

                ' create HTML email structure.
                Using mailMSG As New Mail.MailMessage()
                Dim mailBody As String = ""

                ' The body opens with the greeting, report name and description, then the report
                ' HTML, then a footer with strVersion and strSiteURL.
                mailBody = "<html><body><span style=""font-size: 10pt; font-family: verdana;"">Hi " & ToFirstName & ",<br /><br />"
                mailBody += "Below is the detail for the following scheduled report:<br /><br />"
                mailBody += "<strong>Report Name</strong>: " & ReportName & "<br />"
                mailBody += "<strong>Description</strong>: " & Description & "<br /><br />"

                ReportingData = ReportingData.Replace("""", """""")
                mailBody += ReportingData & "<br /><br />"

                mailBody += "If you no longer wish to receive this report, you can disable or delete it from the 'Scheduled Reports' screen within Passwordstate.<br /><br /><br />"
                mailBody += "Passwordstate&nbsp;<span style=""font-family: verdana; font-size: 13px;"">" & strVersion & "</span><span style=""font-size: 13px;"">&nbsp;- Secure Password Management.<br />"
                mailBody += strSiteURL & "</span></span></body></html>"

                mailMSG.To.Clear()
                mailMSG.IsBodyHtml = True
                ' UTF-8 body encoding lets non-ASCII characters in names and report cells survive
                ' transport.
                mailMSG.BodyEncoding = Encoding.UTF8

                mailMSG.To.Add(New Mail.MailAddress(ToEmailAddress))
                If Not CCEmailAddresses = "" Then
                    ' Each comma-separated entry becomes a MailAddress. An entry it cannot parse
                    ' throws, the Catch logs it, and no message is sent at all.
                    Dim arrCCEmailAddresses As String() = CCEmailAddresses.Split(",")

                    For i As Integer = 0 To arrCCEmailAddresses.Count - 1
                        mailMSG.CC.Add(New Mail.MailAddress(arrCCEmailAddresses(i).ToString))
                    Next
                End If

                ' The sender is always strMB_SMTPAddress, and the subject is the report name.
                mailMSG.From = New Mail.MailAddress(strMB_SMTPAddress)
                mailMSG.Subject = ReportName
                mailMSG.Body = mailBody

                'send the message
                smtpClient.Send(mailMSG)
                End Using
                End Using
            End If
        Catch ex As Exception
            EventLog.WriteEntry("An error has occurred executing the call 'SendHTMLReport' - " & ex.Message & "&stacktrace=" & ex.StackTrace, EventLogEntryType.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Uses the same mail setup as SendHTMLReport, but ReportingData, normally text from
    ''' DataTableToCSV, is attached as a .csv file and the body only describes the report. Nothing
    ''' is sent when strMailServer is empty, and failures are only logged.
    ''' </summary>
    Public Sub SendCSVReport(ByVal ReportName As String, ByVal Description As String, ByVal CCEmailAddresses As String, ByVal FileName As String, ByVal AppendDate As Boolean, ByVal ReportingData As String, ByVal ToEmailAddress As String, ByVal ToFirstName As String)
        Try
            If Not strMailServer = "" Then
                Using stream As New MemoryStream()
                    ' The CSV text is written to memory as UTF-8 bytes. The stream has to stay
                    ' open until Send completes, and the enclosing Using keeps it open until then.
                    Dim data As Byte() = UTF8.GetBytes(ReportingData)
                    stream.Write(data, 0, data.Length)
                    ' Writing leaves the position at the end, so the stream is rewound; otherwise
                    ' the attachment would start reading at the end and carry no content.
                    stream.Seek(0, SeekOrigin.Begin)
                    Dim contentType As New Net.Mime.ContentType()
                    contentType.MediaType = "application/octet-stream"
                    ' With AppendDate, the current local date in yyyy-MM-dd form is inserted
                    ' before the extension, so FileName "Audit" becomes Audit.yyyy-MM-dd.csv with
                    ' the date filled in.
                    If AppendDate Then
                        FileName = FileName & "." & Now.ToString("yyyy-MM-dd")
                    End If
                    contentType.Name = FileName & ".csv"
                    Dim attachment As New Mail.Attachment(stream, contentType)

                    ' The SmtpClient is disposed in the Finally below even when Send throws, and
                    ' the outer Catch then logs the error.
                    Dim smtpClient As New Mail.SmtpClient()
                    Try
                    smtpClient.Timeout = 300000
                    smtpClient.Host = strMailServer
                    smtpClient.Port = strMailServerPort
                    If boolMailTLS Then
                        smtpClient.EnableSsl = True
                    End If

                    If boolMB_SendViaMB = True Then
                        If Not strMB_DomainName = "" Then
                            smtpClient.UseDefaultCredentials = False
                            smtpClient.Credentials = New NetworkCredential(strMB_DomainName & "\" & strMB_UserName, strMB_Password)
                        Else
                            smtpClient.UseDefaultCredentials = False
                            smtpClient.Credentials = New NetworkCredential(strMB_UserName, strMB_Password)
                        End If
                    End If
                    smtpClient.DeliveryMethod = SmtpDeliveryMethod.Network

                    ' create CSV email structure.
                    Using mailMSG As New Mail.MailMessage()
                    Dim mailBody As String = ""

                    mailBody = "<span style=""font-size: 10pt; font-family: verdana;"">Hi " & ToFirstName & ",<br /><br />"
                    mailBody += "Attached is your scheduled report with the following details:<br /><br />"
                    mailBody += "<strong>Report Name</strong>: " & ReportName & "<br />"
                    mailBody += "<strong>Description</strong>: " & Description & "<br /><br />"
                    mailBody += "If you no longer wish to receive this report, you can disable or delete it from the 'Scheduled Reports' screen within Passwordstate.<br /><br /><br />"
                    mailBody += "Passwordstate&nbsp;<span style=""font-family: verdana; font-size: 13px;"">" & strVersion & "</span><span style=""font-size: 13px;"">&nbsp;- Secure Password Management.<br />"
                    mailBody += strSiteURL & "</span></span>"

                    mailMSG.To.Clear()
                    mailMSG.IsBodyHtml = True
                    mailMSG.To.Add(New Mail.MailAddress(ToEmailAddress))
                    If Not CCEmailAddresses = "" Then
                        Dim arrCCEmailAddresses As String() = CCEmailAddresses.Split(",")

                        For i As Integer = 0 To arrCCEmailAddresses.Count - 1
                            mailMSG.CC.Add(New Mail.MailAddress(arrCCEmailAddresses(i).ToString()))
                        Next
                    End If
                    mailMSG.From = New Mail.MailAddress(strMB_SMTPAddress)
                    mailMSG.Subject = ReportName
                    mailMSG.Body = mailBody
                    ' The attachment reads from the memory stream built above, which is why the
                    ' send happens inside that Using block.
                    mailMSG.Attachments.Add(attachment)

                    'send the message
                    smtpClient.Send(mailMSG)
                    data = Nothing
                    contentType = Nothing
                    End Using
                    Finally
                        smtpClient.Dispose()
                    End Try
                    smtpClient = Nothing
                End Using
            End If
        Catch ex As Exception
            EventLog.WriteEntry("An error has occurred executing the call 'SendCSVReport' - " & ex.Message & "&stacktrace=" & ex.StackTrace, EventLogEntryType.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Produces CSV text: a quoted header row of column names, then one line per DataRow, with
    ''' every field passed through CleanCSVString. An empty table yields only the header line.
    ''' </summary>
    Public Function DataTableToCSV(ByVal DataTable As Data.DataTable) As String
        Dim objStringBuilder As StringBuilder =
                New StringBuilder(10 * DataTable.Rows.Count * DataTable.Columns.Count)
        Dim dc As DataColumn

        For iColumn As Int32 = 0 To DataTable.Columns.Count - 1
            If iColumn > 0 Then objStringBuilder.Append(",")
            dc = DataTable.Columns.Item(iColumn)
            objStringBuilder.Append(CleanCSVString(dc.ColumnName))
        Next

        objStringBuilder.Append(Environment.NewLine)

        For Each objDataRow As DataRow In DataTable.Rows
            Dim objStringBuilderRow As StringBuilder = New StringBuilder

            For iColumn = 0 To DataTable.Columns.Count - 1
                If iColumn <> 0 Then objStringBuilderRow.Append(",")
                ' Database nulls arrive as DBNull rather than Nothing. DBNull's ToString is empty,
                ' so such cells come out as "" without the = prefix.
                Dim objValue As Object = objDataRow(iColumn)
                If objValue Is Nothing Then
                    objStringBuilderRow.Append("")
                Else
                    Dim strKey As String = objValue.ToString
                    Dim strRowData As String = CleanCSVString(strKey)
                    ' String cells without a comma are written as ="value", which spreadsheet
                    ' programs evaluate as literal text, keeping things like leading zeros.
                    ' Strings containing a comma, and all non-string values, stay plain quoted
                    ' fields. For example, 007 becomes ="007", while a,b stays "a,b".
                    If objValue.GetType = GetType(String) Then
                        If Not strKey.Contains(",") Then strRowData = "=" & strRowData
                    End If
                    objStringBuilderRow.Append(strRowData)
                End If
            Next

            ' AppendLine ends each row with Environment.NewLine, matching the header.
            objStringBuilder.AppendLine(objStringBuilderRow.ToString())
        Next

        Return objStringBuilder.ToString
    End Function

    ''' <summary>
    ''' Wraps a value in double quotes, doubles any embedded quote, and replaces line breaks with
    ''' spaces so a record stays on one line. For example, He said "hi" CRLF bye becomes "He said
    ''' ""hi"" bye". CRLF is replaced before lone CR or LF, so it yields one space, not two.
    ''' </summary>
    Public Function CleanCSVString(ByVal input As String) As String
        ' Exported fields that use double words, need to be trimmed of carriage returns in the middle of the field
        Dim CSVField As String = """" & input.Replace("""", """""").Replace(vbCrLf, " ").Replace(vbCr, " ").Replace(vbLf, " ") & """"
        Return CSVField
    End Function

    ''' <summary>
    ''' Lists only the most recent audit event of each non-deleted password in a shared
    ''' (non-private) list, ordered oldest first, so the passwords untouched the longest appear at
    ''' the top.
    ''' </summary>
    Public Function AgedPasswordReport_Admin() As DataTable
        Dim SQL As String = ""
        Dim strSQL As String = ""
        Dim strTreePath As String = ""

        Dim objTable_Emergency As New DataTable()
        objTable_Emergency.Columns.Add("AuditDate").DataType = System.Type.GetType("System.DateTime")
        objTable_Emergency.Columns.Add("PasswordID").DataType = System.Type.GetType("System.Int32")
        objTable_Emergency.Columns.Add("Title")
        objTable_Emergency.Columns.Add("Description")
        objTable_Emergency.Columns.Add("PasswordListID").DataType = System.Type.GetType("System.Int32")
        objTable_Emergency.Columns.Add("TreePath")
        objTable_Emergency.Columns.Add("Audit Activity")
        objTable_Emergency.Columns.Add("Audit Description")

        Try
            Using objConnection As New System.Data.OleDb.OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
                objConnection.Open()

                strSQL = "SELECT Auditing.AuditDate, Passwords.PasswordID, Passwords.Title, Passwords.Description, PasswordLists.PasswordListID, PasswordLists.PasswordList, PasswordLists.TreePath, Auditing.Activity, Auditing.Description AS AuditDescription "
                strSQL &= "FROM [Passwords] "
                strSQL &= "INNER JOIN [Auditing] ON Passwords.PasswordID = Auditing.PasswordID "
                strSQL &= "INNER JOIN [PasswordLists] ON Passwords.PasswordListID = PasswordLists.PasswordListID "
                ' The subquery keeps the highest AuditID per PasswordID, treating the largest ID
                ' as the latest event. The outer query then fetches that one audit row together
                ' with its password and list details.
                strSQL &= "WHERE (Auditing.AuditID IN "
                strSQL &= "    (SELECT MAX(Auditing.AuditID) AS AuditID "
                strSQL &= "    FROM [Auditing] "
                strSQL &= "    INNER JOIN [Passwords] ON Passwords.PasswordID = Auditing.PasswordID "
                strSQL &= "    INNER JOIN [PasswordLists] ON PasswordLists.PasswordListID = Auditing.PasswordListID "
                strSQL &= "    WHERE (PasswordLists.PrivatePasswordList = 0) AND (Passwords.Deleted = 0) GROUP BY Auditing.PasswordID)) "
                strSQL &= "ORDER BY Auditing.AuditDate ASC"
                Dim objECommand As New System.Data.OleDb.OleDbCommand(strSQL, objConnection)
                Dim objEReader As System.Data.OleDb.OleDbDataReader = objECommand.ExecuteReader()

                If objEReader.HasRows Then
                    While objEReader.Read()
                        ' A root TreePath of "\" already ends in a separator. For example, "\"
                        ' with list Servers gives "\Servers", while "\IT" with Servers gives
                        ' "\IT\Servers".
                        If objEReader("TreePath").ToString = "\" Then
                            strTreePath = objEReader("TreePath").ToString & objEReader("PasswordList").ToString
                        Else
                            strTreePath = objEReader("TreePath").ToString & "\" & objEReader("PasswordList").ToString
                        End If

                        objTable_Emergency.Rows.Add(objEReader("AuditDate"), objEReader("PasswordID"), objEReader("Title").ToString(), objEReader("Description").ToString(), objEReader("PasswordListID"), strTreePath, objEReader("Activity").ToString(), objEReader("AuditDescription").ToString())
                    End While
                End If

                'Clean Up
                objTable_Emergency.AcceptChanges()
                objEReader.Dispose()
            End Using
        Catch ex As Exception
            ' Errors are logged without the stack trace, and the Finally still returns the table,
            ' which may be empty or partly filled.
            EventLog.WriteEntry("The following error has occurred when executing the process AgedPasswordReport_Admin() - " & ex.Message.ToString, EventLogEntryType.Error)
        Finally
            ' Assigning to the function name sets the return value, so the table is returned
            ' whether or not the query failed.
            AgedPasswordReport_Admin = objTable_Emergency
        End Try

    End Function

    ''' <summary>
    ''' Finds passwords in shared, non-folder lists whose value is used by more than one entry, and
    ''' gives each group of identical values a number. Password values are held in plain text only
    ''' for comparison, and that column is removed before the table is returned.
    ''' </summary>
    Public Function PasswordReuseReport_Admin() As DataTable
        Dim SQL As String = ""
        Dim strSQL As String = ""

        ' Table variables used as Temp tables
        Dim objTable_UnSorted As New DataTable()

        Dim counter As Integer = 0
        Dim objTable_Sorted As New DataTable()
        Dim objTable_Dups As New DataTable()

        Try
            ' The three working tables share one layout, except that objTable_Dups drops UserName
            ' and adds a column for the group number.
            objTable_UnSorted.Columns.Add("PasswordListID").DataType = System.Type.GetType("System.Int32")
            objTable_UnSorted.Columns.Add("Password List")
            objTable_UnSorted.Columns.Add("TreePath")
            objTable_UnSorted.Columns.Add("Password List Description")
            objTable_UnSorted.Columns.Add("PasswordID").DataType = System.Type.GetType("System.Int32")
            objTable_UnSorted.Columns.Add("Title")
            objTable_UnSorted.Columns.Add("Title Description")
            objTable_UnSorted.Columns.Add("UserName")
            objTable_UnSorted.Columns.Add("Password")
            objTable_UnSorted.Columns.Add("Linked Password")

            objTable_Sorted.Columns.Add("PasswordListID").DataType = System.Type.GetType("System.Int32")
            objTable_Sorted.Columns.Add("Password List")
            objTable_Sorted.Columns.Add("TreePath")
            objTable_Sorted.Columns.Add("Password List Description")
            objTable_Sorted.Columns.Add("PasswordID").DataType = System.Type.GetType("System.Int32")
            objTable_Sorted.Columns.Add("Title")
            objTable_Sorted.Columns.Add("Title Description")
            objTable_Sorted.Columns.Add("UserName")
            objTable_Sorted.Columns.Add("Password")
            objTable_Sorted.Columns.Add("Linked Password")

            objTable_Dups.Columns.Add("PasswordListID").DataType = System.Type.GetType("System.Int32")
            objTable_Dups.Columns.Add("Password List")
            objTable_Dups.Columns.Add("TreePath")
            objTable_Dups.Columns.Add("Password List Description")
            objTable_Dups.Columns.Add("PasswordID").DataType = System.Type.GetType("System.Int32")
            objTable_Dups.Columns.Add("Title")
            objTable_Dups.Columns.Add("Title Description")
            objTable_Dups.Columns.Add("Password")
            objTable_Dups.Columns.Add("Duplicatation IDs")
            objTable_Dups.Columns.Add("Linked Password")

            Using objConnection As New System.Data.OleDb.OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
                objConnection.Open()

                strSQL = "SELECT PasswordLists.PasswordListID, PasswordLists.PasswordList, PasswordLists.TreePath, PasswordLists.Description As PasswordListDescription, Passwords.PasswordID, Passwords.Title, Passwords.UserName, Passwords.Description, Passwords.Password, Passwords.LinkID "
                strSQL &= "FROM [Passwords] "
                strSQL &= "INNER JOIN [PasswordLists] ON Passwords.PasswordListID = PasswordLists.PasswordListID "
                strSQL &= "WHERE (PasswordLists.PrivatePasswordList = 0) AND (PasswordLists.Folder = 0) AND (Passwords.Deleted = 0) "
                Dim objECommand As New System.Data.OleDb.OleDbCommand(strSQL, objConnection)
                Dim objEReader As System.Data.OleDb.OleDbDataReader = objECommand.ExecuteReader()

                Dim strPassword As String = ""
                Dim strLinkedPassword As String = ""

                If objEReader.HasRows Then
                    While objEReader.Read()
                        ' The stored value goes through CheckNullByte, AES_Decrypt and
                        ' ExtractPasswordValue before comparison. Entries whose result is empty
                        ' are skipped entirely, so blank passwords are never counted as reuse.
                        strPassword = ExtractPasswordValue("Passwords", "PasswordID", objEReader("PasswordID"), "Password", AES_Decrypt(CheckNullByte(objEReader("Password")))).ToString

                        If strPassword <> "" Then

                            ' Any non-empty LinkID marks the entry as a linked password with
                            ' "Yes".
                            If objEReader("LinkID").ToString <> "" Then
                                strLinkedPassword = "Yes"
                            Else
                                strLinkedPassword = ""
                            End If

                            ' The same row goes into both tables so the nested loop below can
                            ' compare every entry against every other.
                            objTable_UnSorted.Rows.Add(objEReader("PasswordListID"), objEReader("PasswordList").ToString(), objEReader("TreePath").ToString(), objEReader("PasswordListDescription").ToString, objEReader("PasswordID"), objEReader("Title").ToString(), objEReader("Description").ToString(), objEReader("UserName").ToString(), strPassword, strLinkedPassword)

                            objTable_Sorted.Rows.Add(objEReader("PasswordListID"), objEReader("PasswordList").ToString(), objEReader("TreePath").ToString(), objEReader("PasswordListDescription").ToString, objEReader("PasswordID"), objEReader("Title").ToString(), objEReader("Description").ToString(), objEReader("UserName").ToString(), strPassword, strLinkedPassword)
                        End If
                    End While
                End If

                'Clean Up
                objTable_UnSorted.AcceptChanges()
                objEReader.Dispose()
            End Using

            ' Find any corresponding duplicate passwords and add them to a new table
            Dim intDuplicateCount As Integer = 0
            Dim strPasswordCompare As String = ""

            ' Each row is also compared with itself, so a count of 1 means unique and more than 1
            ' means reused. For example, passwords A, B, A give counts 2, 1, 2, so the first and
            ' third rows are copied to objTable_Dups. The work grows with the square of the number
            ' of passwords.
            For Each row0 As DataRow In objTable_UnSorted.Rows
                ' see if there is a duplicate
                For Each row1 As DataRow In objTable_Sorted.Rows
                    If (row0("Password") = row1("Password")) Then
                        intDuplicateCount += 1
                    End If
                Next

                ' if duplicate, add row
                If (intDuplicateCount > 1) Then
                    ' Records added here will contain duplicates
                    objTable_Dups.Rows.Add(row0("PasswordListID"), row0("Password List"), row0("TreePath"), row0("Password List Description"), row0("PasswordID"), row0("Title"), row0("Title Description"), row0("Password"), "", row0("Linked Password"))
                End If

                intDuplicateCount = 0

                ' never forget this
                objTable_Dups.AcceptChanges()

            Next

            '  Sort this with passwords grouped together
            objTable_Dups.DefaultView.Sort = "Password asc"
            ' Sorting puts identical passwords next to each other, which the numbering loop below
            ' depends on. ToTable builds a new table, which replaces the reference.
            objTable_Dups = objTable_Dups.DefaultView.ToTable

            ' Add column to group a set of duplicates based on passwords with a duplicate number
            For Each row As DataRow In objTable_Dups.Rows
                ' for the first one ofcourse
                If (strPasswordCompare = "") Then
                    counter += 1
                    row("Duplicatation IDs") = counter
                    row.EndEdit()
                    objTable_Dups.AcceptChanges()
                Else
                    ' with other passwords, keep the same duplication id while the password is unchanged
                    If (strPasswordCompare = row("Password").ToString) Then
                        row("Duplicatation IDs") = counter
                        row.EndEdit()
                        objTable_Dups.AcceptChanges()
                    Else
                        counter += 1
                        row("Duplicatation IDs") = counter
                        row.EndEdit()
                        objTable_Dups.AcceptChanges()
                    End If
                End If

                ' set it for the next runthrough
                strPasswordCompare = row("Password").ToString
            Next

            objTable_UnSorted.Dispose()
            objTable_Sorted.Dispose()
            ' The password column is removed last, once grouping no longer needs it, so the output
            ' keeps only the group number.
            objTable_Dups.Columns.Remove("Password")

        Catch ex As Exception
            EventLog.WriteEntry("The following error has occurred when executing the process PasswordReuseReport_Admin() - " & ex.Message.ToString, EventLogEntryType.Error)
        Finally
            ' The Finally returns objTable_Dups even after a logged error, in which case it may be
            ' empty or partly built.
            PasswordReuseReport_Admin = objTable_Dups
        End Try
    End Function

    ''' <summary>
    ''' Lists every non-deleted password in shared, non-folder lists with its last update time and
    ''' age in days. Rows are ordered oldest first, then by tree path, list and title.
    ''' </summary>
    Public Function PasswordLastUpdatedReport_Admin() As DataTable
        Dim SQL As String = ""
        Dim strSQL As String = ""

        Dim objTable As New DataTable()
        Dim objTable_UnSorted As New DataTable() ' Table variables used as Temp tables
        Dim objTable_Sorted As New DataTable()

        Dim strCombinedDomainOrHost As String = ""

        Try
            objTable.Columns.Add("PasswordListID").DataType = System.Type.GetType("System.Int32")
            objTable.Columns.Add("Password List")
            objTable.Columns.Add("TreePath")
            objTable.Columns.Add("Password List Description")
            objTable.Columns.Add("PasswordID").DataType = System.Type.GetType("System.Int32")
            objTable.Columns.Add("Title")
            objTable.Columns.Add("Title Description")
            objTable.Columns.Add("DomainOrHost")
            objTable.Columns.Add("UserName")
            objTable.Columns.Add("LastUpdated").DataType = System.Type.GetType("System.DateTime")
            objTable.Columns.Add("DaysDifference")

            Using objConnection As New System.Data.OleDb.OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
                objConnection.Open()

                ' DATEDIFF(day, ...) counts calendar-day boundaries on the database server, so an
                ' update late yesterday shows 1 even if it was under 24 hours ago.
                strSQL = "SELECT PasswordLists.PasswordListID, PasswordLists.PasswordList, PasswordLists.TreePath, PasswordLists.Description As PasswordListDescription, Passwords.PasswordID, Passwords.Title, Passwords.UserName, Passwords.Description, Passwords.LastUpdated, ADDomains.ADDomainNetBIOS, Hosts.HostName, DATEDIFF(day, LastUpdated, GETDATE()) AS DaysDifference "
                strSQL &= "FROM [Passwords] "
                strSQL &= "INNER JOIN [PasswordLists] ON Passwords.PasswordListID = PasswordLists.PasswordListID "
                ' The outer joins keep passwords that have no domain or host. The missing columns
                ' read as DBNull, and their ToString is empty.
                strSQL &= "LEFT OUTER JOIN [ADDomains] ON ADDomains.ADDomainID = Passwords.ADDomainID "
                strSQL &= "LEFT OUTER JOIN [Hosts] ON Hosts.HostID = Passwords.HostID "
                strSQL &= "WHERE (PasswordLists.PrivatePasswordList = 0) AND (PasswordLists.Folder = 0) AND (Passwords.Deleted = 0) "
                strSQL &= "ORDER By Passwords.LastUpdated, PasswordLists.TreePath, PasswordLists.PasswordList, Passwords.Title"
                Dim objECommand As New System.Data.OleDb.OleDbCommand(strSQL, objConnection)
                Dim objEReader As System.Data.OleDb.OleDbDataReader = objECommand.ExecuteReader()

                If objEReader.HasRows Then
                    While objEReader.Read()
                        ' A domain NetBIOS name takes precedence over a host name, and when
                        ' neither is set the column is blank.
                        If objEReader("ADDomainNetBIOS").ToString <> "" Then
                            strCombinedDomainOrHost = objEReader("ADDomainNetBIOS").ToString
                        ElseIf objEReader("HostName").ToString <> "" Then
                            strCombinedDomainOrHost = objEReader("HostName").ToString
                        Else
                            strCombinedDomainOrHost = ""
                        End If

                        objTable.Rows.Add(objEReader("PasswordListID"), objEReader("PasswordList").ToString(), objEReader("TreePath").ToString(), objEReader("PasswordListDescription").ToString, objEReader("PasswordID"), objEReader("Title").ToString(), objEReader("Description").ToString(), strCombinedDomainOrHost, objEReader("UserName").ToString(), objEReader("LastUpdated"), objEReader("DaysDifference").ToString())

                    End While
                End If

                'Clean Up
                objTable.AcceptChanges()
                objEReader.Dispose()
            End Using
        Catch ex As Exception
            ' As in the other reports, the Finally returns the table even after a logged error.
            EventLog.WriteEntry("The following error has occurred when executing the process PasswordLastUpdatedReport_Admin() - " & ex.Message.ToString, EventLogEntryType.Error)
        Finally
            PasswordLastUpdatedReport_Admin = objTable
        End Try

    End Function

#End Region

End Class
