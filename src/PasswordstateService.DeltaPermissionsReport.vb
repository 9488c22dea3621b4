' Reports how access to a password list or a single password changed, by comparing a before-change
' ACL snapshot from the caller with the ACL read from the database at call time.
' GenerateDeltaPermissionsReport first gathers recipients from administrator entries, then labels
' each entry as added, removed, expiry-updated or unchanged, renders those rows as an HTML table
' and queues one email per recipient. QueryPasswordListsACL and QueryPasswordsACL supply the
' current ACL over OLE DB, merging user entries and security group entries into one table. The
' snapshot must therefore be taken before the change is saved, and the report generated after it.
' All three use the class's strDBConnectionString and write failures to the service's event log
' instead of throwing.
Imports System.Security.Cryptography
Imports System.Text
Imports System.Timers
Imports System.ServiceProcess
Imports System.Math
Imports System.Text.RegularExpressions
Imports System.Linq
Imports System.Web.Script.Serialization
Imports System.DirectoryServices
Imports System.DirectoryServices.AccountManagement
Imports Newtonsoft.Json
Imports System.Data.SQLite
Imports System.Net
Imports System.Net.Mail
Imports System.Data.SqlClient

Partial Public Class PasswordstateService
    Inherits ServiceBase

#Region "Varibles"

    ' Global String Variables for all functions/subs to be able to query...

#End Region


#Region "Helper Methods for Report Category"


    ''' <summary>
    ''' Emails a delta report of access changes on a password list (when PasswordID is empty) or on
    ''' a single password (when PasswordID is set). Only administrators of the list receive it.
    ''' OriginalPermissionsDataTable holds the entries from before the change and must carry UserID,
    ''' SecurityGroupID, Permissions, AccessExpiresAt and UserSecurityGroup columns.
    ''' PasswordListID must be numeric, because CInt is applied to it. Any exception is written to
    ''' the event log and never rethrown, so emails queued before the failure stay queued.
    ''' </summary>
    Public Sub GenerateDeltaPermissionsReport(PasswordListID As String, PasswordID As String, PasswordList As String, Title As String, OriginalPermissionsDataTable As DataTable, ExpiryModified As Boolean)

        'Passwords - Password List
        'Passwords - Password

        Dim LastSentNotificationSQL As String = ""
        ' Rebuilt for every administrator entry, because the query text depends on whether the
        ' entry is a user or a group.
        Dim UserSecurityGroupsSQL As String = ""
        Dim HtmlBody As String = ""
        Dim EmailsQueued As Integer = 0

        ' Recipients, one row per distinct UserID, filled from the administrator entries and used
        ' at the end to queue one email each.
        Dim UserEmailsDataTable As New DataTable
        Dim CurrentPermissionsDataTable As New DataTable
        Dim UserSecurityGroupsDataTable As New DataTable
        ' Despite its name, this is a DataTable of report rows: ChangeType holds "+", "-", "E" or
        ' a single space, the four permission columns hold "X" or empty, and ExpiresAt holds the
        ' expiry to display.
        Dim StringBuilder As New DataTable
        Dim UpdatedPermissionsDataTable As New DataTable

        UserEmailsDataTable.Columns.Add("UserID")
        UserEmailsDataTable.Columns.Add("FirstName")
        UserEmailsDataTable.Columns.Add("EmailAddress")

        StringBuilder.Columns.Add("ChangeType")
        StringBuilder.Columns.Add("UserOrSecurityGroup")
        StringBuilder.Columns.Add("GuestPermissions")
        StringBuilder.Columns.Add("ViewPermissions")
        StringBuilder.Columns.Add("ModifyPermissions")
        StringBuilder.Columns.Add("AdminPermissions")
        StringBuilder.Columns.Add("ExpiresAt")

        ' Same column layout and types that QueryPasswordListsACL produces, so its rows can be
        ' copied across field by field.
        UpdatedPermissionsDataTable.Columns.Add("PasswordListACLID").DataType = GetType(System.Int32)
        UpdatedPermissionsDataTable.Columns.Add("Permissions")
        UpdatedPermissionsDataTable.Columns.Add("SecurityGroupID").DataType = GetType(System.Int32)
        UpdatedPermissionsDataTable.Columns.Add("UserID")
        UpdatedPermissionsDataTable.Columns.Add("PasswordListID").DataType = GetType(System.Int32)
        UpdatedPermissionsDataTable.Columns.Add("AccessExpiresAt")
        UpdatedPermissionsDataTable.Columns.Add("UserSecurityGroup")
        UpdatedPermissionsDataTable.Columns.Add("ADSecurityGroup").DataType = GetType(System.Boolean)
        UpdatedPermissionsDataTable.Columns.Add("AccessNotes")

        Try

            ' In password mode the administrators are read from the parent list's current ACL. In
            ' list mode they come from the caller's snapshot, so an administrator removed by the
            ' change still receives the report while a newly added one does not.
            If PasswordID.ToString <> "" Then

                Dim PermissionsDataTable As New DataTable
                PermissionsDataTable = QueryPasswordListsACL(CInt(PasswordListID))

                For Each row As DataRow In PermissionsDataTable.Rows
                    ' Every value is copied; ToString turns DBNull in the text columns into "",
                    ' while the typed ID columns keep DBNull.
                    UpdatedPermissionsDataTable.Rows.Add(row("PasswordListACLID"), row("Permissions").ToString(), row("SecurityGroupID"), row("UserID").ToString(), row("PasswordListID"), row("AccessExpiresAt").ToString(), row("UserSecurityGroup").ToString(), row("ADSecurityGroup"), row("AccessNotes").ToString())
                Next
            Else
                ' This shares the caller's table rather than copying it, and discards the columns
                ' set up above; the recipient loop reads only UserID, SecurityGroupID and
                ' Permissions from it.
                UpdatedPermissionsDataTable = OriginalPermissionsDataTable
            End If

            For Each row As DataRow In UpdatedPermissionsDataTable.Rows

                ' Only administrator entries ("A") produce recipients; guest, view and modify
                ' holders are never emailed.
                If row("Permissions") = "A" Then

                    ' A fresh connection is opened for each administrator entry, so a list with
                    ' many administrator entries costs one round trip per entry.
                    Using Connection As New Data.OleDb.OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
                        Connection.Open()

                        Dim Command As OleDb.OleDbCommand = New OleDb.OleDbCommand(UserSecurityGroupsSQL, Connection)

                        ' An entry with no SecurityGroupID is a user entry (DBNull.ToString gives
                        ' ""), so only that user is looked up; otherwise every member of the group
                        ' is expanded through SecurityGroupsMembership.
                        If row("SecurityGroupID").ToString() = "" Then

                            UserSecurityGroupsSQL = "SELECT UserAccounts.UserID, UserAccounts.FirstName, UserAccounts.EmailAddress "
                            UserSecurityGroupsSQL += "FROM [UserAccounts] "
                            ' Users with an empty email address are filtered out here and never
                            ' reach the recipient table. The ? is a positional OLE DB parameter
                            ' filled by the AddWithValue call below.
                            UserSecurityGroupsSQL += "WHERE (UserAccounts.UserID = ?) AND (UserAccounts.EmailAddress <> '') "

                            Command = New OleDb.OleDbCommand(UserSecurityGroupsSQL, Connection)
                            Command.Parameters.AddWithValue("UserID", row("UserID"))
                        Else
                            UserSecurityGroupsSQL = "SELECT UserAccounts.UserID, UserAccounts.FirstName, UserAccounts.EmailAddress "
                            UserSecurityGroupsSQL += "FROM [UserAccounts] "
                            UserSecurityGroupsSQL += "INNER JOIN [SecurityGroupsMembership] ON SecurityGroupsMembership.UserID = UserAccounts.UserID "
                            UserSecurityGroupsSQL += "WHERE (UserAccounts.EmailAddress <> '') AND (SecurityGroupsMembership.SecurityGroupID = ?) "

                            Command = New OleDb.OleDbCommand(UserSecurityGroupsSQL, Connection)
                            Command.Parameters.AddWithValue("SecurityGroupID", row("SecurityGroupID"))
                        End If

                        Dim Reader As OleDb.OleDbDataReader = Command.ExecuteReader()

                        ' If the user or group yields no row, nothing is added and the loop moves
                        ' on to the next entry.
                        If (Reader.HasRows) Then
                            While Reader.Read()

                                ' A linear scan de-duplicates by UserID, so a person who is an
                                ' administrator directly and through one or more groups gets only
                                ' one email; the first row read for that UserID is the one kept.
                                Dim UserAlreadyExists As Boolean = False

                                For Each userRow As DataRow In UserEmailsDataTable.Rows
                                    If userRow("UserID").ToString() = Reader("UserID").ToString() Then
                                        UserAlreadyExists = True
                                    End If
                                Next

                                If UserAlreadyExists = False Then
                                    UserEmailsDataTable.Rows.Add(Reader("UserID").ToString(), Reader("FirstName").ToString(), Reader("EmailAddress").ToString())
                                End If
                                UserAlreadyExists = False
                            End While
                        End If

                        Reader.Dispose()
                        Command.Dispose()
                        Connection.Dispose()
                    End Using

                End If

            Next

            ' With no recipient (no administrator entries, or none with an email address) nothing
            ' is compared and nothing is queued.
            If UserEmailsDataTable.Rows.Count() > 0 Then


                ' The current ACL is read now, after the change, and is compared below with the
                ' snapshot taken before it.
                If PasswordID = "" Then
                    CurrentPermissionsDataTable = QueryPasswordListsACL(CInt(PasswordListID))
                Else
                    ' CInt here means PasswordID must be numeric in password mode; the rows then
                    ' come from the password's own ACL rather than the list's.
                    CurrentPermissionsDataTable = QueryPasswordsACL(CInt(PasswordID))
                End If


                ' Used by both comparison passes and reset at the end of each outer iteration,
                ' together with the four permission flags.
                Dim UserExistsInCurrentPermissions As Boolean = False

                Dim guestP As String = ""
                Dim viewP As String = ""
                Dim modifyP As String = ""
                Dim adminP As String = ""

                Dim HtmlTable As String

                ' First pass: each snapshot entry is looked for in the current ACL by exact match
                ' on UserID, SecurityGroupID and Permissions. For example, a user who had "V"
                ' before and "M" after has no match, so this pass emits a "-" row with View marked
                ' and the second pass emits a "+" row with Modify marked.
                For Each row As DataRow In OriginalPermissionsDataTable.Rows

                    For Each updatedRow As DataRow In CurrentPermissionsDataTable.Rows

                        ' All three fields are compared as text, so two entries with DBNull
                        ' SecurityGroupID match as "" and "".
                        If row("UserID").ToString() = updatedRow("UserID").ToString() And row("SecurityGroupID").ToString() = updatedRow("SecurityGroupID").ToString() And row("Permissions").ToString() = updatedRow("Permissions").ToString() Then

                            ' The flag set depends on the entry's Permissions letter; a letter
                            ' other than G, V, M or A leaves all four columns blank.
                            Select Case row("Permissions").ToString()
                                Case "G"
                                    guestP = "X"
                                Case "V"
                                    viewP = "X"
                                Case "M"
                                    modifyP = "X"
                                Case "A"
                                    adminP = "X"
                            End Select

                            ' User entries show as the display name followed by the UserID in
                            ' brackets, e.g. UserID 17 gives the name followed by " (17)"; group
                            ' entries show the group name alone.
                            If row("SecurityGroupID").ToString() = "" Then
                                ' With ExpiryModified False no "E" row is ever produced, even if
                                ' the dates differ, and the Expire column still shows the current
                                ' expiry. With it True, an entry whose AccessExpiresAt text
                                ' changed, for example from a date to "", is marked "E".
                                If ExpiryModified = False Then
                                    StringBuilder.Rows.Add(" ", row("UserSecurityGroup").ToString() + " (" + row("UserID").ToString() + ")", guestP, viewP, modifyP, adminP, updatedRow("AccessExpiresAt").ToString())
                                Else
                                    If row("AccessExpiresAt").ToString() <> updatedRow("AccessExpiresAt").ToString() Then
                                        StringBuilder.Rows.Add("E", row("UserSecurityGroup").ToString() + " (" + row("UserID").ToString() + ")", guestP, viewP, modifyP, adminP, updatedRow("AccessExpiresAt").ToString())
                                    Else
                                        StringBuilder.Rows.Add(" ", row("UserSecurityGroup").ToString() + " (" + row("UserID").ToString() + ")", guestP, viewP, modifyP, adminP, updatedRow("AccessExpiresAt").ToString())
                                    End If
                                End If
                            Else
                                If ExpiryModified = False Then
                                    StringBuilder.Rows.Add(" ", row("UserSecurityGroup").ToString(), guestP, viewP, modifyP, adminP, updatedRow("AccessExpiresAt").ToString())
                                Else
                                    If row("AccessExpiresAt").ToString() <> updatedRow("AccessExpiresAt").ToString() Then
                                        StringBuilder.Rows.Add("E", row("UserSecurityGroup").ToString(), guestP, viewP, modifyP, adminP, updatedRow("AccessExpiresAt").ToString())
                                    Else
                                        StringBuilder.Rows.Add(" ", row("UserSecurityGroup").ToString(), guestP, viewP, modifyP, adminP, updatedRow("AccessExpiresAt").ToString())
                                    End If
                                End If

                            End If

                            ' Marks the snapshot entry as still present, which suppresses its "-"
                            ' row below.
                            UserExistsInCurrentPermissions = True

                        End If

                    Next

                    ' No current entry matched, so the permission was removed; the row shows the
                    ' snapshot's expiry because no current value exists.
                    If UserExistsInCurrentPermissions = False Then


                        Select Case row("Permissions").ToString()
                            Case "G"
                                guestP = "X"
                            Case "V"
                                viewP = "X"
                            Case "M"
                                modifyP = "X"
                            Case "A"
                                adminP = "X"
                        End Select


                        If row("SecurityGroupID").ToString() = "" Then
                            StringBuilder.Rows.Add("-", row("UserSecurityGroup").ToString() + " (" + row("UserID").ToString() + ")", guestP, viewP, modifyP, adminP, row("AccessExpiresAt").ToString())
                        Else
                            StringBuilder.Rows.Add("-", row("UserSecurityGroup").ToString(), guestP, viewP, modifyP, adminP, row("AccessExpiresAt").ToString())
                        End If

                    End If

                    ' Resetting here keeps one entry's flags and match state from leaking into the
                    ' next iteration.
                    UserExistsInCurrentPermissions = False
                    guestP = ""
                    viewP = ""
                    modifyP = ""
                    adminP = ""
                Next


                ' Second pass, in the reverse direction: each current entry with no exact match in
                ' the snapshot is new and gets a "+" row. Entries present in both appear only
                ' once, from the first pass.
                For Each row As DataRow In CurrentPermissionsDataTable.Rows

                    For Each updatedRow As DataRow In OriginalPermissionsDataTable.Rows

                        If updatedRow("UserID").ToString() = row("UserID").ToString() And updatedRow("SecurityGroupID").ToString() = row("SecurityGroupID").ToString() And updatedRow("Permissions").ToString() = row("Permissions").ToString() Then
                            UserExistsInCurrentPermissions = True
                        End If

                    Next

                    ' Added entries show their current expiry.
                    If UserExistsInCurrentPermissions = False Then


                        Select Case row("Permissions").ToString()
                            Case "G"
                                guestP = "X"
                            Case "V"
                                viewP = "X"
                            Case "M"
                                modifyP = "X"
                            Case "A"
                                adminP = "X"
                        End Select


                        If row("SecurityGroupID").ToString() = "" Then
                            StringBuilder.Rows.Add("+", row("UserSecurityGroup").ToString() + " (" + row("UserID").ToString() + ")", guestP, viewP, modifyP, adminP, row("AccessExpiresAt").ToString())
                        Else
                            StringBuilder.Rows.Add("+", row("UserSecurityGroup").ToString(), guestP, viewP, modifyP, adminP, row("AccessExpiresAt").ToString())
                        End If

                    End If

                    ' Same reset as in the first pass, for the next current entry.
                    UserExistsInCurrentPermissions = False
                    guestP = ""
                    viewP = ""
                    modifyP = ""
                    adminP = ""
                Next

                HtmlTable = ""

                ' The body is rebuilt from scratch for every recipient; its content does not
                ' depend on the recipient, so every email carries the same table.
                For Each row As DataRow In UserEmailsDataTable.Rows

                    If PasswordID = "" Then
                        ' The link is built from strSiteURL with /plid= and the numeric list ID;
                        ' the list name is HTML-encoded before it is inserted as link text.
                        HtmlTable = "There as been some recent permission changes to the Password List <a href='" + strSiteURL + "/plid=" + PasswordListID.ToString() + "' title=" + """" + "" + """" + ">" + WebUtility.HtmlEncode(PasswordList.ToString()) + "</a> made by the 'Passwordstate Windows Service'. "
                    Else
                        ' Password mode links both the password (/pid=) and, in brackets, its
                        ' parent list (/plid=), encoding the title and list name.
                        HtmlTable = "There as been some recent permission changes to the Password <a href='" + strSiteURL + "/pid=" + PasswordID.ToString() + "' title=" + """" + "" + """" + ">" + WebUtility.HtmlEncode(Title.ToString()) + "</a> (<a href='" + strSiteURL + "/plid=" + PasswordListID.ToString() + "' title=" + """" + "" + """" + ">" + WebUtility.HtmlEncode(PasswordList.ToString()) + "</a>) made by the 'Passwordstate Windows Service'. "
                    End If
                    HtmlTable += "The <b>Delta</b> column indicates which permissions have been added (+), removed (-), Expiry Date updated (E), and remain unchanged (blank).<br><br><br><br>"


                    ' Formatting is written inline on each element so it travels with the email
                    ' body.
                    HtmlTable += "<table border=" + """" + "0" + """" + " cellpadding=" + """" + "0" + """" + " cellspacing=" + """" + "0" + """" + " style=" + """" + "font-family:Calibri, sans-serif;font-size:11.0pt;font-weight:"
                    HtmlTable += "400" + ";" + """" + ">"

                    HtmlTable += "<tr>"
                    HtmlTable += "<td width=" + """" + "3" + """" + " style=" + """" + "background:" + "#4472C4" + ";color:#ffffff;text-align:center;padding-left:5pt;" + """" + ">&nbsp;</td>"
                    HtmlTable += "<td width=" + """" + "64" + """" + " style=" + """" + "background:" + "#4472C4" + ";color:#ffffff;text-align:center;" + """" + ">Delta</td>"
                    HtmlTable += "<td style=" + """" + "background:" + "#4472C4" + ";color:#ffffff;text-align:left;" + """" + ">User or Security Group</td>"
                    ' Guest and Admin columns exist only in list mode, so a password-mode table
                    ' has six columns against eight. Each row branch below repeats the same two
                    ' conditions so its cells line up with these headers.
                    If PasswordID.ToString() = "" Then HtmlTable += "<td width=" + """" + "64" + """" + " style=" + """" + "background:" + "#4472C4" + ";color:#ffffff;text-align:center;" + """" + ">Guest</td>"
                    HtmlTable += "<td width=" + """" + "64" + """" + " style=" + """" + "background:" + "#4472C4" + ";color:#ffffff;text-align:center;" + """" + ">View</td>"
                    HtmlTable += "<td width=" + """" + "64" + """" + " style=" + """" + "background:" + "#4472C4" + ";color:#ffffff;text-align:center;" + """" + ">Modify</td>"
                    If PasswordID.ToString() = "" Then HtmlTable += "<td width=" + """" + "64" + """" + " style=" + """" + "background:" + "#4472C4" + ";color:#ffffff;text-align:center;" + """" + ">Admin</td>"
                    HtmlTable += "<td style=" + """" + "background:" + "#4472C4" + ";color:#ffffff;text-align:center;padding-right:5pt;" + """" + ">Expire</td>"
                    HtmlTable += "</tr>"


                    'sort the datatable
                    Dim AllumDataView = New DataView(StringBuilder)
                    ' Sorting by name puts the "-" and "+" rows for the same user or group next to
                    ' each other, so a change from View to Modify reads as two adjacent rows.
                    AllumDataView.Sort = " UserOrSecurityGroup ASC"
                    For Each updatedRow As DataRowView In AllumDataView

                        ' Removed rows are shaded across every cell; the same shade marks a
                        ' cleared expiry in "E" rows below.
                        If updatedRow("ChangeType") = "-" Then

                            HtmlTable += "<tr>"
                            HtmlTable += "<td width=" + """" + "3" + """" + " style=" + """" + "text-align:center;background:" + "#F8CBAD" + ";" + """" + ">&nbsp;</td>"
                            ' ChangeType is written unencoded; it can only be one of the fixed
                            ' markers set above.
                            HtmlTable += "<td width=" + """" + "64" + """" + " style=" + """" + "text-align:center;background:" + "#F8CBAD" + ";" + """" + ">" + updatedRow("ChangeType").ToString() + "</td>"
                            HtmlTable += "<td style=" + """" + "text-align:left;background:" + "#F8CBAD" + ";" + """" + ">" + WebUtility.HtmlEncode(updatedRow("UserOrSecurityGroup").ToString()) + "</td>"

                            If PasswordID.ToString() = "" Then HtmlTable += "<td width=" + """" + "64" + """" + " style=" + """" + "text-align:center;background:" + "#F8CBAD" + ";" + """" + ">" + updatedRow("GuestPermissions").ToString() + "</td>"
                            HtmlTable += "<td width=" + """" + "64" + """" + " style=" + """" + "text-align:center;background:" + "#F8CBAD" + ";" + """" + ">" + updatedRow("ViewPermissions").ToString() + "</td>"
                            HtmlTable += "<td width=" + """" + "64" + """" + " style=" + """" + "text-align:center;background:" + "#F8CBAD" + ";" + """" + ">" + updatedRow("ModifyPermissions").ToString() + "</td>"
                            If PasswordID.ToString() = "" Then HtmlTable += "<td width=" + """" + "64" + """" + " style=" + """" + "text-align:center;background:" + "#F8CBAD" + ";" + """" + ">" + updatedRow("AdminPermissions").ToString() + "</td>"
                            HtmlTable += "<td style=" + """" + "text-align:center;background:" + "#F8CBAD" + ";" + """" + ">" + updatedRow("ExpiresAt").ToString() + "</td>"

                            HtmlTable += "</tr>"

                            ''''''''''''''''''''''
                            ' Added
                            ''''''''''''''''''''''
                        ElseIf updatedRow("ChangeType") = "+" Then

                            ' Added rows use the shade that also marks a new expiry date in "E"
                            ' rows.
                            HtmlTable += "<tr>"
                            HtmlTable += "<td width=" + """" + "3" + """" + " style=" + """" + "text-align:center;background:" + "#C6E0B4" + ";" + """" + ">&nbsp;</td>"
                            HtmlTable += "<td width=" + """" + "64" + """" + " style=" + """" + "text-align:center;background:" + "#C6E0B4" + ";" + """" + ">" + updatedRow("ChangeType").ToString() + "</td>"
                            HtmlTable += "<td style=" + """" + "text-align:left;background:" + "#C6E0B4" + ";" + """" + ">" + WebUtility.HtmlEncode(updatedRow("UserOrSecurityGroup").ToString()) + "</td>"

                            If PasswordID.ToString() = "" Then HtmlTable += "<td width=" + """" + "64" + """" + " style=" + """" + "text-align:center;background:" + "#C6E0B4" + ";" + """" + ">" + updatedRow("GuestPermissions").ToString() + "</td>"
                            HtmlTable += "<td width=" + """" + "64" + """" + " style=" + """" + "text-align:center;background:" + "#C6E0B4" + ";" + """" + ">" + updatedRow("ViewPermissions").ToString() + "</td>"
                            HtmlTable += "<td width=" + """" + "64" + """" + " style=" + """" + "text-align:center;background:" + "#C6E0B4" + ";" + """" + ">" + updatedRow("ModifyPermissions").ToString() + "</td>"
                            If PasswordID.ToString() = "" Then HtmlTable += "<td width=" + """" + "64" + """" + " style=" + """" + "text-align:center;background:" + "#C6E0B4" + ";" + """" + ">" + updatedRow("AdminPermissions").ToString() + "</td>"
                            HtmlTable += "<td style=" + """" + "text-align:center;background:" + "#C6E0B4" + ";" + """" + ">" + updatedRow("ExpiresAt").ToString() + "</td>"

                            HtmlTable += "</tr>"


                            '''''''''''''''''''''''''''''''''''
                            ' Expiry removed or modified
                            '''''''''''''''''''''''''''''''''''
                        ElseIf updatedRow("ChangeType") = "E" Then

                            ' Expiry rows are unshaded except for the Expire cell, which carries
                            ' the change.
                            HtmlTable += "<tr>"
                            HtmlTable += "<td width=" + """" + "3" + """" + " style=" + """" + "text-align:center;" + """" + ">&nbsp;</td>"
                            HtmlTable += "<td width=" + """" + "64" + """" + " style=" + """" + "text-align:center;" + """" + ">" + updatedRow("ChangeType").ToString() + "</td>"
                            HtmlTable += "<td style=" + """" + "text-align:left;" + """" + ">" + WebUtility.HtmlEncode(updatedRow("UserOrSecurityGroup").ToString()) + "</td>"
                            If PasswordID.ToString() = "" Then HtmlTable += "<td width=" + """" + "64" + """" + " style=" + """" + "text-align:center;" + """" + ">" + updatedRow("GuestPermissions").ToString() + "</td>"
                            HtmlTable += "<td width=" + """" + "64" + """" + " style=" + """" + "text-align:center;" + """" + ">" + updatedRow("ViewPermissions").ToString() + "</td>"
                            HtmlTable += "<td width=" + """" + "64" + """" + " style=" + """" + "text-align:center;" + """" + ">" + updatedRow("ModifyPermissions").ToString() + "</td>"
                            If PasswordID.ToString() = "" Then HtmlTable += "<td width=" + """" + "64" + """" + " style=" + """" + "text-align:center;" + """" + ">" + updatedRow("AdminPermissions").ToString() + "</td>"

                            ' An empty new expiry means the expiry was cleared and is shown as
                            ' "Expiry Removed" instead of a blank cell; otherwise the new date is
                            ' shown.
                            If updatedRow("ExpiresAt").ToString() <> "" Then
                                HtmlTable += "<td style=" + """" + "text-align:center;background:" + "#C6E0B4" + ";" + """" + ">" + updatedRow("ExpiresAt").ToString() + "</td>"
                            Else
                                HtmlTable += "<td style=" + """" + "text-align:center;background:" + "#F8CBAD" + ";" + """" + ">Expiry Removed</td>"
                            End If

                            HtmlTable += "</tr>"

                            '''''''''''''''''''''''''
                            ' Unchanged
                            '''''''''''''''''''''''''
                        Else
                            ' Unchanged rows, whose ChangeType is a single space, render without
                            ' shading.
                            HtmlTable += "<tr>"
                            HtmlTable += "<td width=" + """" + "3" + """" + " style=" + """" + "text-align:center;" + """" + ">&nbsp;</td>"
                            HtmlTable += "<td width=" + """" + "64" + """" + " style=" + """" + "text-align:center;" + """" + ">" + updatedRow("ChangeType").ToString() + "</td>"
                            HtmlTable += "<td style=" + """" + "text-align:left;" + """" + ">" + WebUtility.HtmlEncode(updatedRow("UserOrSecurityGroup").ToString()) + "</td>"
                            If PasswordID.ToString() = "" Then HtmlTable += "<td width=" + """" + "64" + """" + " style=" + """" + "text-align:center;" + """" + ">" + updatedRow("GuestPermissions").ToString() + "</td>"
                            HtmlTable += "<td width=" + """" + "64" + """" + " style=" + """" + "text-align:center;" + """" + ">" + updatedRow("ViewPermissions").ToString() + "</td>"
                            HtmlTable += "<td width=" + """" + "64" + """" + " style=" + """" + "text-align:center;" + """" + ">" + updatedRow("ModifyPermissions").ToString() + "</td>"
                            If PasswordID.ToString() = "" Then HtmlTable += "<td width=" + """" + "64" + """" + " style=" + """" + "text-align:center;" + """" + ">" + updatedRow("AdminPermissions").ToString() + "</td>"
                            HtmlTable += "<td style=" + """" + "text-align:center;" + """" + ">" + updatedRow("ExpiresAt").ToString() + "</td>"
                            HtmlTable += "</tr>"
                        End If
                    Next

                    HtmlTable += "</table>"

                    ' List mode passes the list name in the fifth argument and leaves Title empty;
                    ' password mode passes Title in the sixth and leaves the list name empty.
                    ' HtmlTable is passed as the body in both cases.
                    If PasswordID = "" Then
                        QueueEmail("Delta Permissions Report", row("UserID").ToString(), row("EmailAddress").ToString(), row("FirstName").ToString(), PasswordList, "", "", "", "", HtmlTable, "", "")
                    Else
                        QueueEmail("Delta Permissions Report", row("UserID").ToString(), row("EmailAddress").ToString(), row("FirstName").ToString(), "", Title, "", "", "", HtmlTable, "", "")
                    End If

                Next

            End If

            ' These only clear local references; the parameter is passed ByVal, so the caller's
            ' snapshot table is unaffected.
            OriginalPermissionsDataTable = Nothing
            UserSecurityGroupsDataTable = Nothing
            CurrentPermissionsDataTable = Nothing
            UserEmailsDataTable = Nothing
            StringBuilder = Nothing
            UpdatedPermissionsDataTable = Nothing

        Catch ex As Exception
            EventLog.WriteEntry("An error has occurred executing the call 'GenerateDeltaPermissionsReport' - " + ex.Message + "&stacktrace=" + ex.StackTrace, EventLogEntryType.Error)
        End Try

    End Sub


    ' This function is required here as well as the main Web app....
    Public Function QueryPasswordListsACL(PasswordListID As Integer) As DataTable

        ' Reads the current ACL of one password list into a table with the column layout that
        ' GenerateDeltaPermissionsReport copies into UpdatedPermissionsDataTable. On any error the
        ' failure is logged and the table is returned as far as it was filled, possibly with no
        ' columns or rows, so callers see an empty ACL rather than an exception.
        Dim strSQL As String = ""
        Dim dtPermissions As New DataTable

        Try
            Using Connection As New Data.OleDb.OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)

                Connection.Open()

                ' The first half returns user entries with display name "FirstName Surname"
                ' (COALESCE turns a missing part into an empty string) and ADSecurityGroup 0; the
                ' second half returns group entries with the group name and its ADSecurityGroup
                ' value. Entries whose user or group row is absent are dropped by the inner joins.
                strSQL = "SELECT PasswordListsACL.*, COALESCE(UserAccounts.FirstName, '') + ' ' +  COALESCE(UserAccounts.Surname, '') AS UserSecurityGroup, 0 AS ADSecurityGroup "
                strSQL += "FROM [PasswordListsACL] "
                strSQL += "INNER JOIN [UserAccounts] ON PasswordListsACL.UserID = UserAccounts.UserID "
                strSQL += "WHERE (PasswordListID = ?) "
                strSQL += "UNION ALL "
                strSQL += "SELECT PasswordListsACL.*, SecurityGroups.SecurityGroupName AS UserSecurityGroup, ADSecurityGroup "
                strSQL += "FROM [PasswordListsACL] "
                strSQL += "INNER JOIN [SecurityGroups] ON PasswordListsACL.SecurityGroupID = SecurityGroups.SecurityGroupID "
                strSQL += "WHERE (PasswordListID = ?) "
                ' ORDER BY applies to the combined UNION ALL result, so users and groups are
                ' interleaved by display name.
                strSQL += "ORDER BY UserSecurityGroup"

                dtPermissions = New DataTable
                dtPermissions.Columns.Add("PasswordListACLID").DataType = GetType(System.Int32)
                dtPermissions.Columns.Add("Permissions")
                dtPermissions.Columns.Add("SecurityGroupID").DataType = GetType(System.Int32)
                dtPermissions.Columns.Add("UserID")
                dtPermissions.Columns.Add("PasswordListID").DataType = GetType(System.Int32)
                dtPermissions.Columns.Add("AccessExpiresAt")
                dtPermissions.Columns.Add("UserSecurityGroup")
                dtPermissions.Columns.Add("ADSecurityGroup").DataType = GetType(System.Boolean)
                dtPermissions.Columns.Add("AccessNotes")

                Dim Command As OleDb.OleDbCommand = New OleDb.OleDbCommand(strSQL, Connection)
                ' OLE DB binds ? placeholders by position, not by name, so the same value is added
                ' twice, once for each WHERE clause; removing either line leaves a placeholder
                ' unbound.
                Command.Parameters.AddWithValue("PasswordListID", PasswordListID)
                Command.Parameters.AddWithValue("PasswordListID", PasswordListID)
                Dim Reader As OleDb.OleDbDataReader = Command.ExecuteReader()
                While Reader.Read()
                    ' Values are stored as read; SQL NULLs stay DBNull, which the report's later
                    ' ToString calls turn into "".
                    dtPermissions.Rows.Add(Reader("PasswordListACLID"), Reader("Permissions"), Reader("SecurityGroupID"), Reader("UserID"), Reader("PasswordListID"), Reader("AccessExpiresAt"), Reader("UserSecurityGroup"), Reader("ADSecurityGroup"), Reader("AccessNotes"))
                End While
                Reader.Dispose()
                Command.Dispose()
                Connection.Dispose()
            End Using

        Catch ex As Exception
            EventLog.WriteEntry("An error has occurred executing the call 'QueryPasswordListsACL' - " + ex.Message + "&stacktrace=" + ex.StackTrace, EventLogEntryType.Error)
        End Try

        Return dtPermissions

    End Function


    ' This method is needed here as well as the main Passwordstate web app
    Public Function QueryPasswordsACL(PasswordID As Integer) As DataTable

        ' Same pattern for one password's ACL, with the same log-and-return behaviour on failure.
        ' The key column is PasswordACLID and there are extra flag columns, but UserID,
        ' SecurityGroupID, Permissions, AccessExpiresAt and UserSecurityGroup match the list
        ' version, which is all the report compares.
        Dim strSQL As String = ""
        Dim dtPermissions As New DataTable

        Try
            Using Connection As New Data.OleDb.OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)

                Connection.Open()

                strSQL = "SELECT PasswordsACL.*, COALESCE(UserAccounts.FirstName, '') + ' ' +  COALESCE(UserAccounts.Surname, '') AS UserSecurityGroup, 0 AS ADSecurityGroup "
                strSQL += "FROM [PasswordsACL] "
                strSQL += "INNER JOIN [UserAccounts] ON PasswordsACL.UserID = UserAccounts.UserID "
                strSQL += "WHERE (PasswordID = ?) "
                strSQL += "UNION ALL "
                strSQL += "SELECT PasswordsACL.*, SecurityGroups.SecurityGroupName AS UserSecurityGroup, ADSecurityGroup "
                strSQL += "FROM [PasswordsACL] "
                strSQL += "INNER JOIN [SecurityGroups] ON PasswordsACL.SecurityGroupID = SecurityGroups.SecurityGroupID "
                strSQL += "WHERE (PasswordID = ?) "
                strSQL += "ORDER BY UserSecurityGroup"

                dtPermissions = New DataTable
                dtPermissions.Columns.Add("PasswordACLID").DataType = GetType(System.Int32)
                dtPermissions.Columns.Add("Permissions")
                dtPermissions.Columns.Add("SecurityGroupID").DataType = GetType(System.Int32)
                dtPermissions.Columns.Add("UserID")
                dtPermissions.Columns.Add("PasswordID").DataType = GetType(System.Int32)
                dtPermissions.Columns.Add("AccessExpiresAt")
                ' Typed as Boolean; a NULL read from the database is stored as DBNull rather than
                ' False.
                dtPermissions.Columns.Add("AccessExpiresOnPasswordChange").DataType = GetType(System.Boolean)
                dtPermissions.Columns.Add("UserSecurityGroup")
                dtPermissions.Columns.Add("ADSecurityGroup").DataType = GetType(System.Boolean)
                dtPermissions.Columns.Add("AccessNotes")
                dtPermissions.Columns.Add("OneTimeAccess").DataType = GetType(System.Boolean)
                dtPermissions.Columns.Add("ResetPasswordOneTimeAccess").DataType = GetType(System.Boolean)

                Dim Command As OleDb.OleDbCommand = New OleDb.OleDbCommand(strSQL, Connection)
                ' Added twice for the two positional placeholders, as in the list query.
                Command.Parameters.AddWithValue("PasswordID", PasswordID)
                Command.Parameters.AddWithValue("PasswordID", PasswordID)
                Dim Reader As OleDb.OleDbDataReader = Command.ExecuteReader()
                While Reader.Read()
                    dtPermissions.Rows.Add(Reader("PasswordACLID"), Reader("Permissions"), Reader("SecurityGroupID"), Reader("UserID"), Reader("PasswordID"), Reader("AccessExpiresAt"), Reader("AccessExpiresOnPasswordChange"), Reader("UserSecurityGroup"), Reader("ADSecurityGroup"), Reader("AccessNotes"), Reader("OneTimeAccess"), Reader("ResetPasswordOneTimeAccess"))
                End While
                Reader.Dispose()
                Command.Dispose()
                Connection.Dispose()
            End Using

        Catch ex As Exception
            EventLog.WriteEntry("An error has occurred executing the call 'QueryPasswordsACL' - " + ex.Message + "&stacktrace=" + ex.StackTrace, EventLogEntryType.Error)
        End Try

        ' Returns the filled table, or an empty one after a logged failure.
        Return dtPermissions

    End Function


#End Region


End Class
