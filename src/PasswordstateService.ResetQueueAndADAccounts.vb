' Queues password resets for accounts and carries out the Active Directory side of a reset, as
' part of the Windows service class. QueueNewResetTask does four things in order: it counts the
' account's reset-task dependencies, loads the privileged account's credentials, encrypts the
' secrets into one ResetTasksQueue row and then writes an audit entry. CheckADAccountExists finds
' the user with the privileged credentials and checks whether it is disabled or locked. When
' asked, it calls ValidatePasswordsInSync, which tests a password by binding to the domain as the
' account itself. SynchronizeAccount sets a new password through the privileged account, and
' UpdateSystemSettingsAndPrivilegedAccountsPasswords writes that password back where the service
' keeps its own copy, then reloads the settings. Each database call opens its own OleDb connection
' built from strDBConnectionString and binds positional ? parameters.
Imports System.Security.Cryptography.X509Certificates
Imports System.Web.Script.Serialization
Imports System.Security.Cryptography
Imports Moserware.SecretSplitter
Imports System.DirectoryServices.ActiveDirectory
Imports System.DirectoryServices.AccountManagement
Imports System.Data.OleDb
Imports System.Management.Automation
Imports System.DirectoryServices
Imports Newtonsoft.Json
Imports System.IO.Compression
Imports System.Net.Mail
Imports System.Net.Mime
Imports System.IO

Partial Public Class PasswordstateService
    Inherits System.ServiceProcess.ServiceBase

#Region "Declarations"

#End Region

#Region "Password Reset Functions"

    ''' <summary>
    ''' Writes one row to ResetTasksQueue for the given account and audits it. Any exception is
    ''' written to the event log and swallowed, so a caller cannot tell whether the row was stored.
    ''' All account fields arrive already resolved; only the dependency count and the privileged
    ''' account's credentials are looked up here, by PasswordID and PrivilegedAccountID.
    ''' </summary>
    Public Sub QueueNewResetTask(ByVal PasswordID As String, ByVal Title As String, ByVal UserName As String, ByVal Description As String, ByVal ExpiryDate As Object, ByVal URL As String, ByVal Password As String, ByVal OldPassword As String, ByVal GenericField1 As Object, ByVal GenericField2 As Object, ByVal GenericField3 As Object, ByVal GenericField4 As Object, ByVal GenericField5 As Object, ByVal GenericField6 As Object, ByVal GenericField7 As Object, ByVal GenericField8 As Object, ByVal GenericField9 As Object, ByVal GenericField10 As Object, ByVal AccountTypeID As String, ByVal AccountType As String, ByVal Notes As String, ByVal PasswordListID As String, ByVal PasswordList As String, ByVal TreePath As String, ByVal ADAccount As Boolean, ByVal ADDomainNetBIOS As String, ByVal FQDN As String, ByVal ADDomainLDAP As String, ByVal ScheduledReset As Boolean, ByVal ScriptID As String, ByVal PrivilegedAccountID As String, ByVal HostID As String, ByVal HostName As String, ByVal HostType As String, ByVal OperatingSystem As String, ByVal SQLInstanceName As String, ByVal DatabasePortNumber As String, ByVal RemoteConnectionPortNumber As String, ByVal DelayPasswordResetTasks As String, ByVal InitiatedBy As String)

        Dim AuditDetails As String = ""
        Dim strSQL As String = ""
        Dim intReturnCode As Integer = 0
        Dim PrivilegedAccountUserName As String = ""
        Dim PrivilegedAccountPassword As String = ""
        Dim KeyType As String = ""
        Dim PassPhrase As String = ""
        Dim PrivateKey As String = ""
        Dim intDependencies As Integer = 0
        ' Starts True, so an account whose type text is Active Directory is always queued; only
        ' other account types can be turned away by the checks below.
        Dim QueueItem As Boolean = True

        Try
            ' To handle custom scripts/plugins
            If AccountType.ToString().ToLower() <> "active directory" Then
                ' A non-AD reset needs both a host and a script. A HostID or ScriptID of "0" or ""
                ' drops the item silently, with no audit entry and no event log message.
                If HostID.ToString() = "0" Or HostID.ToString() = "" Then
                    QueueItem = False
                End If
                If ScriptID.ToString() = "0" Or ScriptID.ToString() = "" Then
                    QueueItem = False
                End If
            End If

            If QueueItem Then

                ' Count the dependencies on the account, which are stored with the queued item
                Using objConnection As New System.Data.OleDb.OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
                    objConnection.Open()

                    ' Working out how many dependencies there are
                    strSQL = "SELECT COUNT(*) AS Dependencies "
                    strSQL += "FROM [ResetTasks] "
                    strSQL += "WHERE (PasswordID = ?)"

                    Dim objCommand As New System.Data.OleDb.OleDbCommand(strSQL, objConnection)
                    objCommand.Parameters.AddWithValue("PasswordID", PasswordID)

                    Dim objDataReader As System.Data.OleDb.OleDbDataReader = objCommand.ExecuteReader()

                    If objDataReader.HasRows Then
                        ' COUNT(*) returns exactly one row, so this loop runs once.
                        While objDataReader.Read()
                            intDependencies = CInt(objDataReader("Dependencies"))
                        End While
                    End If
                    objDataReader.Dispose()
                End Using

                Dim dtPrivilegedAccountCredential As New DataTable
                ' The third argument is passed as True. If several rows come back, the last row's
                ' values are kept. If none come back, the five values stay empty and are stored
                ' below as NULL or as empty text.
                dtPrivilegedAccountCredential = QueryPrivilegedAccount(PrivilegedAccountID, "", True)
                For Each CredentialRow As DataRow In dtPrivilegedAccountCredential.Rows
                    PrivilegedAccountUserName = CredentialRow("UserName").ToString
                    PrivilegedAccountPassword = CredentialRow("Password").ToString
                    KeyType = CredentialRow("KeyType").ToString
                    PassPhrase = CredentialRow("PassPhrase").ToString
                    PrivateKey = CredentialRow("PrivateKey").ToString
                Next
                dtPrivilegedAccountCredential.Dispose()

                Using objConnection As New System.Data.OleDb.OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
                    ' Inserting the records into the ResetTasksQueue table
                    strSQL = "INSERT INTO [ResetTasksQueue] (QueuedAt, PasswordID, Title, UserName, Description, ExpiryDate, URL, Password, OldPassword, GenericField1, GenericField2, GenericField3, GenericField4, GenericField5, GenericField6, GenericField7, GenericField8, GenericField9, GenericField10, "
                    strSQL += "AccountTypeID, AccountType, Notes, PasswordListID, PasswordList, TreePath, ADAccount, ADDomainNetBIOS, FQDN, ADDomainLDAP, ScheduledReset, ScriptID, PrivilegedAccountUserName, PrivilegedAccountPassword, KeyType, PassPhrase, PrivateKey, HostID, HostName, HostType, OperatingSystem, SQLInstanceName, DatabasePortNumber, RemoteConnectionPortNumber, DelayPasswordResetTasks, Dependencies) "
                    strSQL += "VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?)"

                    Dim objCommand As New System.Data.OleDb.OleDbCommand(strSQL, objConnection)
                    ' Now() is the server's local time, not UTC.
                    objCommand.Parameters.AddWithValue("QueuedAt", Now())
                    objCommand.Parameters.AddWithValue("PasswordID", PasswordID)
                    objCommand.Parameters.AddWithValue("Title", Title)
                    objCommand.Parameters.AddWithValue("UserName", UserName)
                    objCommand.Parameters.AddWithValue("Description", Description)
                    ' An explicit DBNull expiry is bound as NULL; any other value is passed
                    ' through for the database to convert.
                    If ExpiryDate Is DBNull.Value Then
                        objCommand.Parameters.AddWithValue("ExpiryDate", DBNull.Value)
                    Else
                        objCommand.Parameters.AddWithValue("ExpiryDate", ExpiryDate)
                    End If
                    objCommand.Parameters.AddWithValue("URL", URL)
                    ' The plaintext is prefixed with the PasswordID and a '¿' separator, for
                    ' example "42¿secret" for PasswordID 42. Password and OldPassword are bound as
                    ' the byte arrays returned by AES_Encrypt. The generic fields below use the
                    ' same prefix but are stored as hex text from ToHexString.
                    objCommand.Parameters.AddWithValue("Password", AES_Encrypt(PasswordID & "¿" & Password))
                    objCommand.Parameters.AddWithValue("OldPassword", AES_Encrypt(PasswordID & "¿" & OldPassword))

                    ' A generic field that is Nothing is stored as NULL. Any other value,
                    ' including an empty string, is prefixed, encrypted and hex-encoded before
                    ' binding.
                    If GenericField1 Is Nothing Then
                        objCommand.Parameters.AddWithValue("GenericField1", DBNull.Value)
                    Else
                        Dim NewPW As Byte() = AES_Encrypt(PasswordID & "¿" & GenericField1)
                        Dim PasswordAsString As String = ToHexString(NewPW)
                        objCommand.Parameters.AddWithValue("GenericField1", PasswordAsString)
                    End If
                    If GenericField2 Is Nothing Then
                        objCommand.Parameters.AddWithValue("GenericField2", DBNull.Value)
                    Else
                        Dim NewPW As Byte() = AES_Encrypt(PasswordID & "¿" & GenericField2)
                        Dim PasswordAsString As String = ToHexString(NewPW)
                        objCommand.Parameters.AddWithValue("GenericField2", PasswordAsString)
                    End If
                    If GenericField3 Is Nothing Then
                        objCommand.Parameters.AddWithValue("GenericField3", DBNull.Value)
                    Else
                        Dim NewPW As Byte() = AES_Encrypt(PasswordID & "¿" & GenericField3)
                        Dim PasswordAsString As String = ToHexString(NewPW)
                        objCommand.Parameters.AddWithValue("GenericField3", PasswordAsString)
                    End If
                    If GenericField4 Is Nothing Then
                        objCommand.Parameters.AddWithValue("GenericField4", DBNull.Value)
                    Else
                        Dim NewPW As Byte() = AES_Encrypt(PasswordID & "¿" & GenericField4)
                        Dim PasswordAsString As String = ToHexString(NewPW)
                        objCommand.Parameters.AddWithValue("GenericField4", PasswordAsString)
                    End If
                    If GenericField5 Is Nothing Then
                        objCommand.Parameters.AddWithValue("GenericField5", DBNull.Value)
                    Else
                        Dim NewPW As Byte() = AES_Encrypt(PasswordID & "¿" & GenericField5)
                        Dim PasswordAsString As String = ToHexString(NewPW)
                        objCommand.Parameters.AddWithValue("GenericField5", PasswordAsString)
                    End If
                    If GenericField6 Is Nothing Then
                        objCommand.Parameters.AddWithValue("GenericField6", DBNull.Value)
                    Else
                        Dim NewPW As Byte() = AES_Encrypt(PasswordID & "¿" & GenericField6)
                        Dim PasswordAsString As String = ToHexString(NewPW)
                        objCommand.Parameters.AddWithValue("GenericField6", PasswordAsString)
                    End If
                    If GenericField7 Is Nothing Then
                        objCommand.Parameters.AddWithValue("GenericField7", DBNull.Value)
                    Else
                        Dim NewPW As Byte() = AES_Encrypt(PasswordID & "¿" & GenericField7)
                        Dim PasswordAsString As String = ToHexString(NewPW)
                        objCommand.Parameters.AddWithValue("GenericField7", PasswordAsString)
                    End If
                    If GenericField8 Is Nothing Then
                        objCommand.Parameters.AddWithValue("GenericField8", DBNull.Value)
                    Else
                        Dim NewPW As Byte() = AES_Encrypt(PasswordID & "¿" & GenericField8)
                        Dim PasswordAsString As String = ToHexString(NewPW)
                        objCommand.Parameters.AddWithValue("GenericField8", PasswordAsString)
                    End If
                    If GenericField9 Is Nothing Then
                        objCommand.Parameters.AddWithValue("GenericField9", DBNull.Value)
                    Else
                        Dim NewPW As Byte() = AES_Encrypt(PasswordID & "¿" & GenericField9)
                        Dim PasswordAsString As String = ToHexString(NewPW)
                        objCommand.Parameters.AddWithValue("GenericField9", PasswordAsString)
                    End If
                    If GenericField10 Is Nothing Then
                        objCommand.Parameters.AddWithValue("GenericField10", DBNull.Value)
                    Else
                        Dim NewPW As Byte() = AES_Encrypt(PasswordID & "¿" & GenericField10)
                        Dim PasswordAsString As String = ToHexString(NewPW)
                        objCommand.Parameters.AddWithValue("GenericField10", PasswordAsString)
                    End If
                    objCommand.Parameters.AddWithValue("AccountTypeID", AccountTypeID)
                    objCommand.Parameters.AddWithValue("AccountType", AccountType)
                    objCommand.Parameters.AddWithValue("Notes", Notes)
                    objCommand.Parameters.AddWithValue("PasswordListID", PasswordListID)
                    objCommand.Parameters.AddWithValue("PasswordList", PasswordList)
                    objCommand.Parameters.AddWithValue("TreePath", TreePath)
                    objCommand.Parameters.AddWithValue("ADAccount", ADAccount)
                    objCommand.Parameters.AddWithValue("ADDomainNetBIOS", ADDomainNetBIOS)
                    objCommand.Parameters.AddWithValue("FQDN", FQDN)
                    objCommand.Parameters.AddWithValue("ADDomainLDAP", ADDomainLDAP)

                    objCommand.Parameters.AddWithValue("ScheduledReset", ScheduledReset)
                    ' AD accounts are reset without a script, so ScriptID is forced to "0"; for
                    ' other accounts an empty ScriptID also becomes "0".
                    If ADAccount = True Then
                        objCommand.Parameters.AddWithValue("ScriptID", "0")
                    Else
                        If ScriptID = "" Then
                            objCommand.Parameters.AddWithValue("ScriptID", "0")
                        Else
                            objCommand.Parameters.AddWithValue("ScriptID", ScriptID)
                        End If
                    End If
                    ' The privileged account's secrets are encrypted without the PasswordID
                    ' prefix. An empty password, passphrase or private key is stored as NULL
                    ' instead of being encrypted, while an empty user name or key type is stored
                    ' as empty text.
                    objCommand.Parameters.AddWithValue("PrivilegedAccountUserName", PrivilegedAccountUserName)
                    If PrivilegedAccountPassword <> "" Then
                        objCommand.Parameters.AddWithValue("PrivilegedAccountPassword", AES_Encrypt(PrivilegedAccountPassword))
                    Else
                        objCommand.Parameters.AddWithValue("PrivilegedAccountPassword", DBNull.Value)
                    End If
                    objCommand.Parameters.AddWithValue("KeyType", KeyType)
                    If PassPhrase <> "" Then
                        objCommand.Parameters.AddWithValue("PassPhrase", AES_Encrypt(PassPhrase))
                    Else
                        objCommand.Parameters.AddWithValue("PassPhrase", DBNull.Value)
                    End If
                    If PrivateKey <> "" Then
                        objCommand.Parameters.AddWithValue("PrivateKey", AES_Encrypt(PrivateKey))
                    Else
                        objCommand.Parameters.AddWithValue("PrivateKey", DBNull.Value)
                    End If

                    'Always want an empty "0" value for this field
                    If ADAccount = True Then
                        ' For AD accounts the host columns do not apply, so HostID is "0" and the
                        ' other host fields are NULL whatever was passed in.
                        objCommand.Parameters.AddWithValue("HostID", "0")
                        objCommand.Parameters.AddWithValue("HostName", DBNull.Value)
                        objCommand.Parameters.AddWithValue("HostType", DBNull.Value)
                        objCommand.Parameters.AddWithValue("OperatingSystem", DBNull.Value)
                        objCommand.Parameters.AddWithValue("SQLInstanceName", DBNull.Value)
                        objCommand.Parameters.AddWithValue("DatabasePortNumber", DBNull.Value)
                        objCommand.Parameters.AddWithValue("RemoteConnectionPortNumber", DBNull.Value)
                    Else
                        objCommand.Parameters.AddWithValue("HostID", HostID)
                        objCommand.Parameters.AddWithValue("HostName", HostName)
                        objCommand.Parameters.AddWithValue("HostType", HostType)
                        objCommand.Parameters.AddWithValue("OperatingSystem", OperatingSystem)
                        objCommand.Parameters.AddWithValue("SQLInstanceName", SQLInstanceName)
                        ' An empty database port is stored as NULL, while the remote connection
                        ' port is stored as given, even when empty.
                        If DatabasePortNumber <> "" Then
                            objCommand.Parameters.AddWithValue("DatabasePortNumber", DatabasePortNumber)
                        Else
                            objCommand.Parameters.AddWithValue("DatabasePortNumber", DBNull.Value)
                        End If
                        objCommand.Parameters.AddWithValue("RemoteConnectionPortNumber", RemoteConnectionPortNumber)
                    End If

                    objCommand.Parameters.AddWithValue("DelayPasswordResetTasks", DelayPasswordResetTasks)
                    objCommand.Parameters.AddWithValue("Dependencies", intDependencies)

                    ' The connection opens only after every parameter is bound, so an exception
                    ' while preparing values never reaches the database.
                    objConnection.Open()
                    intReturnCode = objCommand.ExecuteNonQuery()
                    objConnection.Close()
                    objCommand.Dispose()
                End Using

                Dim strDetails As String = ""
                Dim strDetails2 As String = ""
                Dim strTreePath As String = ""

                ' Builds the list's display path for the audit text. A root TreePath of "\" with
                ' list "Servers" gives "\Servers", while "\IT" gives "\IT\Servers", so the
                ' separator is never doubled.
                If TreePath = "\" Then
                    strTreePath = TreePath & PasswordList
                Else
                    strTreePath = TreePath & "\" & PasswordList
                End If
                ' InitiatedBy names the event that caused the reset and is used only in this audit
                ' text.
                strDetails = "The Passwordstate Windows Service added the account '" & Title & "' (Password List = " & strTreePath & ", UserName = " & UserName & ") to the Password Reset Queue, triggered by the event '" & InitiatedBy & "'. "
                If ADAccount = True Then
                    strDetails += "This account relates to an Active Directory account on the domain " & ADDomainNetBIOS & " (" & FQDN & ")."
                Else
                    strDetails += "This account relates to the Host " & HostName & "."
                End If
                ' CInt needs PasswordListID and PasswordID to hold whole numbers. A non-numeric
                ' value throws here into the Catch after the queue row has already been inserted,
                ' leaving that row without an audit entry.
                AddAuditing("Password Reset Added to Queue", strDetails, CInt(PasswordListID), CInt(PasswordID), HostID)
            End If

        Catch ex As Exception
            ' Errors go only to the Windows event log under the method's name; nothing is rethrown
            ' to the caller.
            Dim ErrorMessage As String = "The following error has occurred when executing the process QueueNewResetTask() - " & ex.Message.ToString
            EventLog.WriteEntry(ErrorMessage, EventLogEntryType.Error)
        End Try

    End Sub
    ''' <summary>
    ''' Returns the AD domain rows whose NetBIOS name matches, each with the user name of its read
    ''' privileged account. The table always has the seven columns below, so a caller with no match
    ''' gets an empty table rather than Nothing.
    ''' </summary>
    Public Function QueryADDomainByNetBIOSName(ADDomainNetBIOS As String) As DataTable

        Dim strSQL As String = ""
        Dim strConditions As String = ""
        Dim dtADDomain As New DataTable
        dtADDomain = New DataTable
        'ADDomainID, ADDomainNetBIOS, ADDomainLDAP, PAReadID 
        Dim tblColumn As DataColumn
        ' Every column is String except DefaultDomain, which is Boolean. Rows are filled by
        ' position, so this column order must match the value order in Rows.Add below.
        tblColumn = dtADDomain.Columns.Add("ADDomainID")
        tblColumn = dtADDomain.Columns.Add("ADDomainNetBIOS")
        tblColumn = dtADDomain.Columns.Add("ADDomainLDAP")
        tblColumn = dtADDomain.Columns.Add("DefaultDomain", GetType(Boolean))
        tblColumn = dtADDomain.Columns.Add("FQDN")
        tblColumn = dtADDomain.Columns.Add("PAReadID")
        tblColumn = dtADDomain.Columns.Add("PAReadUserID")

        Using objConnection As New System.Data.OleDb.OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
            Dim objCommand As New System.Data.OleDb.OleDbCommand(strSQL, objConnection)
            objConnection.Open()

            strSQL = "SELECT ADDomains.*, PA1.UserName AS PAReadUserID "
            strSQL += "FROM [ADDomains] "
            ' The INNER JOIN drops any domain whose PAReadID has no matching PrivilegedAccounts
            ' row, so such a domain is returned as not found.
            strSQL += "INNER JOIN [PrivilegedAccounts] PA1 ON PA1.PrivilegedAccountID = ADDomains.PAReadID "
            strSQL += "WHERE (ADDomains.ADDomainNetBIOS = ?) "

            objCommand = New System.Data.OleDb.OleDbCommand(strSQL, objConnection)
            objCommand.Parameters.AddWithValue("ADDomainNetBIOS", ADDomainNetBIOS)

            Dim objDataReader As System.Data.OleDb.OleDbDataReader = objCommand.ExecuteReader()
            If objDataReader.HasRows Then
                While objDataReader.Read()
                    ' ADDomains.* supplies the domain columns and the join supplies PAReadUserID;
                    ' a NULL from the database is stored as DBNull in the row.
                    dtADDomain.Rows.Add(New Object() {objDataReader("ADDomainID"), objDataReader("ADDomainNetBIOS"), objDataReader("ADDomainLDAP"), objDataReader("DefaultDomain"), objDataReader("FQDN"), objDataReader("PAReadID"), objDataReader("PAReadUserID")})
                End While
            End If
        End Using

        Return dtADDomain

    End Function
    ''' <summary>
    ''' Same lookup, join and result shape as QueryADDomainByNetBIOSName, but matched on the fully
    ''' qualified domain name; whether that match ignores case is left to the database's comparison
    ''' rules.
    ''' </summary>
    Public Function QueryADDomainByFQDN(FQDN As String) As DataTable

        Dim strSQL As String = ""
        Dim strConditions As String = ""
        Dim dtADDomain As New DataTable
        dtADDomain = New DataTable
        'ADDomainID, ADDomainNetBIOS, ADDomainLDAP, PAReadID 
        Dim tblColumn As DataColumn
        tblColumn = dtADDomain.Columns.Add("ADDomainID")
        tblColumn = dtADDomain.Columns.Add("ADDomainNetBIOS")
        tblColumn = dtADDomain.Columns.Add("ADDomainLDAP")
        tblColumn = dtADDomain.Columns.Add("DefaultDomain", GetType(Boolean))
        tblColumn = dtADDomain.Columns.Add("FQDN")
        tblColumn = dtADDomain.Columns.Add("PAReadID")
        tblColumn = dtADDomain.Columns.Add("PAReadUserID")

        Using objConnection As New System.Data.OleDb.OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
            Dim objCommand As New System.Data.OleDb.OleDbCommand(strSQL, objConnection)
            objConnection.Open()

            strSQL = "SELECT ADDomains.*, PA1.UserName AS PAReadUserID "
            strSQL += "FROM [ADDomains] "
            strSQL += "INNER JOIN [PrivilegedAccounts] PA1 ON PA1.PrivilegedAccountID = ADDomains.PAReadID "
            strSQL += "WHERE (ADDomains.FQDN = ?) "

            objCommand = New System.Data.OleDb.OleDbCommand(strSQL, objConnection)
            objCommand.Parameters.AddWithValue("FQDN", FQDN)

            Dim objDataReader As System.Data.OleDb.OleDbDataReader = objCommand.ExecuteReader()
            If objDataReader.HasRows Then
                While objDataReader.Read()
                    dtADDomain.Rows.Add(New Object() {objDataReader("ADDomainID"), objDataReader("ADDomainNetBIOS"), objDataReader("ADDomainLDAP"), objDataReader("DefaultDomain"), objDataReader("FQDN"), objDataReader("PAReadID"), objDataReader("PAReadUserID")})
                End While
            End If
        End Using

        Return dtADDomain

    End Function
    ''' <summary>
    ''' Returns the string "True" when the account exists, is enabled, is not locked and, if asked,
    ''' its password binds. Otherwise it returns a readable reason or an exception message, so
    ''' callers must compare the result with "True". The search and the lock check use the
    ''' privileged credentials; only the password test uses the account's own.
    ''' </summary>
    Public Function CheckADAccountExists(ByVal FQDN As String, ByVal ADDomainLDAP As String, ByVal UserName As String, ByVal Password As String, ByVal PrivilegedAccountUserName As String, ByVal PrivilegedAccountPassword As String, ByVal ValidateCurrentPassword As Boolean) As String

        Dim ReturnCode As String = "True"
        Dim DirectoryEntryUserName As String = ""

        Try

            If UserName.Contains("\") Then
                Dim arrUserName() As String = UserName.Split("\"c)
                DirectoryEntryUserName = arrUserName(1)
            End If
            If UserName.Contains("@") Then
                Dim arrUserName() As String = UserName.Split("@"c)
                DirectoryEntryUserName = arrUserName(0)
            End If

            Using root As New DirectoryEntry("LDAP://" & FQDN, PrivilegedAccountUserName, PrivilegedAccountPassword, AuthenticationTypes.Secure)
                Using ds As New DirectorySearcher(root)
                    ' The down-level form is searched by sAMAccountName using the short name,
                    ' while the UPN form is searched with the full UserName. Values are escaped so
                    ' that characters such as * or ( cannot change the filter's structure.
                    If UserName.Contains("\") Then
                        ds.Filter = "(&(objectClass=user) (SAMAccountName=" & EscapeLdapFilterValue(DirectoryEntryUserName) & "))"
                    End If
                    If UserName.Contains("@") Then
                        ds.Filter = "(&(objectClass=user) (userPrincipalName=" & EscapeLdapFilterValue(UserName) & "))"
                    End If
                    Dim results As SearchResult = ds.FindOne()

                    ' No match returns a message rather than throwing.
                    If results Is Nothing Then
                        ReturnCode = "Account cannot be found"
                    Else
                        Dim uent As DirectoryEntry = results.GetDirectoryEntry()
                        ' Value 2 is the AD account-disabled bit of userAccountControl. For
                        ' example, 514 (512 + 2) counts as disabled and 512 does not.
                        Dim Status As Integer = CInt(uent.Properties("userAccountControl").Value)
                        If Convert.ToBoolean(Status And 2) = False Then     ' not disabled
                            ' When lockoutTime is present, the lock state is asked of
                            ' AccountManagement rather than read from the raw attribute. When it
                            ' is absent, the account is treated as not locked and goes straight to
                            ' the optional password check.
                            If uent.Properties.Contains("lockoutTime") Then
                                Dim ctx1 As New System.DirectoryServices.AccountManagement.PrincipalContext(ContextType.Domain, FQDN, PrivilegedAccountUserName, PrivilegedAccountPassword)
                                Dim oUserPrincipal As UserPrincipal = Nothing
                                ' The principal is looked up by the short name taken from UserName
                                ' above, through a second connection made with the same privileged
                                ' credentials.
                                oUserPrincipal = UserPrincipal.FindByIdentity(ctx1, DirectoryEntryUserName)
                                If oUserPrincipal.IsAccountLockedOut = True Then
                                    ReturnCode = "Account is locked preventing validation"
                                Else
                                    If ValidateCurrentPassword Then
                                        ' The Boolean result becomes the text "True" or "False" in
                                        ' ReturnCode. A False is then replaced by the mismatch
                                        ' message, while a True leaves the success value in place.
                                        ReturnCode = ValidatePasswordsInSync(FQDN, ADDomainLDAP, UserName, Password)
                                        If ReturnCode = False Then ReturnCode = "Password does not match"
                                    End If
                                End If

                            Else   ' cannot figure out if account is locked
                                If ValidateCurrentPassword Then
                                    ReturnCode = ValidatePasswordsInSync(FQDN, ADDomainLDAP, UserName, Password)
                                    If ReturnCode = False Then ReturnCode = "Password does not match"
                                End If
                            End If
                        Else
                            ReturnCode = "Account is disabled preventing validation"
                        End If
                    End If

                    results = Nothing

                End Using
            End Using
        Catch ex As Exception
            ' Exceptions become return text: an unreachable domain controller gets a message
            ' naming the domain, and anything else returns the raw exception message.
            If ex.Message.ToString.Contains("The server is not operational") Then
                ReturnCode = "Could not contact Domain Controller for domain " & FQDN
            Else
                ReturnCode = ex.Message.ToString
            End If
        End Try

        ' This check runs after the Try, so a rejected privileged logon is reported as a
        ' privileged account problem wherever its message surfaced.
        If ReturnCode.ToLower.Contains("the user name or password is incorrect") Then
            ReturnCode = "Password for Privileged Account for domain appears to be incorrect"
        End If

        Return ReturnCode

    End Function
    ''' <summary>
    ''' Tests whether Password is the account's current password by binding to the domain as that
    ''' account and searching for itself. A successful find returns True, and any failure returns
    ''' False with no detail, whether the cause is a wrong password, a locked account or an
    ''' unreachable server.
    ''' </summary>
    Public Function ValidatePasswordsInSync(ByVal FQDN As String, ByVal ADDomainLDAP As String, ByVal UserName As String, ByVal Password As String) As Boolean

        Dim ReturnCode As String = ""
        Dim DirectoryEntryUserName As String = ""
        Dim PasswordInSync As Boolean = False

        Try

            If UserName.Contains("\") Then
                Dim arrUserName() As String = UserName.Split("\"c)
                DirectoryEntryUserName = arrUserName(1)
            End If
            If UserName.Contains("@") Then
                Dim arrUserName() As String = UserName.Split("@"c)
                DirectoryEntryUserName = arrUserName(0)
            End If

            ' The directory binds with these credentials when FindOne first runs, so a wrong
            ' password surfaces at that call as an exception, which the Catch turns into False.
            Using root As New DirectoryEntry("LDAP://" & FQDN, UserName, Password, AuthenticationTypes.Secure)
                Dim ds As New DirectorySearcher(root)
                If UserName.Contains("\") Then
                    ds.Filter = "(SAMAccountName=" & EscapeLdapFilterValue(DirectoryEntryUserName) & ")"
                End If
                If UserName.Contains("@") Then
                    ds.Filter = "(userPrincipalName=" & EscapeLdapFilterValue(UserName) & ")"
                End If
                ' Only cn is requested because the result's content is never read; finding the
                ' entry at all is the test.
                ds.PropertiesToLoad.Add("cn")
                Dim results As SearchResult = ds.FindOne()

                If results Is Nothing Then
                    PasswordInSync = False
                Else
                    PasswordInSync = True
                End If

                results = Nothing

                ds.Dispose()
                ds = Nothing
            End Using
        Catch ex As Exception
            PasswordInSync = False
        End Try

        Return PasswordInSync

    End Function
    ''' <summary>
    ''' Sets the account's password to NewPassword through the privileged account, without needing
    ''' the old password. It returns "Success", or the exception message on any failure. UserName is
    ''' used unsplit, so it should be either a UPN or a bare sAMAccountName.
    ''' </summary>
    Public Function SynchronizeAccount(ByVal UserName As String, ByVal NewPassword As String, ByVal FQDN As String, ByVal ADDomainLDAP As String, ByVal PrivilegedAccountUserName As String, ByVal PrivilegedAccountPassword As String) As String

        Dim ReturnCode As String = "Success"

        Try

            Using directoryConnection As DirectoryEntry = New DirectoryEntry("LDAP://" & FQDN, PrivilegedAccountUserName, PrivilegedAccountPassword, AuthenticationTypes.Secure)
                Dim directorySearcher As DirectorySearcher = New DirectorySearcher(directoryConnection)
                If UserName.Contains("@") Then
                    directorySearcher.Filter = "(userPrincipalName=" & EscapeLdapFilterValue(UserName) & ")"
                Else
                    directorySearcher.Filter = "(SAMAccountName=" & EscapeLdapFilterValue(UserName) & ")"
                End If
                directorySearcher.PropertiesToLoad.Add("cn")

                Dim SearchResult As SearchResult = directorySearcher.FindOne()
                ' If nothing matches, SearchResult is Nothing and this line throws, so a missing
                ' account also comes back as exception text.
                Dim DirectoryEntry_SearchResult As DirectoryEntry = SearchResult.GetDirectoryEntry()
                DirectoryEntry_SearchResult.AuthenticationType = AuthenticationTypes.Secure

                ' The ADSI SetPassword method takes the new password as its single argument, which
                ' Invoke receives as a one-element Object array.
                Dim args(0) As Object
                args(0) = CType(NewPassword, String)

                ' Any error raised by the directory while setting the password comes back as an
                ' exception and so becomes the returned message.
                DirectoryEntry_SearchResult.Invoke("SetPassword", args)
                DirectoryEntry_SearchResult.Close()
                DirectoryEntry_SearchResult = Nothing

                SearchResult = Nothing
                directorySearcher.Dispose()
                directorySearcher = Nothing
            End Using
        Catch ex As Exception
            ReturnCode = ex.Message.ToString
        End Try

        Return ReturnCode

    End Function
    ''' <summary>
    ''' Escapes the characters that have meaning inside an LDAP filter value into backslash-hex
    ''' form. The backslash is replaced first so that the backslashes added by later replacements
    ''' are not escaped again. For example, "a*b(c)" becomes "a\2ab\28c\29", and Nothing or "" is
    ''' returned unchanged.
    ''' </summary>
    Private Shared Function EscapeLdapFilterValue(ByVal Value As String) As String
        If String.IsNullOrEmpty(Value) Then Return Value
        Return Value.Replace("\", "\5c").Replace("*", "\2a").Replace("(", "\28").Replace(")", "\29").Replace(ChrW(0), "\00")
    End Function
    ''' <summary>
    ''' After a reset, writes the new password, encrypted, to every place the service keeps its own
    ''' copy. For an AD account that matches them, that covers the drive-mapping account and the
    ''' proxy account in SystemSettings. For every account it also updates the PrivilegedAccounts
    ''' row linked to this PasswordID.
    ''' </summary>
    Private Sub UpdateSystemSettingsAndPrivilegedAccountsPasswords(ByVal PasswordID As String, ByVal UserName As String, ByVal Password As String, ByVal ADAccount As Boolean)

        Dim AuditDetails As String = ""
        Dim intReturnCode As Integer = 0
        Dim strSQL As String = ""
        Dim strDomainName As String = ""
        Dim strUserName As String = ""

        If ADAccount = True Then
            ' If this account we are resetting is the Active Directory account that is stored in the System Settings
            '  for mapping network drives to the application server and various other functions
            If UserName = MB_DomainName & "\" & MB_UserName Then
                Using objConnection As New System.Data.OleDb.OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
                    ' There is no WHERE clause, so every SystemSettings row gets the new password.
                    strSQL = "UPDATE [SystemSettings] SET MB_Password = ?"
                    Dim objCommand As New System.Data.OleDb.OleDbCommand(strSQL, objConnection)
                    objCommand.Parameters.AddWithValue("MB_Password", AES_Encrypt(Password))
                    objConnection.Open()
                    intReturnCode = objCommand.ExecuteNonQuery()
                    objConnection.Close()
                    objCommand.Dispose()
                    objConnection.Dispose()
                End Using
                ' The in-memory copy is set at once so the service uses the new password straight
                ' away; no in-memory field is set this way for the proxy account below.
                strMB_Password = Password
            End If

            ' If this account is the proxy account stored in the System Settings
            If UserName = ProxyUserName Then
                Using objConnection As New System.Data.OleDb.OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
                    strSQL = "UPDATE [SystemSettings] SET ProxyPassword = ?"
                    Dim objCommand As New System.Data.OleDb.OleDbCommand(strSQL, objConnection)
                    objCommand.Parameters.AddWithValue("ProxyPassword", AES_Encrypt(Password))
                    objConnection.Open()
                    intReturnCode = objCommand.ExecuteNonQuery()
                    objConnection.Close()
                    objCommand.Dispose()
                    objConnection.Dispose()
                End Using
            End If

        End If

        Using objConnection As New System.Data.OleDb.OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
            ' Every privileged account record linked to this PasswordID gets the new password; if
            ' none is linked, the update changes no rows.
            strSQL = "UPDATE [PrivilegedAccounts] SET Password = ? "
            strSQL += "WHERE (PasswordID = ?)"
            Dim objCommand As New System.Data.OleDb.OleDbCommand(strSQL, objConnection)
            objCommand.Parameters.AddWithValue("Password", AES_Encrypt(Password))
            objCommand.Parameters.AddWithValue("PasswordID", PasswordID)
            objConnection.Open()
            intReturnCode = objCommand.ExecuteNonQuery()
            objConnection.Close()
            objCommand.Dispose()
            objConnection.Dispose()
        End Using

        QuerySystemSettings()       ' So that we can update the string values after saving to the database just before this
    End Sub
    ''' <summary>
    ''' Returns True when at least one ACL entry for the password has AccessExpiresOnPasswordChange
    ''' set to 1 and the password row still exists, because of the inner join. With no such entry,
    ''' or on any error (which is logged to the event log), it returns False.
    ''' </summary>
    Public Function QueryAccessExpiresOnPasswordChange(PasswordID As String) As Boolean

        Dim strSQL As String = ""
        Dim intReturnCode As Integer = 0
        Dim AuditDetails As String = ""
        Dim AccessInheritedFrom As String = ""
        Dim AccessExpiresOnPasswordChange As Boolean = False

        Try

            Using objConnection As New System.Data.OleDb.OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
                objConnection.Open()

                strSQL = "SELECT PasswordsACL.PasswordID, Passwords.Title "
                strSQL += "FROM [PasswordsACL] "
                strSQL += "INNER JOIN [Passwords] ON Passwords.PasswordID = PasswordsACL.PasswordID "
                strSQL += "WHERE (PasswordsACL.PasswordID = ?) AND (PasswordsACL.AccessExpiresOnPasswordChange = 1)"

                Dim objCommand As New System.Data.OleDb.OleDbCommand(strSQL, objConnection)
                objCommand.Parameters.AddWithValue("PasswordID", PasswordID)

                Dim objDataReader As System.Data.OleDb.OleDbDataReader = objCommand.ExecuteReader()
                If objDataReader.HasRows Then
                    While objDataReader.Read()
                        ' The flag is set on the first row and only set again by any later rows,
                        ' so the number of matching entries does not matter.
                        AccessExpiresOnPasswordChange = True
                    End While
                End If

                objDataReader.Dispose()
                objCommand.Dispose()
                objConnection.Dispose()
            End Using

        Catch ex As Exception
            Dim ErrorMessage As String = "The following error has occurred when executing the process QueryAccessExpiresOnPasswordChange - " & ex.Message.ToString
            EventLog.WriteEntry(ErrorMessage, EventLogEntryType.Error)
        End Try

        Return AccessExpiresOnPasswordChange
    End Function
#End Region

End Class
