' Revokes access entries for users and security groups, on either a whole password list or a
' single password, and carries out the follow-up work for each affected person. Both methods
' delete rows from the access-control tables through OLE DB with positional ? parameters. For each
' affected person they queue a notification email when the matching shared flag is set, and they
' write an audit entry through AddAuditing. RemoveListAccess deletes first, then calls
' SynchronizeFolderAccess and clears the removed list from each affected user's HP_PasswordListID.
' RemovePasswordAccess reads the affected users before deleting, because its lookups join the same
' PasswordsACL rows it removes, and it ends every call with CleanupGuestAccess.
Imports System.Data.OleDb

Partial Public Class PasswordstateService
    Inherits System.ServiceProcess.ServiceBase

#Region "Remove access from user/security group to password list"
    ''' <summary>
    ''' Removes one PasswordListsACL row, matched on list id, member id and ACL id together.
    ''' strMemberType decides whether strIDValue is matched against UserID (only for the exact text
    ''' "User Account") or against SecurityGroupID (any other value). strSecurityGroupName and
    ''' strPermission are used only for message text. Errors are caught and logged rather than
    ''' thrown, and no transaction spans the steps, so a failure after the delete leaves the row
    ''' removed while the remaining follow-ups are skipped.
    ''' </summary>
    Public Sub RemoveListAccess(ByVal intPasswordListACLID As Integer, ByVal strMemberType As String, ByVal strIDValue As String, ByVal intPasswordListID As Integer, ByVal strPasswordList As String, ByVal strSecurityGroupName As String, ByVal strPermission As String)
        Dim strError As String = ""
        Try
            Dim Reader As OleDbDataReader
            Dim Command As OleDbCommand
            Dim rows_affected As Integer
            Dim SQL As String = ""
            Dim p_id As Object = Nothing

            ' The "Provider=SQLOLEDB;" prefix is joined to the shared strDBConnectionString, which
            ' supplies the rest of the connection details; every connection in this file is built
            ' the same way.
            Using Connection As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
                Command = New OleDbCommand(SQL, Connection)

                If strMemberType = "User Account" Then
                    ' OLE DB binds ? markers by position and ignores the names passed to
                    ' AddWithValue, so each parameter list below must follow the order of the ?
                    ' markers in its SQL.
                    SQL = "DELETE FROM [PasswordListsACL] WHERE (PasswordListID = ? ) And (UserID = ?) And (PasswordListACLID = ?)"
                    Command = New OleDbCommand(SQL, Connection)
                    Command.Parameters.AddWithValue("PasswordListID", intPasswordListID)
                    Command.Parameters.AddWithValue("UserID", strIDValue)
                    Command.Parameters.AddWithValue("PasswordListACLID", intPasswordListACLID)
                Else
                    SQL = "DELETE FROM [PasswordListsACL] WHERE (PasswordListID = ? ) And (SecurityGroupID = ?) And (PasswordListACLID = ?)"
                    Command = New OleDbCommand(SQL, Connection)
                    Command.Parameters.AddWithValue("PasswordListID", intPasswordListID)
                    Command.Parameters.AddWithValue("SecurityGroupID", strIDValue)
                    Command.Parameters.AddWithValue("PasswordListACLID", intPasswordListACLID)
                End If

                Connection.Open()
                ' rows_affected is not checked, so if no row matched all three ids the folder
                ' sync, emails, audit entries and default resets still run.
                rows_affected = Command.ExecuteNonQuery()
                Connection.Close()

                Command.Dispose()
                Connection.Dispose()


                ' Force a synchronization of the folder access for this Password List
                SynchronizeFolderAccess(intPasswordListID)

                Dim strMsg As String = ""


                ' The user branch looks up a single account by id, while the group branch works
                ' through every enabled member of the group.
                If strMemberType = "User Account" Then
                    'Get the user details of the user being removed

                    Using UserConnection As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
                        UserConnection.Open()

                        SQL = "SELECT FirstName, Surname, EmailAddress "
                        SQL += "FROM [UserAccounts] "
                        SQL += "WHERE (UserID = ?)"
                        Command = New OleDbCommand(SQL, UserConnection)
                        Command.Parameters.AddWithValue("@UserID", strIDValue)
                        Reader = Command.ExecuteReader()
                        If Reader.HasRows Then
                            ' If the account lookup returns no row, no email, audit entry or
                            ' default reset happens, even though the ACL row is already gone.
                            Do While Reader.Read()

                                ' send Email Notification
                                If boolAccess_to_Password_List_Removed Then QueueEmail("Access to Password List Removed", strIDValue, Reader("EmailAddress").ToString(), Reader("FirstName").ToString(), strPasswordList, "", strPermission, "", "", "", "", "")

                                strMsg = "The Passwordstate Windows Service removed " & Reader("FirstName").ToString() & " " & Reader("Surname").ToString() & "'s access to the Password List called '" & strPasswordList & "'."

                                ' log event to Auditing
                                AddAuditing("Access Removed", strMsg, intPasswordListID, 0, "")

                                'we need to remove any Password List as the users current default
                                Using Connection2 As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
                                    ' This update runs on its own connection because
                                    ' UserConnection is still held by the open reader. It clears
                                    ' the default only when it points at this list. For example, a
                                    ' user whose HP_PasswordListID is 12 gets 0 when list 12 is
                                    ' removed, while a user whose value is 7 is left untouched and
                                    ' rows_affected is 0.
                                    SQL = "UPDATE [UserAccounts] "
                                    SQL += "SET HP_PasswordListID = 0 "
                                    SQL += "WHERE (HP_PasswordListID = ?) AND (UserID = ?)"
                                    Dim Command2 As OleDbCommand = New OleDbCommand(SQL, Connection2)
                                    Command2.Parameters.AddWithValue("HP_PasswordListID", intPasswordListID)
                                    Command2.Parameters.AddWithValue("UserID", strIDValue)
                                    Connection2.Open()
                                    rows_affected = Command2.ExecuteNonQuery()
                                    Connection2.Close()
                                    Command2.Dispose()
                                    Connection2.Dispose()
                                End Using

                            Loop
                        End If
                        Reader.Dispose()
                        Command.Dispose()
                        UserConnection.Dispose()
                    End Using
                Else
                    'We now have to remove Access for all the accounts for the Security Group
                    Using GroupConnection As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
                        GroupConnection.Open()

                        SQL = "SELECT UserAccounts.UserID, UserAccounts.FirstName, UserAccounts.Surname, UserAccounts.EmailAddress "
                        SQL += "FROM [SecurityGroupsMembership] "
                        SQL += "RIGHT OUTER JOIN UserAccounts ON SecurityGroupsMembership.UserID = UserAccounts.UserID "
                        ' Filtering on SecurityGroupsMembership.SecurityGroupID drops join rows
                        ' that have no membership, so only members of this group come back.
                        ' UserAccounts.Enabled = 1 further limits the result to enabled accounts.
                        SQL += "WHERE (SecurityGroupsMembership.SecurityGroupID = ?) AND (UserAccounts.Enabled = 1)"
                        Command = New OleDbCommand(SQL, GroupConnection)
                        Command.Parameters.AddWithValue("@SecurityGroupID", strIDValue)
                        Reader = Command.ExecuteReader()
                        If Reader.HasRows Then
                            Do While Reader.Read()

                                ' send Email Notification
                                If boolAccess_to_Password_List_Removed Then QueueEmail("Access to Password List Removed", CStr(Reader("UserID")), Reader("EmailAddress").ToString(), Reader("FirstName").ToString(), strPasswordList, "", strPermission, "", "", "", "", "")

                                ' This text names the group rather than the member, yet it is
                                ' audited once per member row. A group with three enabled members
                                ' therefore produces three identical audit entries, and an empty
                                ' group produces none.
                                strMsg = "The Passwordstate Windows Service removed access for the Security Group '" & strSecurityGroupName & "' to " & strPermission & " to the Password List called '" & strPasswordList & "'."

                                ' log event to Auditing
                                AddAuditing("Access Removed", strMsg, intPasswordListID, 0, "")

                                'we need to remove any Password List as the users current default
                                Using Connection2 As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
                                    SQL = "UPDATE [UserAccounts] "
                                    SQL += "SET HP_PasswordListID = 0 "
                                    SQL += "WHERE (HP_PasswordListID = ?) AND (UserID = ?)"
                                    Dim Command2 As OleDbCommand = New OleDbCommand(SQL, Connection2)
                                    Command2.Parameters.AddWithValue("HP_PasswordListID", intPasswordListID)
                                    ' Each member's own UserID from the reader is used here,
                                    ' unlike the user branch, which reuses strIDValue.
                                    Command2.Parameters.AddWithValue("UserID", Reader("UserID").ToString())
                                    Connection2.Open()
                                    rows_affected = Command2.ExecuteNonQuery()
                                    Connection2.Close()
                                    Command2.Dispose()
                                    Connection2.Dispose()
                                End Using

                            Loop
                        End If
                        Reader.Dispose()
                        Command.Dispose()
                        GroupConnection.Dispose()
                    End Using
                End If
            End Using
        Catch Ex As Exception
            ' The message and stack trace go to the service's event log. The exception is not
            ' rethrown, so callers cannot tell that the removal stopped partway.
            EventLog.WriteEntry("An error has occurred executing the call 'RemoveListAccess' - " & Ex.Message & "&stacktrace=" & Ex.StackTrace, EventLogEntryType.Error)
        End Try
    End Sub
#End Region

#Region "Remove access from user/security group to password"
    ''' <summary>
    ''' Removes password-level access in one of three modes, chosen by which ids are empty. Each
    ''' affected user is notified and audited before the matching PasswordsACL rows are deleted.
    ''' There is no Try block here, so database or helper exceptions reach the caller.
    ''' </summary>
    Public Sub RemovePasswordAccess(ByVal PasswordACLID As String, ByVal PasswordID As Integer, ByVal Title As String, ByVal PasswordListID As Integer, ByVal PasswordList As String, ByVal UserID As String, ByVal SecurityGroupID As String)
        Dim strError As String = ""
        Dim SQL As String = ""
        Dim strMessage As String = ""
        Dim rows_affected As Integer = 0
        Dim type As String = ""

        ' Visual Basic treats Nothing as equal to "", so a Nothing id counts as empty. When both
        ' ids are empty, the call means every entry for the password that is marked to expire on a
        ' password change. When both ids are supplied, UserID wins and SecurityGroupID is ignored.
        If UserID = "" And SecurityGroupID = "" Then
            'We are dealing with an Entire List Change
            type = "Password Change"
        Else
            If UserID <> "" Then
                'We are dealing with an individual user
                type = "User"
            Else
                'We are dealing with a Security Group
                type = "Security Group"
            End If
        End If


        If type = "Password Change" Then
            Using Connection As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
                Connection.Open()

                ' The first SELECT gathers members of groups whose entries expire on change, and
                ' the second gathers users granted access directly. UNION removes duplicate rows,
                ' so a person reached both ways, with the same name and email, receives one email
                ' and one audit entry.
                SQL = "SELECT UserAccounts.UserID, UserAccounts.FirstName, UserAccounts.Surname, UserAccounts.EmailAddress "
                SQL += "FROM [SecurityGroupsMembership] "
                SQL += "RIGHT OUTER JOIN [UserAccounts] ON SecurityGroupsMembership.UserID = UserAccounts.UserID "
                SQL += "RIGHT OUTER JOIN [PasswordsACL] ON SecurityGroupsMembership.SecurityGroupID = PasswordsACL.SecurityGroupID "
                SQL += "WHERE (PasswordsACL.SecurityGroupID Is Not NULL) AND (PasswordsACL.PasswordID = ?) AND (PasswordsACL.AccessExpiresOnPasswordChange = 1) "
                SQL += "UNION "
                SQL += "SELECT UserAccounts.UserID, UserAccounts.FirstName, UserAccounts.Surname, UserAccounts.EmailAddress "
                SQL += "FROM [UserAccounts] "
                SQL += "INNER JOIN [PasswordsACL] ON UserAccounts.UserID = PasswordsACL.UserID "
                SQL += "WHERE (PasswordsACL.UserID Is Not NULL) AND (PasswordsACL.PasswordID = ?) AND (PasswordsACL.AccessExpiresOnPasswordChange = 1)"
                Dim command As OleDbCommand = New OleDbCommand(SQL, Connection)
                ' The same value is added twice because the UNION contains two ? markers, which
                ' are filled in order.
                command.Parameters.AddWithValue("PasswordID", PasswordID)
                command.Parameters.AddWithValue("PasswordID", PasswordID)
                Dim reader As OleDbDataReader = command.ExecuteReader()
                If reader.HasRows Then
                    Do While reader.Read()
                        ' A group with no members joins as one row with no user.
                        If IsDBNull(reader("UserID")) Then Continue Do

                        ' send Email Notification
                        If boolAccess_to_Password_Removed Then QueueEmail("Password Access Expired - Password Changed", CStr(reader("UserID")), reader("EmailAddress").ToString(), reader("FirstName").ToString(), PasswordList, Title, "", "", "", "", "", "")

                        ' Unlike the user and group modes, this audit call passes the real
                        ' PasswordID rather than 0.
                        strMessage = "The Passwordstate Windows Service removed " & reader("FirstName").ToString() & " " & reader("Surname").ToString() & "'s access to the Password called '" & Title & "' (" & PasswordList & ")."

                        ' log event to Auditing
                        AddAuditing("Access Removed", strMessage, PasswordListID, PasswordID, "")

                    Loop
                End If
                reader.Dispose()
                command.Dispose()
                Connection.Dispose()
            End Using

            ' This deletes the same set the query above read from: every entry for this password
            ' with AccessExpiresOnPasswordChange = 1, whatever its user or group. It has to run
            ' after the read, because the read joins these very rows.
            Using Connection As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
                Dim Command2 As OleDbCommand = New OleDbCommand(SQL, Connection)

                SQL = "DELETE FROM [PasswordsACL] WHERE (PasswordID = ?) AND (AccessExpiresOnPasswordChange = 1)"
                Command2 = New OleDbCommand(SQL, Connection)
                Command2.Parameters.AddWithValue("PasswordID", PasswordID)
                Connection.Open()
                rows_affected = Command2.ExecuteNonQuery()
                Connection.Close()
                Command2.Dispose()
                Connection.Dispose()
            End Using
        End If


        If type = "User" Then
            Using Connection2 As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
                Dim Command As OleDbCommand = New OleDbCommand(SQL, Connection2)
                Connection2.Open()

                ' Only the account's name and email are read here; the UserID passed in is reused
                ' for the email and the delete.
                SQL = "SELECT UserAccounts.FirstName, UserAccounts.Surname, UserAccounts.EmailAddress "
                SQL += "FROM [UserAccounts] "
                SQL += "WHERE (UserAccounts.UserID = ?)"
                Command = New OleDbCommand(SQL, Connection2)
                Command.Parameters.AddWithValue("@UserID", UserID)
                Dim Reader As OleDbDataReader = Command.ExecuteReader()
                If Reader.HasRows Then
                    Do While Reader.Read()

                        ' send Email Notification
                        If boolAccess_to_Password_Removed Then QueueEmail("Access to Password Removed", UserID, Reader("EmailAddress").ToString(), Reader("FirstName").ToString(), PasswordList, Title, "", "", "", "", "", "")

                        strMessage = "The Passwordstate Windows Service removed " & Reader("FirstName").ToString() & " " & Reader("Surname").ToString() & "'s access to the Password called '" & Title & "' (" & PasswordList & ")."

                        ' log event to Auditing
                        AddAuditing("Access Removed", strMessage, PasswordListID, 0, "")

                    Loop
                End If
                Reader.Dispose()
                Command.Dispose()
                Connection2.Dispose()

                Using Connection As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
                    Dim Command2 As OleDbCommand = New OleDbCommand(SQL, Connection)

                    ' The email and audit entry above were written before this runs and do not
                    ' depend on it matching. The row is deleted only when PasswordID, UserID and
                    ' PasswordACLID all match.
                    SQL = "DELETE FROM [PasswordsACL] WHERE (PasswordID = ?) AND (UserID = ?) AND (PasswordACLID = ?)"
                    Command2 = New OleDbCommand(SQL, Connection)
                    Command2.Parameters.AddWithValue("PasswordID", PasswordID)
                    Command2.Parameters.AddWithValue("UserID", UserID)
                    Command2.Parameters.AddWithValue("PasswordACLID", PasswordACLID)

                    Connection.Open()
                    rows_affected = Command2.ExecuteNonQuery()
                    Connection.Close()
                    Command2.Dispose()
                    Connection.Dispose()
                End Using
            End Using
        End If

        If type = "Security Group" Then
            'We now have to remove Access for all the accounts for the Security Group
            Using Connection As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
                Dim Command As OleDbCommand = New OleDbCommand(SQL, Connection)

                Connection.Open()

                SQL = "SELECT UserAccounts.UserID, UserAccounts.FirstName, UserAccounts.Surname, UserAccounts.EmailAddress "
                SQL += "FROM [SecurityGroupsMembership] "
                SQL += "RIGHT OUTER JOIN [UserAccounts] ON SecurityGroupsMembership.UserID = UserAccounts.UserID "
                SQL += "RIGHT OUTER JOIN [PasswordsACL] ON SecurityGroupsMembership.SecurityGroupID = PasswordsACL.SecurityGroupID "
                ' Members are found through PasswordsACL for this group and password, so this
                ' query must run before the delete below removes that row. There is no Enabled
                ' filter here, so disabled members are notified and audited as well.
                SQL += "WHERE (PasswordsACL.SecurityGroupID = ?) AND (PasswordsACL.PasswordID = ?)"
                Command = New OleDbCommand(SQL, Connection)
                Command.Parameters.AddWithValue("@SecurityGroupID", SecurityGroupID)
                Command.Parameters.AddWithValue("@PasswordID", PasswordID)
                Dim Reader As OleDbDataReader = Command.ExecuteReader()
                If Reader.HasRows Then
                    Do While Reader.Read()

                        ' send Email Notification
                        If boolAccess_to_Password_Removed Then QueueEmail("Access to Password Removed", Reader("UserID").ToString(), Reader("EmailAddress").ToString(), Reader("FirstName").ToString(), PasswordList, Title, "", "", "", "", "", "")

                        strMessage = "The Passwordstate Windows Service removed " & Reader("FirstName").ToString() & " " & Reader("Surname").ToString() & "'s access to the Password called '" & Title & "' (" & PasswordList & ")."

                        ' log event to Auditing
                        AddAuditing("Access Removed", strMessage, PasswordListID, 0, "")

                    Loop
                End If
                Reader.Dispose()
                Command.Dispose()
                Connection.Dispose()

                ' The delete is nested inside the outer Using but opens its own connection; the
                ' reader and the outer connection have already been disposed by this point.
                Using Connection2 As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
                    Dim Command2 As OleDbCommand = New OleDbCommand(SQL, Connection2)
                    ' All three ids must match, so an ACL id that belongs to another group or
                    ' password deletes nothing.
                    SQL = "DELETE FROM [PasswordsACL] WHERE (PasswordID = ?) AND (SecurityGroupID = ?) AND (PasswordACLID = ?)"
                    Command2 = New OleDbCommand(SQL, Connection2)

                    Command2.Parameters.AddWithValue("PasswordID", PasswordID)
                    Command2.Parameters.AddWithValue("SecurityGroupID", SecurityGroupID)
                    Command2.Parameters.AddWithValue("PasswordACLID", PasswordACLID)
                    Connection2.Open()
                    rows_affected = Command2.ExecuteNonQuery()
                    Connection2.Close()
                    Command2.Dispose()
                    Connection2.Dispose()
                End Using
            End Using
        End If

        ' Called on every path, including when no id matched anything, and only after any delete
        ' above has finished.
        CleanupGuestAccess(PasswordListID)

    End Sub
#End Region


End Class
