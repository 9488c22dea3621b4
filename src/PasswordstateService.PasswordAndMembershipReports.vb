' Builds report DataTables for a Windows service from a SQL Server database reached through OLE
' DB. The reports cover password lists linked to a password, password strength compliance,
' security group memberships, user accounts and security administrator roles. Each report method
' opens its own connection by prefixing the SQLOLEDB provider to the shared strDBConnectionString,
' reads rows with a data reader, derives display values per row and adds them to a table whose
' column order matches its Rows.Add calls. Failures in the report methods are caught and written
' to the service event log, so callers get the schema plus any rows added before the error.
' PasswordStrengthReport_Admin depends on ReturnBadPasswordsArray and CheckForBadPasswords, and
' all three read the shared settings BadPasswordStrengthIndicator and
' UseRegExMatchingBadPasswords.
Imports System.ServiceProcess
Imports System.Data.OleDb

Partial Public Class PasswordstateService
    Inherits ServiceBase

#Region "Private Properties"

#End Region

#Region "Private Functions"

    ''' <summary>
    ''' Returns one row per password list holding a password with the given LinkID, together with
    ''' the strongest permission found for that list. The join yields a row per list per ACL entry
    ''' and group membership, so a second pass collapses rows by PasswordListID. For example, two
    ''' rows for list 7 with different Permissions values become one row for list 7 whose
    ''' Permissions is whichever value AccessPermissionGreater ranks higher; the other columns come
    ''' from the first row seen.
    ''' </summary>
    Public Function QueryLinkedPasswords(ByVal LinkID As String) As System.Data.DataTable

        Dim strSql As String = ""
        ' dt receives the raw joined rows and dt2 the collapsed result; both use the same column
        ' order so a row can be copied positionally from one to the other.
        Dim dt As New DataTable
        Dim dt2 As New DataTable

        ' The column order here must match the argument order of the Rows.Add calls that fill dt
        ' and dt2.
        dt.Columns.Add("PasswordListID").DataType = GetType(Integer)
        dt.Columns.Add("PasswordList")
        dt.Columns.Add("TreePath")
        dt.Columns.Add("Description")
        dt.Columns.Add("ImageFileName")
        dt.Columns.Add("Guide")
        dt.Columns.Add("AllowExport").DataType = GetType(Boolean)
        dt.Columns.Add("PrivatePasswordList").DataType = GetType(Boolean)
        dt.Columns.Add("Folder").DataType = GetType(Boolean)
        dt.Columns.Add("PasswordStrengthPolicyID").DataType = GetType(Integer)
        ' PasswordGeneratorID and the three security group columns keep the default String type,
        ' so their values are stored as text.
        dt.Columns.Add("PasswordGeneratorID").ToString()
        dt.Columns.Add("ParentListID").DataType = GetType(Integer)
        dt.Columns.Add("Permissions")
        dt.Columns.Add("SecurityGroupID").ToString()
        dt.Columns.Add("ADSecurityGroup").ToString()
        dt.Columns.Add("SecurityGroupName").ToString()

        dt2.Columns.Add("PasswordListID").DataType = GetType(Integer)
        dt2.Columns.Add("PasswordList")
        dt2.Columns.Add("TreePath")
        dt2.Columns.Add("Description")
        dt2.Columns.Add("ImageFileName")
        dt2.Columns.Add("Guide")
        dt2.Columns.Add("AllowExport").DataType = GetType(Boolean)
        dt2.Columns.Add("PrivatePasswordList").DataType = GetType(Boolean)
        dt2.Columns.Add("Folder").DataType = GetType(Boolean)
        dt2.Columns.Add("PasswordStrengthPolicyID").DataType = GetType(Integer)
        dt2.Columns.Add("PasswordGeneratorID").ToString()
        dt2.Columns.Add("ParentListID").DataType = GetType(Integer)
        dt2.Columns.Add("Permissions")
        dt2.Columns.Add("SecurityGroupID").ToString()
        dt2.Columns.Add("ADSecurityGroup").ToString()
        dt2.Columns.Add("SecurityGroupName").ToString()

        Try
            ' The provider prefix is joined to the shared connection string; the Using block
            ' closes the connection even when a read throws.
            Using connection As New OleDb.OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)

                connection.Open()

                ' The INNER JOIN to PasswordListsACL drops lists without any ACL entry, and the
                ' LinkID filter on Passwords keeps only lists that actually contain a matching
                ' password. GROUP BY over every selected column merges repeats caused by several
                ' matching passwords in the same list, leaving one row per distinct list,
                ' permission and group combination.
                strSql = "SELECT PasswordLists.PasswordListID, PasswordLists.PasswordList, PasswordLists.TreePath, PasswordLists.Description, PasswordLists.ImageFileName, PasswordLists.Guide, PasswordLists.AllowExport, PasswordLists.PrivatePasswordList, PasswordLists.Folder, PasswordLists.PasswordStrengthPolicyID, PasswordLists.PasswordGeneratorID, " &
                            "TreeViewState.ParentListID, PasswordListsACL.Permissions, SecurityGroupsMembership.SecurityGroupID, SecurityGroups.ADSecurityGroup, SecurityGroups.SecurityGroupName " &
                            "FROM [PasswordLists] " &
                            "INNER JOIN [PasswordListsACL] ON PasswordLists.PasswordListID = PasswordListsACL.PasswordListID " &
                            "LEFT OUTER JOIN [Passwords] ON Passwords.PasswordListID = PasswordLists.PasswordListID " &
                            "LEFT OUTER JOIN [SecurityGroupsMembership] ON PasswordListsACL.SecurityGroupID = SecurityGroupsMembership.SecurityGroupID " &
                            "LEFT OUTER JOIN SecurityGroups ON SecurityGroups.SecurityGroupID = SecurityGroupsMembership.SecurityGroupID " &
                            "LEFT OUTER JOIN [TreeViewState] ON PasswordLists.PasswordListID = TreeViewState.PasswordListID " &
                            "WHERE (Passwords.LinkID = ?) " &
                            "GROUP BY PasswordLists.PasswordListID, PasswordLists.PasswordList, PasswordLists.TreePath, PasswordLists.Description, PasswordLists.ImageFileName, PasswordLists.Guide, PasswordLists.AllowExport, PasswordLists.PrivatePasswordList, PasswordLists.Folder, PasswordLists.PasswordStrengthPolicyID, PasswordLists.PasswordGeneratorID, " &
                                        "TreeViewState.ParentListID, PasswordListsACL.Permissions, SecurityGroupsMembership.SecurityGroupID, SecurityGroups.ADSecurityGroup, SecurityGroups.SecurityGroupName " &
                            "ORDER BY PasswordLists.PasswordList"
                Dim command2 As New OleDbCommand(strSql, connection)
                ' OLE DB binds the ? placeholder by position, so the parameter name is not used in
                ' matching; only its order matters.
                command2.Parameters.AddWithValue("@LinkID", LinkID)

                Dim reader = command2.ExecuteReader()

                If reader.HasRows Then

                    While reader.Read()
                        ' ParentListID and other nullable columns pass DBNull straight through,
                        ' which the typed columns accept; text columns use ToString so DBNull
                        ' becomes an empty string.
                        dt.Rows.Add(reader("PasswordListID"), reader("PasswordList").ToString(), reader("TreePath").ToString(), reader("Description").ToString(), reader("ImageFileName"), reader("Guide"), reader("AllowExport"), reader("PrivatePasswordList"), reader("Folder"), reader("PasswordStrengthPolicyID"), reader("PasswordGeneratorID"), reader("ParentListID"), reader("Permissions"), reader("SecurityGroupID").ToString(), reader("ADSecurityGroup").ToString(), reader("SecurityGroupName").ToString())
                    End While
                End If
                ' AcceptChanges marks the loaded rows as unchanged, so the table carries no
                ' pending-change state.
                dt.AcceptChanges()

                reader.Dispose()
                command2.Dispose()

            End Using

            ' foundID records whether the current dt row's list is already in dt2; it is reset
            ' after each outer iteration.
            Dim foundID As Boolean = False

            For Each dr As DataRow In dt.Rows
                ' Add the rows untill we find a duplicate, and then check access rights to see which is higher
                For Each dr3 As DataRow In dt2.Rows

                    ' Each dt row is compared against every row already in dt2, so cost grows with
                    ' the square of the row count; the comparison is late-bound on the two object
                    ' values.
                    If dr3.Item("PasswordListID") = dr.Item("PasswordListID") Then
                        ' Only the Permissions value is raised on a duplicate; the kept row's
                        ' security group columns still describe the first ACL entry seen.
                        If AccessPermissionGreater(dr("Permissions"), dr3("Permissions")) = True Then
                            dr3("Permissions") = dr("Permissions")
                        End If
                        foundID = True
                    End If

                Next

                If foundID = False Then
                    ' First occurrence of a list: copy the row across in schema order.
                    dt2.Rows.Add(dr("PasswordListID"), dr("PasswordList"), dr("TreePath"), dr("Description"), dr("ImageFileName"), dr("Guide"), dr("AllowExport"), dr("PrivatePasswordList"), dr("Folder"), dr("PasswordStrengthPolicyID"), dr("PasswordGeneratorID"), dr("ParentListID"), dr("Permissions"), dr("SecurityGroupID").ToString(), dr("ADSecurityGroup").ToString(), dr("SecurityGroupName").ToString())
                End If
                dt2.AcceptChanges()
                foundID = False
            Next

        Catch ex As Exception
            ' On any error the message and stack trace go to the event log and the method still
            ' returns dt2, which may be partly filled.
            EventLog.WriteEntry("An error has occurred executing the call 'QueryLinkedPasswords' - " & ex.Message & "&stacktrace=" & ex.StackTrace, EventLogEntryType.Error)
        End Try

        Return dt2

    End Function
    ''' <summary>
    ''' Returns the plain field value, or for an encrypted field the decrypted value only when it
    ''' was stored for this PasswordID; otherwise returns Nothing. The decrypted text is split into
    ''' an owner ID and a value. For example, decrypted text "42¿abc" with PasswordID "42" yields
    ''' "abc", while with PasswordID "43" it yields Nothing.
    ''' </summary>
    Public Function ExtractGenericFieldValue(ByVal PasswordID As String, ByVal GenericFieldValue As Object, ByVal GenericFieldName As String, ByVal EncryptedField As String) As Object
        Dim ReturnValue As Object = Nothing
        Dim strPasswordIDFromDB As String = ""
        Dim intPasswordID As Integer = 0
        Dim Cipher As String = ""
        Dim GenericFieldSplit() As String = Nothing
        Dim GenericFieldValueFromDB As String = ""
        Dim GenericFieldNameFromDB As String = ""
        Dim EncryptedFieldFromDB As String = ""
        Dim GenericFieldSplitType As String = ""
        Dim strSql As String = ""

        Try
            ' A DBNull or empty value gives an empty string here, so blank fields return Nothing
            ' without attempting decryption.
            If GenericFieldValue.ToString() = "" Then

                ReturnValue = Nothing
            Else

                ' Decrypt Value
                If EncryptedField = "False" Then

                    ' Only the exact string "False" marks a field as plain; any other
                    ' EncryptedField value, including an empty one, takes the decryption path.
                    ReturnValue = GenericFieldValue
                Else

                    ' The stored value is turned into bytes by ToHexBytes, passed through
                    ' CheckNullByte and AES_Decrypt, and the resulting text is split on the ¿
                    ' character.
                    Dim byteArray() As Byte = ToHexBytes(GenericFieldValue)
                    GenericFieldSplit = AES_Decrypt(CheckNullByte(byteArray)).Split("¿")
                    ' The split must give at least two parts; fewer raise an index error that the
                    ' Catch logs, leaving the result Nothing. Text after a second ¿ is not part of
                    ' the returned value.
                    strPasswordIDFromDB = GenericFieldSplit(0)
                    GenericFieldValueFromDB = GenericFieldSplit(1)

                    ' Plain string comparison of IDs; on a mismatch ReturnValue stays Nothing, so
                    ' a value carried over from another record is not returned.
                    If strPasswordIDFromDB = PasswordID Then
                        ReturnValue = GenericFieldValueFromDB
                    End If
                End If
            End If

        Catch ex As Exception
            EventLog.WriteEntry("An error has occurred executing the call 'ExtractGenericFieldValue' - " & ex.Message & "&stacktrace=" & ex.StackTrace, EventLogEntryType.Error)
        End Try

        Return ReturnValue

    End Function
    ''' <summary>
    ''' Scores every non-deleted password in non-private lists that are not folders against the
    ''' strength policy of its list. Each password is decrypted, scored from 0 to 4 by
    ''' getPasswordStrength, optionally forced to a configured level when it appears on the bad
    ''' password list, and marked compliant when the score reaches the policy's
    ''' PasswordStrengthCompliance threshold.
    ''' </summary>
    Public Function PasswordStrengthReport_Admin(ByVal ParamArray parameterArray() As String) As System.Data.DataTable

        Dim strSql As String = ""
        Dim strSqlWhere As String = ""
        Dim PasswordFromDB As String = ""
        Dim Compliance As String = ""
        Dim BadPassword As String = ""
        Dim strDomainNetBIOS As String = ""
        Dim alBadPasswords As New System.Collections.ArrayList
        Dim BadPasswordResult As String = ""

        Dim dt As New DataTable

        dt.Columns.Add("Password List")
        dt.Columns.Add("TreePath")
        dt.Columns.Add("Password List Description")
        dt.Columns.Add("PasswordID").DataType = GetType(Integer)
        dt.Columns.Add("Title")
        dt.Columns.Add("Title Description")
        dt.Columns.Add("DomainOrHost")
        dt.Columns.Add("UserName")
        dt.Columns.Add("Notes")
        dt.Columns.Add("Expiry Date").DataType = GetType(Date)
        dt.Columns.Add("Password Strength")
        dt.Columns.Add("Password Strength Compliant")
        dt.Columns.Add("PasswordListID").DataType = GetType(Integer)
        dt.Columns.Add("Bad Password")

        Try

            ' When BadPasswordStrengthIndicator is 5 the bad password list is neither loaded nor
            ' checked; otherwise it is loaded once here rather than once per row.
            If BadPasswordStrengthIndicator <> 5 Then
                alBadPasswords = ReturnBadPasswordsArray()
            End If

            Dim intStrength As Integer = 0
            Dim strStrengthDescription As String = ""

            Using connection As New OleDb.OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)

                connection.Open()

                ' The INNER JOIN to PasswordStrengthPolicies leaves out passwords whose list has
                ' no matching policy; ADDomains and Hosts are outer joins because a password may
                ' have neither.
                strSql = "SELECT PasswordLists.PasswordListID, PasswordLists.PasswordList, PasswordLists.TreePath, PasswordLists.Description As ListDescription, Passwords.*, ADDomains.ADDomainNetBIOS, Hosts.HostName, " &
                         "PasswordStrengthPolicies.MinimumLowerCaseCharacters, PasswordStrengthPolicies.MinimumNumericCharacters, PasswordStrengthPolicies.MinimumSymbolCharacters, PasswordStrengthPolicies.MinimumUpperCaseCharacters, PasswordStrengthPolicies.PreferredPasswordLength, PasswordStrengthPolicies.RequiresUpperAndLowerCase, PasswordStrengthPolicies.CalculationWeightings, PasswordStrengthPolicies.PasswordStrengthCompliance " &
                         "FROM [Passwords] " &
                         "INNER JOIN [PasswordLists] ON Passwords.PasswordListID = PasswordLists.PasswordListID " &
                         "INNER JOIN [PasswordStrengthPolicies] ON PasswordStrengthPolicies.PasswordStrengthPolicyID = PasswordLists.PasswordStrengthPolicyID " &
                         "LEFT OUTER JOIN [ADDomains] ON ADDomains.ADDomainID = Passwords.ADDomainID " &
                         "LEFT OUTER JOIN [Hosts] ON Hosts.HostID = Passwords.HostID " &
                         "WHERE (PasswordLists.PrivatePasswordList = 0) AND (PasswordLists.Folder = 0) AND (Passwords.Deleted = 0) "
                ' Rows come out grouped by list name and then by title, which is the order of the
                ' returned table.
                strSql += "ORDER By PasswordLists.PasswordList, Passwords.Title"

                Dim command As New OleDbCommand(strSql, connection)

                Dim reader = command.ExecuteReader()

                If reader.HasRows Then

                    ' Per row: decrypt, score, apply the bad password override, decide compliance,
                    ' pick the domain or host label, then add the row.
                    While reader.Read()

                        ' Passwords need to be decrypted before we run them through our password strength function
                        PasswordFromDB = ExtractPasswordValue("Passwords", "PasswordID", reader("PasswordID"), "Password", AES_Decrypt(CheckNullByte(reader("Password")))).ToString()

                        ' Check Password Strength Compliance
                        intStrength = getPasswordStrength(PasswordFromDB, reader("CalculationWeightings"), reader("PreferredPasswordLength"), reader("MinimumLowerCaseCharacters"), reader("MinimumNumericCharacters"), reader("MinimumSymbolCharacters"), reader("MinimumUpperCaseCharacters"), reader("RequiresUpperAndLowerCase"))

                        ' Maps the numeric score to its label. A score outside 0 to 4 matches no
                        ' case and keeps the label set for the previous row, since the variable is
                        ' declared outside the loop.
                        Select Case intStrength
                            Case 0
                                strStrengthDescription = "Very Poor"
                            Case 1
                                strStrengthDescription = "Weak"
                            Case 2
                                strStrengthDescription = "Average"
                            Case 3
                                strStrengthDescription = "Strong"
                            Case 4
                                strStrengthDescription = "Excellent"
                        End Select

                        ' BadPassword is only reassigned inside this block, so with checking
                        ' turned off the column keeps its initial empty value.
                        If BadPasswordStrengthIndicator <> 5 Then
                            BadPasswordResult = CheckForBadPasswords(alBadPasswords, PasswordFromDB)
                            ' A match replaces the computed score with the configured level. For
                            ' example, a password scored 3 (Strong) that is on the list, with the
                            ' indicator set to 0, becomes 0 (Very Poor) and then fails a
                            ' compliance threshold of 2.
                            If BadPasswordResult <> "" Then
                                BadPassword = "Yes"

                                ' Set password strength to the value configured for bad passwords
                                Select Case BadPasswordStrengthIndicator
                                    Case 0
                                        intStrength = 0
                                        strStrengthDescription = "Very Poor"
                                    Case 1
                                        intStrength = 1
                                        strStrengthDescription = "Weak"
                                    Case 2
                                        intStrength = 2
                                        strStrengthDescription = "Average"
                                    Case 3
                                        intStrength = 3
                                        strStrengthDescription = "Strong"
                                    Case 4
                                        intStrength = 4
                                        strStrengthDescription = "Excellent"
                                End Select
                            Else
                                ' Cleared explicitly because BadPassword is declared outside the
                                ' loop and would otherwise carry "Yes" over from an earlier row.
                                BadPassword = ""
                            End If
                        End If
                        ' Compliance uses the score after any bad password override; for example a
                        ' score of 2 against a threshold of 3 gives "No", and a score of 3 gives
                        ' "Yes".
                        If intStrength >= reader("PasswordStrengthCompliance") Then
                            Compliance = "Yes"
                        Else
                            Compliance = "No"
                        End If

                        ' The DomainOrHost column prefers the Active Directory NetBIOS name, falls
                        ' back to the host name, and is empty when the password has neither.
                        If reader("ADDomainNetBIOS").ToString() <> "" Then
                            strDomainNetBIOS = reader("ADDomainNetBIOS").ToString()
                        Else
                            If reader("HostName").ToString() <> "" Then
                                strDomainNetBIOS = reader("HostName").ToString()
                            Else
                                strDomainNetBIOS = ""
                            End If
                        End If

                        ' Arguments follow the schema order; ExpiryDate may be DBNull, which the
                        ' Date column accepts.
                        dt.Rows.Add(reader("PasswordList").ToString(),
                                    reader("TreePath").ToString(),
                                    reader("ListDescription").ToString(),
                                    reader("PasswordID"),
                                    reader("Title").ToString(),
                                    reader("Description").ToString(),
                                    strDomainNetBIOS,
                                    reader("UserName"),
                                    reader("Notes"),
                                    reader("ExpiryDate"),
                                    strStrengthDescription,
                                    Compliance,
                                    reader("PasswordListID"),
                                    BadPassword)
                    End While
                End If

                reader.Dispose()
                command.Dispose()

            End Using

        Catch ex As Exception
            ' Errors are logged and the table built so far is returned.
            EventLog.WriteEntry("An error has occurred executing the call 'PasswordStrengthReport_Admin' - " & ex.Message & "&stacktrace=" & ex.StackTrace, EventLogEntryType.Error)
        End Try

        Return dt

    End Function
    ''' <summary>
    ''' Loads every bad password entry as text, longest first, with case kept as stored. There is no
    ''' Catch here, so a database error reaches the caller; inside PasswordStrengthReport_Admin it
    ''' ends that report through its own Catch.
    ''' </summary>
    Public Function ReturnBadPasswordsArray() As ArrayList
        Dim alBadPasswords As New ArrayList

        Using connection As New OleDb.OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)

            connection.Open()

            ' Longest-first order means a substring scan meets longer entries before the shorter
            ' ones they contain.
            Dim strSql As String = "SELECT BadPassword FROM [BadPasswords] ORDER BY LEN(BadPassword) DESC"
            Dim command As New OleDbCommand(strSql, connection)
            Dim reader = command.ExecuteReader()

            If reader.HasRows Then

                While reader.Read()
                    alBadPasswords.Add(reader("BadPassword").ToString())
                End While
            End If

        End Using

        Return alBadPasswords
    End Function
    ''' <summary>
    ''' Returns "True" when the password counts as bad and an empty string otherwise. With
    ''' UseRegExMatchingBadPasswords off the lowercased password must equal a list entry exactly;
    ''' with it on, any entry contained anywhere in the password counts.
    ''' </summary>
    Public Function CheckForBadPasswords(ByVal badPasswordsArray As ArrayList, ByVal strPassword As String) As String
        Dim strReturnValue As String = ""

        ' The password is lowercased before both kinds of matching.
        strPassword = LCase(strPassword)

        If UseRegExMatchingBadPasswords = False Then
            ' ArrayList.IndexOf matches with case-sensitive string equality, so only entries
            ' stored in lowercase can match the lowercased password in this mode.
            If badPasswordsArray.IndexOf(strPassword) <> -1 Then
                strReturnValue = "True"
            End If
        Else
            ' Each entry is lowercased before the Contains test; for example "MyPassword1" becomes
            ' "mypassword1" and matches the entry "password". An empty entry would be contained in
            ' every password.
            For Each BadPassword As String In badPasswordsArray
                If strPassword.Contains(LCase(BadPassword)) Then
                    strReturnValue = "True"
                    ' The first hit is enough because only a yes or no result is returned.
                    Exit For
                End If
            Next

        End If

        Return strReturnValue

    End Function
    ''' <summary>
    ''' Lists security groups with their members, one row per group and member pair. The FULL OUTER
    ''' JOIN keeps groups with no members, whose member columns come out empty, as well as
    ''' membership rows without a matching group, whose group columns come out empty.
    ''' </summary>
    Public Function ExportSecurityGroupsMemberships_Admin() As System.Data.DataTable
        Dim dt As DataTable
        Dim strSql As String = ""
        Dim SecurityGroupType As String = ""
        Dim ADSyncTime As String = ""

        dt = New DataTable

        dt.Columns.Add("Security Group Name")
        dt.Columns.Add("Description")
        dt.Columns.Add("Security Group Type")
        dt.Columns.Add("Last Sync Time")
        dt.Columns.Add("UserID")
        dt.Columns.Add("First Name")
        dt.Columns.Add("Surname")
        dt.Columns.Add("Email Address")

        Try

            Using connection As New OleDb.OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)

                connection.Open()

                strSql = "SELECT SecurityGroups.*, UserAccounts.UserID, UserAccounts.FirstName, UserAccounts.Surname, UserAccounts.EmailAddress " &
                         "FROM [SecurityGroupsMembership] " &
                         "FULL OUTER JOIN [SecurityGroups] ON SecurityGroupsMembership.SecurityGroupID = SecurityGroups.SecurityGroupID " &
                         "LEFT OUTER JOIN [UserAccounts] ON SecurityGroupsMembership.UserID = UserAccounts.UserID "

                strSql += "ORDER By SecurityGroups.SecurityGroupName"

                Dim command As New OleDbCommand(strSql, connection)

                Dim reader = command.ExecuteReader()

                If reader.HasRows Then

                    While reader.Read()

                        ' A true flag reads as "True"; false or DBNull labels the group as Local.
                        If reader("AdSecurityGroup").ToString() = "True" Then
                            SecurityGroupType = "Active Directory"
                        Else
                            SecurityGroupType = "Local"
                        End If

                        ' A missing sync time or the fixed placeholder timestamp shows as "---".
                        ' The empty check must come first: OrElse short-circuits, so the string
                        ' comparison never runs against a DBNull value.
                        If reader("ADSyncTime").ToString() = "" OrElse reader("ADSyncTime") = "1900-01-01 00:00:00" Then
                            ADSyncTime = "---"
                        Else
                            ADSyncTime = reader("ADSyncTime").ToString()
                        End If

                        ' UserID is passed as the raw value, so a group without members gives
                        ' DBNull in that column.
                        dt.Rows.Add(reader("SecurityGroupName"), reader("Description").ToString(), SecurityGroupType, ADSyncTime, reader("UserID"), reader("FirstName").ToString(), reader("Surname").ToString(), reader("EmailAddress").ToString())

                        ' Both labels are reset after each row so that nothing carries over to the
                        ' next one.
                        SecurityGroupType = ""
                        ADSyncTime = ""

                    End While

                End If

                reader.Dispose()
                command.Dispose()

            End Using

        Catch ex As Exception
            EventLog.WriteEntry("An error has occurred executing the call 'ExportSecurityGroupsMemberships_Admin' - " & ex.Message & "&stacktrace=" & ex.StackTrace, EventLogEntryType.Error)
        End Try

        Return dt
    End Function
    ''' <summary>
    ''' Exports every user account ordered by UserID, turning the Enabled flag into a Disabled
    ''' column that shows "Yes" only for accounts explicitly disabled.
    ''' </summary>
    Public Function QueryUsersForExporting(ByVal ParamArray parameterArray() As String) As System.Data.DataTable
        Dim strSql As String = ""
        Dim Disabled As String = ""

        Dim dt As New DataTable

        dt = New DataTable

        dt.Columns.Add("UserID")
        dt.Columns.Add("First Name")
        dt.Columns.Add("Surname")
        dt.Columns.Add("Email Address")
        dt.Columns.Add("Date Created").DataType = GetType(Date)
        dt.Columns.Add("UAPAcceptedOn").DataType = GetType(Date)
        dt.Columns.Add("Disabled")
        dt.Columns.Add("Expiry Date").DataType = GetType(DateTime)
        dt.Columns.Add("Expiry Type")
        dt.Columns.Add("Department")
        dt.Columns.Add("Office")

        Try

            Using connection As New OleDb.OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)

                connection.Open()

                strSql = "SELECT UserAccounts.UserID, UserAccounts.FirstName, UserAccounts.Surname, UserAccounts.EmailAddress, UserAccounts.DateCreated, UserAccounts.UAPAcceptedOn, UserAccounts.Enabled, UserAccounts.ExpiryDate, UserAccounts.ExpiryType, UserAccounts.Department, UserAccounts.Office " &
                         "FROM [UserAccounts] "
                strSql += "ORDER BY UserAccounts.UserID ASC"

                Dim command As New OleDbCommand(strSql, connection)

                Dim reader = command.ExecuteReader()

                If reader.HasRows Then

                    While reader.Read()

                        ' Only a stored false marks the account disabled; DBNull gives an empty
                        ' string and leaves the column blank.
                        If reader("Enabled").ToString() = "False" Then
                            Disabled = "Yes"
                        End If

                        ' The date columns accept DBNull, so accounts without a creation,
                        ' acceptance or expiry date still load.
                        dt.Rows.Add(reader("UserID"), reader("FirstName").ToString(), reader("Surname").ToString(), reader("EmailAddress").ToString(), reader("DateCreated"), reader("UAPAcceptedOn"), Disabled, reader("ExpiryDate"), reader("ExpiryType"), reader("Department").ToString(), reader("Office").ToString())

                        ' Reset because Disabled is declared outside the loop and would otherwise
                        ' mark every later account as disabled.
                        Disabled = ""

                    End While
                End If

            End Using

        Catch ex As Exception
            EventLog.WriteEntry("An error has occurred executing the call 'QueryUsersForExporting' - " & ex.Message & "&stacktrace=" & ex.StackTrace, EventLogEntryType.Error)
        End Try

        Return dt
    End Function
    ''' <summary>
    ''' Lists who holds each security administrator role, either through a direct user account or
    ''' through membership of a security group. Each SecurityAdmins entry granted to a group
    ''' produces one row per member of that group, and each role flag becomes "True" or an empty
    ''' string so the export shows only granted roles.
    ''' </summary>
    Public Function SecurityAdministratorsReport_Admin() As System.Data.DataTable
        Dim strSql As String = ""
        Dim dt As DataTable
        dt = New DataTable

        dt.Columns.Add("UserID")
        dt.Columns.Add("FirstName")
        dt.Columns.Add("Surname")
        dt.Columns.Add("Granted Via")
        dt.Columns.Add("Active Directory Domains")
        dt.Columns.Add("Auditing")
        dt.Columns.Add("Bad Passwords")
        dt.Columns.Add("Email Templates")
        dt.Columns.Add("Emergency Access")
        dt.Columns.Add("Export All Passwords")
        dt.Columns.Add("Licensing")
        dt.Columns.Add("Password Generator")
        dt.Columns.Add("Password Lists")
        dt.Columns.Add("Password Strength Policy")
        dt.Columns.Add("Reporting")
        dt.Columns.Add("Security Administrators")
        dt.Columns.Add("Security Groups")
        dt.Columns.Add("System Settings")
        dt.Columns.Add("User Accounts")

        Dim UserID As String = ""
        Dim FirstName As String = ""
        Dim Surname As String = ""
        Dim GrantedVia As String = ""
        Dim ADDomains As String = ""
        Dim Auditing As String = ""
        Dim BadPasswords As String = ""

        Dim EmailTemplates As String = ""
        Dim EmergencyAccess As String = ""
        Dim ExportAllPasswords As String = ""
        Dim Licensing As String = ""
        Dim PasswordGenerator As String = ""
        Dim PasswordLists As String = ""
        Dim PasswordStrengthPolicy As String = ""
        Dim Reporting As String = ""

        Dim SecurityAdministrators As String = ""
        Dim SecurityGroups As String = ""
        Dim SystemSettings As String = ""
        Dim UserAccounts As String = ""

        Try

            Using connection As New OleDb.OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)

                connection.Open()

                ' The quoted aliases let the reader look up role flags by their display names. UA2
                ' is the user account granted the roles directly, while the second UserAccounts
                ' join brings in group members as the SG_ columns.
                strSql = "SELECT SecurityAdmins.Role_ADDomains As 'Active Directory Domains', SecurityAdmins.Role_Auditing As 'Auditing', SecurityAdmins.Role_BadPasswords As 'Bad Passwords', SecurityAdmins.Role_EmailTemplates As 'Email Templates', SecurityAdmins.Role_EmergencyAccess As 'Emergency Access', " &
                         "SecurityAdmins.Role_ExportPasswords As 'Export All Passwords', SecurityAdmins.Role_Licensing As 'Licensing', SecurityAdmins.Role_PasswordGenerator As 'Password Generator', SecurityAdmins.Role_PasswordLists As 'Password Lists', SecurityAdmins.Role_PasswordStrengthPolicy As 'Password Strength Policy', " &
                         "SecurityAdmins.Role_Reporting As 'Reporting', SecurityAdmins.Role_SecurityAdministrators As 'Security Administrators', SecurityAdmins.Role_SecurityGroups As 'Security Groups', SecurityAdmins.Role_SystemSettings As 'System Settings', SecurityAdmins.Role_UserAccounts As 'User Accounts', " &
                         "SecurityGroups.SecurityGroupName, UA2.UserID, UA2.FirstName, UA2.Surname, UserAccounts.UserID AS SG_UserID, UserAccounts.FirstName AS SG_FirstName, UserAccounts.Surname AS SG_Surname " &
                         "FROM [SecurityAdmins] " &
                         "LEFT OUTER JOIN [UserAccounts] AS UA2 ON UA2.UserID = SecurityAdmins.UserID " &
                         "LEFT OUTER JOIN [SecurityGroups] ON SecurityGroups.SecurityGroupID = SecurityAdmins.SecurityGroupID " &
                         "LEFT OUTER JOIN [SecurityGroupsMembership] ON SecurityGroupsMembership.SecurityGroupID = SecurityGroups.SecurityGroupID " &
                         "LEFT OUTER JOIN [UserAccounts] ON UserAccounts.UserID = SecurityGroupsMembership.UserID "
                ' The query has no ORDER BY, so rows appear in whatever order the database
                ' returns.
                Dim command As New OleDbCommand(strSql, connection)

                Dim reader = command.ExecuteReader()

                If reader.HasRows Then

                    While reader.Read()

                        ' If UserID & Security Group members User Account has been deleted, don't display the row
                        If reader("UserID").ToString = "" And reader("SG_UserID").ToString = "" Then
                            ' The jump to EndOfWhile acts as a continue: an entry with neither a
                            ' direct user nor any group member produces no row.
                            GoTo EndOfWhile
                        End If

                        ' An empty direct UserID means the grant came through a group. For
                        ' example, an entry granted to group "Auditors" with two members yields
                        ' two rows, each with GrantedVia "Security Group 'Auditors'".
                        If reader("UserID").ToString = "" Then
                            ' Must be a Security Group, no Local User Account
                            UserID = reader("SG_UserID").ToString
                            FirstName = reader("SG_FirstName").ToString
                            Surname = reader("SG_Surname").ToString
                            GrantedVia = "Security Group '" & reader("SecurityGroupName").ToString() & "'"
                        Else
                            UserID = reader("UserID").ToString
                            FirstName = reader("FirstName").ToString
                            Surname = reader("Surname").ToString
                            GrantedVia = "User Account"
                        End If

                        ' Each role flag is compared with True and turned into "True" or an empty
                        ' string; the same pattern repeats for every role column below.
                        If reader("Active Directory Domains") = True Then
                            ADDomains = "True"
                        Else
                            ADDomains = ""
                        End If
                        If reader("Auditing") = True Then
                            Auditing = "True"
                        Else
                            Auditing = ""
                        End If
                        If reader("Bad Passwords") = True Then
                            BadPasswords = "True"
                        Else
                            BadPasswords = ""
                        End If
                        If reader("Email Templates") = True Then
                            EmailTemplates = "True"
                        Else
                            EmailTemplates = ""
                        End If
                        If reader("Emergency Access") = True Then
                            EmergencyAccess = "True"
                        Else
                            EmergencyAccess = ""
                        End If
                        If reader("Export All Passwords") = True Then
                            ExportAllPasswords = "True"
                        Else
                            ExportAllPasswords = ""
                        End If
                        If reader("Licensing") = True Then
                            Licensing = "True"
                        Else
                            Licensing = ""
                        End If
                        If reader("Password Generator") = True Then
                            PasswordGenerator = "True"
                        Else
                            PasswordGenerator = ""
                        End If
                        If reader("Password Lists") = True Then
                            PasswordLists = "True"
                        Else
                            PasswordLists = ""
                        End If
                        If reader("Password Strength Policy") = True Then
                            PasswordStrengthPolicy = "True"
                        Else
                            PasswordStrengthPolicy = ""
                        End If
                        If reader("Reporting") = True Then
                            Reporting = "True"
                        Else
                            Reporting = ""
                        End If
                        If reader("Security Administrators") = True Then
                            SecurityAdministrators = "True"
                        Else
                            SecurityAdministrators = ""
                        End If
                        If reader("Security Groups") = True Then
                            SecurityGroups = "True"
                        Else
                            SecurityGroups = ""
                        End If
                        If reader("System Settings") = True Then
                            SystemSettings = "True"
                        Else
                            SystemSettings = ""
                        End If
                        If reader("User Accounts") = True Then
                            UserAccounts = "True"
                        Else
                            UserAccounts = ""
                        End If

                        ' The arguments follow the schema order defined at the top of the method.
                        dt.Rows.Add(UserID, FirstName, Surname, GrantedVia, ADDomains, Auditing, BadPasswords, EmailTemplates, EmergencyAccess, ExportAllPasswords, Licensing, PasswordGenerator, PasswordLists, PasswordStrengthPolicy, Reporting, SecurityAdministrators, SecurityGroups, SystemSettings, UserAccounts)

' Target of the skip jump above; it sits just before End While so the loop moves on to the next
' row.
EndOfWhile:

                    End While
                End If

            End Using

        Catch ex As Exception
            ' Errors are logged and whatever rows were already added are returned.
            EventLog.WriteEntry("An error has occurred executing the call 'SecurityAdministratorsReport_Admin' - " & ex.Message & "&stacktrace=" & ex.StackTrace, EventLogEntryType.Error)
        End Try


        Return dt
    End Function


#End Region

End Class
