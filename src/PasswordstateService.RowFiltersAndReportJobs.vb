' Holds small row-matching helpers and the job object that runs one scheduled report for the
' service. Each filter class keeps the value, or column and value pairs, to look for, and exposes
' a Boolean method that tests a single DataRow, so an instance's method can be handed to a row
' query as a predicate. ReportJob reads one scheduled-report row, asks the service for the
' matching DataTable, renders it as CSV or HTML, sends it, and then records an audit entry. The
' fetched table and a has-results flag pass through a ReportBatchState, which also carries the
' service instance that does the querying and mailing. Two enums give syslog facility and severity
' numbers.
Imports System.Net.Mail
Imports System.Net.Sockets
Imports System.ServiceProcess
Imports System.Security.AccessControl
Imports System.Xml.XPath
Imports Moserware.SecretSplitter
Imports System.DirectoryServices
Imports System.Text.RegularExpressions
Imports System.Text.UTF8Encoding
Imports System.Data.SqlClient
Imports System.Data.DataTableExtensions

Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Management.Automation

Imports Microsoft.Win32
Imports System.DirectoryServices.AccountManagement

Partial Public Class PasswordstateService
    Inherits System.ServiceProcess.ServiceBase

    Partial Friend NotInheritable Class ColumnValueFilter
        ''' <summary>
        ''' The match functions read these fields as three pairs: FirstColumn with FirstValue,
        ''' SecondColumn with SecondValue, and ThirdColumn with ThirdValue.
        ''' </summary>
        Public FirstColumn As String
        Public FirstValue As String
        Public SecondColumn As String
        Public SecondValue As String
        Public ThirdColumn As String
        Public ThirdValue As String

        ''' <summary>
        ''' Copy constructor; passing Nothing gives a filter whose six fields are all Nothing, which
        ''' the caller then fills in field by field.
        ''' </summary>
        Public Sub New(other As ColumnValueFilter)
            If other IsNot Nothing Then
                FirstColumn = other.FirstColumn
                FirstValue = other.FirstValue
                SecondColumn = other.SecondColumn
                SecondValue = other.SecondValue
                ThirdColumn = other.ThirdColumn
                ThirdValue = other.ThirdValue
            End If
        End Sub

        ''' <summary>
        ''' Case-insensitive match on all three pairs. And, not AndAlso, is used, so all three cells
        ''' are read and lowered even when the first pair already differs. A DBNull cell, for which
        ''' Field returns Nothing, or a Value field left as Nothing therefore raises
        ''' NullReferenceException rather than giving False. For example, FirstValue "Admin" matches
        ''' a cell holding "ADMIN".
        ''' </summary>
        Friend Function MatchesStringKeys(myRow As DataRow) As Boolean
            Return myRow.Field(Of String)(FirstColumn).ToLower() = FirstValue.ToLower() And myRow.Field(Of String)(SecondColumn).ToLower() = SecondValue.ToLower() And myRow.Field(Of String)(ThirdColumn).ToLower() = ThirdValue.ToLower()
        End Function

        ''' <summary>
        ''' Each Integer cell is compared with a String value, so Visual Basic converts the string
        ''' to a number for the test: "42" matches 42, while a non-numeric value such as "" throws
        ''' InvalidCastException. A DBNull cell also throws, because Field(Of Integer) cannot return
        ''' null.
        ''' </summary>
        Friend Function MatchesIntKeys(myRow As DataRow) As Boolean
            Return myRow.Field(Of Integer)(FirstColumn) = FirstValue And myRow.Field(Of Integer)(SecondColumn) = SecondValue And myRow.Field(Of Integer)(ThirdColumn) = ThirdValue
        End Function
    End Class

    ''' <summary>
    ''' Matches rows on the "UserID" column with a plain = comparison and no lowering, unlike
    ''' UserAccountRowFilter.
    ''' </summary>
    Friend NotInheritable Class PsMembershipRowFilter
        Public UserId As String

        ''' <summary>
        ''' Passing Nothing leaves UserId as Nothing.
        ''' </summary>
        Public Sub New(other As PsMembershipRowFilter)
            If other IsNot Nothing Then UserId = other.UserId
        End Sub

        ''' <summary>
        ''' Visual Basic string = treats Nothing as an empty string, so a DBNull "UserID" cell
        ''' matches when UserId is Nothing or "", and null cells never throw here.
        ''' </summary>
        Friend Function MatchesUserId(myRow As DataRow) As Boolean
            Return myRow.Field(Of String)("UserID") = UserId
        End Function
    End Class

    ''' <summary>
    ''' Same shape and matching rule as PsMembershipRowFilter, kept as a separate type with its own
    ''' UserId.
    ''' </summary>
    Friend NotInheritable Class AdMembershipRowFilter
        Public UserId As String

        Public Sub New(other As AdMembershipRowFilter)
            If other IsNot Nothing Then UserId = other.UserId
        End Sub

        ''' <summary>
        ''' A DBNull cell equals a Nothing or "" UserId under Visual Basic string comparison, as in
        ''' PsMembershipRowFilter.
        ''' </summary>
        Friend Function MatchesUserId(myRow As DataRow) As Boolean
            Return myRow.Field(Of String)("UserID") = UserId
        End Function
    End Class

    ''' <summary>
    ''' The only UserID filter here that ignores case, by lowering both sides before comparing.
    ''' </summary>
    Friend NotInheritable Class UserAccountRowFilter
        Public UserId As String

        Public Sub New(other As UserAccountRowFilter)
            If other IsNot Nothing Then UserId = other.UserId
        End Sub

        ''' <summary>
        ''' "jsmith" matches a cell holding "JSmith". A DBNull cell or a UserId of Nothing throws
        ''' NullReferenceException from ToLower instead of simply failing to match.
        ''' </summary>
        Friend Function MatchesUserIdIgnoreCase(myRow As DataRow) As Boolean
            Return myRow.Field(Of String)("UserID").ToLower() = UserId.ToLower()
        End Function
    End Class

    ''' <summary>
    ''' Same exact, un-lowered "UserID" comparison as PsMembershipRowFilter.
    ''' </summary>
    Friend NotInheritable Class DepartmentOfficeRowFilter
        Public UserId As String

        Public Sub New(other As DepartmentOfficeRowFilter)
            If other IsNot Nothing Then UserId = other.UserId
        End Sub

        Friend Function MatchesUserId(myRow As DataRow) As Boolean
            Return myRow.Field(Of String)("UserID") = UserId
        End Function
    End Class

    ''' <summary>
    ''' Same exact, un-lowered "UserID" comparison as PsMembershipRowFilter.
    ''' </summary>
    Friend NotInheritable Class CombinedMembershipRowFilter
        Public UserId As String

        Public Sub New(other As CombinedMembershipRowFilter)
            If other IsNot Nothing Then UserId = other.UserId
        End Sub

        Friend Function MatchesUserId(myRow As DataRow) As Boolean
            Return myRow.Field(Of String)("UserID") = UserId
        End Function
    End Class

    ''' <summary>
    ''' Matches on the "Category" column with a plain = comparison. A DBNull cell equals a Category
    ''' of Nothing or "".
    ''' </summary>
    Friend NotInheritable Class CategoryFilter
        Public Category As String

        Public Sub New(other As CategoryFilter)
            If other IsNot Nothing Then Category = other.Category
        End Sub

        Friend Function MatchesCategory(myRow As DataRow) As Boolean
            Return myRow.Field(Of String)("Category") = Category
        End Function
    End Class

    ''' <summary>
    ''' Runs one scheduled report described by ReportRow, writing its query result and row flag into
    ''' State.
    ''' </summary>
    Friend NotInheritable Class ReportJob
        ''' <summary>
        ''' ExecuteReport reads the type, file name, recipient, option and auditing-parameter
        ''' columns from this row. Every column it names must exist, or the DataRow indexer throws.
        ''' </summary>
        Public ReportRow As DataRow
        ''' <summary>
        ''' Must be assigned before ExecuteReport runs, because the copy constructor does not set
        ''' it. Each run overwrites State.ReportData and State.HasResults.
        ''' </summary>
        Public State As ReportBatchState

        ''' <summary>
        ''' Copies only ReportRow, so State stays Nothing until it is assigned separately.
        ''' </summary>
        Public Sub New(other As ReportJob)
            If other IsNot Nothing Then ReportRow = other.ReportRow
        End Sub

        ''' <summary>
        ''' A non-empty FileName selects the CSV path, where DataTableToCSV feeds SendCSVReport. An
        ''' empty FileName selects the HTML path, where ConvertDataTableToHTML feeds SendHTMLReport.
        ''' Both paths run the same query for each ReportType, so a new type must be added to both
        ''' Select blocks.
        ''' </summary>
        Friend Sub ExecuteReport()
            ' Stays "" when ReportType matches no Case, and that empty text is what gets sent
            ' unless the no-results suppression applies.
            Dim strReport As String = ""
            ' Compared as text against "0" to "14", and no Case handles "13". For an unmatched
            ' value nothing is queried, reportTitle stays "", and ReportData and HasResults keep
            ' whatever State held before.
            Dim reportType As String = ReportRow("ReportType").ToString()
            Dim reportTitle As String = ""

            ' Decides the output format. Only the text of FileName is tested, so a DBNull cell,
            ' whose ToString is "", takes the HTML path.
            If ReportRow("FileName").ToString() <> "" Then
                Select Case reportType
                    Case "0"
                        ' CInt and CBool throw InvalidCastException on DBNull or unconvertible
                        ' text, which ends the job before any mail is sent or audit is written.
                        State.ReportData = State.Service.QueryExpiringPasswords(CStr(ReportRow("UserID")), CInt(ReportRow("ExpiringPasswordsPeriod")), CBool(ReportRow("QueryExpiredPasswords")))
                        strReport = State.Service.DataTableToCSV(State.ReportData)
                        reportTitle = "Expiring Passwords"
                        ' Any row at all counts as a result. A table with 0 rows sets HasResults
                        ' to False, which the suppression test below relies on.
                        If State.ReportData.Rows.Count <> 0 Then
                            State.HasResults = True
                        Else
                            State.HasResults = False
                        End If
                    Case "1"
                        ' Cases "1" and "2" pass identical row values and differ only in the third
                        ' argument: False here and True for "2". The titles tie these to general
                        ' users and security admins.
                        State.ReportData = State.Service.CustomAuditingReport(CStr(ReportRow("AuditingPasswordListID")), CStr(ReportRow("AuditingActivity")), False, CStr(ReportRow("AuditingPlatform")), CStr(ReportRow("UserID")), CStr(ReportRow("IsSecurityAdmin")), CInt(ReportRow("AuditingQueryLastDays")), CInt(ReportRow("AuditingQueryLastHours")), CInt(ReportRow("AuditingQueryLastMins")), CStr(ReportRow("AuditingHAInstance")))
                        strReport = State.Service.DataTableToCSV(State.ReportData)
                        reportTitle = "Custom Auditing Report - General Users"
                        If State.ReportData.Rows.Count <> 0 Then
                            State.HasResults = True
                        Else
                            State.HasResults = False
                        End If
                    Case "2"
                        State.ReportData = State.Service.CustomAuditingReport(CStr(ReportRow("AuditingPasswordListID")), CStr(ReportRow("AuditingActivity")), True, CStr(ReportRow("AuditingPlatform")), CStr(ReportRow("UserID")), CStr(ReportRow("IsSecurityAdmin")), CInt(ReportRow("AuditingQueryLastDays")), CInt(ReportRow("AuditingQueryLastHours")), CInt(ReportRow("AuditingQueryLastMins")), CStr(ReportRow("AuditingHAInstance")))
                        strReport = State.Service.DataTableToCSV(State.ReportData)
                        reportTitle = "Custom Auditing Report - Security Admins"
                        If State.ReportData.Rows.Count <> 0 Then
                            State.HasResults = True
                        Else
                            State.HasResults = False
                        End If
                    Case "3"
                        ' Cases "3" and "4" share one query method and differ only in the string
                        ' argument, "General" or "Passwords".
                        State.ReportData = State.Service.QueryAuditing_Admin_Reporting("General")
                        strReport = State.Service.DataTableToCSV(State.ReportData)
                        reportTitle = "Audit Records - General"
                        If State.ReportData.Rows.Count <> 0 Then
                            State.HasResults = True
                        Else
                            State.HasResults = False
                        End If
                    Case "4"
                        State.ReportData = State.Service.QueryAuditing_Admin_Reporting("Passwords")
                        strReport = State.Service.DataTableToCSV(State.ReportData)
                        reportTitle = "Audit Records - Passwords"
                        If State.ReportData.Rows.Count <> 0 Then
                            State.HasResults = True
                        Else
                            State.HasResults = False
                        End If
                    Case "5"
                        State.ReportData = State.Service.ExportPermissionsReport()
                        strReport = State.Service.DataTableToCSV(State.ReportData)
                        reportTitle = "Password List Permissions"
                        If State.ReportData.Rows.Count <> 0 Then
                            State.HasResults = True
                        Else
                            State.HasResults = False
                        End If
                    Case "6"
                        State.ReportData = State.Service.PasswordReuseReport_Admin()
                        strReport = State.Service.DataTableToCSV(State.ReportData)
                        reportTitle = "Password Reuse Report"
                        If State.ReportData.Rows.Count <> 0 Then
                            State.HasResults = True
                        Else
                            State.HasResults = False
                        End If
                    Case "7"
                        State.ReportData = State.Service.AgedPasswordReport_Admin()
                        strReport = State.Service.DataTableToCSV(State.ReportData)
                        reportTitle = "Aged Password Report"
                        If State.ReportData.Rows.Count <> 0 Then
                            State.HasResults = True
                        Else
                            State.HasResults = False
                        End If
                    Case "8"
                        State.ReportData = State.Service.ExportEnumeratedPasswordsPermissionsReport()
                        strReport = State.Service.DataTableToCSV(State.ReportData)
                        reportTitle = "Enumerated Password Permissions"
                        If State.ReportData.Rows.Count <> 0 Then
                            State.HasResults = True
                        Else
                            State.HasResults = False
                        End If
                    Case "9"
                        ' Called with an empty string array. Case "11" does the same with
                        ' QueryUsersForExporting.
                        State.ReportData = State.Service.PasswordStrengthReport_Admin(New String() {})
                        strReport = State.Service.DataTableToCSV(State.ReportData)
                        reportTitle = "Password Strength Compliance Report"
                        If State.ReportData.Rows.Count <> 0 Then
                            State.HasResults = True
                        Else
                            State.HasResults = False
                        End If
                    Case "10"
                        State.ReportData = State.Service.ExportSecurityGroupsMemberships_Admin()
                        strReport = State.Service.DataTableToCSV(State.ReportData)
                        reportTitle = "Security Group Membership"
                        If State.ReportData.Rows.Count <> 0 Then
                            State.HasResults = True
                        Else
                            State.HasResults = False
                        End If
                    Case "11"
                        State.ReportData = State.Service.QueryUsersForExporting(New String() {})
                        strReport = State.Service.DataTableToCSV(State.ReportData)
                        reportTitle = "User Accounts"
                        If State.ReportData.Rows.Count <> 0 Then
                            State.HasResults = True
                        Else
                            State.HasResults = False
                        End If
                    Case "12"
                        State.ReportData = State.Service.SecurityAdministratorsReport_Admin()
                        strReport = State.Service.DataTableToCSV(State.ReportData)
                        reportTitle = "Security Administrators"
                        If State.ReportData.Rows.Count <> 0 Then
                            State.HasResults = True
                        Else
                            State.HasResults = False
                        End If
                    Case "14"
                        State.ReportData = State.Service.PasswordLastUpdatedReport_Admin()
                        strReport = State.Service.DataTableToCSV(State.ReportData)
                        reportTitle = "Password Last Updated Report"
                        If State.ReportData.Rows.Count <> 0 Then
                            State.HasResults = True
                        Else
                            State.HasResults = False
                        End If
                End Select

                ' The Then branch is empty, so mail is skipped only when the column reads "True"
                ' and no rows came back. With "True" and 0 rows nothing is sent; with "False" and
                ' 0 rows the empty report is still mailed.
                If ReportRow("DoNotSendEmailNoResults") = "True" And Not State.HasResults Then
                Else
                    State.Service.SendCSVReport(ReportRow("ReportName").ToString(), ReportRow("Description").ToString(), ReportRow("CCEmailAddresses").ToString(), ReportRow("FileName").ToString(), CBool(ReportRow("AppendDate")), strReport, ReportRow("EmailAddress").ToString(), ReportRow("FirstName").ToString())
                End If
            Else
                ' Mirrors the CSV block case for case, with HTML rendering. Titles and query
                ' arguments must stay in step with the block above.
                Select Case reportType
                    Case "0"
                        State.ReportData = State.Service.QueryExpiringPasswords(CStr(ReportRow("UserID")), CInt(ReportRow("ExpiringPasswordsPeriod")), CBool(ReportRow("QueryExpiredPasswords")))
                        ' Renders the table as HTML text for SendHTMLReport instead of CSV.
                        strReport = State.Service.ConvertDataTableToHTML(State.ReportData)
                        reportTitle = "Expiring Passwords"
                        If State.ReportData.Rows.Count <> 0 Then
                            State.HasResults = True
                        Else
                            State.HasResults = False
                        End If
                    Case "1"
                        State.ReportData = State.Service.CustomAuditingReport(CStr(ReportRow("AuditingPasswordListID")), CStr(ReportRow("AuditingActivity")), False, CStr(ReportRow("AuditingPlatform")), CStr(ReportRow("UserID")), CStr(ReportRow("IsSecurityAdmin")), CInt(ReportRow("AuditingQueryLastDays")), CInt(ReportRow("AuditingQueryLastHours")), CInt(ReportRow("AuditingQueryLastMins")), CStr(ReportRow("AuditingHAInstance")))
                        strReport = State.Service.ConvertDataTableToHTML(State.ReportData)
                        reportTitle = "Custom Auditing Report - General Users"
                        If State.ReportData.Rows.Count <> 0 Then
                            State.HasResults = True
                        Else
                            State.HasResults = False
                        End If
                    Case "2"
                        State.ReportData = State.Service.CustomAuditingReport(CStr(ReportRow("AuditingPasswordListID")), CStr(ReportRow("AuditingActivity")), True, CStr(ReportRow("AuditingPlatform")), CStr(ReportRow("UserID")), CStr(ReportRow("IsSecurityAdmin")), CInt(ReportRow("AuditingQueryLastDays")), CInt(ReportRow("AuditingQueryLastHours")), CInt(ReportRow("AuditingQueryLastMins")), CStr(ReportRow("AuditingHAInstance")))
                        strReport = State.Service.ConvertDataTableToHTML(State.ReportData)
                        reportTitle = "Custom Auditing Report - Security Admins"
                        If State.ReportData.Rows.Count <> 0 Then
                            State.HasResults = True
                        Else
                            State.HasResults = False
                        End If
                    Case "3"
                        State.ReportData = State.Service.QueryAuditing_Admin_Reporting("General")
                        strReport = State.Service.ConvertDataTableToHTML(State.ReportData)
                        reportTitle = "Audit Records - General"
                        If State.ReportData.Rows.Count <> 0 Then
                            State.HasResults = True
                        Else
                            State.HasResults = False
                        End If
                    Case "4"
                        State.ReportData = State.Service.QueryAuditing_Admin_Reporting("Passwords")
                        strReport = State.Service.ConvertDataTableToHTML(State.ReportData)
                        reportTitle = "Audit Records - Passwords"
                        If State.ReportData.Rows.Count <> 0 Then
                            State.HasResults = True
                        Else
                            State.HasResults = False
                        End If
                    Case "5"
                        State.ReportData = State.Service.ExportPermissionsReport()
                        strReport = State.Service.ConvertDataTableToHTML(State.ReportData)
                        reportTitle = "Password List Permissions"
                        If State.ReportData.Rows.Count <> 0 Then
                            State.HasResults = True
                        Else
                            State.HasResults = False
                        End If
                    Case "6"
                        State.ReportData = State.Service.PasswordReuseReport_Admin()
                        strReport = State.Service.ConvertDataTableToHTML(State.ReportData)
                        reportTitle = "Password Reuse Report"
                        If State.ReportData.Rows.Count <> 0 Then
                            State.HasResults = True
                        Else
                            State.HasResults = False
                        End If
                    Case "7"
                        State.ReportData = State.Service.AgedPasswordReport_Admin()
                        strReport = State.Service.ConvertDataTableToHTML(State.ReportData)
                        reportTitle = "Aged Password Report"
                        If State.ReportData.Rows.Count <> 0 Then
                            State.HasResults = True
                        Else
                            State.HasResults = False
                        End If
                    Case "8"
                        State.ReportData = State.Service.ExportEnumeratedPasswordsPermissionsReport()
                        strReport = State.Service.ConvertDataTableToHTML(State.ReportData)
                        reportTitle = "Enumerated Password Permissions"
                        If State.ReportData.Rows.Count <> 0 Then
                            State.HasResults = True
                        Else
                            State.HasResults = False
                        End If
                    Case "9"
                        State.ReportData = State.Service.PasswordStrengthReport_Admin(New String() {})
                        strReport = State.Service.ConvertDataTableToHTML(State.ReportData)
                        reportTitle = "Password Strength Compliance Report"
                        If State.ReportData.Rows.Count <> 0 Then
                            State.HasResults = True
                        Else
                            State.HasResults = False
                        End If
                    Case "10"
                        State.ReportData = State.Service.ExportSecurityGroupsMemberships_Admin()
                        strReport = State.Service.ConvertDataTableToHTML(State.ReportData)
                        reportTitle = "Security Group Membership"
                        If State.ReportData.Rows.Count <> 0 Then
                            State.HasResults = True
                        Else
                            State.HasResults = False
                        End If
                    Case "11"
                        State.ReportData = State.Service.QueryUsersForExporting(New String() {})
                        strReport = State.Service.ConvertDataTableToHTML(State.ReportData)
                        reportTitle = "User Accounts"
                        If State.ReportData.Rows.Count <> 0 Then
                            State.HasResults = True
                        Else
                            State.HasResults = False
                        End If
                    Case "12"
                        State.ReportData = State.Service.SecurityAdministratorsReport_Admin()
                        strReport = State.Service.ConvertDataTableToHTML(State.ReportData)
                        reportTitle = "Security Administrators"
                        If State.ReportData.Rows.Count <> 0 Then
                            State.HasResults = True
                        Else
                            State.HasResults = False
                        End If
                    Case "14"
                        State.ReportData = State.Service.PasswordLastUpdatedReport_Admin()
                        strReport = State.Service.ConvertDataTableToHTML(State.ReportData)
                        reportTitle = "Password Last Updated Report"
                        If State.ReportData.Rows.Count <> 0 Then
                            State.HasResults = True
                        Else
                            State.HasResults = False
                        End If
                End Select

                ' Same suppression test as on the CSV path, evaluated against the HasResults just
                ' set.
                If ReportRow("DoNotSendEmailNoResults") = "True" And Not State.HasResults Then
                Else
                    State.Service.SendHTMLReport(ReportRow("ReportName").ToString(), ReportRow("Description").ToString(), ReportRow("CCEmailAddresses").ToString(), ReportRow("FileName").ToString(), CBool(ReportRow("AppendDate")), strReport, ReportRow("EmailAddress").ToString(), ReportRow("FirstName").ToString())
                End If
            End If

            ' Repeats the suppression test so an audit entry is added exactly when a send call was
            ' made. If the send method throws, this point is never reached and no audit entry is
            ' written.
            If ReportRow("DoNotSendEmailNoResults") = "True" And Not State.HasResults Then
            Else
                Dim auditDescription As String = ""
                ' reportTitle is the fixed label chosen by the matched Case, while ReportName is
                ' the user-given name. For an unmatched ReportType the title part reads ''.
                auditDescription = "An email was sent to " & ReportRow("FirstName").ToString() & " " & ReportRow("Surname").ToString() & " (" & ReportRow("EmailAddress").ToString() & ") for the Scheduled Report '" & reportTitle & "' named as '" & ReportRow("ReportName").ToString() & "'."
                State.Service.AddAuditing("Email Sent", auditDescription, 0, 0, "")
            End If

            strReport = Nothing
        End Sub
    End Class

    ''' <summary>
    ''' Shared working state between ReportJob.ExecuteReport and the service: the last fetched
    ''' table, whether it had rows, and the service that runs queries and sends mail.
    ''' </summary>
    Friend NotInheritable Class ReportBatchState
        Public ReportData As DataTable
        ''' <summary>
        ''' Set by every matched ReportType case and read by both the send and audit suppression
        ''' tests.
        ''' </summary>
        Public HasResults As Boolean
        ''' <summary>
        ''' Supplies every query, rendering, mailing and auditing call in ExecuteReport, so it must
        ''' be non-Nothing before a job runs.
        ''' </summary>
        Public Service As PasswordstateService

        ''' <summary>
        ''' Copies ReportData by reference, because DataTable is a class, so both states share one
        ''' table. Service is not copied and must be assigned separately.
        ''' </summary>
        Public Sub New(other As ReportBatchState)
            If other IsNot Nothing Then
                ReportData = other.ReportData
                HasResults = other.HasResults
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Tests a single named column against one expected value, either as text or as an integer.
    ''' </summary>
    Friend NotInheritable Class SingleColumnFilter
        Public ColumnName As String
        Public ExpectedValue As String

        Public Sub New(other As SingleColumnFilter)
            If other IsNot Nothing Then
                ColumnName = other.ColumnName
                ExpectedValue = other.ExpectedValue
            End If
        End Sub

        ''' <summary>
        ''' AndAlso stops at a null or empty cell and returns False without calling ToLower. An
        ''' ExpectedValue of Nothing still throws once the cell is non-empty. "Yes" matches "YES".
        ''' </summary>
        Friend Function MatchesStringColumn(myRow As DataRow) As Boolean
            Return Not String.IsNullOrEmpty(myRow.Field(Of String)(ColumnName)) AndAlso myRow.Field(Of String)(ColumnName).ToLower() = ExpectedValue.ToLower()
        End Function

        ''' <summary>
        ''' Same implicit string-to-number conversion as MatchesIntKeys: "7" matches 7, non-numeric
        ''' text throws InvalidCastException, and a DBNull cell throws.
        ''' </summary>
        Friend Function MatchesIntColumn(myRow As DataRow) As Boolean
            Return myRow.Field(Of Integer)(ColumnName) = ExpectedValue
        End Function
    End Class

#Region "* ** *** ***** *********** *************** Helper Functions *************** ***********  ***** *** ** *"

    ''' <summary>
    ''' Syslog facility codes taken from declaration order, from Kernel = 0 up to Local7 = 23, for
    ''' example Local0 = 16. Inserting or reordering members would shift every later value.
    ''' </summary>
    Enum Facility
        Kernel
        User
        Mail
        Daemon
        Auth
        Syslog
        Lpr
        News
        UUCP
        Clock
        Auth2
        FTP
        NTP
        Audit
        Alert
        Clock2
        Local0
        Local1
        Local2
        Local3
        Local4
        Local5
        Local6
        Local7
    End Enum

    ''' <summary>
    ''' Syslog severities from Emergency = 0 to Debug = 7; Error is bracketed because it is a Visual
    ''' Basic keyword. Syslog combines the two as facility × 8 + severity, so Local0 with Warning
    ''' gives 16 × 8 + 4 = 132. Level.Alert (1) and Facility.Alert (14) are different values.
    ''' </summary>
    Enum Level
        Emergency
        Alert
        Critical
        [Error]
        Warning
        Notice
        Information
        Debug
    End Enum

#End Region

End Class
