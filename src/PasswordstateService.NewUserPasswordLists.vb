' Creates a password list for a user, either private or shared, and grants that user access to it.
' Settings read for the user decide whether the list copies its options from a stored template or
' takes fixed defaults. Either way a row is first inserted into PasswordLists and its new identity
' read back. That ID is then used to write an encrypted AuthorisedAPICalls value and an HMAC Guid,
' to add one PasswordListsACL row, to add a tree view state record and to write an audit entry.
' The steps share the connection string, the title patterns and the permission defaults held on
' PasswordstateService, and each step needs the ID produced by the insert.
Imports System.ServiceProcess
Imports System.Security
Imports System.ServiceProcess.ServiceController
Partial Public Class PasswordstateService
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' PrivateList chooses both the template setting and the title pattern that are used.
    ''' ForFirstName and ForSurname only fill in the title and the audit text. ForUserID selects the
    ''' new-user settings and becomes the UserID of the ACL row. Every database failure propagates
    ''' to the caller, as no exception is caught here.
    ''' </summary>
    Public Sub AddPasswordListNewUser(ByVal PrivateList As Boolean, ByVal ForFirstName As String, ByVal ForSurname As String, ByVal ForUserID As String)

        ' Each insert overwrites this value. When several template rows are inserted, it ends up
        ' holding the last ID, and that ID is the one the column settings, the ACL, the tree view
        ' record and the audit entry all use.
        Dim NewPasswordListID As Integer = 0
        Dim iRowsAffected As Integer
        Dim strGUID As String = ""
        ' Decides which branch creates the list. It is True only when a template name was
        ' configured and the template query returned rows.
        Dim PasswordListHasTemplate As Boolean = False
        Dim strPasswordListName As String = ""
        Dim strSQL As String = ""
        ' Both tables are created here so that the Dispose calls after the template block are
        ' valid even when no template query ran.
        Dim PasswordListTemplates As New DataTable()
        Dim ColumnSecuritySettingsTemplates As New DataTable()
        ' These two variables are reused on each pass of the template loop, and each pass disposes
        ' them before the next one starts.
        Dim cn As OleDb.OleDbConnection
        Dim cmd As OleDb.OleDbCommand

        ' Now retrieve all password lists and default templates for users 
        Dim dt As New DataTable()

        Dim dr As DataRow
        Dim blnPasswordListFound As Boolean = False
        Dim strDefaultPasswordListTemplate As String = ""
        Dim strLinkToTemplate As String = ""
        Dim strDefaultPrivatePasswordListTemplate As String = ""
        Dim strLinkPrivateToTemplate As String = ""

        ' A value from a later row replaces one from an earlier row only when the later value is
        ' non-empty. So the last non-empty value of each column wins. When no rows come back, all
        ' four strings stay "" and the fixed defaults are used.
        dt = QueryUAPNewUserPasswordListSettings(PrivateList, ForUserID)

        For Each dr In dt.Rows

            blnPasswordListFound = True

            ' ToString turns a DBNull into "", so a null column counts the same as an empty one
            ' and leaves the current value unchanged.
            If dr("DefaultPasswordListTemplate").ToString() <> "" Then
                strDefaultPasswordListTemplate = dr("DefaultPasswordListTemplate").ToString()
            End If

            If dr("LinkToTemplate").ToString() <> "" Then
                strLinkToTemplate = dr("LinkToTemplate").ToString()
            End If

            If dr("DefaultPrivatePasswordListTemplate").ToString() <> "" Then
                strDefaultPrivatePasswordListTemplate = dr("DefaultPrivatePasswordListTemplate").ToString()
            End If

            If dr("LinkPrivateToTemplate").ToString() <> "" Then
                strLinkPrivateToTemplate = dr("LinkPrivateToTemplate").ToString()
            End If
            
        Next

        ' Drops the settings table now that the four strings hold everything this method needs
        ' from it.
        dt = Nothing

        ' A shared list only looks at DefaultPasswordListTemplate, and a private list only looks
        ' at DefaultPrivatePasswordListTemplate. At most one of these two blocks runs.
        If PrivateList = False And strDefaultPasswordListTemplate <> "" Then
            PasswordListTemplates = QueryAllPasswordListTemplates(strDefaultPasswordListTemplate)
            PasswordListHasTemplate = True
        End If

        If PrivateList = True And strDefaultPrivatePasswordListTemplate <> "" Then
            PasswordListTemplates = QueryAllPasswordListTemplates(strDefaultPrivatePasswordListTemplate)
            PasswordListHasTemplate = True
        End If
        
        If PasswordListHasTemplate = True Then
            ' If the configured template is missing, no list is inserted here. PasswordListHasTemplate
            ' is reset to False, so the default branch below creates the list instead.
            If PasswordListTemplates.Rows.Count = 0 Then
                ' template no longer exists, so can't save template settings
                PasswordListHasTemplate = False
            Else
                ' Each template row returned produces its own list, so a template name that
                ' matches two rows creates two lists.
                For Each drTemplate As DataRow In PasswordListTemplates.Rows

                    ' SET NOCOUNT ON suppresses the row-count message of the INSERT. ExecuteScalar
                    ' can then read the value of SELECT @@IDENTITY as the new list's ID.
                    strSQL = "SET NOCOUNT ON "
                    strSQL += "INSERT INTO [PasswordLists] (PasswordList, Description, ImageFileName, Guide, AllowExport, PrivatePasswordList, TimeBasedAccessRequired, HandshakeApprovalRequired, PasswordStrengthPolicyID, PasswordGeneratorID, CodePage, PreventPasswordReuse, "
                    strSQL += "AuthenticationType, AuthenticationPerSession, PreventExpiryDateModification, ResetExpiryDate, PreventDragDrop, PreventBadPasswordUse, ProvideAccessReason, SetExpiryDate, ShowActiveDirectoryActions, EnablePasswordResetSchedule, PasswordResetSchedule, "
                    strSQL += "AddDaysToExpiryDate, PasswordResetEnabled, ForcePasswordGenerator, HidePasswords, ShowGuide, TreePath) "
                    strSQL += "VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?) "
                    strSQL += "SELECT @@IDENTITY "
                    strSQL += "SET NOCOUNT OFF"

                    ' "Provider=SQLOLEDB;" is prepended, so strDBConnectionString must not carry its own
                    ' Provider entry. Each template row opens a connection of its own, as the one before
                    ' it was disposed.
                    cn = New OleDb.OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
                    ' OleDb binds "?" placeholders by position, not by name. The AddWithValue
                    ' calls below must stay in the same order as the 29 columns of the INSERT, and
                    ' adding or removing a column means changing both together.
                    cmd = New OleDb.OleDbCommand(strSQL, cn)

                    ' The title pattern has its [FirstName] and [Surname] tokens replaced. For
                    ' example, a pattern "[FirstName] [Surname]" with "Ann" and "Lee" becomes "Ann
                    ' Lee".
                    If PrivateList = True Then
                        strPasswordListName = PrivatePasswordListTitle
                        strPasswordListName = strPasswordListName.Replace("[FirstName]", ForFirstName)
                        strPasswordListName = strPasswordListName.Replace("[Surname]", ForSurname)
                    Else
                        strPasswordListName = SharedPasswordListTitle
                        strPasswordListName = strPasswordListName.Replace("[FirstName]", ForFirstName)
                        strPasswordListName = strPasswordListName.Replace("[Surname]", ForSurname)
                    End If

                    ' Left keeps at most the first 50 characters and returns shorter names whole.
                    ' The audit text further down uses the untruncated name.
                    cmd.Parameters.AddWithValue("PasswordList", Left(strPasswordListName, 50))
                    cmd.Parameters.AddWithValue("Description", drTemplate("Description").ToString())
                    cmd.Parameters.AddWithValue("ImageFileName", drTemplate("ImageFileName").ToString())
                    cmd.Parameters.AddWithValue("Guide", drTemplate("Guide").ToString())
                    cmd.Parameters.AddWithValue("AllowExport", drTemplate("AllowExport"))

                    ' The private flag comes from the caller rather than from the template, so a
                    ' template can back either kind of list.
                    If PrivateList = True Then
                        cmd.Parameters.AddWithValue("PrivatePasswordList", True)
                    Else
                        cmd.Parameters.AddWithValue("PrivatePasswordList", False)
                    End If

                    cmd.Parameters.AddWithValue("TimeBasedAccessRequired", drTemplate("TimeBasedAccessRequired"))
                    cmd.Parameters.AddWithValue("HandshakeApprovalRequired", drTemplate("HandshakeApprovalRequired"))
                    cmd.Parameters.AddWithValue("PasswordStrengthPolicyID", drTemplate("PasswordStrengthPolicyID").ToString())
                    cmd.Parameters.AddWithValue("PasswordGeneratorID", drTemplate("PasswordGeneratorID").ToString())
                    cmd.Parameters.AddWithValue("CodePage", drTemplate("CodePage").ToString())
                    cmd.Parameters.AddWithValue("PreventPasswordReuse", drTemplate("PreventPasswordReuse").ToString())
                    cmd.Parameters.AddWithValue("AuthenticationType", drTemplate("AuthenticationType").ToString())
                    cmd.Parameters.AddWithValue("AuthenticationPerSession", drTemplate("AuthenticationPerSession").ToString())
                    cmd.Parameters.AddWithValue("PreventExpiryDateModification", drTemplate("PreventExpiryDateModification"))
                    cmd.Parameters.AddWithValue("ResetExpiryDate", drTemplate("ResetExpiryDate"))
                    cmd.Parameters.AddWithValue("PreventDragDrop", drTemplate("PreventDragDrop"))
                    cmd.Parameters.AddWithValue("PreventBadPasswordUse", drTemplate("PreventBadPasswordUse"))
                    cmd.Parameters.AddWithValue("ProvideAccessReason", drTemplate("ProvideAccessReason"))
                    cmd.Parameters.AddWithValue("SetExpiryDate", drTemplate("SetExpiryDate"))
                    cmd.Parameters.AddWithValue("ShowActiveDirectoryActions", drTemplate("ShowActiveDirectoryActions"))
                    cmd.Parameters.AddWithValue("EnablePasswordResetSchedule", drTemplate("EnablePasswordResetSchedule"))
                    cmd.Parameters.AddWithValue("PasswordResetSchedule", drTemplate("PasswordResetSchedule").ToString())
                    cmd.Parameters.AddWithValue("AddDaysToExpiryDate", drTemplate("AddDaysToExpiryDate"))
                    cmd.Parameters.AddWithValue("PasswordResetEnabled", drTemplate("PasswordResetEnabled"))
                    cmd.Parameters.AddWithValue("ForcePasswordGenerator", drTemplate("ForcePasswordGenerator"))
                    cmd.Parameters.AddWithValue("HidePasswords", drTemplate("HidePasswords"))
                    cmd.Parameters.AddWithValue("ShowGuide", drTemplate("ShowGuide"))
                    ' Both branches place the new list at the tree path "\".
                    cmd.Parameters.AddWithValue("TreePath", "\")

                    Try
                        cn.Open()
                        ' @@IDENTITY is read as a Long and then narrowed with CInt. An identity
                        ' above Int32.MaxValue would therefore raise an OverflowException. The
                        ' Finally block closes and disposes the connection whether or not the call
                        ' succeeds.
                        NewPasswordListID = CInt(CLng(cmd.ExecuteScalar))
                    Finally
                        cn.Close()
                        cmd.Dispose()
                        cn.Dispose()
                    End Try

                    ' The update runs on a second connection because it needs the ID that the
                    ' insert has just returned. It cannot be merged into the insert command as
                    ' written.
                    Dim cn2 As New OleDb.OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
                    strSQL = "UPDATE [PasswordLists] Set AuthorisedAPICalls = ?, Guid = ? WHERE (PasswordListID = ?)"
                    Dim cmd2 As New OleDb.OleDbCommand(strSQL, cn2)

                    ' Concatenation turns each value into text, with Booleans giving "True" or
                    ' "False". For example, ID 42 with AllowExport True and a shared list begins
                    ' "42TrueFalse…", and the remaining template values follow in this fixed
                    ' order. That string is hashed into the Guid column.
                    strGUID = NewPasswordListID & drTemplate("AllowExport") & PrivateList & drTemplate("TimeBasedAccessRequired") & drTemplate("HandshakeApprovalRequired") & drTemplate("PasswordStrengthPolicyID") & drTemplate("PasswordGeneratorID") & drTemplate("PreventPasswordReuse") & drTemplate("AuthenticationType") & drTemplate("AuthenticationPerSession") & drTemplate("PreventExpiryDateModification") & drTemplate("ResetExpiryDate") & drTemplate("PreventDragDrop") & drTemplate("PreventBadPasswordUse") & drTemplate("ProvideAccessReason")

                    ' This always evaluates to "True:True:True:True:False:False".
                    Dim strInsertParameters As String = True & ":" & True & ":" & True & ":" & True & ":" & False & ":" & False
                    ' The plaintext passed to AES_Encrypt is the ID, the "¿" separator and the
                    ' flag string. For ID 42 that gives "42¿True:True:True:True:False:False".
                    cmd2.Parameters.AddWithValue("AuthorisedAPICalls", AES_Encrypt(CStr(NewPasswordListID) & "¿" & strInsertParameters))
                    cmd2.Parameters.AddWithValue("GUID", GenerateHMACHash(strGUID))
                    cmd2.Parameters.AddWithValue("PasswordListID", NewPasswordListID)

                    Try
                        cn2.Open()
                        iRowsAffected = cmd2.ExecuteNonQuery()
                    Finally
                        cn2.Close()
                        cmd2.Dispose()
                        cn2.Dispose()
                    End Try

                Next

                ' Now copy the template settings from the template to the encrypted columns
                If PrivateList = False And strDefaultPasswordListTemplate <> "" Then
                    ' The column settings are applied to NewPasswordListID, which at this point
                    ' holds the ID from the last template row inserted. When several rows are
                    ' returned, UpdatePasswordListColumnsSettings runs once per row, in row order.
                    ColumnSecuritySettingsTemplates = QueryPasswordListTemplateColumnSettingsDataTable(strDefaultPasswordListTemplate)
                    For Each dr2 As DataRow In ColumnSecuritySettingsTemplates.Rows
                        UpdatePasswordListColumnsSettings(NewPasswordListID, dr2("UserName_Settings"), dr2("Description_Settings"), dr2("AccountType_Settings"), dr2("URL_Settings"), dr2("Password_Settings"), dr2("PasswordStrength_Settings"), dr2("ExpiryDate_Settings"), dr2("Notes_Settings"), dr2("GenericField1_Settings"), dr2("GenericField2_Settings"), dr2("GenericField3_Settings"), dr2("GenericField4_Settings"), dr2("GenericField5_Settings"), dr2("GenericField6_Settings"), dr2("GenericField7_Settings"), dr2("GenericField8_Settings"), dr2("GenericField9_Settings"), dr2("GenericField10_Settings"))
                    Next

                    ' The list is linked only when the setting is the text "True". Any other
                    ' non-empty value leaves it unlinked.
                    If strLinkToTemplate = "True" Then
                        LinkPasswordListToTemplate(strDefaultPasswordListTemplate, NewPasswordListID, strPasswordListName, True, PrivateList)
                    End If
                End If

                ' Now copy the template settings from the template to the encrypted columns
                If PrivateList = True And strDefaultPrivatePasswordListTemplate <> "" Then
                    ' Mirrors the shared case, but uses the private template name and the
                    ' LinkPrivateToTemplate setting.
                    ColumnSecuritySettingsTemplates = QueryPasswordListTemplateColumnSettingsDataTable(strDefaultPrivatePasswordListTemplate)
                    For Each dr2 As DataRow In ColumnSecuritySettingsTemplates.Rows
                        UpdatePasswordListColumnsSettings(NewPasswordListID, dr2("UserName_Settings"), dr2("Description_Settings"), dr2("AccountType_Settings"), dr2("URL_Settings"), dr2("Password_Settings"), dr2("PasswordStrength_Settings"), dr2("ExpiryDate_Settings"), dr2("Notes_Settings"), dr2("GenericField1_Settings"), dr2("GenericField2_Settings"), dr2("GenericField3_Settings"), dr2("GenericField4_Settings"), dr2("GenericField5_Settings"), dr2("GenericField6_Settings"), dr2("GenericField7_Settings"), dr2("GenericField8_Settings"), dr2("GenericField9_Settings"), dr2("GenericField10_Settings"))
                    Next

                    If strLinkPrivateToTemplate = "True" Then
                        LinkPasswordListToTemplate(strDefaultPrivatePasswordListTemplate, NewPasswordListID, strPasswordListName, True, PrivateList)
                    End If
                End If
            End If

        End If
        
        ' Both tables are disposed whichever branch ran, since each still holds either its initial
        ' empty table or a query result.
        ColumnSecuritySettingsTemplates.Dispose()
        PasswordListTemplates.Dispose()
        
        ' Now add the default Password List if no templates were used
        If PasswordListHasTemplate = False Then

            ' The fallback branch runs when no template was configured or the configured template
            ' returned no rows. Using closes the connection even if the insert throws.
            Using cn3 As New OleDb.OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
                strSQL = "Set NOCOUNT On "
                strSQL += "INSERT INTO [PasswordLists] (PasswordList, Description, ImageFileName, Guide, AllowExport, PrivatePasswordList, TimeBasedAccessRequired, HandshakeApprovalRequired, PasswordStrengthPolicyID, PasswordGeneratorID, CodePage, PreventPasswordReuse, "
                strSQL += "AuthenticationType, AuthenticationPerSession, PreventExpiryDateModification, ResetExpiryDate, PreventDragDrop, PreventBadPasswordUse, ProvideAccessReason, SetExpiryDate, ShowActiveDirectoryActions, EnablePasswordResetSchedule, PasswordResetSchedule, "
                strSQL += "AddDaysToExpiryDate, PasswordResetEnabled, ForcePasswordGenerator, HidePasswords, ShowGuide, TreePath) "
                strSQL += "VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?) "
                strSQL += "Select @@IDENTITY "
                strSQL += "Set NOCOUNT OFF"

                ' As with the template insert, these parameters must be added in the same order as
                ' the 29 columns of the INSERT.
                Dim cmd3 As New OleDb.OleDbCommand(strSQL, cn3)

                If PrivateList = True Then
                    strPasswordListName = PrivatePasswordListTitle
                    strPasswordListName = strPasswordListName.Replace("[FirstName]", ForFirstName)
                    strPasswordListName = strPasswordListName.Replace("[Surname]", ForSurname)
                Else
                    strPasswordListName = SharedPasswordListTitle
                    strPasswordListName = strPasswordListName.Replace("[FirstName]", ForFirstName)
                    strPasswordListName = strPasswordListName.Replace("[Surname]", ForSurname)
                End If

                cmd3.Parameters.AddWithValue("PasswordList", Left(strPasswordListName, 50))
                cmd3.Parameters.AddWithValue("Description", "")
                cmd3.Parameters.AddWithValue("ImageFileName", "")
                cmd3.Parameters.AddWithValue("Guide", "")
                ' The values from here down are fixed defaults that stand in for template values.
                ' Strings and Booleans are mixed here exactly as they are in the template path.
                cmd3.Parameters.AddWithValue("AllowExport", True)

                If PrivateList = True Then
                    cmd3.Parameters.AddWithValue("PrivatePasswordList", True)
                Else
                    cmd3.Parameters.AddWithValue("PrivatePasswordList", False)
                End If

                cmd3.Parameters.AddWithValue("TimeBasedAccessRequired", False)
                cmd3.Parameters.AddWithValue("HandshakeApprovalRequired", False)
                cmd3.Parameters.AddWithValue("PasswordStrengthPolicyID", "1")
                cmd3.Parameters.AddWithValue("PasswordGeneratorID", "0")
                cmd3.Parameters.AddWithValue("CodePage", "")
                cmd3.Parameters.AddWithValue("PreventPasswordReuse", "5")
                cmd3.Parameters.AddWithValue("AuthenticationType", "0")
                cmd3.Parameters.AddWithValue("AuthenticationPerSession", False)
                cmd3.Parameters.AddWithValue("PreventExpiryDateModification", False)
                cmd3.Parameters.AddWithValue("ResetExpiryDate", "0")
                cmd3.Parameters.AddWithValue("PreventDragDrop", True)
                cmd3.Parameters.AddWithValue("PreventBadPasswordUse", True)
                cmd3.Parameters.AddWithValue("ProvideAccessReason", False)
                cmd3.Parameters.AddWithValue("SetExpiryDate", "0")
                cmd3.Parameters.AddWithValue("ShowActiveDirectoryActions", False)
                cmd3.Parameters.AddWithValue("EnablePasswordResetSchedule", False)
                cmd3.Parameters.AddWithValue("PasswordResetSchedule", "00:00")
                cmd3.Parameters.AddWithValue("AddDaysToExpiryDate", "90")
                cmd3.Parameters.AddWithValue("PasswordResetEnabled", False)
                cmd3.Parameters.AddWithValue("ForcePasswordGenerator", False)
                cmd3.Parameters.AddWithValue("HidePasswords", False)
                cmd3.Parameters.AddWithValue("ShowGuide", False)
                cmd3.Parameters.AddWithValue("TreePath", "\")

                cn3.Open()
                ' The identity is read and narrowed in the same way as in the template branch, so
                ' the update below gets a valid ID.
                NewPasswordListID = CInt(CLng(cmd3.ExecuteScalar))
                cmd3.Dispose()
            End Using

            ' The update is a separate command on its own connection, for the same reason as in
            ' the template branch: it needs the ID the insert returned.
            Using cn4 As New OleDb.OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
                strSQL = "UPDATE [PasswordLists] Set AuthorisedAPICalls = ?, Guid = ? WHERE (PasswordListID = ?)"
                Dim cmd4 As New OleDb.OleDbCommand(strSQL, cn4)

                If PrivateList = True Then
                    ' The hash input is the ID followed by a fixed sequence of literals, and the
                    ' private and shared cases differ only in the third piece. For ID 42 on a
                    ' private list, the string begins "42TrueTrueFalseFalse".
                    strGUID = NewPasswordListID & True & True & False & False & "1050" & False & False & "0" & True & True & False
                Else
                    strGUID = NewPasswordListID & True & False & False & False & "1050" & False & False & "0" & True & True & False
                End If

                ' This gives the same "True:True:True:True:False:False" flag string as the
                ' template path, so both branches store the same kind of AuthorisedAPICalls value.
                Dim strInsertParameters As String = True & ":" & True & ":" & True & ":" & True & ":" & False & ":" & False
                cmd4.Parameters.AddWithValue("AuthorisedAPICalls", AES_Encrypt(CStr(NewPasswordListID) & "¿" & strInsertParameters))
                cmd4.Parameters.AddWithValue("GUID", GenerateHMACHash(strGUID))
                cmd4.Parameters.AddWithValue("PasswordListID", NewPasswordListID)

                cn4.Open()
                iRowsAffected = cmd4.ExecuteNonQuery()
                cmd4.Dispose()
            End Using
        
        End If

        ' The ACL row is added whichever branch created the list, and it refers to the single ID
        ' held in NewPasswordListID.
        Using cn5 As New OleDb.OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
            strSQL = "INSERT INTO [PasswordListsACL] (Permissions, MobileAccess, UserID, PasswordListID, GUID) "
            strSQL += "VALUES (?, ?, ?, ?, ?)"

            ' As in the other commands, the five parameters below must be added in the order of
            ' the INSERT column list.
            Dim cmd5 As New OleDb.OleDbCommand(strSQL, cn5)

            ' A private list always gets the permission "A". A shared list gets
            ' NewPasswordListPermissions.
            If PrivateList = True Then
                cmd5.Parameters.AddWithValue("Permissions", "A")
            Else
                cmd5.Parameters.AddWithValue("Permissions", NewPasswordListPermissions)
            End If

            cmd5.Parameters.AddWithValue("MobileAccess", MobileAccessPermissionsDefault)
            cmd5.Parameters.AddWithValue("UserID", ForUserID)
            cmd5.Parameters.AddWithValue("PasswordListID", NewPasswordListID)

            ' We now want to add in the current users permissions to the new Password List
            If PrivateList = True Then
                ' The HMAC input is the user ID, the list ID, the permission and a literal that
                ' follows the private flag, then the mobile default. For example, user "U1" with
                ' list 42 hashes "U142ATrue" followed by MobileAccessPermissionsDefault.
                cmd5.Parameters.AddWithValue("GUID", GenerateHMACHash(ForUserID & NewPasswordListID & "ATrue" & MobileAccessPermissionsDefault))
            Else
                ' The shared case uses the same layout, with NewPasswordListPermissions and the
                ' text "False" in place of "A" and "True".
                cmd5.Parameters.AddWithValue("GUID", GenerateHMACHash(ForUserID & NewPasswordListID & NewPasswordListPermissions & "False" & MobileAccessPermissionsDefault))
            End If

            cn5.Open()
            iRowsAffected = cmd5.ExecuteNonQuery()
            cmd5.Dispose()
        End Using

        ' This is called only after the list and its ACL row exist, using the same ID and 0 as its
        ' second argument.
        AddTreeViewStateRecord(NewPasswordListID, 0)

        ' Both audit messages quote the untruncated list name. The private message also names the
        ' user and their ID.
        If PrivateList = True Then
            AddAuditing("Password List Added", "The Passwordstate Windows Service added a new Private Password List for " & ForFirstName & " " & ForSurname & " (" & ForUserID & ") called '" & strPasswordListName & "'.", NewPasswordListID, 0, "")
        Else
            AddAuditing("Password List Added", "The Passwordstate Windows Service added a new Shared Password List called '" & strPasswordListName & "'.", NewPasswordListID, 0, "")
        End If

    End Sub

End Class
