' Builds the recent-activity audit report and supplies the byte, hex and HMAC helpers used for
' hashing. CustomAuditingReport assembles a WHERE clause from list, instance, activity,
' time-window and platform filters. When no single list is chosen and the report is not for a
' security admin, it asks BuildAuditingWhereClause which lists the user may see, and that method
' relies on QueryPasswordListAccessForAuditingReport to merge direct and group permissions per
' list. Caller values travel as positional OleDb parameters, so they must be added in the same
' order as the ? markers in the final SQL. Each database method opens its own connection, logs
' failures to the service event log and returns whatever it has built so far.
Imports System.ServiceProcess
Imports System.Security.Cryptography
Imports System.Text
Imports System.Data.OleDb

Partial Public Class PasswordstateService
    Inherits System.ServiceProcess.ServiceBase


    'Function to return recent activity audit records
    Function CustomAuditingReport(ByVal PasswordListID As String, ByVal ActivityType As String, ByVal ReportForSecurityAdmin As Boolean, ByVal Platform As String, ByVal UserID As String, ByVal IsSecurityAdmin As String, ByVal AuditingQueryLastDays As Integer, ByVal AuditingQueryLastHours As Integer, ByVal AuditingQueryLastMins As Integer, ByVal Instance As String) As DataTable
        ' Returns one row per matching audit record, newest AuditID first, with the list's tree
        ' path and name joined onto a single display path and the numeric platform code turned
        ' into a name.
        Dim strSQL As String = ""
        Dim strPlatform As String = ""
        Dim strPath As String = ""
        Dim dt As New DataTable
        Dim strWhereClause As String = ""
        Dim strWhereClauseAuditDate As String = ""
        Dim strWhereClauseActivity As String = ""
        Dim strWhereClauseInstance As String = ""
        Dim strWhereClausePlatform As String = ""
        ' Holds the values for the ? markers in the order they appear in the final SQL: list ID
        ' first, then each activity, then platform.
        Dim lstParameters As New List(Of String)

        ' On any exception the error is logged and dt is still returned, so callers get an empty
        ' table with no columns if the failure came before the column setup.
        Try
            'Open DB Connection
            Using myConnection As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
                myConnection.Open()

                'Check to see if we are displaying a specific Passwork List Guide to Report for, or all activities that have been enabled for all users
                If PasswordListID <> "0" Then
                    ' Every branch of this If starts the clause with WHERE, which lets the
                    ' instance, activity, date and platform fragments below all begin with AND.
                    strWhereClause = "WHERE (Auditing.PasswordListID = ?) "
                    lstParameters.Add(PasswordListID)
                Else
                    If ReportForSecurityAdmin = True Then
                        ' The IS NULL test also keeps audit rows that have no matching list,
                        ' because the full outer join leaves PrivatePasswordList null for them.
                        strWhereClause = "WHERE (PasswordLists.PrivatePasswordList = 0 or PasswordLists.PrivatePasswordList IS NULL) "
                    Else
                        ' The returned fragment is a chain of ORs, so wrapping it in parentheses
                        ' stops the following AND conditions from binding to only its last term.
                        strWhereClause = "WHERE ("
                        strWhereClause = strWhereClause & BuildAuditingWhereClause(UserID, IsSecurityAdmin, ActivityType)
                        strWhereClause = strWhereClause & ") "
                    End If
                End If

                ' also check to see if we are displaying the Auditing for a specific POSH instance or not at all
                If Instance <> "0" Then ' All Instances selected
                    ' "0" means no instance filter, "1" selects HAInstance 0, and any other value
                    ' selects HAInstance 1.
                    If Instance = "1" Then ' Main Instance selected
                        strWhereClauseInstance = "AND (Auditing.HAInstance = 0) "
                    Else
                        strWhereClauseInstance = "AND (Auditing.HAInstance = 1) " ' HA Instance selected
                    End If
                End If

                'Build the activity part of the Where Clause
                If ActivityType <> "All Activities" Then

                    'Check to see if more than one actvity is in the array - if so build a string
                    Dim strActivity As String() = ActivityType.Split(",")
                    ' For example, "Host Added,Host Deleted" splits into two items and produces
                    ' "AND ((Auditing.Activity = ?) OR (Auditing.Activity = ?) ) ", adding one
                    ' parameter per item in the same order.
                    Dim intCount As Integer = 0

                    If strActivity.Count = 1 Then
                        strWhereClauseActivity = strWhereClauseActivity & "AND (Auditing.Activity = ?) "
                        lstParameters.Add(strActivity(0))
                    Else
                        strWhereClauseActivity = strWhereClauseActivity & "AND ("
                        For intCount = 0 To strActivity.Count - 1
                            strWhereClauseActivity = strWhereClauseActivity & "(Auditing.Activity = ?) "
                            lstParameters.Add(strActivity(intCount))
                            ' OR is added between items but not after the last one, so the group
                            ' closes cleanly.
                            If Not intCount = strActivity.Count - 1 Then strWhereClauseActivity = strWhereClauseActivity & "OR "
                        Next
                        strWhereClauseActivity = strWhereClauseActivity & ") "
                    End If

                End If

                'Query to determine time span of audit selected
                strWhereClauseAuditDate = strWhereClauseAuditDate & "AND (Auditing.AuditDate >= DATEADD(day, -" & AuditingQueryLastDays.ToString & ", DATEADD(hour, -" & AuditingQueryLastHours.ToString & ", DATEADD(minute, -" & AuditingQueryLastMins.ToString & ", GETDATE())))) "

                'check to see if Platform filter enabled - is more than just "All Platforms"
                If Platform <> "All Platforms" Then
                    ' Platform is compared as given, so the caller must pass the stored platform
                    ' value rather than the display name produced further down.
                    strWhereClausePlatform = "AND (Auditing.Platform = ?) "
                    lstParameters.Add(Platform)
                End If

                'build the where clause
                strWhereClause = strWhereClause & strWhereClauseInstance & strWhereClauseActivity & strWhereClauseAuditDate & strWhereClausePlatform


                'Build the Audit SQL Query
                strSQL = "SELECT Auditing.*, PasswordLists.TreePath, PasswordLists.PasswordList "
                ' The time window nests DATEADD calls, so days 1, hours 2 and minutes 30 keep rows
                ' from the last 1 day, 2 hours and 30 minutes before GETDATE(); zeros in all three
                ' give an empty window ending now.
                strSQL &= "FROM [Auditing] "
                ' The full outer join also yields list rows with no audit record, but their null
                ' AuditDate fails the >= test in the date clause, so only rows with audit records
                ' reach the table.
                strSQL &= "FULL OUTER JOIN [PasswordLists] ON PasswordLists.PasswordListID = Auditing.PasswordListID "
                ' The fragments are joined in the order list, instance, activity, date, platform,
                ' and this order must keep matching the order in which lstParameters was filled.
                strSQL &= strWhereClause
                strSQL &= "ORDER BY Auditing.AuditID DESC"

                'Setup datatable columns
                dt = New DataTable
                ' Only AuditDate is typed; the other columns default to String, and the Rows.Add
                ' call below relies on this exact column order.
                dt.Columns.Add("AuditDate").DataType = GetType(System.DateTime)
                dt.Columns.Add("UserID")
                dt.Columns.Add("FirstName")
                dt.Columns.Add("Surname")
                dt.Columns.Add("Activity")
                dt.Columns.Add("TreePath")
                dt.Columns.Add("Description")
                dt.Columns.Add("IPAddress")
                dt.Columns.Add("PasswordListID")
                dt.Columns.Add("PasswordID")
                dt.Columns.Add("Platform")
                dt.Columns.Add("HAInstance")

                'Execute query and load into datatable
                Dim myCMD As New OleDbCommand(strSQL, myConnection)
                ' OleDb binds ? markers by position and ignores the "@Parameter" name, so
                ' repeating the same name is harmless.
                For Each strParameter As String In lstParameters
                    myCMD.Parameters.AddWithValue("@Parameter", strParameter)
                Next
                Dim dr As OleDbDataReader = myCMD.ExecuteReader()
                If dr.HasRows Then
                    Do While dr.Read()

                        'Get Platform String
                        Select Case dr.Item("Platform")
                            ' Codes 0 to 4 map to platform names; any other code leaves
                            ' strPlatform as it was after the previous row, which is empty before
                            ' the first row.
                            Case "0" : strPlatform = "Web"
                            Case "1" : strPlatform = "Mobile"
                            Case "2" : strPlatform = "API"
                            Case "3" : strPlatform = "Windows Service"
                            Case "4" : strPlatform = "Browser Extension"
                        End Select

                        'Concatenate the Path to prevent leading "\"
                        If Not dr.Item("TreePath").ToString = "" Then
                            ' For a root path "\" and list "Servers" the result is "\Servers"; for
                            ' "\Infra" it is "\Infra\Servers", so a separator is added only when
                            ' the path is not the root alone.
                            If dr.Item("TreePath").ToString = "\" Then
                                strPath = dr.Item("TreePath").ToString & dr.Item("PasswordList").ToString
                            Else
                                strPath = dr.Item("TreePath").ToString & "\" & dr.Item("PasswordList").ToString
                            End If
                        Else
                            ' Audit rows with no joined list, such as host or job activities, get
                            ' an empty path.
                            strPath = ""
                        End If

                        'Load the datatable
                        dt.Rows.Add(dr.Item("AuditDate"), dr.Item("UserID"), dr.Item("FirstName").ToString, dr.Item("Surname").ToString, dr.Item("Activity").ToString, strPath, dr.Item("Description").ToString, dr.Item("IPAddress").ToString, dr.Item("PasswordListID"), dr.Item("PasswordID"), strPlatform, dr.Item("HAInstance").ToString)

                    Loop
                End If

                ' The reader must be disposed before the connection closes at End Using; these
                ' calls are skipped if an exception is raised earlier.
                dr.Dispose()
                myCMD.Dispose()
            End Using

        Catch ex As Exception
            ' The message is written to the service's event log; the exception is not rethrown.
            EventLog.WriteEntry("An error has occurred executing the call 'CustomAuditingReport' - " & ex.Message & "&stacktrace=" & ex.StackTrace, EventLogEntryType.Error)
        End Try

        Return dt
    End Function
    Function BuildAuditingWhereClause(ByVal UserID As String, ByVal IsSecurityAdmin As String, ByVal ActivityType As String) As String
        ' Returns the inside of a parenthesised OR condition without a leading WHERE, and list IDs
        ' are written directly into the SQL rather than as ? markers, so the caller's parameter
        ' order stays unchanged.
        Dim strSQL As String = ""
        Dim strArraySQL As String = ""
        Dim strPlatform As String = ""
        Dim intCount As Integer = 0

        ' If anything fails, the error is logged and whatever fragment was built so far is
        ' returned.
        Try

            'check to see if only Host or Password Reset Task Activities are being queried for - these entries have a Password ListID of 0 (null), so to allow for those to be present, they need to be handled differently
            If ActivityType = "Host Added" Or ActivityType = "Host Deleted" Or ActivityType = "Host Updated" Or ActivityType = "Password Reset Task Added" Or ActivityType = "Password Reset Task Deleted" Or ActivityType = "Password Reset Task Updated" Or ActivityType = "Discovery Job Added" Or ActivityType = "Discovery Job Completed" Or ActivityType = "Discovery Job Deleted" Or ActivityType = "Discovery Job Updated" Or ActivityType = "Discovery Job Permissions Added" Or ActivityType = "Discovery Job Permissions Removed" Then

                ' This test matches only when ActivityType is exactly one of these names, so a
                ' comma-separated list or "All Activities" goes to the Else branch.
                strSQL = strSQL & "(Auditing.Activity = 'Host Added' OR Auditing.Activity = 'Host Deleted' OR Auditing.Activity = 'Host Updated' OR Auditing.Activity = 'Password Reset Task Added' OR Auditing.Activity = 'Password Reset Task Deleted' OR Auditing.Activity = 'Password Reset Task Updated' "
                strSQL = strSQL & "OR Auditing.Activity = 'Discovery Job Added' OR Auditing.Activity = 'Discovery Job Completed' OR Auditing.Activity = 'Discovery Job Deleted' OR Auditing.Activity = 'Discovery Job Updated' OR Auditing.Activity = 'Discovery Job Permissions Added' OR Auditing.Activity = 'Discovery Job Permissions Removed') "

            Else

                ' only include the Password Lists the user has access to, based on the permissions allowed to see Recent Activity
                Dim dtAllPasswordLists As DataTable = QueryPasswordListAccessForAuditingReport(UserID)

                ' Rows come back already merged to one per list, carrying that user's highest
                ' permission.
                If dtAllPasswordLists.Rows.Count > 0 Then

                    For Each myRow As DataRow In dtAllPasswordLists.Rows

                        ' Folder is a Boolean column, so its ToString is "False" for real lists;
                        ' folders never add a condition.
                        If myRow.Item("Folder").ToString = "False" Then
                            Dim bolAccessToRecentActivity As Boolean = False

                            ' ShowRecentActivityGridTo is expected to hold at least five
                            ' colon-separated values that CBool can convert; they are read by
                            ' position as permissions A, M, V, G and the security-admin flag.
                            Dim strAccess As String() = ShowRecentActivityGridTo.Split(":")

                            ' With the setting "True:False:False:False:True", a list held with
                            ' permission A is included, while a list held with M is included only
                            ' when the user is a security admin.
                            If CBool(strAccess(0)) And myRow.Item("Permissions") = "A" Then bolAccessToRecentActivity = True
                            If CBool(strAccess(1)) And myRow.Item("Permissions") = "M" Then bolAccessToRecentActivity = True
                            If CBool(strAccess(2)) And myRow.Item("Permissions") = "V" Then bolAccessToRecentActivity = True
                            If CBool(strAccess(3)) And myRow.Item("Permissions") = "G" Then bolAccessToRecentActivity = True
                            ' IsSecurityAdmin is a string and must equal "True" exactly, case
                            ' included.
                            If CBool(strAccess(4)) And IsSecurityAdmin = "True" Then bolAccessToRecentActivity = True

                            If bolAccessToRecentActivity = True Then

                                ' intCount counts only included lists, so OR separates terms but
                                ' never comes first: lists 5 and 9 give "(Auditing.PasswordListID
                                ' = 5) OR (Auditing.PasswordListID = 9) ".
                                If intCount > 0 Then strSQL = strSQL & "OR "
                                strSQL = strSQL + ("(Auditing.PasswordListID = " & myRow.Item("PasswordListID") & ") ")
                                intCount = intCount + 1

                            End If
                        End If
                    Next

                    ' When no list qualifies, this placeholder gives the OR appended below a
                    ' left-hand term, so the clause stays valid SQL.
                    If strSQL = "" Then strSQL &= "(Auditing.PasswordListID = 0) "
                Else
                    ' With no accessible lists at all, the same placeholder is used.
                    strSQL = strSQL & "(Auditing.PasswordListID = 0) "

                End If

                ' Host, password reset task and discovery job activities are ORed in for every
                ' user, so they appear whatever list permissions the user holds.
                strSQL = strSQL & "OR (Auditing.Activity = 'Host Added' OR Auditing.Activity = 'Host Deleted' OR Auditing.Activity = 'Host Updated' OR Auditing.Activity = 'Password Reset Task Added' OR Auditing.Activity = 'Password Reset Task Deleted' OR Auditing.Activity = 'Password Reset Task Updated' "
                strSQL = strSQL & "OR Auditing.Activity = 'Discovery Job Added' OR Auditing.Activity = 'Discovery Job Completed' OR Auditing.Activity = 'Discovery Job Deleted' OR Auditing.Activity = 'Discovery Job Updated' OR Auditing.Activity = 'Discovery Job Permissions Added' OR Auditing.Activity = 'Discovery Job Permissions Removed') "


                ' The permission table is only needed to build the string, so it is disposed once
                ' the loop is done.
                dtAllPasswordLists.Dispose()

            End If

        Catch ex As Exception
            EventLog.WriteEntry("An error has occurred executing the call 'BuildAuditingWhereClause' - " & ex.Message & "&stacktrace=" & ex.StackTrace, EventLogEntryType.Error)
        End Try

        ' The caller places the result inside "WHERE ( ... )".
        Return strSQL
    End Function
    Function QueryPasswordListAccessForAuditingReport(ByVal UserID As String) As DataTable
        ' Returns the lists the user can reach either directly through the ACL or through any
        ' security group, with one row per list that carries the highest permission found among
        ' those routes.
        Dim strSQL As String = ""
        Dim strSQLPermissions As String = ""
        Dim dt As New DataTable
        Dim dtFinal As New DataTable

        Try
            'Open DB Connection
            Using myConnection As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
                myConnection.Open()

                'Get the password lists they have direct or group based access to.
                strSQL = "SELECT PasswordLists.PasswordListID, PasswordLists.PasswordList, PasswordLists.Description, PasswordLists.TreePath, PasswordLists.ImageFileName, PasswordLists.Guide, PasswordLists.AllowExport, PasswordLists.PrivatePasswordList, "
                strSQL &= "PasswordLists.TimeBasedAccessRequired, PasswordLists.HandshakeApprovalRequired, PasswordLists.Folder, PasswordLists.PasswordStrengthPolicyID, PasswordLists.PasswordGeneratorID, PasswordLists.CodePage, "
                strSQL &= "PasswordLists.PreventPasswordReuse, PasswordLists.AuthenticationType, PasswordLists.AuthenticationPerSession, PasswordLists.PreventExpiryDateModification, PasswordLists.SetExpiryDate, PasswordLists.ResetExpiryDate, "
                strSQL &= "PasswordLists.PreventDragDrop, PasswordLists.PreventBadPasswordUse, PasswordLists.ProvideAccessReason, PasswordLists.APIKey, PasswordLists.ShowActiveDirectoryActions, PasswordLists.EnablePasswordResetSchedule, "
                strSQL &= "PasswordLists.PasswordResetSchedule, PasswordLists.AddDaysToExpiryDate, PasswordLists.GUID, TreeViewState.ParentListID, PasswordListsACL.Permissions, PasswordListsACL.MobileAccess, SecurityGroupsMembership.SecurityGroupID, SecurityGroups.ADSecurityGroup, SecurityGroups.SecurityGroupName "
                strSQL &= "FROM [PasswordListsACL] "
                strSQL &= "INNER JOIN PasswordLists ON PasswordListsACL.PasswordListID = PasswordLists.PasswordListID "
                strSQL &= "LEFT OUTER JOIN SecurityGroupsMembership ON PasswordListsACL.SecurityGroupID = SecurityGroupsMembership.SecurityGroupID "
                strSQL &= "LEFT OUTER JOIN SecurityGroups ON SecurityGroups.SecurityGroupID = SecurityGroupsMembership.SecurityGroupID "
                strSQL &= "FULL OUTER JOIN TreeViewState ON TreeViewState.PasswordListID = PasswordLists.PasswordListID "
                ' A list can appear several times, once for the direct grant and once for each
                ' group membership, which is why the merge pass further down exists.
                strSQL &= "WHERE ((PasswordListsACL.UserID = ?) OR (SecurityGroupsMembership.UserID = ?)) "
                strSQL &= "ORDER BY PasswordLists.PasswordList"

                'Execute Query and load into DataTable
                Dim myCommand As New OleDbCommand(strSQL, myConnection)
                ' The query has two ? markers, both for the same user, so the value is bound twice
                ' in order.
                myCommand.Parameters.AddWithValue("@UserID", UserID)
                myCommand.Parameters.AddWithValue("@UserID", UserID)
                Dim dr As OleDbDataReader = myCommand.ExecuteReader()

                ' setup password list datatable
                dt.Columns.Add("PasswordListID").DataType = GetType(System.Int32)
                ' Column order must match the argument order of the Rows.Add call below.
                dt.Columns.Add("PasswordList")
                dt.Columns.Add("Description")
                dt.Columns.Add("TreePath")
                dt.Columns.Add("ImageFileName")
                dt.Columns.Add("Guide")
                dt.Columns.Add("AllowExport").DataType = GetType(System.Boolean)
                dt.Columns.Add("PrivatePasswordList").DataType = GetType(System.Boolean)
                dt.Columns.Add("Folder").DataType = GetType(System.Boolean)
                dt.Columns.Add("PasswordStrengthPolicyID").DataType = GetType(System.Int32)
                dt.Columns.Add("PasswordGeneratorID").DataType = GetType(System.Int32)
                dt.Columns.Add("CodePage")
                dt.Columns.Add("PreventPasswordReuse")
                dt.Columns.Add("AuthenticationType").DataType = GetType(System.Int32)
                dt.Columns.Add("AuthenticationPerSession").DataType = GetType(System.Boolean)
                dt.Columns.Add("PreventExpiryDateModification").DataType = GetType(System.Boolean)
                dt.Columns.Add("SetExpiryDate").DataType = GetType(System.Int32)
                dt.Columns.Add("ResetExpiryDate").DataType = GetType(System.Int32)
                dt.Columns.Add("PreventDragDrop").DataType = GetType(System.Boolean)
                dt.Columns.Add("PreventBadPasswordUse").DataType = GetType(System.Boolean)
                dt.Columns.Add("ProvideAccessReason").DataType = GetType(System.Boolean)
                dt.Columns.Add("APIKey")
                dt.Columns.Add("ShowActiveDirectoryActions").DataType = GetType(System.Boolean)
                dt.Columns.Add("EnablePasswordResetSchedule").DataType = GetType(System.Boolean)
                dt.Columns.Add("PasswordResetSchedule").ToString()
                dt.Columns.Add("AddDaysToExpiryDate").DataType = GetType(System.Int32)
                dt.Columns.Add("ParentListID").DataType = GetType(System.Int32)
                dt.Columns.Add("Permissions")
                dt.Columns.Add("MobileAccess").DataType = GetType(System.Boolean)
                dt.Columns.Add("SecurityGroupID").ToString()
                dt.Columns.Add("ADSecurityGroup").ToString()
                dt.Columns.Add("SecurityGroupName").ToString()

                If dr.HasRows Then
                    Do While dr.Read()

                        ' APIKey is read as bytes, with DBNull turned into an empty array by
                        ' CheckNullByte, then passed through AES_Decrypt and ExtractPasswordValue
                        ' together with the table, key column, row ID and column name.
                        dt.Rows.Add(dr.Item("PasswordListID"), dr.Item("PasswordList").ToString, dr.Item("Description").ToString, dr.Item("TreePath").ToString, dr.Item("ImageFileName"), dr.Item("Guide"), dr.Item("AllowExport"), dr.Item("PrivatePasswordList"), dr.Item("Folder"), dr.Item("PasswordStrengthPolicyID"), dr.Item("PasswordGeneratorID"), dr.Item("CodePage"), dr.Item("PreventPasswordReuse"), dr.Item("AuthenticationType"), dr.Item("AuthenticationPerSession"), dr.Item("PreventExpiryDateModification"), dr.Item("SetExpiryDate"), dr.Item("ResetExpiryDate"), dr.Item("PreventDragDrop"), dr.Item("PreventBadPasswordUse"), dr.Item("ProvideAccessReason"), ExtractPasswordValue("PasswordLists", "PasswordListID", dr.Item("PasswordListID"), "APIKey", AES_Decrypt(CheckNullByte(dr.Item("APIKey")))), dr.Item("ShowActiveDirectoryActions"), dr.Item("EnablePasswordResetSchedule"), dr.Item("PasswordResetSchedule"), dr.Item("AddDaysToExpiryDate"), dr.Item("ParentListID"), dr.Item("Permissions"), dr.Item("MobileAccess"), dr.Item("SecurityGroupID").ToString(), dr.Item("ADSecurityGroup").ToString(), dr.Item("SecurityGroupName").ToString())
                    Loop
                End If

                dr.Dispose()
                ' AcceptChanges marks the loaded rows as unchanged before they are copied.
                dt.AcceptChanges()


                ' boolFound records whether the current source row's list is already in dtFinal.
                Dim boolFound As Boolean = False

                ' setup new datatable with merged permissions
                dtFinal.Columns.Add("PasswordListID").DataType = GetType(System.Int32)
                ' dtFinal uses the same column order as dt, so rows can be copied positionally.
                dtFinal.Columns.Add("PasswordList")
                dtFinal.Columns.Add("Description")
                dtFinal.Columns.Add("TreePath")
                dtFinal.Columns.Add("ImageFileName")
                dtFinal.Columns.Add("Guide")
                dtFinal.Columns.Add("AllowExport").DataType = GetType(System.Boolean)
                dtFinal.Columns.Add("PrivatePasswordList").DataType = GetType(System.Boolean)
                dtFinal.Columns.Add("Folder").DataType = GetType(System.Boolean)
                dtFinal.Columns.Add("PasswordStrengthPolicyID").DataType = GetType(System.Int32)
                dtFinal.Columns.Add("PasswordGeneratorID").ToString()
                dtFinal.Columns.Add("CodePage")
                dtFinal.Columns.Add("PreventPasswordReuse")
                dtFinal.Columns.Add("AuthenticationType").DataType = GetType(System.Int32)
                dtFinal.Columns.Add("AuthenticationPerSession").DataType = GetType(System.Boolean)
                dtFinal.Columns.Add("PreventExpiryDateModification").DataType = GetType(System.Boolean)
                dtFinal.Columns.Add("SetExpiryDate").DataType = GetType(System.Int32)
                dtFinal.Columns.Add("ResetExpiryDate").DataType = GetType(System.Int32)
                dtFinal.Columns.Add("PreventDragDrop").DataType = GetType(System.Boolean)
                dtFinal.Columns.Add("PreventBadPasswordUse").DataType = GetType(System.Boolean)
                dtFinal.Columns.Add("ProvideAccessReason").DataType = GetType(System.Boolean)
                dtFinal.Columns.Add("APIKey")
                dtFinal.Columns.Add("ShowActiveDirectoryActions").DataType = GetType(System.Boolean)
                dtFinal.Columns.Add("EnablePasswordResetSchedule").DataType = GetType(System.Boolean)
                dtFinal.Columns.Add("PasswordResetSchedule").ToString()
                dtFinal.Columns.Add("AddDaysToExpiryDate").DataType = GetType(System.Int32)
                dtFinal.Columns.Add("ParentListID").DataType = GetType(System.Int32)
                dtFinal.Columns.Add("Permissions")
                dtFinal.Columns.Add("MobileAccess").DataType = GetType(System.Boolean)
                dtFinal.Columns.Add("SecurityGroupID").ToString()
                dtFinal.Columns.Add("ADSecurityGroup").ToString()
                dtFinal.Columns.Add("SecurityGroupName").ToString()


                ' loop through first datatable and add to new datatable
                For Each dtPasswordListRow As DataRow In dt.Rows

                    ' The search scans all rows for each source row, so the cost grows with the
                    ' square of the row count.
                    For Each dtPasswordListFinalRow As DataRow In dtFinal.Rows
                        If dtPasswordListFinalRow("PasswordListID") = dtPasswordListRow("PasswordListID") Then

                            ' Check to see if current pwd list permission is higher, and if it then overwrite permissisons with highest permision
                            If AccessPermissionGreater(dtPasswordListRow("Permissions"), dtPasswordListFinalRow("Permissions")) = True Then
                                ' If a list first arrives with V and later with A, and
                                ' AccessPermissionGreater reports A as greater, the stored
                                ' permission becomes A; the other columns keep the values from the
                                ' first row for that list.
                                dtPasswordListFinalRow("Permissions") = dtPasswordListRow("Permissions")
                            End If
                            boolFound = True
                        End If
                    Next

                    ' The first row seen for each PasswordListID is copied in full, including its
                    ' security group columns.
                    If boolFound = False Then
                        ' record was not found, so lets add it to the datatable as is...
                        dtFinal.Rows.Add(dtPasswordListRow.Item("PasswordListID"), dtPasswordListRow.Item("PasswordList"), dtPasswordListRow.Item("Description"), dtPasswordListRow.Item("TreePath"), dtPasswordListRow.Item("ImageFileName"), dtPasswordListRow.Item("Guide"), dtPasswordListRow.Item("AllowExport"), dtPasswordListRow.Item("PrivatePasswordList"), dtPasswordListRow.Item("Folder"), dtPasswordListRow.Item("PasswordStrengthPolicyID"), dtPasswordListRow.Item("PasswordGeneratorID"), dtPasswordListRow.Item("CodePage"), dtPasswordListRow.Item("PreventPasswordReuse"), dtPasswordListRow.Item("AuthenticationType"), dtPasswordListRow.Item("AuthenticationPerSession"), dtPasswordListRow.Item("PreventExpiryDateModification"), dtPasswordListRow.Item("SetExpiryDate"), dtPasswordListRow.Item("ResetExpiryDate"), dtPasswordListRow.Item("PreventDragDrop"), dtPasswordListRow.Item("PreventBadPasswordUse"), dtPasswordListRow.Item("ProvideAccessReason"), dtPasswordListRow.Item("APIKey"), dtPasswordListRow.Item("ShowActiveDirectoryActions"), dtPasswordListRow.Item("EnablePasswordResetSchedule"), dtPasswordListRow.Item("PasswordResetSchedule"), dtPasswordListRow.Item("AddDaysToExpiryDate"), dtPasswordListRow.Item("ParentListID"), dtPasswordListRow.Item("Permissions"), dtPasswordListRow.Item("MobileAccess"), dtPasswordListRow.Item("SecurityGroupID").ToString(), dtPasswordListRow.Item("ADSecurityGroup").ToString(), dtPasswordListRow.Item("SecurityGroupName").ToString())
                    End If

                    dtFinal.AcceptChanges()
                    ' The flag must be reset here, otherwise every row after the first match would
                    ' be treated as already present and never added.
                    boolFound = False
                Next

            End Using
        Catch ex As Exception
            EventLog.WriteEntry("An error has occurred executing the call 'QueryPasswordListAccessForAuditingReport' - " & ex.Message & "&stacktrace=" & ex.StackTrace, EventLogEntryType.Error)
        End Try

        ' On error this returns the rows merged so far, and callers see an empty table if the
        ' failure came early.
        Return dtFinal
    End Function

    'Misc Methods
    Function CheckNullByte(ByVal myObject As Object) As Byte()
        ' DBNull becomes an empty array; any other value is converted to Byte() by late binding,
        ' which fails at run time if the value is not a byte array.
        Dim bReturnValue() As Byte = New Byte() {}
        If myObject IsNot DBNull.Value Then bReturnValue = myObject
        Return bReturnValue
    End Function

    Public Shared Function GenerateKey(ByVal KeySize As Integer) As Byte()
        Using rng As New RNGCryptoServiceProvider()
            ' KeySize is a count of bytes, not bits: 32 gives 32 random bytes, and 0 gives an
            ' empty array.
            Dim bytKey(KeySize - 1) As Byte
            rng.GetBytes(bytKey)
            Return bytKey
        End Using
    End Function

    Public Shared Function ToHexString(ByVal hex As Byte()) As String
        ' Nothing maps to Nothing and an empty array to String.Empty, so the two cases stay
        ' distinct.
        If hex Is Nothing Then
            Return Nothing
        ElseIf hex.Length = 0 Then
            Return String.Empty
        Else
            Dim sb As New StringBuilder
            For Each b As Byte In hex
                ' Each byte becomes two lowercase digits, so {&H0A, &HFF} gives "0aff".
                sb.Append(b.ToString("x2"))
            Next
            Return sb.ToString()
        End If
    End Function

    Public Shared Function ToHexBytes(ByVal HexString As String) As Byte()
        Dim intLength As Integer = HexString.Length
        ' The array is sized to half the string length and expects an even number of hex digits:
        ' "0aff" has length 4, giving upper bound 1 and two bytes, &H0A and &HFF.
        Dim bytResult(CInt(intLength / 2 - 1)) As Byte
        For intIndex As Integer = 0 To intLength - 1 Step 2
            bytResult(CInt(intIndex / 2)) = Convert.ToByte(HexString.Substring(intIndex, 2), 16)
        Next
        Return bytResult
    End Function

    Public Shared Function ComputeHmacsha256(ByVal toBeHashed As Byte(), ByVal key As Byte()) As Byte()
        ' Returns a 32-byte HMAC-SHA256 of the input under the given key.
        Using hmac As New HMACSHA256(key)
            Return hmac.ComputeHash(toBeHashed)
        End Using
    End Function

    Public Shared Function ComputeHmacsha1(ByVal toBeHashed As Byte(), ByVal key As Byte()) As Byte()
        ' Returns a 20-byte HMAC-SHA1 of the input under the given key.
        Using hmac As New HMACSHA1(key)
            Return hmac.ComputeHash(toBeHashed)
        End Using
    End Function

    Public Shared Function ComputeHmacsha512(ByVal toBeHashed As Byte(), ByVal key As Byte()) As Byte()
        ' Returns a 64-byte HMAC-SHA512; GenerateHMACHash and ValidateHMACHash both use this one.
        Using hmac As New HMACSHA512(key)
            Return hmac.ComputeHash(toBeHashed)
        End Using
    End Function

    Public Shared Function ComputeHmacmd5(ByVal toBeHashed As Byte(), ByVal key As Byte()) As Byte()
        ' Returns a 16-byte HMAC-MD5 of the input under the given key.
        Using hmac As New HMACMD5(key)
            Return hmac.ComputeHash(toBeHashed)
        End Using
    End Function

    Public Function ValidateHMACHash(ByVal ExpectedHashString As String, ByVal StoredHash As Byte()) As Boolean
        Dim bolValid As Boolean = True
        Try
            ' The text is encoded with Encoding.Default, the same as in GenerateHMACHash, so a
            ' stored hash only matches if it was produced with the same encoding and HMACKey.
            Dim bytHash As Byte() = ComputeHmacsha512(Encoding.Default.GetBytes(ExpectedHashString), HMACKey)
            ' Both hashes are compared as hex strings, which matches exactly when the bytes are
            ' equal.
            If ToHexString(bytHash) = ToHexString(StoredHash) Then
            Else
                bolValid = False
            End If
        Catch ex As Exception
            ' Any failure, such as a missing key, counts as a mismatch rather than being raised to
            ' the caller.
            bolValid = False
        End Try
        Return bolValid
    End Function

    Public Function GenerateHMACHash(ByVal Message As String) As Byte()
        ' Produces the 64-byte value that ValidateHMACHash later recomputes and compares.
        Return ComputeHmacsha512(Encoding.Default.GetBytes(Message), HMACKey)
    End Function

    Public Shared Function Combine(ByVal ParamArray arrays As Byte()()) As Byte()
        ' The result is sized to the total length of all inputs; a Nothing element makes the Sum
        ' throw.
        Dim bytResult(arrays.Sum(Function(arr) arr.Length) - 1) As Byte
        Dim intOffset As Integer = 0
        For Each bytArray As Byte() In arrays
            ' Arrays are copied one after another in argument order: {1,2} and {3} are copied at
            ' offsets 0 and 2, giving {1,2,3}.
            Buffer.BlockCopy(bytArray, 0, bytResult, intOffset, bytArray.Length)
            intOffset = intOffset + bytArray.Length
        Next
        Return bytResult
    End Function

End Class
