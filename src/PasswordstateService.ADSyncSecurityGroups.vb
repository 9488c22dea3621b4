' Keeps the service's database in step with Active Directory security groups and their members.
' SecurityGroupExists looks up a stored group by its SID and renames the database row when the AD
' name has changed. DeleteSecurityGroup removes a group along with every table row that refers to
' it. QuerySecurityGroupsMembership_AD walks a group's members, recursing into nested groups and
' appending each user to a class-level DataTable. The smaller helpers read user accounts,
' memberships and AD domains into DataTables or Booleans, each through its own OLE DB connection
' built from strDBConnectionString with the SQLOLEDB provider. Directory credentials come from the
' PrivilegedAccounts table and are passed through AES_Decrypt before any bind.
Imports System.Threading
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Data.SQLite
Imports Microsoft.VisualBasic.FileIO
Imports System.DirectoryServices.AccountManagement
Imports System.Web.Script.Serialization
Imports PasswordstateService.Utilities
Imports System.DirectoryServices


Partial Public Class PasswordstateService
    Inherits System.ServiceProcess.ServiceBase

#Region "Synchronize Active Directory Security Groups"

    ''' <summary>
    ''' Removes a security group by clearing its SecurityGroupID from each table listed below, then
    ''' removing the SecurityGroups row itself, then writing an audit entry. The name parameter is
    ''' used only in the audit text.
    ''' </summary>
    Public Sub DeleteSecurityGroup(ByVal SecurityGroupID As Integer, ByVal SecurityGroupName As String, ByVal ADSecurityGroup As Boolean)

        ' There is no transaction around the deletes. If one statement throws, control jumps to
        ' the Catch: the tables already cleared stay cleared, the rest keep their rows, and the
        ' audit entry is not written.
        Try
            Using pwstateConnection As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)

                Dim strSQL As String
                Dim rowsAffected As Integer
                Dim myCommand As OleDbCommand

                ' Referencing rows are removed table by table before the group row, so nothing
                ' pointing at the group's ID is left behind once SecurityGroups is cleared.
                strSQL = "DELETE FROM [DiscoveryJobsACL] WHERE (SecurityGroupID = ?)"
                myCommand = New OleDbCommand(strSQL, pwstateConnection)
                myCommand.Parameters.AddWithValue("SecurityGroupID", SecurityGroupID)
                ' Each statement opens and closes the same connection around its own
                ' ExecuteNonQuery; an OleDbConnection can be reopened after Close. The
                ' rowsAffected counts are never read, so zero matching rows in a table is a normal
                ' outcome.
                pwstateConnection.Open()
                rowsAffected = myCommand.ExecuteNonQuery
                pwstateConnection.Close()

                strSQL = "DELETE FROM [EmailNotificationGroupsACL] WHERE (SecurityGroupID = ?)"
                myCommand = New OleDbCommand(strSQL, pwstateConnection)
                myCommand.Parameters.AddWithValue("SecurityGroupID", SecurityGroupID)
                pwstateConnection.Open()
                rowsAffected = myCommand.ExecuteNonQuery
                pwstateConnection.Close()

                strSQL = "DELETE FROM [FeaturesACL] WHERE (SecurityGroupID = ?)"
                myCommand = New OleDbCommand(strSQL, pwstateConnection)
                myCommand.Parameters.AddWithValue("SecurityGroupID", SecurityGroupID)
                pwstateConnection.Open()
                rowsAffected = myCommand.ExecuteNonQuery
                pwstateConnection.Close()

                strSQL = "DELETE FROM [HandshakeRequests] WHERE (SecurityGroupID = ?)"
                myCommand = New OleDbCommand(strSQL, pwstateConnection)
                myCommand.Parameters.AddWithValue("SecurityGroupID", SecurityGroupID)
                pwstateConnection.Open()
                rowsAffected = myCommand.ExecuteNonQuery
                pwstateConnection.Close()

                strSQL = "DELETE FROM [PasswordListsACL] WHERE (SecurityGroupID = ?)"
                myCommand = New OleDbCommand(strSQL, pwstateConnection)
                myCommand.Parameters.AddWithValue("SecurityGroupID", SecurityGroupID)
                pwstateConnection.Open()
                rowsAffected = myCommand.ExecuteNonQuery
                pwstateConnection.Close()

                strSQL = "DELETE FROM [PasswordListTemplatesACL] WHERE (SecurityGroupID = ?)"
                myCommand = New OleDbCommand(strSQL, pwstateConnection)
                myCommand.Parameters.AddWithValue("SecurityGroupID", SecurityGroupID)
                pwstateConnection.Open()
                rowsAffected = myCommand.ExecuteNonQuery
                pwstateConnection.Close()

                strSQL = "DELETE FROM [PasswordsACL] WHERE (SecurityGroupID = ?)"
                myCommand = New OleDbCommand(strSQL, pwstateConnection)
                myCommand.Parameters.AddWithValue("SecurityGroupID", SecurityGroupID)
                pwstateConnection.Open()
                rowsAffected = myCommand.ExecuteNonQuery
                pwstateConnection.Close()

                strSQL = "DELETE FROM [PrivilegedAccountsACL] WHERE (SecurityGroupID = ?)"
                myCommand = New OleDbCommand(strSQL, pwstateConnection)
                myCommand.Parameters.AddWithValue("SecurityGroupID", SecurityGroupID)
                pwstateConnection.Open()
                rowsAffected = myCommand.ExecuteNonQuery
                pwstateConnection.Close()

                strSQL = "DELETE FROM [ScriptsACL] WHERE (SecurityGroupID = ?)"
                myCommand = New OleDbCommand(strSQL, pwstateConnection)
                myCommand.Parameters.AddWithValue("SecurityGroupID", SecurityGroupID)
                pwstateConnection.Open()
                rowsAffected = myCommand.ExecuteNonQuery
                pwstateConnection.Close()

                strSQL = "DELETE FROM [SecurityAdmins] WHERE (SecurityGroupID = ?)"
                myCommand = New OleDbCommand(strSQL, pwstateConnection)
                myCommand.Parameters.AddWithValue("SecurityGroupID", SecurityGroupID)
                pwstateConnection.Open()
                rowsAffected = myCommand.ExecuteNonQuery
                pwstateConnection.Close()

                strSQL = "DELETE FROM [SecurityGroupsMembership] WHERE (SecurityGroupID = ?)"
                myCommand = New OleDbCommand(strSQL, pwstateConnection)
                myCommand.Parameters.AddWithValue("SecurityGroupID", SecurityGroupID)
                pwstateConnection.Open()
                rowsAffected = myCommand.ExecuteNonQuery
                pwstateConnection.Close()

                strSQL = "DELETE FROM [UserAccountPoliciesACL] WHERE (SecurityGroupID = ?)"
                myCommand = New OleDbCommand(strSQL, pwstateConnection)
                myCommand.Parameters.AddWithValue("SecurityGroupID", SecurityGroupID)
                pwstateConnection.Open()
                rowsAffected = myCommand.ExecuteNonQuery
                pwstateConnection.Close()

                strSQL = "DELETE FROM [ValidationScriptsACL] WHERE (SecurityGroupID = ?)"
                myCommand = New OleDbCommand(strSQL, pwstateConnection)
                myCommand.Parameters.AddWithValue("SecurityGroupID", SecurityGroupID)
                pwstateConnection.Open()
                rowsAffected = myCommand.ExecuteNonQuery
                pwstateConnection.Close()

                strSQL = "DELETE FROM [RemoteSessionCredentialsACL] WHERE (SecurityGroupID = ?)"
                myCommand = New OleDbCommand(strSQL, pwstateConnection)
                myCommand.Parameters.AddWithValue("SecurityGroupID", SecurityGroupID)
                pwstateConnection.Open()
                rowsAffected = myCommand.ExecuteNonQuery
                pwstateConnection.Close()

                strSQL = "DELETE FROM [BrowserExtensionSettings] WHERE (SecurityGroupID = ?)"
                myCommand = New OleDbCommand(strSQL, pwstateConnection)
                myCommand.Parameters.AddWithValue("SecurityGroupID", SecurityGroupID)
                pwstateConnection.Open()
                rowsAffected = myCommand.ExecuteNonQuery
                pwstateConnection.Close()

                ' The group's own row goes last, after every table keyed by SecurityGroupID has
                ' been cleared.
                strSQL = "DELETE FROM [SecurityGroups] WHERE (SecurityGroupID = ?)"
                myCommand = New OleDbCommand(strSQL, pwstateConnection)
                myCommand.Parameters.AddWithValue("SecurityGroupID", SecurityGroupID)
                pwstateConnection.Open()
                rowsAffected = myCommand.ExecuteNonQuery
                pwstateConnection.Close()

                myCommand.Dispose()
                pwstateConnection.Dispose()
            End Using

            ' Reached only when every delete above completed without an exception.
            AddAuditing("Security Group Deleted", "The Passwordstate Windows Service deleted the Active Directory Security Group '" & SecurityGroupName & "'.", 0, 0, "")

        Catch ex As Exception
            ' Failures are written only to the Windows event log, with message and stack trace;
            ' the Sub returns normally, so the caller receives no failure signal.
            EventLog.WriteEntry("An error has occurred executing the call 'DeleteSecurityGroup' - " & ex.Message & "&stacktrace=" & ex.StackTrace, EventLogEntryType.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Returns 1 when a group with the given SID is found in AD, 0 when the search returns nothing,
    ''' and -1 when any exception occurs. As a side effect it renames the stored group when AD
    ''' reports a different cn.
    ''' </summary>
    Public Function SecurityGroupExists(ByVal SecurityGroupName As String, ByVal ADDomainNetBIOS As String, ByVal ObjectSID As String, ByVal FQDN As String, ByVal ADDomainLDAP As String, ByVal PrivilegedAccountUserName As String, ByVal PrivilegedAccountPassword As String) As Integer

        Dim blnInAD As Integer = 0

        Try
            If EnableADSyncDebug Then AddDebugInfoData("AD Synchronization", "Checking if '" & ADDomainNetBIOS & "\" & SecurityGroupName & "' security group exists Started.", "Information")

            Dim OUDomain As String = ADDomainNetBIOS
            Dim strSecurityGroup As String

            ' Binds to the FQDN with the privileged account and secure authentication;
            ' ADDomainLDAP is not part of the bind.
            Using groupEntry As DirectoryEntry = New DirectoryEntry("LDAP://" & FQDN, PrivilegedAccountUserName, PrivilegedAccountPassword, AuthenticationTypes.Secure)
                Using mySearcher As DirectorySearcher = New DirectorySearcher(groupEntry)
                    ' A nonzero PageSize turns on paged searching, so results beyond the server's
                    ' size limit are still returned, 1000 per page.
                    mySearcher.PageSize = 1000
                    mySearcher.SearchScope = SearchScope.Subtree
                    mySearcher.ServerTimeLimit = mySearcher.ServerTimeLimit

                    ' A lowercased copy is kept so the name comparison below ignores case.
                    strSecurityGroup = LCase(SecurityGroupName)

                    ' Matching on objectSID rather than on name means a group renamed in AD is
                    ' still found. The SID string is placed into the filter as passed.
                    mySearcher.Filter = "(&(objectClass=group)(objectSID=" & ObjectSID & "))"

                    'Return the filtered results to mySearcherResultCol.
                    Using mySearcherResultCol As SearchResultCollection = mySearcher.FindAll

                        ' Any result at all sets the return value to 1; the loop body runs once
                        ' per matching group.
                        For Each foundGroup In mySearcherResultCol
                            'Does the Security Group exist in Active Directory

                            blnInAD = 1
                            ' The first cn value is taken as the group's current name in AD.
                            Dim strSecurityGroupNameAD As String = (foundGroup.Properties("cn")(0))

                            'Update Passwordstate database with new AD Security Group Name
                            If LCase(strSecurityGroupNameAD) <> LCase(strSecurityGroup) Then
                                ' Only a real name change triggers an update. For example, stored
                                ' "Sales" against AD "Sales-EU" updates the row. Stored "SALES"
                                ' against AD "sales" differs only in case, so no update is made.
                                Dim strSQL As String = ""
                                Dim rowsAffected As Integer = 0

                                Using pwstateConnection As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
                                    ' The update is keyed by ObjectSID rather than
                                    ' SecurityGroupID, so every SecurityGroups row carrying that
                                    ' SID receives the new name.
                                    strSQL = "UPDATE [SecurityGroups] SET SecurityGroupName = ? WHERE (ObjectSID = ?)"

                                    Dim myCommand As New OleDbCommand(strSQL, pwstateConnection)
                                    myCommand.Parameters.AddWithValue("SecurityGroupName", strSecurityGroupNameAD)
                                    myCommand.Parameters.AddWithValue("ObjectSID", ObjectSID)
                                    pwstateConnection.Open()
                                    rowsAffected = myCommand.ExecuteNonQuery
                                    pwstateConnection.Close()

                                    myCommand.Dispose()
                                    pwstateConnection.Dispose()
                                End Using
                            End If

                        Next

                        ' The found / not-found messages are logged only with AD sync debugging
                        ' on; the search outcome is the same either way.
                        If EnableADSyncDebug Then
                            If blnInAD <= 0 Then
                                AddDebugInfoData("AD Synchronization", "AD Security Group '" & ADDomainNetBIOS & "\" & SecurityGroupName & "' no longer appears to exist in Active Directory.", "Information")
                            Else
                                AddDebugInfoData("AD Synchronization", "AD Security Group '" & ADDomainNetBIOS & "\" & SecurityGroupName & "' found in Active Directory.", "Information")
                            End If

                            AddDebugInfoData("AD Synchronization", "Checking if '" & ADDomainNetBIOS & "\" & SecurityGroupName & "' security group exists Finished.", "Information")
                        End If

                    End Using
                End Using
            End Using
        Catch ex As Exception
            If EnableADSyncDebug Then
                AddDebugInfoData("AD Synchronization", "An error has occurred executing the call 'SecurityGroupExists' - " & ex.Message.ToString, "Error")
            End If

            EventLog.WriteEntry("An error has occurred executing the call 'SecurityGroupExists' - " & ex.Message.ToString, EventLogEntryType.Error)
            ' Returning -1 instead of 0 lets a caller tell a failed lookup, such as a bind or
            ' search error, apart from a group that is genuinely absent.
            Return -1
        End Try

        Return blnInAD

    End Function

    ''' <summary>
    ''' Writes the cn of every group object under the default domain's root to the debug log. It is
    ''' diagnostic only and changes no data. It has no Try block, so database or directory
    ''' exceptions reach the caller.
    ''' </summary>
    Public Sub ReportAllSecurityGroups()

        Dim strDomainLDAP As String = ""
        Dim strADDomainNetBIOS As String = ""
        Dim strUserName As String = ""
        Dim strPassword As String = ""
        Dim strFQDN As String = ""

        Using pwstateConnection As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
            pwstateConnection.Open()

            ' Reads the default domain row joined to its read privileged account through PAReadID.
            ' If several rows have DefaultDomain = 1, the loop keeps overwriting the variables, so
            ' the last row read wins.
            Dim strSQL As String = "SELECT ADDomains.ADDomainNetBIOS, ADDomains.FQDN, ADDomains.ADDomainLDAP, PrivilegedAccounts.UserName, PrivilegedAccounts.Password "
            strSQL += "FROM [ADDomains] "
            strSQL += "INNER JOIN [PrivilegedAccounts] ON PrivilegedAccounts.PrivilegedAccountID = ADDomains.PAReadID "
            strSQL += "WHERE (ADDomains.DefaultDomain = 1)"

            Dim myCommand As New OleDbCommand(strSQL, pwstateConnection)
            Dim myReader As OleDbDataReader = myCommand.ExecuteReader

            If myReader.HasRows Then
                Do While myReader.Read

                    strDomainLDAP = myReader("ADDomainLDAP").ToString
                    strADDomainNetBIOS = myReader("ADDomainNetBIOS").ToString
                    strFQDN = myReader("FQDN").ToString
                    strUserName = myReader("UserName").ToString
                    ' The stored password is passed through CheckNullByte and then AES_Decrypt
                    ' before it is used for the directory bind.
                    strPassword = AES_Decrypt(CheckNullByte(myReader("Password")))
                Loop
            End If

            myReader.Dispose()
            myCommand.Dispose()

        End Using

        ' An empty LDAP path or user name means no default-domain row was read, or its columns
        ' were empty; the directory search is then skipped and only an error line is logged.
        If strDomainLDAP = "" Or strUserName = "" Then
            AddDebugInfoData("AD Synchronization", "Error executing ReportAllSecurityGroups(), as AD Domain information was not retrieved from the database.", "Error")
        Else
            ' Unlike the other methods here, these messages are logged whether or not
            ' EnableADSyncDebug is set.
            AddDebugInfoData("AD Synchronization", "Started ReportAllSecurityGroups() for Domain " & strDomainLDAP & ".", "Information")

            ' The bind uses the FQDN; strDomainLDAP appears only in the log text.
            Using groupEntry As DirectoryEntry = New DirectoryEntry("LDAP://" & strFQDN, strUserName, strPassword, AuthenticationTypes.Secure)
                AddDebugInfoData("AD Synchronization", "Within DirectoryEntry Using Statement for ReportAllSecurityGroups().", "Information")

                Using mySearcher As DirectorySearcher = New DirectorySearcher(groupEntry)
                    AddDebugInfoData("AD Synchronization", "Within DirectorySearcher Using Statement for ReportAllSecurityGroups().", "Information")
                    mySearcher.PageSize = 1000
                    mySearcher.SearchScope = SearchScope.Subtree
                    mySearcher.ServerTimeLimit = mySearcher.ServerTimeLimit

                    ' The filter matches every group object in the subtree, with no further
                    ' restriction.
                    mySearcher.Filter = "(&(objectClass=group))"

                    'Return the filtered results to mySearcherResultCol.
                    Using mySearcherResultCol As SearchResultCollection = mySearcher.FindAll
                        For Each foundGroup In mySearcherResultCol
                            Dim strSecurityGroupNameAD As String = (foundGroup.Properties("cn")(0))

                            AddDebugInfoData("AD Synchronization", "AD Security Group '" & strADDomainNetBIOS & "\" & strSecurityGroupNameAD & "' found in Active Directory.", "Information")
                        Next
                    End Using
                End Using
            End Using
            AddDebugInfoData("AD Synchronization", "Finished ReportAllSecurityGroups() for Domain " & strDomainLDAP & ".", "Information")
        End If

    End Sub

    ''' <summary>
    ''' Builds a DataTable of domain user accounts, one row per UserAccounts entry whose UserID
    ''' contains a backslash and whose domain prefix matches an ADDomains row. Each row carries the
    ''' directory connection details needed to check that user: FQDN, LDAP path, read account user
    ''' name and decrypted password.
    ''' </summary>
    Public Function QueryUserAccounts() As DataTable

        Dim strSQL As String = ""
        Dim dt As DataTable

        Dim strOldDomainNetBIOS As String = ""
        Dim strOldPassword As String = ""

        dt = New DataTable
        dt = New DataTable
        dt.Columns.Add("UserID")
        dt.Columns.Add("FirstName")
        dt.Columns.Add("Surname")
        dt.Columns.Add("EmailAddress")
        dt.Columns.Add("Enabled").DataType = GetType(Boolean)
        dt.Columns.Add("FQDN")
        dt.Columns.Add("ADDomainLDAP")
        dt.Columns.Add("PrivilegedAccountUserName")
        dt.Columns.Add("PrivilegedAccountPassword")
        dt.Columns.Add("Department")
        dt.Columns.Add("Office")

        Using pwstateConnection As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
            pwstateConnection.Open()

            ' The domain prefix is everything before the first backslash. For "corp\jsmith",
            ' CHARINDEX returns 5 and SUBSTRING(UserID, 1, 4) yields "corp", which is then joined
            ' to ADDomains.ADDomainNetBIOS.
            strSQL = "SELECT UserID, FirstName, Surname, EmailAddress, Department, Office, Enabled, SUBSTRING(UserID, 1, (CHARINDEX('\', UserID) - 1)) AS ADDomainNetBIOS, ADDomains.FQDN, ADDomains.ADDomainLDAP, PrivilegedAccounts.UserName, PrivilegedAccounts.Password "
            strSQL += "FROM [UserAccounts] "
            strSQL += "INNER JOIN [ADDomains] ON ADDomains.ADDomainNetBIOS = SUBSTRING(UserID, 1, (CHARINDEX('\', UserID) - 1)) "
            strSQL += "INNER JOIN [PrivilegedAccounts] ON PrivilegedAccounts.PrivilegedAccountID = ADDomains.PAReadID "
            strSQL += "WHERE CHARINDEX('\', UserID) <> 0 --Needed so we don't include any 'Local' accounts which don't have any domain information" & vbCrLf
            ' Sorting by FQDN keeps each domain's rows contiguous, which the password caching in
            ' the loop depends on.
            strSQL += "ORDER BY FQDN, UserID"

            Dim myCommand As New OleDbCommand(strSQL, pwstateConnection)
            Dim myReader As OleDbDataReader = myCommand.ExecuteReader

            If myReader.HasRows Then
                Do While myReader.Read

                    ' The decrypted password is cached per domain; strOldDomainNetBIOS actually
                    ' holds the FQDN of the last decrypted row. With rows for a.local, a.local and
                    ' b.local, AES_Decrypt runs twice: on the first row, and again when the FQDN
                    ' changes to b.local.
                    If strOldDomainNetBIOS = "" Then
                        strOldPassword = AES_Decrypt(CheckNullByte(myReader("Password")))
                        strOldDomainNetBIOS = myReader("FQDN").ToString
                    Else
                        If strOldDomainNetBIOS = myReader("FQDN").ToString Then
                            ' We have already obtained and decrypted the value
                        Else
                            strOldPassword = AES_Decrypt(CheckNullByte(myReader("Password")))
                            strOldDomainNetBIOS = myReader("FQDN").ToString
                        End If
                    End If

                    ' Values are added positionally, so their order must match the columns
                    ' declared above. UserID is lowercased, and the PrivilegedAccountPassword
                    ' column receives the already decrypted value.
                    dt.Rows.Add(myReader("UserID").ToLower, myReader("FirstName").ToString, myReader("Surname").ToString, myReader("EmailAddress").ToString, myReader("Enabled"), myReader("FQDN").ToString, myReader("ADDomainLDAP").ToString, myReader("UserName").ToString, strOldPassword, myReader("Department").ToString, myReader("Office").ToString)
                Loop
            End If

            myReader.Dispose()
            myCommand.Dispose()
            pwstateConnection.Dispose()

            ' Clears the local copies of the last FQDN and decrypted password before leaving the
            ' Using block.
            strOldDomainNetBIOS = ""
            strOldPassword = ""
        End Using

        Return dt
    End Function

    ''' <summary>
    ''' Returns True when UserAccounts has at least one row whose UserID equals the argument. The
    ''' comparison follows the database's collation, since the value is passed straight through as a
    ''' parameter.
    ''' </summary>
    Public Function QueryUserExistsInUsersAccounts(ByVal UserID As String) As Boolean

        Dim strSQL As String = ""
        Dim IsUserInSecurityGroup As Boolean = False

        Using pwstateConnection As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
            pwstateConnection.Open()

            strSQL = "SELECT UserID "
            strSQL += "FROM [UserAccounts] "
            strSQL += "WHERE UserID = ?"

            Dim myCommand As New OleDbCommand(strSQL, pwstateConnection)
            myCommand.Parameters.AddWithValue("UserID", UserID)
            Dim myReader As OleDbDataReader = myCommand.ExecuteReader

            ' Only the presence of a row matters; no row is read.
            If myReader.HasRows Then
                IsUserInSecurityGroup = True
            End If

            myReader.Dispose()
            myCommand.Dispose()
            pwstateConnection.Dispose()
        End Using

        Return IsUserInSecurityGroup
    End Function

    ''' <summary>
    ''' Returns True when SecurityGroupsMembership has a row for this group and user pair. Both
    ''' values are bound positionally, in the same order as the ? markers.
    ''' </summary>
    Public Function QueryUserExistsInSecurityGroupsMembership(ByVal SecurityGroupID As String, ByVal UserID As String) As Boolean

        Dim strSQL As String = ""
        Dim IsUserInSecurityGroup As Boolean = False

        Using pwstateConnection As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
            pwstateConnection.Open()

            strSQL = "SELECT UserID "
            strSQL += "FROM [SecurityGroupsMembership] "
            strSQL += "WHERE (SecurityGroupID = ?) AND (UserID = ?)"

            Dim myCommand As New OleDbCommand(strSQL, pwstateConnection)
            myCommand.Parameters.AddWithValue("SecurityGroupID", SecurityGroupID)
            myCommand.Parameters.AddWithValue("UserID", UserID)
            Dim myReader As OleDbDataReader = myCommand.ExecuteReader

            If myReader.HasRows Then
                IsUserInSecurityGroup = True
            End If

            myReader.Dispose()
            myCommand.Dispose()
            pwstateConnection.Dispose()
        End Using

        Return IsUserInSecurityGroup
    End Function

    ''' <summary>
    ''' Returns the stored members of one security group, joined with their UserAccounts details.
    ''' </summary>
    Public Function QuerySecurityGroupsMembership_PS(ByVal SecurityGroupID As String) As DataTable

        Dim strSQL As String = ""
        Dim dt As DataTable
        dt = New DataTable
        dt = New DataTable
        dt.Columns.Add("SGMID")
        dt.Columns.Add("SecurityGroupID")
        dt.Columns.Add("UserID")
        dt.Columns.Add("FirstName")
        dt.Columns.Add("Surname")
        dt.Columns.Add("UserName")
        dt.Columns.Add("Department")
        dt.Columns.Add("Office")
        dt.Columns.Add("EmailAddress")

        Using pwstateConnection As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
            pwstateConnection.Open()

            strSQL = "SELECT SecurityGroupsMembership.SGMID, SecurityGroupsMembership.SecurityGroupID, SecurityGroupsMembership.UserID, UserAccounts.FirstName, UserAccounts.Surname, UserAccounts.Department, UserAccounts.Office, UserAccounts.EmailAddress "
            strSQL += "FROM [SecurityGroupsMembership] "
            ' The INNER JOIN drops any membership row whose UserID has no matching UserAccounts
            ' row, so such members are absent from the result.
            strSQL += "INNER JOIN [UserAccounts] ON UserAccounts.UserID = SecurityGroupsMembership.UserID "
            strSQL += "WHERE (SecurityGroupsMembership.SecurityGroupID = ?)"

            Dim myCommand As New OleDbCommand(strSQL, pwstateConnection)
            myCommand.Parameters.AddWithValue("SecurityGroupID", SecurityGroupID)
            Dim myReader As OleDbDataReader = myCommand.ExecuteReader

            If myReader.HasRows Then
                Do While myReader.Read
                    ' The UserName column is built rather than read: FirstName and Surname joined
                    ' by a single space, for example "Jane" and "Doe" give "Jane Doe". SGMID is
                    ' added as the raw reader value.
                    dt.Rows.Add(myReader("SGMID"), myReader("SecurityGroupID").ToString, myReader("UserID").ToString, myReader("FirstName").ToString, myReader("Surname").ToString, myReader("FirstName").ToString & " " & myReader("Surname").ToString, myReader("Department").ToString, myReader("Office").ToString, myReader("EmailAddress").ToString)
                Loop
            End If

            myReader.Dispose()
            myCommand.Dispose()
            pwstateConnection.Dispose()
        End Using

        Return dt
    End Function

    ''' <summary>
    ''' Appends one row per user member of the AD group identified by ObjectSID to
    ''' SecurityGroupsMembership_AD_DataTable, recursing into nested groups. Rows accumulate in that
    ''' table and in SecurityGroupProcessed across calls, because this method only ever adds to
    ''' them.
    ''' </summary>
    Public Sub QuerySecurityGroupsMembership_AD(ByVal intSecurityGroupID As Integer, ByVal strSecurityGroup As String, ByVal strDomainName As String, ByVal ObjectSID As String, ByVal FQDN As String, ByVal PrivilegedAccountUserName As String, ByVal PrivilegedAccountPassword As String)
        Dim strTitle As String = ""
        Dim strDepartment As String = ""
        Dim PrincipalContext As PrincipalContext = Nothing
        Dim GroupPrincipal As GroupPrincipal = Nothing

        Try
            Dim AD_Domains_DataTable As DataTable = New DataTable
            ' The domain list is reloaded on every call, including each recursive call for a
            ' nested group. It is passed to GetUsersDomainNetBIOSFromDistinguishedName to resolve
            ' each user's domain.
            AD_Domains_DataTable = QueryAllDomainsSortedByFQDNLength()

            If EnableADSyncDebug Then AddDebugInfoData("AD Synchronization", "PrincipalContext information = " & FQDN & ", " & PrivilegedAccountUserName, "Information")

            PrincipalContext = New PrincipalContext(ContextType.Domain, FQDN, PrivilegedAccountUserName, PrivilegedAccountPassword)
            ' The group is located by SID within a context bound to FQDN. If nothing is found,
            ' GroupPrincipal is Nothing, the member loop is skipped, and no rows are added.
            GroupPrincipal = GroupPrincipal.FindByIdentity(PrincipalContext, ObjectSID)

            If Not GroupPrincipal Is Nothing Then
                For Each MemberPrincipal As Principal In GroupPrincipal.GetMembers

                    ' Any member whose structural class is not "group" is looked up as a user;
                    ' when that lookup returns Nothing, the member is skipped.
                    If MemberPrincipal.StructuralObjectClass <> "group" Then
                        ' The lookup uses the member's own context and distinguished name, so a
                        ' user who lives in another domain is resolved there rather than in the
                        ' group's domain.
                        Dim User As UserPrincipal = UserPrincipal.FindByIdentity(MemberPrincipal.Context, IdentityType.DistinguishedName, MemberPrincipal.DistinguishedName)

                        If Not User Is Nothing Then
                            Dim UserName As String = User.DisplayName
                            Dim Firstname As String = User.GivenName
                            Dim Surname As String = User.Surname
                            Dim EmailAddress As String = User.EmailAddress
                            Dim UserID As String = ""

                            '**** Determining the UserID needs to be done with the DistinguishedName property rather than UserPrincipalName as we can now have users from non-trusted domains, which are different domains than the domain the user account originally resides in
                            UserID = GetUsersDomainNetBIOSFromDistinguishedName(AD_Domains_DataTable, User.SamAccountName, MemberPrincipal.DistinguishedName.ToString, PrivilegedAccountUserName, PrivilegedAccountPassword)

                            ' Fallback when the distinguished-name lookup returns an empty string:
                            ' the NetBIOS name obtained from FQDN is joined with the
                            ' sAMAccountName and lowercased. For example, "CORP" and "JSmith" give
                            ' "corp\jsmith".
                            If UserID = "" Then
                                UserID = LCase(GetUsersNetBIOSDomain(FQDN) & "\" & User.SamAccountName)
                                If EnableADSyncDebug Then AddDebugInfoData("AD Synchronization", "Assigned UserID in QuerySecurityGroupsMembership_AD(), as it was not determined within GetUsersDomainNetBIOSFromDistinguishedName()", "Information")
                            End If

                            Dim de As DirectoryEntry = TryCast(User.GetUnderlyingObject(), DirectoryEntry)
                            strDepartment = ""
                            strTitle = ""

                            ' The Contains checks leave department and office as empty strings
                            ' when AD holds no value, rather than calling ToString on a missing
                            ' property.
                            If de.Properties.Contains("department") Then
                                strDepartment = de.Properties("department").Value.ToString
                            End If

                            ' Despite the variable name, this holds the office attribute, and it
                            ' fills the Office column of the row added below.
                            If de.Properties.Contains("physicalDeliveryOfficeName") Then
                                strTitle = de.Properties("physicalDeliveryOfficeName").Value.ToString
                            End If

                            ' User.Enabled is a nullable Boolean. Only the string "true" counts as
                            ' enabled, so an unknown status, whose ToString is empty, is stored as
                            ' disabled.
                            Dim blnAccountEnabled = True
                            If LCase(User.Enabled.ToString) = "true" Then
                                blnAccountEnabled = True
                            Else
                                blnAccountEnabled = False
                            End If

                            ' Department and office are cut to their first 300 characters with
                            ' Left. Values are added positionally in the order of the shared
                            ' table's columns: group name, SID, UserID, names, email, enabled,
                            ' department and office.
                            If UserID <> "" Then
                                SecurityGroupsMembership_AD_DataTable.Rows.Add(strSecurityGroup, ObjectSID, UserID, Firstname, Surname, EmailAddress, blnAccountEnabled, Left(strDepartment, 300), Left(strTitle, 300))

                                If EnableADSyncDebug Then
                                    AddDebugInfoData("AD Synchronization", "User " & Firstname & " " & Surname & " (" & UserID & ") was found in AD Security Group " & strSecurityGroup, "Information")
                                End If
                            End If

                            de.Dispose()
                            de = Nothing

                            User.Dispose()
                            User = Nothing

                            UserName = ""
                            Firstname = ""
                            Surname = ""
                            EmailAddress = ""

                        End If
                    Else
                        ' The current group's SID is recorded before the nested member is checked.
                        ' It is added once per nested group member encountered, so the table can
                        ' hold repeats; only presence is tested.
                        SecurityGroupProcessed.Rows.Add(ObjectSID)

                        ' A nested group is recursed into only if its SID is not already recorded.
                        ' If A contains B and B contains A, the call for B finds A recorded and
                        ' stops, instead of recursing without end.
                        If Not QueryValueExistsInDataTable(SecurityGroupProcessed, "ObjectSID", MemberPrincipal.Sid.Value) Then
                            ' NestedFQDN binds the recursive call to the nested group's own
                            ' domain, taken from its distinguished name, using the same
                            ' credentials. This call's error message still reports its own
                            ' FQDN.
                            Dim NestedFQDN As String = GetDomainFQDN(MemberPrincipal.DistinguishedName)
                            ' The recursive call has its own Try/Catch, so a failure inside one
                            ' nested group is logged there, and the loop over this group's
                            ' remaining members continues.
                            QuerySecurityGroupsMembership_AD(intSecurityGroupID, MemberPrincipal.Name, strDomainName, MemberPrincipal.Sid.Value, NestedFQDN, PrivilegedAccountUserName, PrivilegedAccountPassword)
                        End If

                    End If

                Next

                GroupPrincipal.Dispose()

            End If

            PrincipalContext.Dispose()
            PrincipalContext = Nothing

            AD_Domains_DataTable.Dispose()
            AD_Domains_DataTable = Nothing

        Catch ex As Exception
            ' An exception abandons the remaining members of this group; rows already appended to
            ' the shared table stay there.
            Dim ErrorMessage As String = "Security Group = " & strSecurityGroup & ", Domain = " & strDomainName & ", FQDN = " & FQDN

            ' The error is classified by searching the exception message text. Cross-store
            ' reference and timeout messages both produce the unreachable-domain-controller
            ' wording without a stack trace; any other error logs its message and stack trace.
            If ex.Message.ToString.Contains("While trying to resolve a cross-store reference") Then
                If EnableADSyncDebug Then AddDebugInfoData("AD Synchronization", "An error has occurred executing the call 'QuerySecurityGroupsMembership_AD'. Security Groups Details are: " & ErrorMessage & ". It appears a domain controller for some accounts in this security group could not be contacted.", "Error")
                EventLog.WriteEntry("An error has occurred executing the call 'QuerySecurityGroupsMembership_AD'. Security Groups Details are: " & ErrorMessage & ". It appears a domain controller for some accounts in this security group could not be contacted.", EventLogEntryType.Error)
            ElseIf ex.Message.ToString.Contains(" timeout period expired") Then
                If EnableADSyncDebug Then AddDebugInfoData("AD Synchronization", "An error has occurred executing the call 'QuerySecurityGroupsMembership_AD'. Security Groups Details are: " & ErrorMessage & ". It appears a domain controller for some accounts in this security group could not be contacted.", "Error")
                EventLog.WriteEntry("An error has occurred executing the call 'QuerySecurityGroupsMembership_AD'. Security Groups Details are: " & ErrorMessage & ". It appears a domain controller for some accounts in this security group could not be contacted.", EventLogEntryType.Error)
            Else
                If EnableADSyncDebug Then AddDebugInfoData("AD Synchronization", "An error has occurred executing the call 'QuerySecurityGroupsMembership_AD'. Security Groups Details are: " & ErrorMessage & ", and error message = " & ex.Message.ToString & "&stacktrace=" & ex.StackTrace, "Error")
                EventLog.WriteEntry("An error has occurred executing the call 'QuerySecurityGroupsMembership_AD'. Security Groups Details are: " & ErrorMessage & ", and error message = " & ex.Message & "&stacktrace=" & ex.StackTrace, EventLogEntryType.Error)
            End If

        Finally
            ' Disposal in Finally covers the exception path, where the Dispose calls in the Try
            ' block were never reached.
            If Not GroupPrincipal Is Nothing Then GroupPrincipal.Dispose()
            If Not PrincipalContext Is Nothing Then PrincipalContext.Dispose()
        End Try

    End Sub

#End Region

    ''' <summary>
    ''' Returns every ADDomains row with its ID, NetBIOS name, LDAP path, default flag and FQDN.
    ''' Rows are sorted by the length of ADDomainLDAP, longest first, not by FQDN, so a child
    ''' domain's longer path such as "DC=emea,DC=corp,DC=com" comes before its parent
    ''' "DC=corp,DC=com".
    ''' </summary>
    Public Function QueryAllDomainsSortedByFQDNLength() As DataTable

        Dim strSQL As String = ""
        Dim dt As DataTable
        dt = New DataTable
        dt = New DataTable
        dt.Columns.Add("ADDomainID")
        dt.Columns.Add("ADDomainNetBIOS")
        dt.Columns.Add("ADDomainLDAP")
        dt.Columns.Add("DefaultDomain").DataType = GetType(Boolean)
        dt.Columns.Add("FQDN")

        Using pwstateConnection As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
            pwstateConnection.Open()

            strSQL = "SELECT ADDomains.* "
            strSQL += "FROM [ADDomains] "
            strSQL += "ORDER BY LEN(ADDomainLDAP) DESC "

            Dim myCommand As New OleDbCommand(strSQL, pwstateConnection)
            Dim myReader As OleDbDataReader = myCommand.ExecuteReader

            If myReader.HasRows Then
                Do While myReader.Read
                    ' DefaultDomain is added as the raw reader value into a column typed Boolean,
                    ' so the DataTable converts it to Boolean on insert.
                    dt.Rows.Add(myReader("ADDomainID"), myReader("ADDomainNetBIOS").ToString, myReader("ADDomainLDAP").ToString, myReader("DefaultDomain"), myReader("FQDN").ToString)
                Loop
            End If

            myReader.Dispose()
            myCommand.Dispose()
            pwstateConnection.Dispose()
        End Using

        Return dt
    End Function

End Class
