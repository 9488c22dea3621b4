' Keeps password list settings, tree placement, column settings, generic field values, security
' group membership and folder permissions in step in the SQL Server database. Every method opens
' its own short-lived OLE DB connection from the shared strDBConnectionString with the SQLOLEDB
' provider and binds values through positional "?" placeholders. Settings and ACL writes also
' store an HMAC from GenerateHMACHash over selected values in a GUID column. The folder routines
' run as a chain: SynchronizeFolderAccess reads a folder's ACL rows and finds its qualifying
' descendant folders; SynchronizeFolderAccessPermissions compares each one through
' PermissionsExistForFolder and inserts only the missing entries.
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.ServiceProcess
Imports System.DirectoryServices
Imports System.DirectoryServices.AccountManagement
Imports System.IO
Imports System.Data.SQLite
Imports System.Security.Cryptography
Imports System.Text.RegularExpressions
Imports System.Diagnostics
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Runtime.InteropServices
Imports System.Management.Automation

Partial Public Class PasswordstateService
    Inherits System.ServiceProcess.ServiceBase


    ''' <summary>
    ''' Overwrites one PasswordLists row with settings taken from a template, stamping its GUID
    ''' column with an HMAC of a subset of those settings. PasswordListTemplateID is not used; the
    ''' row is matched by intPasswordListID, so an unknown ID updates zero rows without raising an
    ''' error.
    ''' </summary>
    Public Sub UpdatePasswordListFromTemplate(ByVal intPasswordListID As Integer, ByVal strPasswordList As String, _
                                       ByVal AllowExport As Boolean, ByVal TimeBasedAccessRequired As Boolean, _
                                       ByVal HandshakeApprovalRequired As Boolean, ByVal PrivatePasswordList As Boolean, ByVal PasswordStrengthPolicyID As Integer, _
                                       ByVal PasswordGeneratorID As String, ByVal CodePage As String, ByVal PreventPasswordReuse As Integer, ByVal AuthenticationType As Integer, _
                                       ByVal AuthenticationPerSession As Boolean, ByVal AuthenticationPassword As String, ByVal PreventExpiryDateModification As Boolean, ByVal SetExpiryDate As Integer, ByVal ResetExpiryDate As Integer, _
                                       ByVal PreventDragDrop As Boolean, ByVal PreventBadPasswordUse As Boolean, ByVal ProvideAccessReason As Boolean, _
                                       ByVal ShowActiveDirectoryActions As Boolean, ByVal EnablePasswordResetSchedule As Boolean, ByVal PasswordResetSchedule As String, _
                                       ByVal AddDaysToExpiryDate As Integer, ByVal ImageFileName As String, ByVal PasswordResetEnabled As Boolean, ByVal ForcePasswordGenerator As Boolean, ByVal HidePasswords As Boolean, _
                                       ByVal ShowGuide As Boolean)
        Dim strAuditDetails As String = ""
        Dim iAffectedRows As Integer
        Dim strHashInputData As String = ""
        Dim strSQL As String = ""
        ' Left as Nothing so that an empty AuthenticationPassword binds an unset value instead of
        ' an encrypted one.
        Dim strAuthenticationPassword As Object = Nothing

        ' The provider prefix is joined to the shared connection string here; every method in this
        ' file builds its connection the same way.
        Using conn As New System.Data.OleDb.OleDbConnection("Provider=SQLOLEDB;" + strDBConnectionString)
        strSQL = "UPDATE [PasswordLists] SET AllowExport = ?, TimeBasedAccessRequired = ?, HandshakeApprovalRequired = ?, PrivatePasswordList = ?, PasswordStrengthPolicyID = ?, PasswordGeneratorID = ?, CodePage = ?, PreventPasswordReuse = ?, AuthenticationType = ?, "
        ' ImageFileName is added to the SET list only when it is non-empty, so a template without
        ' an image keeps the list's current image. Calling ToString means ImageFileName must not
        ' be Nothing.
        If ImageFileName.ToString <> "" Then strSQL = strSQL + "ImageFileName = ?, "
        strSQL = strSQL + "AuthenticationPerSession = ?, AuthenticationPassword = ?, PreventExpiryDateModification = ?, ResetExpiryDate = ?, PreventDragDrop = ?, PreventBadPasswordUse = ?, ProvideAccessReason = ?, SetExpiryDate = ?, "
        strSQL = strSQL + "ShowActiveDirectoryActions = ?, EnablePasswordResetSchedule = ?, PasswordResetSchedule = ?, AddDaysToExpiryDate = ?, PasswordResetEnabled = ?, ForcePasswordGenerator = ?, HidePasswords = ?, ShowGuide = ?, "
        strSQL = strSQL + "GUID = ? WHERE (PasswordListID = ?)"
        Dim Comm As New System.Data.OleDb.OleDbCommand(strSQL, conn)
        ' The hash input joins values with no separators, and Booleans become "True" or "False".
        ' For example, ID 7 with AllowExport True and PrivatePasswordList False begins
        ' "7TrueFalse". The order here differs from the SET order and must stay fixed, or the
        ' stored HMAC will no longer match one computed elsewhere from the same order.
        strHashInputData = CStr(intPasswordListID) & AllowExport & PrivatePasswordList & TimeBasedAccessRequired & HandshakeApprovalRequired & PasswordStrengthPolicyID & PasswordGeneratorID & PreventPasswordReuse & AuthenticationType & AuthenticationPerSession & PreventExpiryDateModification & ResetExpiryDate & PreventDragDrop & PreventBadPasswordUse & ProvideAccessReason
        ' OLE DB ignores these parameter names and binds strictly by position. Each AddWithValue
        ' must follow the order of the "?" marks in strSQL, including the conditional
        ' ImageFileName slot.
        Comm.Parameters.AddWithValue("AllowExport", AllowExport)
        Comm.Parameters.AddWithValue("TimeBasedAccessRequired", TimeBasedAccessRequired)
        Comm.Parameters.AddWithValue("HandshakeApprovalRequired", HandshakeApprovalRequired)
        Comm.Parameters.AddWithValue("PrivatePasswordList", PrivatePasswordList)
        Comm.Parameters.AddWithValue("PasswordStrengthPolicyID", PasswordStrengthPolicyID)
        Comm.Parameters.AddWithValue("PasswordGeneratorID", PasswordGeneratorID)
        Comm.Parameters.AddWithValue("CodePage", CodePage)
        Comm.Parameters.AddWithValue("PreventPasswordReuse", PreventPasswordReuse)
        Comm.Parameters.AddWithValue("AuthenticationType", AuthenticationType)
        ' This must mirror the condition that added "ImageFileName = ?" to the statement;
        ' otherwise every later value shifts one placeholder.
        If ImageFileName.ToString <> "" Then Comm.Parameters.AddWithValue("ImageFileName", ImageFileName)
        Comm.Parameters.AddWithValue("AuthenticationPerSession", AuthenticationPerSession)
        ' The list ID and a "¿" separator are put before the password before AES_Encrypt, so the
        ' ciphertext is bound to this list. In VB, a Nothing password compares equal to "" and
        ' takes the Else branch.
        If AuthenticationPassword <> "" Then
            Comm.Parameters.AddWithValue("AuthenticationPassword", AES_Encrypt(CStr(intPasswordListID) & "¿" & AuthenticationPassword))
        Else
            Comm.Parameters.AddWithValue("AuthenticationPassword", strAuthenticationPassword)
        End If
        Comm.Parameters.AddWithValue("PreventExpiryDateModification", PreventExpiryDateModification)
        Comm.Parameters.AddWithValue("ResetExpiryDate", ResetExpiryDate)
        Comm.Parameters.AddWithValue("PreventDragDrop", PreventDragDrop)
        Comm.Parameters.AddWithValue("PreventBadPasswordUse", PreventBadPasswordUse)
        Comm.Parameters.AddWithValue("ProvideAccessReason", ProvideAccessReason)
        Comm.Parameters.AddWithValue("SetExpiryDate", SetExpiryDate)
        Comm.Parameters.AddWithValue("ShowActiveDirectoryActions", ShowActiveDirectoryActions)
        Comm.Parameters.AddWithValue("EnablePasswordResetSchedule", EnablePasswordResetSchedule)
        Comm.Parameters.AddWithValue("PasswordResetSchedule", PasswordResetSchedule)
        Comm.Parameters.AddWithValue("AddDaysToExpiryDate", AddDaysToExpiryDate)
        Comm.Parameters.AddWithValue("PasswordResetEnabled", PasswordResetEnabled)
        Comm.Parameters.AddWithValue("ForcePasswordGenerator", ForcePasswordGenerator)
        Comm.Parameters.AddWithValue("HidePasswords", HidePasswords)
        Comm.Parameters.AddWithValue("ShowGuide", ShowGuide)
        ' The HMAC is bound to the GUID column, which is the second-to-last placeholder in the
        ' statement.
        Comm.Parameters.AddWithValue("GUID", GenerateHMACHash(strHashInputData))
        ' The final parameter feeds the WHERE clause and so must stay last.
        Comm.Parameters.AddWithValue("PasswordListID", intPasswordListID)
        conn.Open()
        iAffectedRows = Comm.ExecuteNonQuery()
        conn.Close()
        Comm.Dispose()
        conn.Dispose()
        End Using

    End Sub


    ''' <summary>
    ''' Inserts the row that links a password list to its parent. The recursive query in
    ''' SynchronizeFolderAccess later walks these links through ParentListID to find descendants.
    ''' </summary>
    Public Sub AddTreeViewStateRecord(ByVal intPasswordListID As Integer, ByVal intParentListID As Integer)
        Dim strAuditDetails As String = ""
        Dim iAffectedRows As Integer
        Dim strSQL As String = ""

        ' An ID of zero writes nothing. intParentListID is not checked and is stored as given,
        ' zero included.
        If intPasswordListID = 0 Then Exit Sub

        Using conn As New System.Data.OleDb.OleDbConnection("Provider=SQLOLEDB;" + strDBConnectionString)
            strSQL = "INSERT INTO [TreeViewState] (PasswordListID, ParentListID) "
            strSQL = strSQL + "VALUES (?, ?)"
            Dim Comm As New System.Data.OleDb.OleDbCommand(strSQL, conn)
            Comm.Parameters.AddWithValue("PasswordListID", intPasswordListID)
            Comm.Parameters.AddWithValue("ParentListID", intParentListID)
            conn.Open()
            iAffectedRows = Comm.ExecuteNonQuery()
            conn.Close()
            Comm.Dispose()
        End Using

    End Sub


    ''' <summary>
    ''' Lowercases a Windows account name and removes any domain prefix up to the first backslash.
    ''' </summary>
    Public Function ReturnBaseUserID(ByVal UserID As String) As String

        Dim BaseID As String = LCase(UserID)
        Dim BaseIDOriginalLength As Integer = BaseID.Length
        Dim DomainPosition As Integer = BaseID.IndexOf("\")

        If DomainPosition = -1 Then
            Return BaseID
        Else
            ' For "DOMAIN\JSmith" the lowered string has length 13 and the backslash is at index
            ' 6, so Right takes 13-6-1 = 6 characters and returns "jsmith". For "a\b\c" only the
            ' first prefix is removed, giving "b\c".
            Return Right(BaseID, BaseIDOriginalLength - DomainPosition - 1)
        End If


    End Function


    ''' <summary>
    ''' Returns the column settings of a password list template as an 18-column DataTable: eight
    ''' standard columns followed by GenericField1 to GenericField10. If no rows match, the table is
    ''' empty but still has all its columns.
    ''' </summary>
    Public Function QueryPasswordListTemplateColumnSettings(ByVal PasswordListTemplateID As Integer) As DataTable

        Dim strAuditDetails As String = ""
        Dim strSQL As String = ""
        Dim dtPasswordListTemplateColumnSettings As DataTable = New DataTable

        dtPasswordListTemplateColumnSettings = New DataTable
        ' Column order matters because Rows.Add below fills values by position. A column added,
        ' removed or moved here must also be changed in the Rows.Add call.
        dtPasswordListTemplateColumnSettings.Columns.Add("UserName_Settings")
        dtPasswordListTemplateColumnSettings.Columns.Add("Description_Settings")
        dtPasswordListTemplateColumnSettings.Columns.Add("AccountType_Settings")
        dtPasswordListTemplateColumnSettings.Columns.Add("URL_Settings")
        dtPasswordListTemplateColumnSettings.Columns.Add("Password_Settings")
        dtPasswordListTemplateColumnSettings.Columns.Add("PasswordStrength_Settings")
        dtPasswordListTemplateColumnSettings.Columns.Add("ExpiryDate_Settings")
        dtPasswordListTemplateColumnSettings.Columns.Add("Notes_Settings")
        dtPasswordListTemplateColumnSettings.Columns.Add("GenericField1_Settings")
        dtPasswordListTemplateColumnSettings.Columns.Add("GenericField2_Settings")
        dtPasswordListTemplateColumnSettings.Columns.Add("GenericField3_Settings")
        dtPasswordListTemplateColumnSettings.Columns.Add("GenericField4_Settings")
        dtPasswordListTemplateColumnSettings.Columns.Add("GenericField5_Settings")
        dtPasswordListTemplateColumnSettings.Columns.Add("GenericField6_Settings")
        dtPasswordListTemplateColumnSettings.Columns.Add("GenericField7_Settings")
        dtPasswordListTemplateColumnSettings.Columns.Add("GenericField8_Settings")
        dtPasswordListTemplateColumnSettings.Columns.Add("GenericField9_Settings")
        dtPasswordListTemplateColumnSettings.Columns.Add("GenericField10_Settings")

        Using objConnection As New System.Data.OleDb.OleDbConnection("Provider=SQLOLEDB;" + strDBConnectionString)
            objConnection.Open()

            strSQL = strSQL + "SELECT * "
            strSQL = strSQL + "FROM [PasswordListTemplateColumnSettings] "
            strSQL = strSQL + "WHERE (PasswordListTemplateID = ?)"
            Dim cmdPasswordListTemplateColumnSettings As New System.Data.OleDb.OleDbCommand(strSQL, objConnection)
            cmdPasswordListTemplateColumnSettings.Parameters.AddWithValue("PasswordListTemplateID", PasswordListTemplateID)
            Dim drPasswordListTemplateColumnSettings As System.Data.OleDb.OleDbDataReader = cmdPasswordListTemplateColumnSettings.ExecuteReader()
            ' If no rows match, the loop is skipped. If several rows match, each becomes its own
            ' row in the result.
            If drPasswordListTemplateColumnSettings.HasRows Then
                Do While drPasswordListTemplateColumnSettings.Read
                    ' Values are passed positionally in the same order as the columns above. The
                    ' columns are untyped, so each value is stored as a string, apart from
                    ' database nulls.
                    dtPasswordListTemplateColumnSettings.Rows.Add(drPasswordListTemplateColumnSettings("UserName_Settings"), drPasswordListTemplateColumnSettings("Description_Settings"), drPasswordListTemplateColumnSettings("AccountType_Settings"), drPasswordListTemplateColumnSettings("URL_Settings"), drPasswordListTemplateColumnSettings("Password_Settings"), drPasswordListTemplateColumnSettings("PasswordStrength_Settings"), drPasswordListTemplateColumnSettings("ExpiryDate_Settings"), drPasswordListTemplateColumnSettings("Notes_Settings"), drPasswordListTemplateColumnSettings("GenericField1_Settings"), drPasswordListTemplateColumnSettings("GenericField2_Settings"), drPasswordListTemplateColumnSettings("GenericField3_Settings"), drPasswordListTemplateColumnSettings("GenericField4_Settings"), drPasswordListTemplateColumnSettings("GenericField5_Settings"), drPasswordListTemplateColumnSettings("GenericField6_Settings"), drPasswordListTemplateColumnSettings("GenericField7_Settings"), drPasswordListTemplateColumnSettings("GenericField8_Settings"), drPasswordListTemplateColumnSettings("GenericField9_Settings"), drPasswordListTemplateColumnSettings("GenericField10_Settings"))
                Loop
            End If
            drPasswordListTemplateColumnSettings.Dispose()
            cmdPasswordListTemplateColumnSettings.Dispose()

        End Using

        Return dtPasswordListTemplateColumnSettings

    End Function


    ''' <summary>
    ''' Clears all ten generic fields on every password in the list, then on the history rows of
    ''' those passwords.
    ''' </summary>
    Public Sub ResetAllGenericFieldValues(ByVal PasswordListID As Integer)
        Dim strAuditDetails As String = ""
        Dim strSQL As String = ""
        Dim iAffectedRows As Integer

        Using conn As New System.Data.OleDb.OleDbConnection("Provider=SQLOLEDB;" + strDBConnectionString)
            ' The first statement nulls the fields on the list's current Passwords rows.
            strSQL = "UPDATE [Passwords] SET GenericField1 = NULL, GenericField2 = NULL, GenericField3 = NULL, GenericField4 = NULL, GenericField5 = NULL, GenericField6 = NULL, GenericField7 = NULL, GenericField8 = NULL, GenericField9 = NULL, GenericField10 = NULL WHERE (PasswordListID = ?)"
            Dim Comm As New System.Data.OleDb.OleDbCommand(strSQL, conn)
            Comm.Parameters.AddWithValue("PasswordListID", PasswordListID)
            conn.Open()
            iAffectedRows = Comm.ExecuteNonQuery()
        End Using

        ' This runs on a separate connection with no shared transaction, so if it fails the
        ' Passwords update above stays in place.
        Using conn As New System.Data.OleDb.OleDbConnection("Provider=SQLOLEDB;" + strDBConnectionString)
            strSQL = "UPDATE [PasswordHistory] SET GenericField1 = NULL, GenericField2 = NULL, GenericField3 = NULL, GenericField4 = NULL, GenericField5 = NULL, GenericField6 = NULL, GenericField7 = NULL, GenericField8 = NULL, GenericField9 = NULL, GenericField10 = NULL "
            ' History rows have no list column of their own here, so they are found through the
            ' Passwords table. PasswordListID is not changed by the first update, so both
            ' statements match the same set of passwords.
            strSQL = strSQL + "WHERE PasswordID IN (SELECT PasswordID FROM Passwords WHERE PasswordListID = ?)"
            Dim Comm As New System.Data.OleDb.OleDbCommand(strSQL, conn)
            Comm.Parameters.AddWithValue("PasswordListID", PasswordListID)
            conn.Open()
            iAffectedRows = Comm.ExecuteNonQuery()
        End Using

    End Sub


    ''' <summary>
    ''' Clears one generic field, named by GenericField, on the list's passwords and on their
    ''' history rows.
    ''' </summary>
    Public Sub ResetGenericFieldValues(ByVal PasswordListID As Integer, ByVal GenericField As String)
        Dim strAuditDetails As String = ""
        Dim strSQL As String = ""
        Dim iAffectedRows As Integer

        ' Only the known generic field columns may be placed into the statement
        If GenericField Is Nothing OrElse Not Regex.IsMatch(GenericField, "^GenericField([1-9]|10)$", RegexOptions.IgnoreCase) Then Exit Sub

        Using conn As New System.Data.OleDb.OleDbConnection("Provider=SQLOLEDB;" + strDBConnectionString)
            ' A column name cannot be bound as a parameter, so it is joined into the SQL text. The
            ' regex above allows only GenericField1 to GenericField10, in any letter case;
            ' "GenericField11" or Nothing exits before either update runs.
            strSQL = "UPDATE [Passwords] SET " & GenericField & " = NULL WHERE (PasswordListID = ?)"
            Dim Comm As New System.Data.OleDb.OleDbCommand(strSQL, conn)
            Comm.Parameters.AddWithValue("PasswordListID", PasswordListID)
            conn.Open()
            iAffectedRows = Comm.ExecuteNonQuery()
        End Using

        Using conn As New System.Data.OleDb.OleDbConnection("Provider=SQLOLEDB;" + strDBConnectionString)
            strSQL = "UPDATE [PasswordHistory] SET " & GenericField & " = NULL "
            strSQL = strSQL + "WHERE PasswordID IN (SELECT PasswordID FROM Passwords WHERE PasswordListID = ?)"
            Dim Comm As New System.Data.OleDb.OleDbCommand(strSQL, conn)
            Comm.Parameters.AddWithValue("PasswordListID", PasswordListID)
            conn.Open()
            iAffectedRows = Comm.ExecuteNonQuery()
        End Using

    End Sub


    ''' <summary>
    ''' Works like QueryPasswordListTemplateColumnSettings, with the same 18-column layout and
    ''' positional Rows.Add, but reads PasswordListColumnSettings filtered by a list ID.
    ''' </summary>
    Public Function QueryPasswordListColumnSettings(ByVal PasswordListID As Integer) As DataTable

        Dim strAuditDetails As String = ""
        Dim strSQL As String = ""
        Dim dtPasswordListTemplateColumnSettings As DataTable = New DataTable

        dtPasswordListTemplateColumnSettings = New DataTable
        dtPasswordListTemplateColumnSettings.Columns.Add("UserName_Settings")
        dtPasswordListTemplateColumnSettings.Columns.Add("Description_Settings")
        dtPasswordListTemplateColumnSettings.Columns.Add("AccountType_Settings")
        dtPasswordListTemplateColumnSettings.Columns.Add("URL_Settings")
        dtPasswordListTemplateColumnSettings.Columns.Add("Password_Settings")
        dtPasswordListTemplateColumnSettings.Columns.Add("PasswordStrength_Settings")
        dtPasswordListTemplateColumnSettings.Columns.Add("ExpiryDate_Settings")
        dtPasswordListTemplateColumnSettings.Columns.Add("Notes_Settings")
        dtPasswordListTemplateColumnSettings.Columns.Add("GenericField1_Settings")
        dtPasswordListTemplateColumnSettings.Columns.Add("GenericField2_Settings")
        dtPasswordListTemplateColumnSettings.Columns.Add("GenericField3_Settings")
        dtPasswordListTemplateColumnSettings.Columns.Add("GenericField4_Settings")
        dtPasswordListTemplateColumnSettings.Columns.Add("GenericField5_Settings")
        dtPasswordListTemplateColumnSettings.Columns.Add("GenericField6_Settings")
        dtPasswordListTemplateColumnSettings.Columns.Add("GenericField7_Settings")
        dtPasswordListTemplateColumnSettings.Columns.Add("GenericField8_Settings")
        dtPasswordListTemplateColumnSettings.Columns.Add("GenericField9_Settings")
        dtPasswordListTemplateColumnSettings.Columns.Add("GenericField10_Settings")

        Using objConnection As New System.Data.OleDb.OleDbConnection("Provider=SQLOLEDB;" + strDBConnectionString)
            objConnection.Open()

            strSQL = "SELECT * "
            strSQL = strSQL + "FROM [PasswordListColumnSettings] "
            strSQL = strSQL + "WHERE (PasswordListID = ?)"
            Dim cmdPasswordListTemplateColumnSettings As New System.Data.OleDb.OleDbCommand(strSQL, objConnection)
            cmdPasswordListTemplateColumnSettings.Parameters.AddWithValue("PasswordListID", PasswordListID)
            Dim drPasswordListTemplateColumnSettings As System.Data.OleDb.OleDbDataReader = cmdPasswordListTemplateColumnSettings.ExecuteReader()
            If drPasswordListTemplateColumnSettings.HasRows Then
                Do While drPasswordListTemplateColumnSettings.Read
                    dtPasswordListTemplateColumnSettings.Rows.Add(drPasswordListTemplateColumnSettings("UserName_Settings"), drPasswordListTemplateColumnSettings("Description_Settings"), drPasswordListTemplateColumnSettings("AccountType_Settings"), drPasswordListTemplateColumnSettings("URL_Settings"), drPasswordListTemplateColumnSettings("Password_Settings"), drPasswordListTemplateColumnSettings("PasswordStrength_Settings"), drPasswordListTemplateColumnSettings("ExpiryDate_Settings"), drPasswordListTemplateColumnSettings("Notes_Settings"), drPasswordListTemplateColumnSettings("GenericField1_Settings"), drPasswordListTemplateColumnSettings("GenericField2_Settings"), drPasswordListTemplateColumnSettings("GenericField3_Settings"), drPasswordListTemplateColumnSettings("GenericField4_Settings"), drPasswordListTemplateColumnSettings("GenericField5_Settings"), drPasswordListTemplateColumnSettings("GenericField6_Settings"), drPasswordListTemplateColumnSettings("GenericField7_Settings"), drPasswordListTemplateColumnSettings("GenericField8_Settings"), drPasswordListTemplateColumnSettings("GenericField9_Settings"), drPasswordListTemplateColumnSettings("GenericField10_Settings"))
                Loop
            End If
            drPasswordListTemplateColumnSettings.Dispose()

        End Using

        Return dtPasswordListTemplateColumnSettings

    End Function


    ''' <summary>
    ''' Adds a user to a security group when the user is not already a member, optionally sends
    ''' access notifications, and always writes an audit entry after an insert.
    ''' </summary>
    Public Sub AddUserToSecurityGroup(ByVal SecurityGroupID As Integer, ByVal SecurityGroupName As String, ByVal UserName As String, ByVal UserID As String)
        Dim strAuditDetails As String = ""
        Dim strSQL As String = ""

        If Not QueryUserExistsInSecurityGroupsMembership(CStr(SecurityGroupID), UserID) Then   ' We only want to add the User to the Security Group if they don't already exist

            Using conn As New System.Data.OleDb.OleDbConnection("Provider=SQLOLEDB;" + strDBConnectionString)
                strSQL = "INSERT INTO [SecurityGroupsMembership] (SecurityGroupID, UserID, GUID) "
                strSQL = strSQL + "VALUES (?, ?, ?)"

                Dim iAffectedRows As Integer
                Dim Comm As New System.Data.OleDb.OleDbCommand(strSQL, conn)
                Dim NewRecordGUID As String = Guid.NewGuid.ToString()

                Comm.Parameters.AddWithValue("SecurityGroupID", SecurityGroupID)
                ' The stored UserID is cut to 100 characters, but the HMAC below uses the full
                ' UserID. For IDs longer than 100 characters, the hash input therefore differs
                ' from the stored value.
                Comm.Parameters.AddWithValue("UserID", Left(UserID, 100))
                ' The GUID column holds an HMAC of UserID followed by the group ID, so "corp\ann"
                ' in group 12 hashes "corp\ann12".
                Comm.Parameters.AddWithValue("GUID", GenerateHMACHash(UserID & CStr(SecurityGroupID)))
                conn.Open()
                iAffectedRows = Comm.ExecuteNonQuery()
                Comm.Dispose()
                conn.Dispose()
            End Using

            ' Notification emails depend on the class-level boolAccess_to_Password_List_Granted
            ' flag. The audit entry below does not.
            If boolAccess_to_Password_List_Granted Then
                SendEmailNotificationsForNewSecurityGroupAccess(SecurityGroupID, UserID)
            End If
            ' The audit message names the user, the user ID and the group; the trailing arguments
            ' are passed as zeros and an empty string.
            AddAuditing("User Account Added to Security Group", "The Passwordstate Windows Service added " & UserName & " (" & UserID & ") to the Active Directory Security Group '" & SecurityGroupName & "'.", 0, 0, "")
        End If

    End Sub

    ' This functions takes any newly added Folder Permissions, and propagates down to all children, grand-children, etc
    Private Sub SynchronizeFolderAccess(ByVal PasswordListID As Integer)
        Dim strSQL As String = ""
        Dim iAffectedRows As Integer = 0
        ' Holds the source folder's ACL entries. This one table is then handed to
        ' SynchronizeFolderAccessPermissions for each descendant.
        Dim FolderPermissionsDataTable As DataTable = New DataTable

        ' Only PasswordListID is typed Int32. The other three columns hold strings, so later
        ' comparisons are string comparisons.
        FolderPermissionsDataTable.Columns.Add("PasswordListID").DataType = GetType(System.Int32)
        FolderPermissionsDataTable.Columns.Add("Permissions")
        FolderPermissionsDataTable.Columns.Add("SecurityGroupID")
        FolderPermissionsDataTable.Columns.Add("UserID")

        Try

            '  Retrieve all the individual permissions for the specific folder we are working with
            Using conn As New System.Data.OleDb.OleDbConnection("Provider=SQLOLEDB;" + strDBConnectionString)
                conn.Open()

                strSQL = "SELECT PasswordListID, Permissions, SecurityGroupID, UserID "
                strSQL = strSQL + "FROM [PasswordListsACL] "
                strSQL = strSQL + "WHERE (PasswordListID = ?)"
                Dim cmdFolderPermissions As New System.Data.OleDb.OleDbCommand(strSQL, conn)
                cmdFolderPermissions.Parameters.AddWithValue("PasswordListID", PasswordListID)
                Dim drFolderPermissions As System.Data.OleDb.OleDbDataReader = cmdFolderPermissions.ExecuteReader()
                If drFolderPermissions.HasRows Then
                    Do While drFolderPermissions.Read
                        ' ToString turns a database null into "", so a group-only entry has UserID
                        ' "" and a user-only entry has SecurityGroupID "".
                        ' SynchronizeFolderAccessPermissions relies on this to decide which one to
                        ' write as null.
                        FolderPermissionsDataTable.Rows.Add(drFolderPermissions("PasswordListID"), drFolderPermissions("Permissions").ToString, drFolderPermissions("SecurityGroupID").ToString, drFolderPermissions("UserID").ToString)
                    Loop
                End If
                cmdFolderPermissions.Dispose()

            End Using

            '  Loop through all the Password Lists under the folder that we've added permissions to, and we'll put the permissions across to every password list
            Using conn2 As New System.Data.OleDb.OleDbConnection("Provider=SQLOLEDB;" + strDBConnectionString)
            ' A second connection keeps the reader below open on its own.
            ' SynchronizeFolderAccessPermissions opens new connections for its reads and inserts
            ' during each row.
            conn2.Open()

            ' The anchor row is the given list. Each recursive step adds the TreeViewState rows
            ' whose ParentListID equals the previous row's PasswordListID. The rows kept are
            ' folders whose ManualFolderPermissions and PropagatePermissions are both 0 or both 1.
            ' The starting list qualifies when it meets that filter. DISTINCT removes repeats. The
            ' leading semicolon keeps the WITH from being read as part of a preceding statement.
            strSQL = ";WITH cteTreeViewState(PasswordListID, ParentListID, PasswordList, Folder, ManualFolderPermissions, PropagatePermissions) " & _
                    "AS " & _
                    "( " & _
                    "SELECT TreeViewState.PasswordListID, TreeViewState.ParentListID, PasswordLists.PasswordList, PasswordLists.Folder, PasswordLists.ManualFolderPermissions, PasswordLists.PropagatePermissions FROM [TreeViewState] INNER JOIN [PasswordLists] ON PasswordLists.PasswordListID = TreeViewState.PasswordListID WHERE (TreeViewState.PasswordListID = ?) " & _
                    "UNION ALL " & _
                    "SELECT a.PasswordListID, a.ParentListID, PasswordLists.PasswordList, PasswordLists.Folder, PasswordLists.ManualFolderPermissions, PasswordLists.PropagatePermissions FROM [TreeViewState] AS a INNER JOIN [cteTreeViewState] AS T ON a.ParentListID = T.PasswordListID INNER JOIN [PasswordLists] ON PasswordLists.PasswordListID = a.PasswordListID " & _
                    ") " & _
                    "SELECT DISTINCT PasswordListID, ParentListID, PasswordList FROM [cteTreeViewState] " & _
                    "WHERE (Folder = 1) AND ((ManualFolderPermissions = 0 AND PropagatePermissions = 0) Or (ManualFolderPermissions = 1 AND PropagatePermissions = 1)) " & _
                    "OPTION (MAXRECURSION 0);"
            Dim cmd As New OleDbCommand(strSQL, conn2)
            ' A CommandTimeout of 0 means the command waits without limit. Together with
            ' MAXRECURSION 0, deep trees are walked in full instead of failing partway.
            cmd.CommandTimeout = 0
            cmd.Parameters.AddWithValue("PasswordListID", PasswordListID)
            Using reader As OleDbDataReader = cmd.ExecuteReader()
            If reader.HasRows Then
                Do While reader.Read
                    ' Each qualifying folder gets the same source ACL table. If the starting
                    ' folder itself is returned, all its entries already exist, so nothing is
                    ' inserted for it.
                    SynchronizeFolderAccessPermissions(CInt(reader.Item("PasswordListID")), FolderPermissionsDataTable)
                Loop

            End If
            reader.Dispose()
            End Using
            cmd.Dispose()
            conn2.Dispose()
            End Using


            FolderPermissionsDataTable.Dispose()

        Catch ex As Exception
            ' Errors are written to the event log and not rethrown, so callers cannot tell whether
            ' the walk finished. Folders already handled keep their inserted entries.
            EventLog.WriteEntry("An error has occurred executing the call 'SynchronizeFolderAccess' - " & ex.Message & "&stacktrace=" & ex.StackTrace, EventLogEntryType.Error)
        End Try

    End Sub


    ''' <summary>
    ''' Copies into one target list every entry of the source ACL table that the target's
    ''' PasswordListsACL rows lack. Existing target entries are never changed or removed.
    ''' </summary>
    Private Sub SynchronizeFolderAccessPermissions(ByVal PasswordListID As Integer, ByVal PasswordListPermissionsDataTable As DataTable)
        Dim strSQL As String = ""
        Dim iAffectedRows As Integer = 0
        Dim PasswordListReadNewPermission As Boolean = False
        Dim SecurityGroupHasNewPermission As Integer = 0
        Dim PasswordListID_New As String = ""
        Dim Permissions_New As String = ""
        Dim SecurityGroupID_New As String = ""
        Dim UserID_New As String = ""
        Dim Password_Folder As String = ""

        Try
            '  Retrieve all the individual permissions for the Password List we are working with
            Dim PasswordListPermissionsForFolder As DataTable = New DataTable
            ' The target's ACL is loaded into memory once, before the loop. Rows inserted below
            ' are not added to it, so checks in the loop always compare against the state before
            ' any inserts.
            PasswordListPermissionsForFolder.Columns.Add("PasswordListID")
            PasswordListPermissionsForFolder.Columns.Add("Permissions")
            PasswordListPermissionsForFolder.Columns.Add("SecurityGroupID")
            PasswordListPermissionsForFolder.Columns.Add("UserID")

            Using conn As New System.Data.OleDb.OleDbConnection("Provider=SQLOLEDB;" + strDBConnectionString)
                conn.Open()

                strSQL = "SELECT PasswordListID, Permissions, SecurityGroupID, UserID, MobileAccess "
                strSQL = strSQL + "FROM [PasswordListsACL] "
                strSQL = strSQL + "WHERE (PasswordListID = ?)"
                Dim cmdPasswordListPermissions As New System.Data.OleDb.OleDbCommand(strSQL, conn)
                cmdPasswordListPermissions.Parameters.AddWithValue("PasswordListID", PasswordListID)
                Dim drPasswordListPermissions As System.Data.OleDb.OleDbDataReader = cmdPasswordListPermissions.ExecuteReader()
                If drPasswordListPermissions.HasRows Then
                    Do While drPasswordListPermissions.Read
                        PasswordListPermissionsForFolder.Rows.Add(drPasswordListPermissions("PasswordListID"), drPasswordListPermissions("Permissions").ToString, drPasswordListPermissions("SecurityGroupID").ToString, drPasswordListPermissions("UserID").ToString)
                    Loop
                End If
                cmdPasswordListPermissions.Dispose()

            End Using

            ' We now have two datasets we can iterate and compare

            '  Loop through the folder to determine if it contains any new permissions
            For Each row As DataRow In PasswordListPermissionsDataTable.Rows

                Permissions_New = row.Item("Permissions").ToString
                SecurityGroupID_New = row.Item("SecurityGroupID").ToString
                UserID_New = row.Item("UserID").ToString

                ' Only the Permissions, SecurityGroupID and UserID strings are compared. The same
                ' principal with a different Permissions value counts as missing, so a second
                ' entry is inserted alongside the existing one.
                Dim PermissionsExist As String = PermissionsExistForFolder(PasswordListPermissionsForFolder, row.Item("Permissions").ToString, row.Item("SecurityGroupID").ToString, row.Item("UserID").ToString)

                ' PermissionsExistForFolder returns its answer as the text "True" or "False", so
                ' the check compares against the string.
                If PermissionsExist = "False" Then

                    ' We need to add the permissions
                    Using conn2 As New System.Data.OleDb.OleDbConnection("Provider=SQLOLEDB;" + strDBConnectionString)

                    strSQL = "INSERT INTO [PasswordListsACL] (Permissions, MobileAccess, SecurityGroupID, UserID, PasswordListID, GUID) "
                    strSQL = strSQL + "VALUES (?, ?, ?, ?, ?, ?)"
                    Dim cmd As New OleDbCommand(strSQL, conn2)
                    cmd.Parameters.AddWithValue("Permissions", row.Item("Permissions").ToString)
                    ' New entries take the class-level mobile access default, not the source
                    ' entry's MobileAccess value.
                    cmd.Parameters.AddWithValue("MobileAccess", boolMobileAccessPermissionsDefault)
                    ' An empty string, which came from a database null in the source, is written
                    ' back as DBNull for both SecurityGroupID and UserID.
                    If row.Item("SecurityGroupID").ToString = "" Then
                        cmd.Parameters.AddWithValue("SecurityGroupID", DBNull.Value)
                    Else
                        cmd.Parameters.AddWithValue("SecurityGroupID", row.Item("SecurityGroupID").ToString)
                    End If
                    If row.Item("UserID").ToString = "" Then
                        cmd.Parameters.AddWithValue("UserID", DBNull.Value)
                    Else
                        cmd.Parameters.AddWithValue("UserID", Left(row.Item("UserID").ToString, 100))
                    End If
                    cmd.Parameters.AddWithValue("PasswordListID", PasswordListID)
                    ' The HMAC principal is the UserID when one is present and the SecurityGroupID
                    ' otherwise, followed by the list ID, Permissions, the literal "False" and the
                    ' mobile default. For example, group "4", list 9, Permissions "M" and a False
                    ' default hash "49MFalseFalse".
                    If row.Item("UserID").ToString = "" Then
                        cmd.Parameters.AddWithValue("GUID", GenerateHMACHash(row.Item("SecurityGroupID").ToString() & PasswordListID & row.Item("Permissions").ToString & "False" & boolMobileAccessPermissionsDefault))
                    Else
                        cmd.Parameters.AddWithValue("GUID", GenerateHMACHash(row.Item("UserID").ToString() & PasswordListID & row.Item("Permissions").ToString & "False" & boolMobileAccessPermissionsDefault))
                    End If
                    conn2.Open()
                    iAffectedRows = cmd.ExecuteNonQuery()
                    conn2.Close()

                    cmd.Dispose()
                    conn2.Dispose()
                    End Using

                End If
            Next

            ' We have data sets within datasets, so lets just dispose thoroughly.
            PasswordListPermissionsForFolder.Dispose()
            PasswordListPermissionsDataTable.Dispose()

        Catch ex As Exception
            ' An error here stops the remaining entries for this list, keeps those already
            ' inserted, and is only logged, so the caller goes on to the next folder.
            EventLog.WriteEntry("An error has occurred executing the call 'SynchronizeFolderAccessPermissions' - " & ex.Message & "&stacktrace=" & ex.StackTrace, EventLogEntryType.Error)
        End Try

    End Sub


    ''' <summary>
    ''' Reports whether the table holds a row whose UserID, SecurityGroupID and Permissions strings
    ''' all equal the given values. It returns CStr of a Boolean, so the result is "True" or
    ''' "False".
    ''' </summary>
    Public Function PermissionsExistForFolder(ByVal FolderPermissionsDataTable As DataTable, ByVal Permissions As String, ByVal SecurityGroupID As String, ByVal UserID As String) As String
        Dim strSQL As String = ""
        Dim iAffectedRows As Integer = 0
        Dim boolPermissionsExist As Boolean = False
        Dim PasswordListID_New As String = ""
        Dim Permissions_New As String = ""

        Try

            For Each row As DataRow In FolderPermissionsDataTable.Rows

                ' Once a match is found the flag stays True. The remaining rows are still visited
                ' but cannot change the result, and an empty table yields "False".
                If Not boolPermissionsExist And row.Item("UserID").ToString = UserID And row.Item("SecurityGroupID").ToString = SecurityGroupID And row.Item("Permissions").ToString = Permissions Then
                    boolPermissionsExist = True
                End If

            Next
            FolderPermissionsDataTable = Nothing

        Catch ex As Exception
            EventLog.WriteEntry("An error has occurred executing the call 'PermissionsExistForFolder' - " & ex.Message & "&stacktrace=" & ex.StackTrace, EventLogEntryType.Error)
        End Try

        ' If an exception was logged, this returns the result reached so far, which is "False"
        ' when no match had been found. The caller then treats the entry as missing and inserts
        ' it.
        Return CStr(boolPermissionsExist)

    End Function

End Class
