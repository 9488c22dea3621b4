' The scheduled reports job: QueryScheduledReports (the ScheduledReportsTimer's handler) runs each
' due report through ReportJob.ExecuteReport to a mail; then the rules the reports rest on.
Public Class ReportTests

    <Fact>
    Public Sub DueReportsAreMailedEachWithItsOwnRows()
        Using site As New Site()
            Dim mail As String = site.Receive("smtp")
            site.Run(AddressOf RunDueReports)
            Dim mails As Dictionary(Of String, String) = IO.Directory.GetFiles(mail).Select(AddressOf Site.MailText).ToDictionary(Function(m) Regex.Match(m, "Subject: (.*)").Groups(1).Value.Trim())
            ' Carol's report finds no expiring passwords and is held back.
            Assert.Equal({"Expiring", "Groups", "Users"}, mails.Keys.OrderBy(Function(k) k))
            ' The membership report lists every group, the sample's never synced one too.
            Assert.Contains(">Operators</td>", mails("Groups"))
            Assert.Contains(">Passwordstate Users</td>", mails("Groups"))
            ' The daily HTML report: the user accounts as a table, none of the other report's rows.
            Assert.Contains(">carol@sample.local</td>", mails("Users"))
            Assert.DoesNotContain("File server", mails("Users"))
            ' The one-time CSV report: the password expiring within 7 days as its attachment.
            Assert.Contains("filename=expiring.csv", mails("Expiring"))
            Assert.Contains("""2"",=""File server"",=""File server local admin""", mails("Expiring"))
            Assert.DoesNotContain("carol@sample.local", mails("Expiring"))
            ' Each mail is audited, and the repeating one-time report is due again in 5 minutes.
            Assert.Equal("An email was sent to Alice Admin (alice@sample.local) for the Scheduled Report 'Expiring Passwords' named as 'Expiring'." &
                         "|An email was sent to Alice Admin (alice@sample.local) for the Scheduled Report 'Security Group Membership' named as 'Groups'." &
                         "|An email was sent to Alice Admin (alice@sample.local) for the Scheduled Report 'User Accounts' named as 'Users'. 5", site.Domain.GetData("Audits"))
        End Using
    End Sub

    Private Shared Sub RunDueReports()
        Dim due As DateTime = ThisMinute()
        Site.Sql("DELETE FROM Reports")
        AddReport("SAMPLE\alice", "Users", 11, "", "D", 0, 0)
        AddReport("SAMPLE\alice", "Expiring", 0, "expiring", "O", 0, 1)
        AddReport("SAMPLE\alice", "Groups", 10, "", "D", 0, 0)
        AddReport("SAMPLE\carol", "Carol's", 0, "", "O", 1, 0)
        Site.Service().QueryScheduledReports()
        Dim audits As String = Site.Sql("SELECT GROUP_CONCAT(Description, '|') FROM (SELECT Description FROM Auditing WHERE Activity = 'Email Sent' ORDER BY Description)").ToString()
        Dim nextRun As DateTime = CDate(Site.Sql("SELECT ExecuteReportAt FROM Reports WHERE ReportName = 'Expiring'"))
        AppDomain.CurrentDomain.SetData("Audits", audits & " " & Math.Round((nextRun - due).TotalMinutes))
    End Sub

    ' This minute, waited for when it is nearly over, so that what runs next runs within it.
    Private Shared Function ThisMinute() As DateTime
        If Now.Second > 54 Then Threading.Thread.Sleep(6000)
        Dim time As DateTime = Now
        Return time.Date.AddHours(time.Hour).AddMinutes(time.Minute)
    End Function

    Private Shared Sub AddReport(userID As String, name As String, type As Integer, fileName As String, interval As String, doNotSend As Integer, repeat As Integer)
        Site.Sql("INSERT INTO Reports (UserID, ReportName, Description, ReportType, Enabled, FileName, ExpiringPasswordsPeriod, Interval, ReportHour, ReportMinute, " &
                 "DoNotSendEmailNoResults, RepeatReport, RepeatReportHour, RepeatReportMinute, ExecuteReportAt) " &
                 "VALUES (?, ?, '', ?, 1, ?, 7, ?, DATEPART(HOUR, GETDATE()), DATEPART(MINUTE, GETDATE()), ?, ?, 0, 5, CASE WHEN ? = 'O' THEN GETDATE() END)",
                 userID, name, type, fileName, interval, doNotSend, repeat, interval)
    End Sub

    <Fact>
    Public Sub SecurityAdminRoleAllowsReportTypesByRole()
        Using site As New Site()
            site.Run(AddressOf CheckRoles)
            ' Bob, no admin row: only types 0, 1 and 13. Alice, direct admin: all. Then Operators
            ' (Bob and Alice) get an admin row without Reporting: any row without it denies 3-10, 14.
            Assert.Equal("False:True False:False True:True True:True | True:False True:True True:True True:False", site.Domain.GetData("Roles"))
        End Using
    End Sub

    Private Shared Sub CheckRoles()
        Dim service = Site.Service()
        Dim check = Function(pairs As String()) String.Join(" ", pairs.Select(Function(p) service.CheckSecurityAdminRole(p.Split("/"c)(1), p.Split("/"c)(0))))
        Dim before As String = check({"SAMPLE\bob/0", "SAMPLE\bob/5", "SAMPLE\alice/2", "SAMPLE\alice/5"})
        Site.Sql("INSERT INTO SecurityAdmins (UserID, SecurityGroupID, Role_Auditing, Role_Reporting) VALUES (NULL, 1, 1, 0)")
        Site.Sql("INSERT INTO SecurityGroupsMembership (SecurityGroupID, UserID, GUID) VALUES (1, 'SAMPLE\alice', 'm3')")
        AppDomain.CurrentDomain.SetData("Roles", before & " | " & check({"SAMPLE\bob/5", "SAMPLE\bob/2", "SAMPLE\bob/11", "SAMPLE\alice/5"}))
    End Sub

    <Fact>
    Public Sub CsvQuotesEveryCellAndKeepsTextAsText()
        Dim table As New DataTable()
        table.Columns.Add("Name")
        table.Columns.Add("Count").DataType = GetType(Integer)
        table.Columns.Add("Note ""n""")
        table.Rows.Add("007", 3, "a,b")
        table.Rows.Add("say ""hi""", DBNull.Value, "line1" & vbCrLf & "line2" & vbLf)
        Dim nl As String = Environment.NewLine
        Assert.Equal("""Name"",""Count"",""Note """"n""""""" & nl &
                     "=""007"",""3"",""a,b""" & nl &
                     "=""say """"hi"""""","""",=""line1 line2 """ & nl,
                     New PasswordstateService.PasswordstateService().DataTableToCSV(table))
    End Sub

    <Fact>
    Public Sub RepeatingOneTimeReportIsRescheduledFromThisMinute()
        Using site As New Site()
            site.Run(AddressOf Reschedule)
            Assert.Equal("90 0 0 0", site.Domain.GetData("Next"))
        End Using
    End Sub

    Private Shared Sub Reschedule()
        Dim service = Site.Service()
        Dim minute As DateTime = ThisMinute()
        Site.Sql("INSERT INTO Reports (UserID, ReportName, Interval, RepeatReport) VALUES ('SAMPLE\alice', 'Repeating', 'O', 1)")
        Dim id As String = Site.Sql("SELECT MAX(ReportID) FROM Reports").ToString()
        Dim result As New List(Of Object)
        For Each span As String() In {New String() {"1", "30"}, New String() {"0", "0"}}
            service.UpdateOneTimeReportSchedule(id, span(0), span(1))
            Dim at As DateTime = CDate(Site.Sql("SELECT ExecuteReportAt FROM Reports WHERE ReportID = ?", id))
            result.Add(Math.Round((at - minute).TotalMinutes))
            result.Add(at.Second)
        Next
        AppDomain.CurrentDomain.SetData("Next", String.Join(" ", result))
    End Sub

End Class
