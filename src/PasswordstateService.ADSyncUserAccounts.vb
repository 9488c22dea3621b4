' Reconciles Passwordstate user accounts and security-group memberships with Active Directory,
' using in-memory tables (SecurityGroupsMembership_PS_DataTable,
' SecurityGroupsMembership_AD_DataTable, SecurityGroupsMembership_AD_Combined_DataTable,
' UserAccounts_DataTable) that must be filled before these methods run.
' ProcessUsersDontExistInADSecurityGroup drops Passwordstate members that are no longer in the AD
' group, then deletes or disables them if they have no group left.
' UpdateUserAccountEnabedDeletedStatus walks every user account, copies the AD enabled state and
' Department/Office from the combined table, and queries AD directly through
' CheckUserAccountStatusInAD, CheckADAccountStatus and IsActive for domain users missing from that
' table. Each database write opens its own OleDb connection, and AddDebugInfoData records
' decisions in the DebugInfo table when EnableADSyncDebug is set.
Imports System.ComponentModel
Imports System.Configuration
Imports System.Configuration.Install
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.DirectoryServices
Imports System.DirectoryServices.AccountManagement
Imports System.IO
Imports System.Management.Automation
Imports System.Management.Automation.Runspaces
Imports System.Net.Mail
Imports System.ServiceProcess
Imports System.Threading
Imports System.Security.AccessControl
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Xml.Serialization
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json
Imports System.Data.SQLite

Partial Public Class PasswordstateService
    Inherits ServiceBase

#Region "Global Variables"

#Region "Sync Active Directory Module Variables"
#End Region

#End Region

    ''' <summary>
    ''' Handles one group: each Passwordstate-side member whose UserID is absent from the AD-side
    ''' table is removed. ADNoSecurityGroups then picks the follow-up for users left in no group:
    ''' "0" deletes the account, "2" disables it, and any other value leaves it as is. A password
    ''' reset reminder is then sent for the group.
    ''' </summary>
    Public Sub ProcessUsersDontExistInADSecurityGroup(ByVal intSecurityGroupID As Integer, ByVal strSecurityGroup As String, ByVal strDomainName As String, ByVal ObjectSID As String)
        Dim boolRow As DataRow

        Dim AdditionalInfo As String = ""

        For Each boolRow In SecurityGroupsMembership_PS_DataTable.Rows
            If CheckIfUserIDIn_SecurityGroupsMembership_AD_DataTable(boolRow.Item("UserID")) = True Then
                If EnableADSyncDebug = True Then AddDebugInfoData("AD Synchronization", "User " & boolRow.Item("FirstName").ToString & " " & boolRow.Item("Surname").ToString & " (" & boolRow.Item("UserID") & ") is found in both the AD Security Group " & strSecurityGroup & ", as well as the Security Group within Passwordstate.", "Information")
            Else
                RemoveUserFromSecurityGroup(intSecurityGroupID, strSecurityGroup, boolRow.Item("UserName").ToString, boolRow.Item("UserID").ToString)

                If EnableADSyncDebug = True Then AddDebugInfoData("AD Synchronization", "User " & boolRow.Item("FirstName").ToString & " " & boolRow.Item("Surname").ToString & " (" & boolRow.Item("UserID") & ") no longer appears to be found in the AD Security Group " & strSecurityGroup & ", so they will be removed from the Security Group membership within Passwordstate.", "Information")

                ' Delete the User Account, if not a Member of another Security Group
                If ADNoSecurityGroups = "0" Then
                    ' Queries the database rather than the in-memory tables, so memberships in
                    ' every group count. It runs after the removal call above.
                    Dim CheckIfUserInASecurityGroupResponse As Boolean = CheckIfUserInSecurityGroups(boolRow.Item("UserID"))
                    If CheckIfUserInASecurityGroupResponse = False Then
                        DeleteUserAccount(boolRow.Item("UserID").ToString, boolRow.Item("FirstName").ToString, boolRow.Item("Surname").ToString)
                    End If
                End If

                ' Disable the User Account, if not a Member of another Security Group
                If ADNoSecurityGroups = "2" Then
                    Dim CheckIfUserInASecurityGroupResponse As Boolean = CheckIfUserInSecurityGroups(boolRow.Item("UserID"))
                    If CheckIfUserInASecurityGroupResponse = False Then
                        DisableUserAccount(boolRow.Item("UserID").ToString, boolRow.Item("FirstName").ToString, boolRow.Item("Surname").ToString, boolRow.Item("EmailAddress").ToString, True)
                    End If
                End If

                ' Rebuilt for each removed user, so SendPasswordResetReminder is called once per
                ' removed user. Removing three users from one group makes three calls for that
                ' group.
                AdditionalInfo = "This was caused by the user " & boolRow.Item("UserName").ToString & " (" & boolRow.Item("UserID").ToString & ") having their account removed from the Security Group " & strSecurityGroup & ". "

                SendPasswordResetReminder(intSecurityGroupID, "", AdditionalInfo)

            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns True if at least one SecurityGroupsMembership row exists for the UserID, in any
    ''' group. The reader is only tested with HasRows and never read. Each call opens a new
    ''' connection.
    ''' </summary>
    Public Function CheckIfUserInSecurityGroups(ByVal UserID As String) As Boolean
        Dim strSQL As String = ""
        Dim boolReturnValue As Boolean = False

        Using objConnection As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
            objConnection.Open()

            strSQL = "SELECT SGMID FROM [SecurityGroupsMembership] WHERE (UserID = ?)"
            Dim objCommand As New OleDbCommand(strSQL, objConnection)
            objCommand.Parameters.AddWithValue("UserID", UserID)

            Dim dr As OleDbDataReader = objCommand.ExecuteReader()

            If (dr.HasRows) Then
                boolReturnValue = True
            End If

            dr.Dispose()
            objCommand.Dispose()
        End Using

        Return boolReturnValue
    End Function

    ''' <summary>
    ''' Returns True when any row matches; duplicates make no difference. With VB string equality, a
    ''' row whose UserID is null matches an empty UserID argument.
    ''' </summary>
    Public Function CheckIfUserIDIn_SecurityGroupsMembership_PS_DataTable(ByVal UserID As String) As Boolean
        Dim boolReturnValue As Boolean = False

        Dim Results = From myRow In SecurityGroupsMembership_PS_DataTable
                              Where myRow.Field(Of String)("UserID") = UserID

        For Each boolRow As DataRow In Results
            boolReturnValue = True
        Next

        Return boolReturnValue
    End Function

    ''' <summary>
    ''' Same lookup as the Passwordstate-side version, against the AD-side membership table.
    ''' ProcessUsersDontExistInADSecurityGroup uses it to decide which members are stale.
    ''' </summary>
    Public Function CheckIfUserIDIn_SecurityGroupsMembership_AD_DataTable(ByVal UserID As String) As Boolean
        Dim boolReturnValue As Boolean = False

        Dim Results = From myRow In SecurityGroupsMembership_AD_DataTable
            Where myRow.Field(Of String)("UserID") = UserID

        For Each boolRow As DataRow In Results
            boolReturnValue = True
        Next

        Return boolReturnValue
    End Function

    ''' <summary>
    ''' Same matching rule, applied to UserAccounts_DataTable.
    ''' </summary>
    Public Function CheckIfUserIDIn_UserAccounts_DataTable(ByVal UserID As String) As Boolean
        Dim boolReturnValue As Boolean = False

        Dim Results = From myRow In UserAccounts_DataTable
            Where myRow.Field(Of String)("UserID") = UserID

        For Each boolRow As DataRow In Results
            boolReturnValue = True
        Next

        Return boolReturnValue
    End Function

    ''' <summary>
    ''' For each user account, it first reads the AD enabled value from the combined table and syncs
    ''' Department/Office. When boolSyncADEnabledStatus is set, it enables or disables the account
    ''' to match AD. A user with no combined row is looked up in AD directly instead.
    ''' </summary>
    Public Sub UpdateUserAccountEnabedDeletedStatus()
        Dim strSQL As String = ""
        Dim boolRow As DataRow
        Dim strMessage As String = ""
        Dim strUserID As String = ""
        Dim strDomainName As String = ""
        Dim strType As String = ""
        Dim strAdditionalInfo As String = ""
        Dim strEmailMessage As String = ""
        Dim strFirstName As String = ""
        Dim strSurname As String = ""
        Dim strEmailAddress As String = ""
        Dim strDepartment As String = ""
        Dim strOffice As String = ""
        Dim intCount As Integer = 0

        For Each boolRow In UserAccounts_DataTable.Rows
            Dim ADEnabledInt As String = ""

            ' Holds "" when the user is in no synced AD group or the lookup failed. Otherwise it
            ' holds the Enabled text of the last matching row, such as "True".
            ADEnabledInt = CheckIfUserIDIn_SecurityGroupsMembership_AD_Combined_DataTable(boolRow.Item("UserID"))

            CheckDepartmentOfficeFieldsforUser(boolRow.Item("UserID"), boolRow.Item("Department").ToString, boolRow.Item("Office").ToString)

            If boolSyncADEnabledStatus = True Then
                If ADEnabledInt <> "" Then
                    ' Both sides are lowercased, so "True" against "true" counts as equal and
                    ' nothing happens. Any AD value other than "true", such as "False", leads to a
                    ' disable.
                    If LCase(boolRow.Item("Enabled").ToString) <> LCase(ADEnabledInt) Then
                        If LCase(ADEnabledInt) = "true" Then
                            If EnableADSyncDebug = True Then AddDebugInfoData("AD Synchronization", "Enabling account '" & boolRow.Item("UserID").ToString & "' as part of method UpdateUserAccountEnabedDeletedStatus().", "Information")
                            EnableUserAccount(boolRow.Item("UserID").ToString, boolRow.Item("FirstName").ToString, boolRow.Item("Surname").ToString, boolRow.Item("EmailAddress").ToString)
                        Else
                            If EnableADSyncDebug = True Then AddDebugInfoData("AD Synchronization", "Disabling account '" & boolRow.Item("UserID").ToString & "' as part of method UpdateUserAccountEnabedDeletedStatus().", "Information")
                            DisableUserAccount(boolRow.Item("UserID").ToString, boolRow.Item("FirstName").ToString, boolRow.Item("Surname").ToString, boolRow.Item("EmailAddress").ToString, True)
                        End If
                    End If
                Else
                    ' This can happen if a user is disabled from the Administration, or if the User cannot be found in the Security Groups Table
                End If
            End If

            ' This section below will check if the user exists in AD, if they don't, and they still appear in the UserAccount Table, then we have a user still in Passwordstate, who does not exist in AD.
            If ADEnabledInt = "" Then
                ' Only domain-qualified IDs such as CORP\jsmith are checked in AD.
                ' CheckADAccountStatus splits on the backslash and needs the part after it.
                If boolRow.Item("UserID").ToString.Contains("\") Then
                    CheckUserAccountStatusInAD(boolRow.Item("UserID").ToString, boolRow.Item("FirstName").ToString, boolRow.Item("Surname").ToString, boolRow.Item("EmailAddress").ToString, boolRow.Item("Enabled"), boolRow.Item("FQDN"), boolRow.Item("ADDomainLDAP"), boolRow.Item("PrivilegedAccountUserName"), boolRow.Item("PrivilegedAccountPassword"), boolRow.Item("Department").ToString, boolRow.Item("Office").ToString)
                    ' The pause is in seconds. A setting of 2 sleeps 2000 ms after each direct AD
                    ' lookup, spacing out directory queries.
                    If intSecurityGroupSyncPause <> 0 Then Thread.Sleep(intSecurityGroupSyncPause * 1000)
                End If
            End If

            ADEnabledInt = ""

            intCount = intCount + 1

        Next

    End Sub


    ''' <summary>
    ''' Compares each combined-table row for the user with the stored Department and Office. On any
    ''' difference it writes the AD values to UserAccounts, truncated to 300 characters, with UserID
    ''' truncated to 100. A user in several groups has several rows, so several updates can run, and
    ''' the last one written stays.
    ''' </summary>
    Public Sub CheckDepartmentOfficeFieldsforUser(ByVal UserID As String, ByVal Department As String, ByVal Office As String)
        Dim intCount As Integer = 0

        Dim Results = From myRow In SecurityGroupsMembership_AD_Combined_DataTable
            Where myRow.Field(Of String)("UserID") = UserID

        For Each boolRow As DataRow In Results
            ' For example, stored "Sales"/"HQ" against AD "Sales"/"Branch" differs on Office, so
            ' both fields are rewritten from AD.
            If (boolRow.Item("Department").ToString <> Department) Or (boolRow.Item("Office").ToString <> Office) Then
                Using objConnection As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
                    Dim strSQL As String = ""
                    strSQL = "UPDATE [UserAccounts] SET Department = ?, Office = ? WHERE UserID = ?"
                    Dim objCommand As New OleDbCommand(strSQL, objConnection)
                    objCommand.Parameters.AddWithValue("Department", Left(boolRow.Item("Department").ToString, 300))
                    objCommand.Parameters.AddWithValue("Office", Left(boolRow.Item("Office").ToString, 300))
                    objCommand.Parameters.AddWithValue("UserID", Left(UserID, 100))

                    objConnection.Open()
                    intCount = objCommand.ExecuteNonQuery()
                    objCommand.Dispose()
                    objConnection.Dispose()
                End Using
            End If
        Next
    End Sub

    ''' <summary>
    ''' Acts on the code from CheckADAccountStatus. -1 does nothing, 0 enables a disabled account
    ''' and 1 disables an enabled one; both depend on boolSyncADEnabledStatus. 2 depends only on
    ''' intSyncADDeleteStatus: 0 deletes, 1 disables, and other values do nothing.
    ''' </summary>
    Public Sub CheckUserAccountStatusInAD(ByVal UserID As String, ByVal FirstName As String, ByVal Surname As String, ByVal EmailAddress As String, ByVal Enabled As Boolean, ByVal FQDN As String, ByVal ADDomainLDAP As String, ByVal PrivilegedAccountUserName As String, ByVal PrivilegedAccountPassword As String, ByVal Department As String, ByVal Office As String)
        Dim strSQL As String = ""
        Dim intADAccountStatus As Integer = 0

        intADAccountStatus = CheckADAccountStatus(UserID, FQDN, ADDomainLDAP, PrivilegedAccountUserName, PrivilegedAccountPassword, Department, Office)

        Select Case intADAccountStatus
            ' A failed directory lookup never changes the account, so a lost AD connection cannot
            ' disable or delete users.
            Case -1
                ' An error occurred trying to connect to AD, so do no action for this account
            Case 0
                ' Enable the Account again
                If boolSyncADEnabledStatus = True Then
                    If Enabled = False Then
                        If EnableADSyncDebug = True Then AddDebugInfoData("AD Synchronization", "Enabling account '" & UserID & "' as part of method CheckUserAccountStatusInAD().", "Information")
                        EnableUserAccount(UserID, FirstName, Surname, EmailAddress)
                    End If
                End If
            Case 1
                ' Disable the Account 
                If boolSyncADEnabledStatus = True Then
                    If Enabled = True Then
                        If EnableADSyncDebug = True Then AddDebugInfoData("AD Synchronization", "Disabling account '" & UserID & "' as part of method CheckUserAccountStatusInAD().", "Information")
                        DisableUserAccount(UserID, FirstName, Surname, EmailAddress, Enabled)
                    End If
                End If
            Case 2
                ' Either Disable or Delete this User Account
                If intSyncADDeleteStatus = 0 Or intSyncADDeleteStatus = 1 Then
                    If intSyncADDeleteStatus = 0 Then
                        If EnableADSyncDebug = True Then AddDebugInfoData("AD Synchronization", "Deleting account '" & UserID & "' because of the setting 'SyncADDeleteStatus' as part of method CheckUserAccountStatusInAD().", "Information")
                        DeleteUserAccount(UserID, FirstName, Surname)
                    End If
                    If intSyncADDeleteStatus = 1 Then
                        If EnableADSyncDebug = True Then AddDebugInfoData("AD Synchronization", "Disabling account '" & UserID & "' because of the setting 'SyncADDeleteStatus' as part of method CheckUserAccountStatusInAD().", "Information")
                        ' Unlike case 1, the current Enabled value is not checked first, so this
                        ' also runs for accounts already disabled.
                        DisableUserAccount(UserID, FirstName, Surname, EmailAddress, Enabled)
                    End If
                End If

        End Select

    End Sub

    ''' <summary>
    ''' Returns the Enabled text of the last matching row, or "" if none matches. On an exception
    ''' the error goes to the Windows event log and "" is returned, so callers treat the user as
    ''' absent from synced groups.
    ''' </summary>
    Public Function CheckIfUserIDIn_SecurityGroupsMembership_AD_Combined_DataTable(ByVal UserID As String) As String
        Dim boolReturnValue As String = ""

        Try
            Dim Results = From myRow In SecurityGroupsMembership_AD_Combined_DataTable
                Where myRow.Field(Of String)("UserID") = UserID

            For Each boolRow As DataRow In Results
                boolReturnValue = boolRow.Item("Enabled").ToString
            Next
        Catch ex As Exception
            EventLog.WriteEntry("An error has occurred executing the call 'CheckIfUserIDIn_SecurityGroupsMembership_AD_Combined_DataTable' - " & ex.Message, EventLogEntryType.Error)
        End Try

        Return boolReturnValue
    End Function


    Public Function CheckADAccountStatus(ByVal UserID As String, ByVal FQDN As String, ByVal ADDomainLDAP As String, ByVal PrivilegedAccountUserName As String, ByVal PrivilegedAccountPassword As String, ByVal Department As String, ByVal Office As String) As Integer
        Dim intReturnValue As Integer
        Dim intCount As Integer = 0
        Dim intResult As Integer = -1
        Dim strADOffice As String = ""
        Dim strADDepartment As String = ""
        ' 0 = Exists, 1 = Disabled, 2 = Deleted

        Try
            ' "CORP\jsmith" splits into "CORP" and "jsmith". Without a backslash there is no
            ' second element, the next lines throw, and the catch returns -1.
            Dim strDomain() As String = UserID.Split("\")

            Dim strDomainName As String = strDomain(0)
            Dim strAccountName As String = strDomain(1)

            Using objDirectoryEntry As New DirectoryEntry("LDAP://" & FQDN, PrivilegedAccountUserName, PrivilegedAccountPassword, AuthenticationTypes.Secure)
                Using objDirectorySearcher As New DirectorySearcher(objDirectoryEntry)

                    ' Paging lets FindAll return more than one page of results. Only the three
                    ' listed attributes are requested.
                    objDirectorySearcher.PageSize = 1000
                    objDirectorySearcher.SearchScope = SearchScope.Subtree
                    objDirectorySearcher.PropertiesToLoad.Add("department")
                    objDirectorySearcher.PropertiesToLoad.Add("physicalDeliveryOfficeName")
                    objDirectorySearcher.PropertiesToLoad.Add("userAccountControl")
                    objDirectorySearcher.ServerTimeLimit = objDirectorySearcher.ServerTimeLimit
                    ' Escapes LDAP filter special characters in the account name. The backslash is
                    ' replaced first so the backslashes added by later replacements are not
                    ' escaped again. For example, "a*b" becomes "a\2ab".
                    objDirectorySearcher.Filter = "(&(objectCategory=person)(|(SAMAccountName=" + strAccountName.Replace("\", "\5c").Replace("*", "\2a").Replace("(", "\28").Replace(")", "\29").Replace(vbNullChar, "\00") + ")))"

                    Using results As SearchResultCollection = objDirectorySearcher.FindAll
                        For Each result In results
                            'check the directory entry of this result
                            If IsActive(result.GetDirectoryEntry) Then
                                intResult = 0

                                ' We want to check for differences in Department and Office fields, and update accounts that are found not to be the same
                                Using objResultEntry As DirectoryEntry = result.GetDirectoryEntry
                                    ' A missing attribute leaves the value as "". If the stored
                                    ' Department is "Sales" and AD has none, the update below
                                    ' clears it to "".
                                    If objResultEntry.Properties.Contains("department") Then
                                        strADDepartment = objResultEntry.Properties("department").Value.ToString
                                    End If

                                    If objResultEntry.Properties.Contains("physicalDeliveryOfficeName") Then
                                        strADOffice = objResultEntry.Properties("physicalDeliveryOfficeName").Value.ToString
                                    End If
                                End Using

                                ' The direct lookup keeps Department/Office in step with AD for
                                ' users not found in the combined table.
                                If strADDepartment <> Department Or strADOffice <> Office Then
                                    Using objConnection As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
                                        Dim strSQL As String
                                        Dim intCount2 As Integer = 0
                                        strSQL = "UPDATE [UserAccounts] SET Department = ?, Office = ? WHERE UserID = ?"
                                        Dim objCommand As New OleDbCommand(strSQL, objConnection)
                                        objCommand.Parameters.AddWithValue("Department", Left(strADDepartment, 300))
                                        objCommand.Parameters.AddWithValue("Office", Left(strADOffice, 300))
                                        objCommand.Parameters.AddWithValue("UserID", Left(UserID, 100))

                                        objConnection.Open()
                                        intCount2 = objCommand.ExecuteNonQuery()
                                        objCommand.Dispose()
                                        objConnection.Dispose()
                                    End Using
                                End If

                            Else
                                'the account is not active - at least return the account is disabled
                                intResult = 1
                            End If
                            ' Counts every hit, active or not, so only a search with no hits
                            ' reaches the deleted code.
                            intCount = intCount + 1
                        Next
                        'return deleted here, if no result is found by now, it was deleted already
                        If intCount = 0 Then intResult = 2
                    End Using
                End Using
            End Using

            intReturnValue = intResult
        Catch ex As Exception
            ' Both branches return -1, so the account is left alone. Errors whose text contains
            ' this code also get the inner exception in the debug entry. Nothing is logged unless
            ' EnableADSyncDebug is set.
            If ex.ToString.ToLower.Contains("0x80005008") Then

                If EnableADSyncDebug = True Then AddDebugInfoData("AD Synchronization", "An error has occurred executing the call 'CheckADAccountStatus' for AD Account '" & UserID & "' - " & ex.Message & " InnerException = " & If(ex.InnerException IsNot Nothing, ex.InnerException.ToString, ""), "Error")
                intReturnValue = -1
            Else
                If EnableADSyncDebug = True Then AddDebugInfoData("AD Synchronization", "An error has occurred executing the call 'CheckADAccountStatus' for AD Account '" & UserID & "' - " & ex.Message.ToString, "Error")
                intReturnValue = -1
            End If
        End Try

        Return intReturnValue
    End Function

    ''' <summary>
    ''' Returns False when the entry has no NativeGuid. Otherwise it tests bit 0x2 of
    ''' userAccountControl: 512 And 2 = 0 gives True, and 514 And 2 = 2 gives False. A missing value
    ''' converts to 0 and counts as active. The passed entry is disposed, so callers must not use it
    ''' afterwards.
    ''' </summary>
    Public Function IsActive(ByVal de As DirectoryEntry) As Boolean
        If de.NativeGuid Is Nothing Then Return False
        Dim flags As Integer = CInt(de.Properties("userAccountControl").Value)
        de.Dispose()
        Return Not Convert.ToBoolean(flags And &H2)
    End Function


    ''' <summary>
    ''' Writes one DebugInfo row stamped with the local time. Category is truncated to 100
    ''' characters and EventType to 20, while DebugInformation is stored in full. Each call opens
    ''' its own connection, so every debug message costs a database round trip.
    ''' </summary>
    Public Sub AddDebugInfoData(ByVal Category As String, ByVal DebugInformation As String, ByVal EventType As String)
        Dim strSQL As String = ""
        Dim intCount As Integer = 0

        Using objConnection As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
            Dim objCommand As New OleDbCommand(strSQL, objConnection)
            strSQL = "INSERT INTO [DebugInfo] (DebugDateTime, Category, DebugInformation, EventType) "
            strSQL += "VALUES (?, ?, ?, ?)"

            objCommand = New OleDbCommand(strSQL, objConnection)
            ' Now() is local server time, not UTC.
            objCommand.Parameters.AddWithValue("DebugDateTime", Now())
            objCommand.Parameters.AddWithValue("Category", Left(Category, 100))
            objCommand.Parameters.AddWithValue("DebugInformation", DebugInformation)
            objCommand.Parameters.AddWithValue("EventType", Left(EventType, 20))

            objConnection.Open()
            intCount = objCommand.ExecuteNonQuery()
            objConnection.Close()
        End Using

    End Sub

    ''' <summary>
    ''' Reads the user's row and flips its state. An enabled account is disabled and gets a "User
    ''' Account Disabled" email when boolUser_Account_Disabled is set. Otherwise it is enabled and
    ''' gets a "User Account Enabled" email when boolUser_Account_Enabled is set. An unknown UserID
    ''' does nothing.
    ''' </summary>
    Public Sub ToggleAccountStatus(ByVal UserID As String)
        Dim strMessage As String = ""
        Dim strSQL As String = ""
        Dim objResult As Object = Nothing

        Try
            Using objConnection As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)

                objConnection.Open()

                strSQL = "SELECT FirstName, Surname, Enabled, EmailAddress FROM [UserAccounts] WHERE (UserID = ?)"
                Dim objCommand As New OleDbCommand(strSQL, objConnection)
                objCommand.Parameters.AddWithValue("@UserID", UserID)


                Dim dr As OleDbDataReader = objCommand.ExecuteReader()

                If (dr.HasRows = True) Then
                    While dr.Read
                        ' The email uses the name and address read before the status change, from
                        ' the same reader row.
                        If dr("Enabled") = True Then
                            DisableUserAccount(UserID, dr("FirstName").ToString, dr("Surname").ToString, dr("EmailAddress").ToString, dr("Enabled"))
                            If boolUser_Account_Disabled = True Then
                                QueueEmail("User Account Disabled", UserID, dr("EmailAddress").ToString, dr("FirstName").ToString, "", "", "", "", "", "", "", "")
                            End If
                        Else
                            EnableUserAccount(UserID, dr("FirstName").ToString, dr("Surname").ToString, dr("EmailAddress").ToString)

                            If boolUser_Account_Enabled = True Then
                                QueueEmail("User Account Enabled", UserID, dr("EmailAddress").ToString, dr("FirstName").ToString, "", "", "", "", "", "", "", "")
                            End If

                        End If
                    End While
                End If

                dr.Dispose()
                objCommand.Dispose()
                objConnection.Dispose()
            End Using
        Catch ex As Exception
            ' Errors go to the Windows event log with the stack trace, not to DebugInfo, so they
            ' are recorded even when EnableADSyncDebug is off.
            EventLog.WriteEntry("An error has occurred executing the call 'ToggleAccountStatus' - " & ex.Message & "&stacktrace=" & ex.StackTrace, EventLogEntryType.Error)
        End Try
    End Sub


End Class
