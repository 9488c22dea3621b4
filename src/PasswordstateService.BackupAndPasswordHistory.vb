' Database-backed helpers for a Windows service: one sends change notifications, one writes
' password history, several look up domains, privileged accounts and generated passwords, and one
' runs a scheduled backup. Each method opens its own OLE DB connection built from
' strDBConnectionString and runs parameterized SQL whose ? placeholders are bound strictly in the
' order the parameters are added. Most methods catch exceptions, write them to the service
' EventLog and return a default instead of rethrowing; QueryPrivilegedAccount does not catch, so
' its errors reach the caller. PeformBackup shares state through BackupStatus and BackupFileName;
' each later stage runs only while BackupStatus is still "OK".
Imports System.ComponentModel
Imports System.Data.OleDb
Imports System.IO
Imports System.ServiceProcess
Imports System.Net
Imports System.Security.AccessControl
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Configuration
Imports System.Configuration.Install
Imports System.Security.Principal
Imports System.DirectoryServices.AccountManagement
Imports System.Net.Mail
Imports System.Management.Automation
Imports System.Management.Automation.Runspaces
Imports System.Runtime.InteropServices

Partial Public Class PasswordstateService
    Inherits System.ServiceProcess.ServiceBase

#Region "Global Variables"
    ''' <summary>
    ''' Binds kernel32 CloseHandle under another name; PeformBackup's Finally uses it to release the
    ''' logon token obtained from LogonUser.
    ''' </summary>
    Private Declare Auto Function CloseTokenHandle Lib "kernel32.dll" Alias "CloseHandle" (ByVal handle As IntPtr) As Boolean
#End Region

#Region "Send Notification"
    ''' <summary>
    ''' Reads the Enabled flag for the email template Category and, only when it is true, runs two
    ''' recipient queries: one for users with access to the password list, one for users with access
    ''' to the single password. It calls QueueEmail once per row. Each query's UNION removes
    ''' duplicates only within that query, so a user found by both queries is queued twice. If no
    ''' template row matches, nothing is sent.
    ''' </summary>
    Public Sub NotifySubscribers(Category As String, PasswordListID As Integer, PasswordList As String, PasswordID As Integer, Title As String)

        Dim strSQLQuery As String = ""
        Dim boolEmailTemplateEnabled As Boolean = False

        Try
            Using dbConnection As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
                dbConnection.Open()

                ' Do not cache or buffer the email template setting, as it increases risk of emails being sent for something that has been disabled through the Admin UI.
                ' We need to check this every time, as it get's too convoluted otherwise
                strSQLQuery = "SELECT Enabled From [EmailTemplates] WHERE Category = ?"

                Dim dbCommand As New OleDbCommand(strSQLQuery, dbConnection)
                ' With OleDb the ? placeholders are matched by position, so the parameter name
                ' here is only a label.
                dbCommand.Parameters.AddWithValue("@Category", Category)

                Dim dbDataReader As OleDbDataReader = dbCommand.ExecuteReader

                ' If several template rows share the category, the last row read decides the flag;
                ' with no rows the flag stays False.
                If dbDataReader.HasRows Then
                    While dbDataReader.Read
                        ' Enabled is converted to Boolean implicitly; a NULL value throws, the
                        ' Catch logs it, and no emails are queued.
                        boolEmailTemplateEnabled = dbDataReader("Enabled")
                    End While
                End If
                dbDataReader.Dispose()
                dbCommand.Dispose()
                dbConnection.Dispose()
            End Using

            If boolEmailTemplateEnabled Then

                ' Did not cache this, I was running into a Deadlock issue here on PasswordListsACL
                Using dbConnection As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
                    dbConnection.Open()

                    ' The first half finds users who get access through a security group named in
                    ' PasswordListsACL; the second half finds users named directly in
                    ' PasswordListsACL. Both halves drop users with no email address and ACL rows
                    ' whose Permissions equal 'G'.
                    strSQLQuery = "SELECT UserAccounts.UserID, UserAccounts.FirstName, UserAccounts.Surname, UserAccounts.EmailAddress "
                    strSQLQuery += "FROM [SecurityGroupsMembership] "
                    strSQLQuery += "RIGHT OUTER JOIN [UserAccounts] ON SecurityGroupsMembership.UserID = UserAccounts.UserID "
                    strSQLQuery += "RIGHT OUTER JOIN [PasswordListsACL] ON SecurityGroupsMembership.SecurityGroupID = PasswordListsACL.SecurityGroupID "
                    strSQLQuery += "WHERE (PasswordListsACL.SecurityGroupID Is Not NULL) AND (PasswordListsACL.PasswordListID = ?) AND (UserAccounts.EmailAddress IS NOT NULL) AND (UserAccounts.EmailAddress <> '') AND (PasswordListsACL.Permissions <> 'G') "
                    strSQLQuery += "UNION "
                    strSQLQuery += "SELECT UserAccounts.UserID, UserAccounts.FirstName, UserAccounts.Surname, UserAccounts.EmailAddress "
                    strSQLQuery += "FROM [PasswordLists] INNER JOIN [PasswordListsACL] ON PasswordLists.PasswordListID = PasswordListsACL.PasswordListID INNER JOIN "
                    strSQLQuery += "[UserAccounts] ON PasswordListsACL.UserID = UserAccounts.UserID "
                    strSQLQuery += "WHERE (PasswordLists.PasswordListID = ?) AND (UserAccounts.EmailAddress IS NOT NULL) AND (UserAccounts.EmailAddress <> '') AND (PasswordListsACL.Permissions <> 'G')"

                    Dim dbCommand As New OleDbCommand(strSQLQuery, dbConnection)
                    ' Added twice because the query has two ? placeholders, one in each half of
                    ' the UNION, and both take the same list ID.
                    dbCommand.Parameters.AddWithValue("PasswordListID", PasswordListID)
                    dbCommand.Parameters.AddWithValue("PasswordListID", PasswordListID)

                    Dim dbDataReader As OleDbDataReader = dbCommand.ExecuteReader

                    If dbDataReader.HasRows Then
                        While dbDataReader.Read
                            ' For the "Password Deleted" category an empty string is passed where
                            ' the password ID otherwise goes; every other category passes
                            ' PasswordID.
                            If Category = "Password Deleted" Then
                                QueueEmail(Category, dbDataReader("UserID"), dbDataReader("EmailAddress").ToString(), dbDataReader("FirstName").ToString(), PasswordList, Title, "", "", "", "", PasswordListID, "")
                            Else
                                QueueEmail(Category, dbDataReader("UserID"), dbDataReader("EmailAddress").ToString(), dbDataReader("FirstName").ToString(), PasswordList, Title, "", "", "", "", PasswordListID, PasswordID)
                            End If
                        End While
                    End If
                    dbDataReader.Dispose()
                    dbCommand.Dispose()
                    dbConnection.Dispose()
                End Using

                ' Did not cache this, I was running into a Deadlock issue here on PasswordListsACL
                Using dbConnection As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
                    dbConnection.Open()

                    ' Same two-way lookup against PasswordsACL, group grants first and direct user
                    ' grants second. Unlike the list query, it applies no Permissions filter.
                    strSQLQuery = "SELECT UserAccounts.UserID, UserAccounts.FirstName, UserAccounts.Surname, UserAccounts.EmailAddress "
                    strSQLQuery += "FROM [SecurityGroupsMembership] "
                    strSQLQuery += "RIGHT OUTER JOIN [UserAccounts] ON SecurityGroupsMembership.UserID = UserAccounts.UserID "
                    strSQLQuery += "RIGHT OUTER JOIN [PasswordsACL] ON SecurityGroupsMembership.SecurityGroupID = PasswordsACL.SecurityGroupID "
                    strSQLQuery += "WHERE (PasswordsACL.SecurityGroupID Is Not NULL) AND (PasswordsACL.PasswordID = ?) AND (UserAccounts.EmailAddress IS NOT NULL) AND (UserAccounts.EmailAddress <> '') "
                    strSQLQuery += "UNION "
                    strSQLQuery += "SELECT UserAccounts.UserID, UserAccounts.FirstName, UserAccounts.Surname, UserAccounts.EmailAddress "
                    strSQLQuery += "FROM [UserAccounts] "
                    strSQLQuery += "INNER JOIN [PasswordsACL] ON UserAccounts.UserID = PasswordsACL.UserID "
                    strSQLQuery += "WHERE (PasswordsACL.UserID Is Not NULL) AND (PasswordsACL.PasswordID = ?) AND (UserAccounts.EmailAddress IS NOT NULL) AND (UserAccounts.EmailAddress <> '')"

                    Dim dbCommand As New OleDbCommand(strSQLQuery, dbConnection)
                    ' Two identical values again, one for each ? in the UNION.
                    dbCommand.Parameters.AddWithValue("PasswordID", PasswordID)
                    dbCommand.Parameters.AddWithValue("PasswordID", PasswordID)

                    Dim dbDataReader As OleDbDataReader = dbCommand.ExecuteReader

                    If dbDataReader.HasRows Then
                        While dbDataReader.Read
                            If Category = "Password Deleted" Then
                                QueueEmail(Category, dbDataReader("UserID"), dbDataReader("EmailAddress").ToString(), dbDataReader("FirstName").ToString(), PasswordList, Title, "", "", "", "", PasswordListID, "")
                            Else
                                QueueEmail(Category, dbDataReader("UserID"), dbDataReader("EmailAddress").ToString(), dbDataReader("FirstName").ToString(), PasswordList, Title, "", "", "", "", PasswordListID, PasswordID)
                            End If
                        End While
                    End If
                    dbDataReader.Dispose()
                    dbCommand.Dispose()
                    dbConnection.Dispose()
                End Using

            End If

        Catch ex As Exception
            ' A failure in any stage ends the method here; emails already handed to QueueEmail
            ' before the failure remain queued.
            EventLog.WriteEntry("The following error has occurred when executing the process NotifySubscribers() - " & ex.Message.ToString, EventLogEntryType.Error)
        End Try

    End Sub
#End Region


#Region "Add Password History"
    ''' <summary>
    ''' Inserts one PasswordHistory row attributed to the service account. The 24 AddWithValue calls
    ''' below must stay in the same order as the column list, because OleDb binds them to the ?
    ''' markers by position. Adding a column means adding both its name and its parameter at the
    ''' same position. Errors are logged and not rethrown, so the caller cannot tell whether the row
    ''' was written.
    ''' </summary>
    Public Sub AddPasswordHistory(Title As String, UserName As String, Description As String, GenericField1 As Object, GenericField2 As Object, GenericField3 As Object,
                                  GenericField4 As Object, GenericField5 As Object, GenericField6 As Object, GenericField7 As Object, GenericField8 As Object,
                                  GenericField9 As Object, GenericField10 As Object, AccountTypeID As Integer, Notes As String, URL As String, Password As String,
                                  ExpiryDate As Object, PasswordList As String, PasswordID As Integer)

        Dim intRecordsAffected As Integer = 0
        Dim strSQLQuery As String = ""
        Dim dbResult As Object = Nothing

        Try

            Using dbConnection As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
                strSQLQuery = "INSERT INTO [PasswordHistory] (Title, UserName, Description, GenericField1, GenericField2, GenericField3, GenericField4, GenericField5, GenericField6, "
                strSQLQuery += "GenericField7, GenericField8, GenericField9, GenericField10, AccountTypeID, Notes, URL, Password, ExpiryDate, DateChanged, PasswordList, "
                strSQLQuery += "UserID, FirstName, Surname, PasswordID) "
                strSQLQuery += "VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?)"

                Dim dbCommand As New OleDbCommand(strSQLQuery, dbConnection)
                ' Title, UserName and Description are cut to their first 255 characters; a
                ' 300-character title is stored as its first 255.
                dbCommand.Parameters.AddWithValue("Title", Left(Title, 255))
                dbCommand.Parameters.AddWithValue("UserName", Left(UserName, 255))
                dbCommand.Parameters.AddWithValue("Description", Left(Description, 255))

                ' Both DBNull and Nothing are bound as DBNull.Value, so a missing generic field is
                ' stored as SQL NULL. Any other value is bound with whatever type it already has.
                If GenericField1 Is DBNull.Value Or GenericField1 Is Nothing Then
                    dbCommand.Parameters.AddWithValue("GenericField1", DBNull.Value)
                Else
                    dbCommand.Parameters.AddWithValue("GenericField1", GenericField1)
                End If

                If GenericField2 Is DBNull.Value Or GenericField2 Is Nothing Then
                    dbCommand.Parameters.AddWithValue("GenericField2", DBNull.Value)
                Else
                    dbCommand.Parameters.AddWithValue("GenericField2", GenericField2)
                End If

                If GenericField3 Is DBNull.Value Or GenericField3 Is Nothing Then
                    dbCommand.Parameters.AddWithValue("GenericField3", DBNull.Value)
                Else
                    dbCommand.Parameters.AddWithValue("GenericField3", GenericField3)
                End If

                If GenericField4 Is DBNull.Value Or GenericField4 Is Nothing Then
                    dbCommand.Parameters.AddWithValue("GenericField4", DBNull.Value)
                Else
                    dbCommand.Parameters.AddWithValue("GenericField4", GenericField4)
                End If

                If GenericField5 Is DBNull.Value Or GenericField5 Is Nothing Then
                    dbCommand.Parameters.AddWithValue("GenericField5", DBNull.Value)
                Else
                    dbCommand.Parameters.AddWithValue("GenericField5", GenericField5)
                End If

                If GenericField6 Is DBNull.Value Or GenericField6 Is Nothing Then
                    dbCommand.Parameters.AddWithValue("GenericField6", DBNull.Value)
                Else
                    dbCommand.Parameters.AddWithValue("GenericField6", GenericField6)
                End If

                If GenericField7 Is DBNull.Value Or GenericField7 Is Nothing Then
                    dbCommand.Parameters.AddWithValue("GenericField7", DBNull.Value)
                Else
                    dbCommand.Parameters.AddWithValue("GenericField7", GenericField7)
                End If

                If GenericField8 Is DBNull.Value Or GenericField8 Is Nothing Then
                    dbCommand.Parameters.AddWithValue("GenericField8", DBNull.Value)
                Else
                    dbCommand.Parameters.AddWithValue("GenericField8", GenericField8)
                End If

                If GenericField9 Is DBNull.Value Or GenericField9 Is Nothing Then
                    dbCommand.Parameters.AddWithValue("GenericField9", DBNull.Value)
                Else
                    dbCommand.Parameters.AddWithValue("GenericField9", GenericField9)
                End If

                If GenericField10 Is DBNull.Value Or GenericField10 Is Nothing Then
                    dbCommand.Parameters.AddWithValue("GenericField10", DBNull.Value)
                Else
                    dbCommand.Parameters.AddWithValue("GenericField10", GenericField10)
                End If

                dbCommand.Parameters.AddWithValue("AccountTypeID", AccountTypeID)
                ' Notes are cut to 8000 characters and URL to 1000.
                dbCommand.Parameters.AddWithValue("Notes", Left(Notes, 8000))
                dbCommand.Parameters.AddWithValue("URL", Left(URL, 1000))
                ' The plaintext Password argument is never bound directly; only the value returned
                ' by AES_Encrypt reaches the table.
                dbCommand.Parameters.AddWithValue("Password", AES_Encrypt(Password))

                ' Only DBNull is turned into NULL here; any other ExpiryDate value is bound as
                ' given.
                If ExpiryDate Is DBNull.Value Then
                    dbCommand.Parameters.AddWithValue("ExpiryDate", DBNull.Value)
                Else
                    dbCommand.Parameters.AddWithValue("ExpiryDate", ExpiryDate)
                End If

                ' DateChanged is the service machine's local time at insert, not a value supplied
                ' by the caller.
                dbCommand.Parameters.AddWithValue("DateChanged", Now())
                dbCommand.Parameters.AddWithValue("PasswordList", PasswordList)
                ' UserID, FirstName and Surname are fixed strings, so every history row written by
                ' this method names the same service identity as the author of the change.
                dbCommand.Parameters.AddWithValue("UserID", "WindowsService")
                dbCommand.Parameters.AddWithValue("FirstName", "Windows Service")
                dbCommand.Parameters.AddWithValue("Surname", "Account")
                dbCommand.Parameters.AddWithValue("PasswordID", PasswordID)

                ' The connection opens only after every parameter is in place, so a failure while
                ' building parameters never touches the database.
                dbConnection.Open()
                intRecordsAffected = dbCommand.ExecuteNonQuery
                dbConnection.Close()
                dbCommand.Dispose()
                dbConnection.Dispose()

            End Using

        Catch ex As Exception
            EventLog.WriteEntry("The following error has occurred when executing the process AddPasswordHistory() - " & ex.Message.ToString, EventLogEntryType.Error)
        End Try

    End Sub
#End Region


#Region "Query If AD Domain"
    ''' <summary>
    ''' Returns True when at least one ADDomains row has ADDomainNetBIOS equal to DomainOrHost; for
    ''' example, "CORP" with a matching row gives True, and an unknown name gives False. The
    ''' comparison follows the database collation. On an exception the result is still set in
    ''' Finally, so the caller receives False unless a row was already read.
    ''' </summary>
    Public Function QueryIfADDomain(ByVal DomainOrHost As String) As Boolean
        Dim intADDomainID As Integer = 0
        Dim strSQLQuery As String = ""
        Dim strMessage As String = ""
        Dim boolIsADDomain As Boolean = False

        Try

            Using dbConnection As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
                dbConnection.Open()

                strSQLQuery = "SELECT ADDomainID FROM [ADDomains] WHERE ADDomainNetBIOS = ?"

                Dim dbCommand As New OleDbCommand(strSQLQuery, dbConnection)
                dbCommand.Parameters.AddWithValue("ADDomainNetBIOS", DomainOrHost)

                Dim dbDataReader As OleDbDataReader = dbCommand.ExecuteReader

                If dbDataReader.HasRows() Then
                    While dbDataReader.Read
                        boolIsADDomain = True
                    End While
                End If

                dbDataReader.Dispose()
                dbCommand.Dispose()
                dbConnection.Dispose()

            End Using

        Catch ex As Exception
            EventLog.WriteEntry("The following error has occurred when executing the process QueryIfADDomain - " & ex.Message.ToString, EventLogEntryType.Error)
        Finally
            ' Assigning the function name inside Finally makes this the return value on both the
            ' normal path and the error path.
            QueryIfADDomain = boolIsADDomain
        End Try

    End Function
#End Region


#Region "Query Privileged Account"
    ''' <summary>
    ''' Returns privileged accounts as a DataTable with decrypted secret columns. Empty
    ''' PrivilegedAccountID and Description return every account ordered by Description. A non-empty
    ''' ID filters by ID and ignores Description. Otherwise the filter is Description alone. There
    ''' is no Try block, so connection or query errors propagate to the caller.
    ''' </summary>
    Public Function QueryPrivilegedAccount(PrivilegedAccountID As String, Description As String, ExcludeNotRequiredRecord As Boolean) As DataTable
        Dim strSQLQuery As String = ""
        Dim strMessage As String = ""

        Dim dtPrivilegedAccounts As DataTable = New DataTable()
        ' The column order here must match the positional values in Rows.Add below.
        ' PrivilegedAccountID and PasswordID are typed Int32 and ADAccount Boolean, and the
        ' remaining columns default to String.
        dtPrivilegedAccounts.Columns.Add("PrivilegedAccountID").DataType = GetType(Int32)
        dtPrivilegedAccounts.Columns.Add("Description")
        dtPrivilegedAccounts.Columns.Add("UserName")
        dtPrivilegedAccounts.Columns.Add("Password")
        dtPrivilegedAccounts.Columns.Add("PasswordID").DataType = GetType(Int32)
        dtPrivilegedAccounts.Columns.Add("ADAccount").DataType = GetType(Boolean)
        dtPrivilegedAccounts.Columns.Add("KeyType")
        dtPrivilegedAccounts.Columns.Add("PassPhrase")
        dtPrivilegedAccounts.Columns.Add("PrivateKey")

        Using dbConnection As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
            dbConnection.Open()

            ' Example: PrivilegedAccountID "" and Description "svc" fall into the inner branch and
            ' select WHERE Description = ?.
            If Description = "" And PrivilegedAccountID = "" Then
                strSQLQuery = "SELECT PrivilegedAccounts.* "
                strSQLQuery += "FROM [PrivilegedAccounts] "
                strSQLQuery += "ORDER BY PrivilegedAccounts.Description"
            Else
                If PrivilegedAccountID = "" Then
                    strSQLQuery = "SELECT * FROM [PrivilegedAccounts] WHERE (Description = ?) "
                Else
                    strSQLQuery = "SELECT * FROM [PrivilegedAccounts] WHERE PrivilegedAccountID = ?"
                End If
            End If

            Dim dbCommand As New OleDbCommand(strSQLQuery, dbConnection)
            ' Mirrors the branch above: ID takes precedence over Description, and the unfiltered
            ' query gets no parameter because it has no ? marker.
            If PrivilegedAccountID <> "" Then
                dbCommand.Parameters.AddWithValue("PrivilegedAccountID", PrivilegedAccountID)
            ElseIf Description <> "" Then
                dbCommand.Parameters.AddWithValue("Description", Description)
            End If
            Dim dbDataReader As OleDbDataReader = dbCommand.ExecuteReader

            If dbDataReader.HasRows() Then
                While dbDataReader.Read
                    ' When ExcludeNotRequiredRecord is True, the row whose PrivilegedAccountID
                    ' reads as "0" is skipped; all other rows are kept.
                    If ExcludeNotRequiredRecord And dbDataReader("PrivilegedAccountID").ToString = "0" Then
                        'do nothing here
                    Else
                        ' Password, PassPhrase and PrivateKey each go through CheckNullByte and
                        ' then AES_Decrypt before being stored. Description, UserName and KeyType
                        ' are turned into strings with ToString.
                        dtPrivilegedAccounts.Rows.Add(dbDataReader("PrivilegedAccountID"), _
                                                dbDataReader("Description").ToString, _
                                                dbDataReader("UserName").ToString, _
                                                AES_Decrypt(CheckNullByte(dbDataReader("Password"))), _
                                                dbDataReader("PasswordID"), _
                                                dbDataReader("ADAccount"), dbDataReader("KeyType").ToString, _
                                                AES_Decrypt(CheckNullByte(dbDataReader("PassPhrase"))), _
                                                AES_Decrypt(CheckNullByte(dbDataReader("PrivateKey"))))
                    End If
                End While
            End If

            ' Returning inside Using still disposes the connection when the method exits.
            Return dtPrivilegedAccounts

        End Using

    End Function
#End Region


#Region "Get Random Password"
    ''' <summary>
    ''' Loads one PasswordGenerators row and passes its settings, together with PasswordListID, to
    ''' GenerateRandomPassword. It returns "" when no row matches or when an error is logged.
    ''' </summary>
    Public Function GetRandomPassword(PasswordGeneratorID As Integer, PasswordListID As Integer) As String
        Dim strSQLQuery As String = ""
        Dim strRandomPassword As String = ""

        Try
            Using dbConnection As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
                dbConnection.Open()

                strSQLQuery = "SELECT * "
                strSQLQuery += "FROM [PasswordGenerators] "
                strSQLQuery += "WHERE (PasswordGeneratorID = ?)"

                ' A generator ID of 0 is treated as ID 1. This must run before the parameter is
                ' added at the next step, because AddWithValue captures the value at that moment.
                If PasswordGeneratorID = 0 Then
                    PasswordGeneratorID = 1
                End If

                Dim dbCommand As New OleDbCommand(strSQLQuery, dbConnection)
                dbCommand.Parameters.AddWithValue("PasswordGeneratorID", PasswordGeneratorID)

                Dim dbDataReader As OleDbDataReader = dbCommand.ExecuteReader

                If dbDataReader.HasRows Then
                    While dbDataReader.Read
                        ' Arguments are positional and must follow GenerateRandomPassword's
                        ' parameter order. If several rows were returned, the password from the
                        ' last row is kept.
                        strRandomPassword = GenerateRandomPassword(dbDataReader("PG_IncludeAlphaSpecial"), dbDataReader("PG_IncludeWordPhrases"), dbDataReader("PG_MinLength"), dbDataReader("PG_MaxLength"),
                                                                   dbDataReader("PG_LowerCaseChars"), dbDataReader("PG_UpperCaseChars"), dbDataReader("PG_NumericChars"), dbDataReader("PG_HigherAlphaRatio"),
                                                                   dbDataReader("PG_AmbiguousChars"), dbDataReader("PG_SpecialChars"), dbDataReader("PG_SpecialCharsText"), dbDataReader("PG_BracketChars"),
                                                                   dbDataReader("PG_BracketCharsText"), dbDataReader("PG_NumberOfWords"), dbDataReader("PG_MaximumWordLength"), dbDataReader("PG_PrefixAppendWords"),
                                                                   dbDataReader("PG_SeparateWordsWith"), PasswordListID, dbDataReader("PG_ExcludeChars").ToString, dbDataReader("PG_GeneratePattern"), dbDataReader("PG_Pattern").ToString)
                    End While
                End If
                dbDataReader.Dispose()
                dbCommand.Dispose()
                dbConnection.Dispose()
            End Using

        Catch ex As Exception
            EventLog.WriteEntry("The following error has occurred when executing the process GetRandomPassword() - " & ex.Message.ToString, EventLogEntryType.Error)
        End Try

        Return strRandomPassword
    End Function
#End Region


#Region "Peform Backup"
    ''' <summary>
    ''' Runs a scheduled backup in stages. It zips the folder at PasswordstatePath, optionally has
    ''' SQL Server back up the database, records a successful run in BackupStatus, and deletes older
    ''' backup files while impersonating BackupUserName. Finally it emails system-settings
    ''' administrators. A stage runs only while the BackupStatus field is still "OK". Exceptions are
    ''' logged and handed to ProcessFailedBackup.
    ''' </summary>
    Public Sub PeformBackup()
        Dim strPasswordStatePath As String = PasswordstatePath
        ' The shared BackupFileName is a 14-digit yyyyMMddHHmmss stamp after a fixed prefix. The
        ' zip, the .bak, the status row and the email all reuse it, and names sort in time order
        ' down to the second.
        BackupFileName = "Passwordstate" & Now.ToString("yyyyMMddHHmmss")
        Dim intRecordsAffected As Integer = 0
        Dim strSQLQuery As String = ""
        Dim boolIsImpersonated As Boolean = False
        Dim tokenHandle As New IntPtr(0)
        Dim userNameAndDomainArray() As String = BackupUserName.Split("\")
        Dim strDomain As String = userNameAndDomainArray(0)
        Dim strUserName As String = userNameAndDomainArray(1)

        Dim objUserToImpersonate As WindowsIdentity = Nothing
        Dim objImpersonationContext As WindowsImpersonationContext = Nothing

        Dim ComputerName As String = Dns.GetHostName().ToString()
        ' Reset to "OK" at the start of each run. Every later stage checks this shared field,
        ' including the check right after CreateArchive.
        BackupStatus = "OK"

        Try
            AddDebugInfoData("Scheduled Backup", "Starting Scheduled Backup on Web Server '" & ComputerName & "'.", "Information")

            Dim ArchiveName As String = BackupFilePath & "\" & BackupFileName & ".zip"

            AddDebugInfoData("Scheduled Backup", "Starting zipping of all web files", "Information")
            CreateArchive(strPasswordStatePath, ArchiveName)
            AddDebugInfoData("Scheduled Backup", "Finished zipping of all web files", "Information")

            ' Compared as the exact string "False"; any other text, including a different casing,
            ' skips the database backup.
            If ExcludeDBBackup = "False" Then
                If BackupStatus = "OK" Then
                    AddDebugInfoData("Scheduled Backup", "Starting backup of database", "Information")

                    Dim DBBackupName As String = BackupFilePath & "\" & BackupFileName & ".bak"

                    ' db_name() resolves to whichever database the connection string opens. BACKUP
                    ' ... TO DISK writes the file using the path as the SQL Server service sees
                    ' it, not the path this service sees. WITH FORMAT overwrites any existing
                    ' media header in that file.
                    strSQLQuery = "DECLARE @DatabaseName nvarchar(400) "
                    strSQLQuery += "SET @DatabaseName = db_name() "
                    strSQLQuery += "BACKUP DATABASE @DatabaseName TO DISK = ? WITH FORMAT"

                    Using dbConnection As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
                        dbConnection.Open()

                        Dim dbCommand As OleDbCommand = New OleDbCommand(strSQLQuery, dbConnection)
                        ' A CommandTimeout of 0 removes the client-side time limit, so a long
                        ' backup is not cut off.
                        dbCommand.CommandTimeout = 0
                        dbCommand.Parameters.AddWithValue("DBBackupName", DBBackupName)
                        dbCommand.ExecuteNonQuery()

                        dbConnection.Close()
                        dbCommand.Dispose()
                        dbConnection.Dispose()
                    End Using

                    AddDebugInfoData("Scheduled Backup", "Finished backup of database", "Information")
                End If
            End If

            ' Update backup status table, only if we've not encountered any errors when performing ZIP and DB backups prior to this
            If BackupStatus = "OK" Then
                Using dbConnection As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
                    ' This is a safe time-out value, I have sen backup timeouts on extremely large DBs of around 5 mins
                    Dim dbCommand As OleDbCommand = New OleDbCommand(strSQLQuery, dbConnection)
                    dbCommand.CommandTimeout = 0

                    ' Stores bare file names without the folder. The pruning query below reads
                    ' them back to decide which files to keep.
                    strSQLQuery = "INSERT INTO [BackupStatus] (BackupDate, DBBackupName, WebBackupName, BackupDetail, BackupStatus) "
                    strSQLQuery += "VALUES (?, ?, ?, ?, ?)"

                    dbCommand = New OleDbCommand(strSQLQuery, dbConnection)
                    dbCommand.Parameters.AddWithValue("BackupDate", Now())
                    dbCommand.Parameters.AddWithValue("DBBackupName", BackupFileName & ".bak")
                    dbCommand.Parameters.AddWithValue("WebBackupName", BackupFileName & ".zip")
                    dbCommand.Parameters.AddWithValue("BackupDetail", "Successful automatic backup performed by the Passwordstate Windows Service to path " & BackupFilePath & " on Web Server  '" & ComputerName & "'.")
                    dbCommand.Parameters.AddWithValue("BackupStatus", True)

                    dbConnection.Open()
                    intRecordsAffected = dbCommand.ExecuteNonQuery
                    dbConnection.Close()
                End Using
            End If

            ' Now remove old backups, as per the incoming setting. Obviously do not remove the new ones that were needed, that's why we're checking for "OK" status
            If BackupStatus = "OK" Then
                AddDebugInfoData("Scheduled Backup", "Starting removing of old backups", "Information")

                Dim dtBackupStatus As New DataTable

                dtBackupStatus = New DataTable
                dtBackupStatus.Columns.Add("BackupStatusID").DataType = GetType(Int32)
                dtBackupStatus.Columns.Add("DBBackupName")
                dtBackupStatus.Columns.Add("WebBackupName")

                Using dbConnection As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
                    dbConnection.Open()

                    ' BackupsToKeep is concatenated into the SQL text, so it must be a plain
                    ' integer. With 5, the names from the five newest successful rows are kept,
                    ' including the row just inserted.
                    strSQLQuery = "SELECT TOP " & BackupsToKeep & " * FROM [BackupStatus] WHERE BackupStatus = 1 ORDER BY BackupDate DESC"

                    Dim dbCommand = New OleDbCommand(strSQLQuery, dbConnection)
                    dbCommand.CommandTimeout = 0

                    Dim dbDataReader As OleDbDataReader = dbCommand.ExecuteReader

                    If dbDataReader.HasRows Then
                        While dbDataReader.Read
                            dtBackupStatus.Rows.Add(dbDataReader("BackupStatusID"), dbDataReader("DBBackupName").ToString, dbDataReader("WebBackupName").ToString)
                        End While
                    End If
                    dbDataReader.Dispose()
                    dbCommand.Dispose()
                    dbConnection.Dispose()

                End Using

                ' A batch logon for the backup account; a nonzero result means success. If logon
                ' fails, no files are deleted and nothing is logged, but the method carries on to
                ' the email step.
                If LogonUser(strUserName, strDomain, BackupPassword, LOGON32_LOGON_BATCH, LOGON32_PROVIDER_DEFAULT, tokenHandle) <> 0 Then
                    objUserToImpersonate = New WindowsIdentity(tokenHandle)
                    ' From here until Undo, file system access runs under the backup account
                    ' rather than the service account.
                    objImpersonationContext = objUserToImpersonate.Impersonate()

                    Dim strFilesDirectory As New DirectoryInfo(BackupFilePath & "\")
                    Dim fi As FileInfo() = strFilesDirectory.GetFiles()
                    Dim FileinDir As FileInfo

                    For Each FileinDir In fi
                        ' Only files whose first 13 characters match the backup prefix are
                        ' considered. Any such file that BackupExists does not find in the kept
                        ' rows is deleted.
                        If Left(FileinDir.Name, 13) = "Passwordstate" Then

                            If Not BackupExists(dtBackupStatus, FileinDir.Name) Then
                                Dim strFullPath As String = BackupFilePath & "\" & FileinDir.Name

                                If (System.IO.File.Exists(strFullPath)) Then
                                    System.IO.File.Delete(strFullPath)
                                End If
                            End If

                        End If
                    Next
                End If

            End If ' End If backup status ="OK", performing updating of backup history, and removal of old backups

            ' Impersonation is reverted before the email stage, so database work below runs under
            ' the service identity again.
            If objImpersonationContext IsNot Nothing Then
                objImpersonationContext.Undo()
                objUserToImpersonate.Dispose()
            End If

            ' Logged on every run that gets this far, even when pruning was skipped because
            ' BackupStatus was not "OK".
            AddDebugInfoData("Scheduled Backup", "Finished removing of old backups", "Information")

            ' Send email success here
            If BackupStatus = "OK" Then
                ' Success emails are sent only when boolBackupSuccess is True, on top of the
                ' status check.
                If boolBackupSuccess = True Then
                    Dim MessageBody As String = ""

                    Using dbConnection As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
                        Dim dbCommand As OleDbCommand = New OleDbCommand(strSQLQuery, dbConnection)
                        dbCommand.CommandTimeout = 0
                        dbConnection.Open()

                        ' Recipients are users who hold Role_SystemSettings directly or through a
                        ' security group. UNION removes duplicates across both routes, so each
                        ' user is queued once.
                        strSQLQuery = "SELECT UserAccounts.UserID, UserAccounts.FirstName, UserAccounts.EmailAddress "
                        strSQLQuery += "FROM [SecurityAdmins] "
                        strSQLQuery += "INNER JOIN [UserAccounts] ON SecurityAdmins.UserID = UserAccounts.UserID "
                        strSQLQuery += "WHERE (SecurityAdmins.Role_SystemSettings = 1) "
                        strSQLQuery += "UNION "
                        strSQLQuery += "SELECT UserAccounts.UserID, UserAccounts.FirstName, UserAccounts.EmailAddress "
                        strSQLQuery += "FROM [SecurityAdmins] "
                        strSQLQuery += "INNER JOIN [SecurityGroupsMembership] ON SecurityAdmins.SecurityGroupID = SecurityGroupsMembership.SecurityGroupID "
                        strSQLQuery += "INNER JOIN [UserAccounts] ON UserAccounts.UserID = SecurityGroupsMembership.UserID "
                        strSQLQuery += "WHERE(SecurityAdmins.Role_SystemSettings = 1)"

                        dbCommand = New OleDbCommand(strSQLQuery, dbConnection)

                        Dim dbDataReader As OleDbDataReader = dbCommand.ExecuteReader

                        ' The body is HTML built with <br> breaks. It lists the .bak only when the
                        ' database backup was not excluded, and always lists the .zip.
                        MessageBody = "Passwordstate has successful backed up the following files to the path " & BackupFilePath & "<br><br>"

                        If Not CBool(ExcludeDBBackup) Then
                            MessageBody += BackupFileName & ".bak<br>"
                        End If

                        MessageBody += BackupFileName & ".zip"

                        If dbDataReader.HasRows Then
                            While dbDataReader.Read
                                ' Positional QueueEmail call: the message body goes in the tenth
                                ' argument, and the slots for list, title and password ID are left
                                ' empty.
                                QueueEmail("Backup Success", dbDataReader("UserID"), dbDataReader("EmailAddress").ToString, dbDataReader("FirstName").ToString, "", "", "", "", "", MessageBody, "", "")
                            End While
                        End If
                        dbDataReader.Dispose()
                        dbCommand.Dispose()
                        dbConnection.Dispose()
                    End Using
                End If
            End If

            AddDebugInfoData("Scheduled Backup", "Finished Scheduled Backup on Web Server '" & ComputerName & "'.", "Information")

        Catch ex As Exception
            ' Reverts impersonation on the error path too, so logging and ProcessFailedBackup run
            ' under the service identity.
            If objImpersonationContext IsNot Nothing Then
                objImpersonationContext.Undo()
                objUserToImpersonate.Dispose()
            End If

            Dim ErrorMessage As String = ex.Message.ToString

            EventLog.WriteEntry("The following error has occurred when performing a backup in Passwordstate - " & ErrorMessage, EventLogEntryType.Error)
            ' Receives only the exception message text, not the exception object.
            ProcessFailedBackup(ErrorMessage)
        Finally
            ' tokenHandle starts at zero, so it is closed only when LogonUser set it, whether the
            ' run succeeded or failed.
            If tokenHandle <> IntPtr.Zero Then
                CloseTokenHandle(tokenHandle)
            End If
        End Try

    End Sub
#End Region

End Class
