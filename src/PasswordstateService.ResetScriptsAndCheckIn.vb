Imports System.Data.OleDb
Imports System.Data
Imports System.Security.Cryptography
Imports Moserware
Imports System.Data.SQLite
Imports System.ServiceProcess
Imports System.Management.Automation
Imports System.Management.Automation.Runspaces
Imports System.DirectoryServices.AccountManagement
Imports System.Security.Principal
Imports System.Net.Mail
Imports System.Web.Script.Serialization


Partial Public Class PasswordstateService
    Inherits System.ServiceProcess.ServiceBase


    ''' <summary>
    ''' Records the outcome of one reset task by setting its ResetStatus flag and stamping
    ''' LastResetDate with the current time. An unknown TaskID updates no rows and raises no error.
    ''' </summary>
    Private Sub UpdateDependencyResetFields(TaskID As String, ResetStatus As Boolean)
        Dim strSQL As String = ""
        Dim x As Integer = 0

        Using objConnection As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
            ' OleDb binds parameters by position and ignores their names, so the three
            ' AddWithValue calls below must stay in the same order as the ? markers: ResetStatus,
            ' then LastResetDate, then TaskID.
            strSQL = "UPDATE [ResetTasks] SET ResetStatus = ?, LastResetDate = ? WHERE TaskID = ?"

            Dim objCommand As New OleDbCommand(strSQL, objConnection)
            objCommand.Parameters.AddWithValue("ResetStatus", ResetStatus)
            ' Now is the local clock of the machine running the service, not the database server's
            ' GETDATE().
            objCommand.Parameters.AddWithValue("LastResetDate", Now)
            objCommand.Parameters.AddWithValue("TaskID", TaskID)

            objConnection.Open()
            x = objCommand.ExecuteNonQuery()
            objConnection.Close()

            objCommand.Dispose()
            objConnection.Dispose()
        End Using
    End Sub


    ''' <summary>
    ''' Turns a script template into runnable text by replacing each bracketed token with the
    ''' matching argument. The result is returned and nothing is stored. The same token set is
    ''' applied row by row in QueryPasswordResetTasksToProcess, so a token added here needs adding
    ''' there too, or the two methods will produce different scripts. HostID, PasswordID and
    ''' ADAccount are accepted but no token uses them.
    ''' </summary>
    Public Function UpdateScriptVariables(ByVal Script As String, ByVal HostID As Integer, ByVal PasswordID As Integer, ByVal Title As String, ByVal UserName As String, ByVal URL As String, ByVal Password As String, ByVal OldPassword As String, ByVal GenericField1 As String, ByVal GenericField2 As String, ByVal GenericField3 As String, ByVal GenericField4 As String, ByVal GenericField5 As String, ByVal GenericField6 As String, ByVal GenericField7 As String, ByVal GenericField8 As String, ByVal GenericField9 As String, ByVal GenericField10 As String, ByVal FQDN As String, ByVal PrivilegedAccountUserName As String, ByVal PrivilegedAccountPassword As String, ByVal ADAccount As Boolean, ByVal KeyType As String, ByVal PrivilegedAccountPassPhrase As String, ByVal PrivilegedAccountPrivateKey As String, ByVal HostName As String, ByVal SQLInstanceName As String, ByVal DatabasePortNumber As String, ByVal RemoteConnectionPortNumber As String, DependencyName As String, ByVal OperatingSystem As String) As String
        Dim strReturnedScript As String = ""
        Dim strPasswordstateBinFolderPath As String = ""
        ' Doubled backslashes are collapsed before "\bin" is appended, so a stored "C:\\Apps\\Pwd"
        ' becomes "C:\Apps\Pwd\bin".
        Dim strPasswordstateFolderPath As String = strPasswordstatePath.Replace("\\", "\") & "\bin"

        strReturnedScript = Script
        strReturnedScript = Replace(strReturnedScript, "[HostName]", HostName)
        strReturnedScript = Replace(strReturnedScript, "[SQLInstanceName]", SQLInstanceName)
        ' [ServiceName] is filled with the same SQLInstanceName value as [SQLInstanceName], so
        ' both tokens always expand to identical text.
        strReturnedScript = Replace(strReturnedScript, "[ServiceName]", SQLInstanceName)
        strReturnedScript = Replace(strReturnedScript, "[DatabasePort]", DatabasePortNumber)
        strReturnedScript = Replace(strReturnedScript, "[RemoteConnectionPort]", RemoteConnectionPortNumber)
        ' Values that may hold apostrophes (names, titles, passwords, passphrase, private key)
        ' have each ' doubled, so "O'Brien" becomes "O''Brien" and stays intact inside a
        ' single-quoted literal. Because String.Replace is called on them, these arguments must
        ' not be Nothing or a NullReferenceException is thrown.
        strReturnedScript = Replace(strReturnedScript, "[DependencyName]", DependencyName.Replace("'", "''"))
        strReturnedScript = Replace(strReturnedScript, "[PasswordstateBinFolderPath]", strPasswordstateFolderPath)
        strReturnedScript = Replace(strReturnedScript, "[OperatingSystem]", OperatingSystem)
        strReturnedScript = Replace(strReturnedScript, "[PrivilegedAccountUserName]", PrivilegedAccountUserName)
        strReturnedScript = Replace(strReturnedScript, "[PrivilegedAccountPassword]", PrivilegedAccountPassword.Replace("'", "''"))
        strReturnedScript = Replace(strReturnedScript, "[KeyType]", KeyType)
        strReturnedScript = Replace(strReturnedScript, "[PrivilegedAccountPassPhrase]", PrivilegedAccountPassPhrase.Replace("'", "''"))
        strReturnedScript = Replace(strReturnedScript, "[PrivilegedAccountPrivateKey]", PrivilegedAccountPrivateKey.Replace("'", "''"))
        strReturnedScript = Replace(strReturnedScript, "[Title]", Title.Replace("'", "''"))
        ' UserName, URL, FQDN, the generic fields and the host values are inserted as-is with no
        ' apostrophe doubling.
        strReturnedScript = Replace(strReturnedScript, "[UserName]", UserName)
        strReturnedScript = Replace(strReturnedScript, "[NewPassword]", Password.Replace("'", "''"))
        strReturnedScript = Replace(strReturnedScript, "[OldPassword]", OldPassword.Replace("'", "''"))
        strReturnedScript = Replace(strReturnedScript, "[URL]", URL)
        strReturnedScript = Replace(strReturnedScript, "[FQDN]", FQDN)
        strReturnedScript = Replace(strReturnedScript, "[GenericField1]", GenericField1)
        strReturnedScript = Replace(strReturnedScript, "[GenericField2]", GenericField2)
        strReturnedScript = Replace(strReturnedScript, "[GenericField3]", GenericField3)
        strReturnedScript = Replace(strReturnedScript, "[GenericField4]", GenericField4)
        strReturnedScript = Replace(strReturnedScript, "[GenericField5]", GenericField5)
        strReturnedScript = Replace(strReturnedScript, "[GenericField6]", GenericField6)
        strReturnedScript = Replace(strReturnedScript, "[GenericField7]", GenericField7)
        strReturnedScript = Replace(strReturnedScript, "[GenericField8]", GenericField8)
        strReturnedScript = Replace(strReturnedScript, "[GenericField9]", GenericField9)
        strReturnedScript = Replace(strReturnedScript, "[GenericField10]", GenericField10)
        strReturnedScript = Replace(strReturnedScript, "[ChilkatLicenseKey]", "YOUR_CHILKAT_LICENSE_KEY")
        ' OpenTimeout, OperationTimeout and ODPNETFolder are not parameters; they are read from
        ' outside this method at call time, so every script built in the same period gets the same
        ' values.
        strReturnedScript = Replace(strReturnedScript, "[OpenTimeout]", OpenTimeout)
        strReturnedScript = Replace(strReturnedScript, "[OperationTimeout]", OperationTimeout)
        strReturnedScript = Replace(strReturnedScript, "[ODPNETFolder]", ODPNETFolder)

        Return strReturnedScript
    End Function


#Region "Scheduled Password Resets - Check Out and Check In Enforcement"

    ''' <summary>
    ''' Finds every non-deleted password whose check-in time is the current minute and hands each
    ''' one to CheckInPassword. PasswordList is joined in only so the audit text can name the list.
    ''' </summary>
    Public Sub ProcessCheckInPasswordResets()
        Dim x As Integer = 0
        Dim strSQL As String = ""

        Using objConnection As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
            objConnection.Open()

            Dim objCommand As New OleDbCommand(strSQL, objConnection)

            strSQL = "SELECT Passwords.PasswordID, Passwords.PasswordListID, Passwords.LinkID, Passwords.ChangeOnCheckin, Passwords.Title, PasswordLists.PasswordList "
            strSQL += "FROM [Passwords] "
            strSQL += "INNER JOIN [PasswordLists] ON PasswordLists.PasswordListID = Passwords.PasswordListID "
            ' CONVERT style 120 gives "yyyy-mm-dd hh:mi:ss", and VARCHAR(16) cuts it to
            ' "yyyy-mm-dd hh:mi". A CheckInAt of "2020-05-01 14:30" therefore matches only during
            ' 14:30. Rows whose minute passes while this method is not run are not picked up by
            ' this query.
            strSQL += "WHERE (Passwords.CheckInAt = CONVERT(VARCHAR(16), GETDATE(), 120)) AND (Passwords.Deleted = 0)"

            objCommand = New OleDbCommand(strSQL, objConnection)
            Dim objDataReader As OleDbDataReader = objCommand.ExecuteReader

            If objDataReader.HasRows Then
                While objDataReader.Read
                    ' CheckInPassword runs while this reader is still open; it opens its own
                    ' connections for its reads and writes. The ChangeOnCheckin value is passed
                    ' into a String parameter, so it arrives as text such as "True" or "False".
                    CheckInPassword(objDataReader("PasswordID"), objDataReader("PasswordListID"), objDataReader("LinkID").ToString(), objDataReader("ChangeOnCheckin"), objDataReader("Title").ToString(), objDataReader("PasswordList").ToString())
                End While
            End If

            objDataReader.Dispose()
            objCommand.Dispose()
        End Using
    End Sub


    ''' <summary>
    ''' Ends a checkout by clearing CheckInAt, CheckOutUserID and CheckOutUserName, then writes a
    ''' "Password Checked In" audit entry. When LinkID is set, every password that shares the LinkID
    ''' is checked in together and audited separately. Otherwise only the given PasswordID and
    ''' PasswordListID pair is changed. If ChangeOnCheckin is "True", a reset of the given
    ''' PasswordID is started afterwards.
    ''' </summary>
    Public Sub CheckInPassword(ByVal PasswordID As Integer, ByVal PasswordListID As Integer, ByVal LinkID As String, ByVal ChangeOnCheckin As String, ByVal Title As String, ByVal PasswordList As String)
        Dim strSQL As String = ""
        Dim x As Integer = 0
        Dim strSQL2 As String = ""

        If LinkID <> "" Then

            Using objConnection As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
                objConnection.Open()

                Dim objCommand As New OleDbCommand(strSQL2, objConnection)

                strSQL2 = "SELECT Passwords.PasswordID, Passwords.PasswordListID, Passwords.Title, PasswordLists.PasswordList "
                strSQL2 += "FROM [Passwords] "
                strSQL2 += "INNER JOIN [PasswordLists] ON PasswordLists.PasswordListID = Passwords.PasswordListID "
                ' The match on LinkID returns the triggering password as well, because it came
                ' from a row carrying this same LinkID. All the linked records are then handled in
                ' this one loop.
                strSQL2 += "WHERE (Passwords.LinkID = ?)"

                objCommand = New OleDbCommand(strSQL2, objConnection)
                objCommand.Parameters.AddWithValue("LinkID", LinkID)
                Dim objDataReader3 As OleDbDataReader = objCommand.ExecuteReader

                If objDataReader3.HasRows Then
                    While objDataReader3.Read

                        ' A fresh connection is opened for each update while objConnection stays
                        ' occupied by the open reader.
                        Using objConnection2 As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
                            strSQL2 = "UPDATE [Passwords] SET CheckInAt = NULL, CheckOutUserID = NULL, CheckOutUserName = NULL "
                            ' Both PasswordID and PasswordListID must match, so a row is only
                            ' cleared in the list the reader reported it under.
                            strSQL2 += "WHERE (PasswordID = ?) AND (PasswordListID = ?)"

                            Dim objCommand2 As New OleDbCommand(strSQL2, objConnection2)
                            objCommand2.Parameters.AddWithValue("PasswordID", objDataReader3("PasswordID"))
                            objCommand2.Parameters.AddWithValue("PasswordListID", objDataReader3("PasswordListID"))

                            objConnection2.Open()
                            x = objCommand2.ExecuteNonQuery()
                            objConnection2.Close()
                            objCommand2.Dispose()

                            ' Audit the Check In process
                            Dim strAuditText As String = "The Passwordstate Windows Service successfully checked in the password " & objDataReader3("Title").ToString & " (" & objDataReader3("PasswordList").ToString & ")."
                            ' Each linked password is audited with its own title and list name
                            ' from the reader, not with the Title and PasswordList parameters.
                            AddAuditing("Password Checked In", strAuditText, objDataReader3("PasswordListID"), objDataReader3("PasswordID"), "")
                        End Using
                    End While
                End If

                objDataReader3.Dispose()
                objCommand.Dispose()
            End Using
        Else
            ' When there is no LinkID, only the password passed in is cleared, and the audit text
            ' is built from the caller's Title and PasswordList.
            Using objConnection As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
                strSQL2 = "UPDATE [Passwords] SET CheckInAt = NULL, CheckOutUserID = NULL, CheckOutUserName = NULL "
                strSQL2 += "WHERE (PasswordID = ?) AND (PasswordListID = ?)"

                Dim objCommand As New OleDbCommand(strSQL2, objConnection)
                objCommand.Parameters.AddWithValue("PasswordID", PasswordID)
                objCommand.Parameters.AddWithValue("PasswordListID", PasswordListID)

                objConnection.Open()
                x = objCommand.ExecuteNonQuery()
                objConnection.Close()
                objCommand.Dispose()
            End Using

            ' Audit the Check In process
            Dim strAuditText As String = "The Passwordstate Windows Service successfully checked in the password " & Title & " (" & PasswordList & ")."
            AddAuditing("Password Checked In", strAuditText, PasswordListID, PasswordID, "")
        End If

        ' If Password Reset Set to Change on Check-in, call Reset Script
        If ChangeOnCheckin = "True" Then
            ' The comparison is against the exact string "True". Only the given PasswordID is
            ' reset, never the other linked passwords. The reset starts after the checkout fields
            ' have been cleared.
            ResetPassword(PasswordID, False, "Password Checkin", "")
        End If

    End Sub

#End Region

#Region "Password Reset Processes"

    ''' <summary>
    ''' Builds the ordered list of reset tasks to run for one password. Each row carries its
    ''' decrypted script with every token already substituted, together with the host details and
    ''' the privileged account details. Rows come back in ResetTasks.OrderIndex order, which is the
    ''' order the caller is expected to run them in. If nothing matches, the table is returned with
    ''' its columns and no rows.
    ''' </summary>
    Public Function QueryPasswordResetTasksToProcess(ByVal HostID As Integer, ByVal PasswordID As Integer, ByVal Title As String, ByVal UserName As String, ByVal URL As String, ByVal Password As String, ByVal OldPassword As String, ByVal GenericField1 As String, ByVal GenericField2 As String, ByVal GenericField3 As String, ByVal GenericField4 As String, ByVal GenericField5 As String, ByVal GenericField6 As String, ByVal GenericField7 As String, ByVal GenericField8 As String, ByVal GenericField9 As String, ByVal GenericField10 As String, ByVal FQDN As String) As DataTable

        Dim strSQL As String = ""
        Dim strScript As String = ""

        Dim strPasswordstateFolderPath As String = strPasswordstatePath.Replace("\\", "\") & "\bin"

        Dim dt As New DataTable
        dt = New DataTable
        ' TaskID, ScriptID and OrderIndex are typed Int32. Every other column has the DataTable
        ' default type of String, so HostID and ADAccount are stored as text, for example "12" and
        ' "True".
        dt.Columns.Add("TaskID").DataType = GetType(System.Int32)
        dt.Columns.Add("DependencyType")
        dt.Columns.Add("DependencyName")
        dt.Columns.Add("ScriptID").DataType = GetType(System.Int32)
        dt.Columns.Add("OrderIndex").DataType = GetType(System.Int32)
        dt.Columns.Add("ScriptName")
        dt.Columns.Add("Script")
        dt.Columns.Add("PrivilegedAccountUserName")
        dt.Columns.Add("PrivilegedAccountPassword")
        dt.Columns.Add("ADAccount")
        dt.Columns.Add("HostID")
        dt.Columns.Add("HostName")
        dt.Columns.Add("HostType")
        dt.Columns.Add("SQLInstanceName")
        dt.Columns.Add("DatabasePortNumber")
        dt.Columns.Add("RemoteConnectionPortNumber")

        Using objConnection As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
            objConnection.Open()

            strSQL = "SELECT ResetTasks.*, Scripts.*, PrivilegedAccounts.UserName AS PrivilegedAccountUserName, PrivilegedAccounts.Password AS PrivilegedAccountPassword, PrivilegedAccounts.ADAccount, PrivilegedAccounts.KeyType, PrivilegedAccounts.PassPhrase, PrivilegedAccounts.PrivateKey, Hosts.* "
            strSQL += "FROM [ResetTasks] "
            strSQL += "INNER JOIN [Scripts] ON Scripts.ScriptID = ResetTasks.ScriptID "
            strSQL += "INNER JOIN [Passwords] ON Passwords.PasswordID = ResetTasks.PasswordID "
            ' These are inner joins, so a task is left out when its password has no
            ' PrivilegedAccountID or when its script or host row is missing.
            strSQL += "INNER JOIN [PrivilegedAccounts] ON PrivilegedAccounts.PrivilegedAccountID = Passwords.PrivilegedAccountID "
            strSQL += "INNER JOIN [Hosts] ON Hosts.HostID = ResetTasks.HostID "
            ' Hosts flagged Unmanaged are left out entirely.
            strSQL += "WHERE (Hosts.Unmanaged = 0) AND (ResetTasks.PasswordID = ?) "
            ' For an Integer, Nothing equals 0. Passing HostID = 0 therefore adds no host filter
            ' and returns tasks for all hosts, while HostID = 12 limits the result to host 12.
            If HostID <> Nothing Then
                strSQL += "AND (Hosts.HostID = " & HostID & ") "
            End If
            strSQL += "ORDER BY ResetTasks.OrderIndex"

            Dim objCommand As New OleDbCommand(strSQL, objConnection)
            objCommand.Parameters.AddWithValue("PasswordID", PasswordID)

            Dim objDataReader As OleDbDataReader = objCommand.ExecuteReader

            If objDataReader.HasRows Then
                While objDataReader.Read

                    ' *************************************
                    ' ** Decrypt some fields
                    ' *************************************

                    Dim strPrivilegedAccountPassword As String = AES_Decrypt(CheckNullByte(objDataReader("PrivilegedAccountPassword")))
                    ' The privileged password, passphrase and private key are decrypted once per
                    ' row. The decrypted privileged password is both substituted into the script
                    ' and stored as plain text in the returned row for the caller to use.
                    Dim strPrivilegedAccountPassPhrase As String = AES_Decrypt(CheckNullByte(objDataReader("PassPhrase")))
                    Dim strPrivilegedAccountPrivateKey As String = AES_Decrypt(CheckNullByte(objDataReader("PrivateKey")))

                    ' *************************************
                    ' ** Update Script Parameters
                    ' *************************************

                    ' Get script
                    strScript = AES_Decrypt(CType(objDataReader("Script"), Byte()))
                    ' The Script column is cast straight to Byte(), so a NULL script raises
                    ' InvalidCastException. The substitutions that follow mirror
                    ' UpdateScriptVariables token for token, but the host and account values come
                    ' from the current row instead of from parameters.
                    strScript = Replace(strScript, "[HostName]", objDataReader("HostName").ToString)
                    strScript = Replace(strScript, "[SQLInstanceName]", objDataReader("SQLInstanceName").ToString)
                    strScript = Replace(strScript, "[ServiceName]", objDataReader("SQLInstanceName").ToString)
                    strScript = Replace(strScript, "[DatabasePort]", objDataReader("DatabasePortNumber").ToString)
                    strScript = Replace(strScript, "[RemoteConnectionPort]", objDataReader("RemoteConnectionPortNumber").ToString)
                    ' DependencyName is taken from the ResetTasks row, so each task in the list
                    ' can expand [DependencyName] to a different value.
                    strScript = Replace(strScript, "[DependencyName]", objDataReader("DependencyName").ToString.Replace("'", "''"))
                    strScript = Replace(strScript, "[PasswordstateBinFolderPath]", strPasswordstateFolderPath)
                    strScript = Replace(strScript, "[OperatingSystem]", objDataReader("OperatingSystem").ToString)
                    strScript = Replace(strScript, "[PrivilegedAccountUserName]", objDataReader("PrivilegedAccountUserName").ToString)
                    strScript = Replace(strScript, "[PrivilegedAccountPassword]", strPrivilegedAccountPassword.Replace("'", "''"))
                    strScript = Replace(strScript, "[KeyType]", objDataReader("KeyType").ToString)
                    strScript = Replace(strScript, "[PrivilegedAccountPassPhrase]", strPrivilegedAccountPassPhrase.Replace("'", "''"))
                    strScript = Replace(strScript, "[PrivilegedAccountPrivateKey]", strPrivilegedAccountPrivateKey.Replace("'", "''"))
                    strScript = Replace(strScript, "[Title]", Title.Replace("'", "''"))
                    strScript = Replace(strScript, "[UserName]", UserName)
                    strScript = Replace(strScript, "[NewPassword]", Password.Replace("'", "''"))
                    strScript = Replace(strScript, "[OldPassword]", OldPassword.Replace("'", "''"))
                    strScript = Replace(strScript, "[URL]", URL)
                    strScript = Replace(strScript, "[FQDN]", FQDN)
                    strScript = Replace(strScript, "[GenericField1]", GenericField1)
                    strScript = Replace(strScript, "[GenericField2]", GenericField2)
                    strScript = Replace(strScript, "[GenericField3]", GenericField3)
                    strScript = Replace(strScript, "[GenericField4]", GenericField4)
                    strScript = Replace(strScript, "[GenericField5]", GenericField5)
                    strScript = Replace(strScript, "[GenericField6]", GenericField6)
                    strScript = Replace(strScript, "[GenericField7]", GenericField7)
                    strScript = Replace(strScript, "[GenericField8]", GenericField8)
                    strScript = Replace(strScript, "[GenericField9]", GenericField9)
                    strScript = Replace(strScript, "[GenericField10]", GenericField10)
                    strScript = Replace(strScript, "[ChilkatLicenseKey]", "YOUR_CHILKAT_LICENSE_KEY")
                    strScript = Replace(strScript, "[OpenTimeout]", OpenTimeout)
                    strScript = Replace(strScript, "[OperationTimeout]", OperationTimeout)
                    strScript = Replace(strScript, "[ODPNETFolder]", ODPNETFolder)

                    ' *************************************
                    ' ** Add to Datatable
                    ' *************************************

                    dt.Rows.Add(objDataReader("TaskID"), objDataReader("DependencyType"), objDataReader("DependencyName").ToString, objDataReader("ScriptID"), objDataReader("OrderIndex"), objDataReader("ScriptName").ToString, strScript, objDataReader("PrivilegedAccountUserName").ToString, strPrivilegedAccountPassword, objDataReader("ADAccount"), objDataReader("HostID").ToString, objDataReader("HostName").ToString, objDataReader("HostType").ToString, objDataReader("SQLInstanceName").ToString, objDataReader("DatabasePortNumber").ToString, objDataReader("RemoteConnectionPortNumber").ToString)

                End While

                objDataReader.Dispose()
                objCommand.Dispose()
            End If
        End Using

        Return dt
    End Function


    ''' <summary>
    ''' Returns the decrypted password from the second-newest PasswordHistory entry for the given
    ''' password, read through ExtractPasswordValue. If the password has no history, it returns an
    ''' empty string.
    ''' </summary>
    Public Function RetrieveOldPassword(ByVal PasswordID As Integer) As String
        Dim CurrentPassword As String = ""
        Dim strSQL As String = ""

        Using objConnection As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
            objConnection.Open()

            strSQL = "SELECT TOP 1 PasswordHistoryID, Password FROM "

            ' The inner query takes the two highest PasswordHistoryIDs, and the outer query keeps
            ' the lower of the two. With IDs 10, 11 and 12, the inner query gives 12 and 11, and
            ' 11 is returned. When there is only one history row, that row is returned.
            strSQL += "(SELECT TOP 2 PasswordHistoryID, Password FROM PasswordHistory WHERE PasswordID = " & PasswordID & " ORDER BY PasswordHistoryID DESC) x "

            strSQL += "ORDER BY PasswordHistoryID"

            Dim objCommand As New OleDbCommand(strSQL, objConnection)

            Dim objDataReader As OleDbDataReader = objCommand.ExecuteReader

            If objDataReader.HasRows Then
                While objDataReader.Read
                    ' TOP 1 limits the result to a single row, so this loop body runs at most
                    ' once.
                    CurrentPassword = ExtractPasswordValue("PasswordHistory", "PasswordID", PasswordID, "Password", AES_Decrypt(CheckNullByte(objDataReader("Password"))))
                End While
                objDataReader.Dispose()
                objCommand.Dispose()
            End If
        End Using

        Return CurrentPassword
    End Function

    ''' <summary>
    ''' Looks up the fully qualified domain name stored for a NetBIOS domain name. If no ADDomains
    ''' row matches, it returns an empty string.
    ''' </summary>
    Public Function QueryDomainFQDN(ByVal ADDomainNetBIOS As String) As String
        Dim ThisFQDN As String = ""
        Dim strSQL As String = ""

        Using objConnection As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
            objConnection.Open()

            strSQL = "SELECT FQDN "
            strSQL += "FROM [ADDomains] "
            strSQL += "WHERE (ADDomainNetBIOS = ?)"

            Dim objCommand As New OleDbCommand(strSQL, objConnection)
            ' If(x, "") replaces Nothing with an empty string so the parameter always has a value.
            ' A Nothing input then matches only a row whose NetBIOS name is empty.
            objCommand.Parameters.AddWithValue("ADDomainNetBIOS", If(ADDomainNetBIOS, ""))
            Dim objDataReader As OleDbDataReader = objCommand.ExecuteReader

            If objDataReader.HasRows Then
                While objDataReader.Read
                    ' If several rows share the NetBIOS name, each one overwrites the last, so the
                    ' last row read is the one returned.
                    ThisFQDN = objDataReader("FQDN").ToString
                End While
                objDataReader.Dispose()
                objCommand.Dispose()
            End If
        End Using

        Return ThisFQDN
    End Function

    ''' <summary>
    ''' Lists the enabled users with a non-empty email address who hold a non-'G' permission on the
    ''' given password list. A user qualifies either through a security group on the list's ACL or
    ''' through a direct user entry on it.
    ''' </summary>
    Public Function QueryResetTasksUsersToEmail(ByVal PasswordListID As String) As DataTable
        Dim strSQL As String = ""

        Dim PasswordsToReset As String = ""
        Dim strSQL2 As String = ""
        Dim x As Integer = 0

        Dim dt As New DataTable
        dt = New DataTable
        dt.Columns.Add("UserID")
        dt.Columns.Add("FirstName")
        dt.Columns.Add("Surname")
        dt.Columns.Add("EmailAddress")

        Using objConnection2 As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
            Dim objCommand2 As New OleDbCommand(strSQL, objConnection2)

            objConnection2.Open()

            strSQL = "SELECT UserAccounts.UserID, UserAccounts.FirstName, UserAccounts.Surname, UserAccounts.EmailAddress "
            strSQL += "FROM [PasswordListsACL] "
            strSQL += "INNER JOIN [SecurityGroupsMembership] ON SecurityGroupsMembership.SecurityGroupID = PasswordListsACL.SecurityGroupID "
            strSQL += "INNER JOIN [UserAccounts] ON UserAccounts.UserID = SecurityGroupsMembership.UserID "
            ' This first branch reaches users through SecurityGroupsMembership of a group named on
            ' the ACL.
            strSQL += "WHERE (PasswordListsACL.Permissions <> 'G') AND (PasswordListsACL.PasswordListID = ?) AND (UserAccounts.Enabled = 1) AND (UserAccounts.EmailAddress IS NOT NULL) AND (UserAccounts.EmailAddress <> '') "
            ' UNION removes duplicate rows, so a user with both group and direct access appears
            ' once, provided the two branches return identical column values.
            strSQL += "UNION "
            strSQL += "SELECT UserAccounts.UserID, UserAccounts.FirstName, UserAccounts.Surname, UserAccounts.EmailAddress "
            strSQL += "FROM [PasswordListsACL] "
            strSQL += "INNER JOIN UserAccounts ON UserAccounts.UserID = PasswordListsACL.UserID "
            ' This second branch reaches users named directly in PasswordListsACL.UserID.
            strSQL += "WHERE (PasswordListsACL.Permissions <> 'G') AND (PasswordListsACL.PasswordListID = ?) AND (UserAccounts.Enabled = 1)AND (UserAccounts.EmailAddress IS NOT NULL) AND (UserAccounts.EmailAddress <> '')"

            objCommand2 = New OleDbCommand(strSQL, objConnection2)
            objCommand2.Parameters.AddWithValue("PasswordListID", PasswordListID)
            ' The statement has two ? markers, one per branch, and OleDb binds by position. That
            ' is why the same value is added twice, and why the number of additions must match the
            ' number of markers.
            objCommand2.Parameters.AddWithValue("PasswordListID", PasswordListID)

            Dim objDataReader2 As OleDbDataReader = objCommand2.ExecuteReader

            If objDataReader2.HasRows Then
                While objDataReader2.Read

                    dt.Rows.Add(objDataReader2("UserID"), objDataReader2("FirstName"), objDataReader2("Surname").ToString, objDataReader2("EmailAddress").ToString)

                End While
            End If

            objDataReader2.Dispose()
            objCommand2.Dispose()

            objConnection2.Dispose()

        End Using

        ' If no user qualifies, the table is returned with its four columns and no rows.
        Return dt
    End Function

#End Region

End Class
