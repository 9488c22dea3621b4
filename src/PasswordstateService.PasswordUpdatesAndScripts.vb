' Writes password record changes to the Passwords table, renders result DataTables as
' inline-styled HTML tables, runs PowerShell script text and sweeps old files out of the upload
' folder. Each database method opens its own OLE DB connection by putting the SQLOLEDB provider in
' front of the shared strDBConnectionString. In UpdatePassword, data passes through the list's
' column settings first, which decide which generic fields are encrypted, then one UPDATE, then
' the history row and an optional subscriber notification. UpdatePasswordValue changes only the
' password and expiry and also writes an audit entry. The formatters read the shared BaseColor,
' and the cleanup timer reads PasswordstatePath and MainenanceModeEnabled.
Imports System.ServiceProcess
Imports System.Timers
Imports System.Data.OleDb
Imports System.Net.Mail
Imports System.Text
Imports System.IO
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography
Imports System.DirectoryServices
Imports System.DirectoryServices.AccountManagement
Imports System.Management.Automation
Imports System.Management.Automation.Runspaces
Imports System.Collections.ObjectModel
Imports System.Data.SqlClient


Partial Public Class PasswordstateService

    Inherits ServiceBase

    ''' <summary>
    ''' Plain data holder that pairs a password list's ID and name with the ID of its parent list.
    ''' </summary>
    Public Class PasswordListPath

        Public PasswordListID As Integer
        Public PasswordList As String
        Public ParentListID As Integer

    End Class


#Region "Module Level Variables"

#End Region

#Region "Public Functions For Webpages"

    ''' <summary>
    ''' Rewrites every editable column of one password row. It first loads the list's column
    ''' settings to learn which generic fields are stored encrypted, then runs a single UPDATE that
    ''' encrypts those fields and the password, and then records history and optionally notifies
    ''' subscribers. The row is matched on both PasswordID and PasswordListID, so a pair that does
    ''' not match updates no rows. rc receives that count, but the history and notification steps
    ''' run either way.
    ''' </summary>
    Public Sub UpdatePassword(ByVal PasswordID As Integer, ByVal Title As String, ByVal UserName As String, ByVal Description As String, ByVal GenericField1 As Object,
                              ByVal GenericField2 As Object, ByVal GenericField3 As Object, ByVal GenericField4 As Object, ByVal GenericField5 As Object, ByVal GenericField6 As Object,
                              ByVal GenericField7 As Object, ByVal GenericField8 As Object, ByVal GenericField9 As Object, ByVal GenericField10 As Object, ByVal AccountTypeID As Integer,
                              ByVal Notes As String, ByVal URL As String, ByVal Password As String, ByVal ExpiryDate As Object, ByVal PasswordList As String, ByVal PasswordListID As Integer, ByVal NotifyUsers As Boolean, ByVal ScheduledReset As Boolean)

        Dim ServerName As String = ""
        Dim rc As Integer = 0
        Dim sSQL As String = ""

        ' Each default holds eight empty parts, so element 7 exists and differs from "True". When
        ' the list has no settings row, every generic field is therefore stored unencrypted.
        Dim GenericField1_Settings As String() = {"", "", "", "", "", "", "", ""}
        Dim GenericField2_Settings As String() = {"", "", "", "", "", "", "", ""}
        Dim GenericField3_Settings As String() = {"", "", "", "", "", "", "", ""}
        Dim GenericField4_Settings As String() = {"", "", "", "", "", "", "", ""}
        Dim GenericField5_Settings As String() = {"", "", "", "", "", "", "", ""}
        Dim GenericField6_Settings As String() = {"", "", "", "", "", "", "", ""}
        Dim GenericField7_Settings As String() = {"", "", "", "", "", "", "", ""}
        Dim GenericField8_Settings As String() = {"", "", "", "", "", "", "", ""}
        Dim GenericField9_Settings As String() = {"", "", "", "", "", "", "", ""}
        Dim GenericField10_Settings As String() = {"", "", "", "", "", "", "", ""}

        ' This first connection only reads settings and is released before the update connection
        ' is created.
        Using cnPasswords As New Data.OleDb.OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)

            cnPasswords.Open()

            sSQL = "SELECT * "
            sSQL = sSQL & "FROM [PasswordListColumnSettings] "
            sSQL = sSQL & "WHERE (PasswordListID = ?)"

            Dim cmdColumnSettings As New Data.OleDb.OleDbCommand(sSQL, cnPasswords)
            ' OLE DB binds ? markers by position, so the parameter name is only a label and the
            ' order of the Add calls is what matters.
            cmdColumnSettings.Parameters.AddWithValue("PasswordListID", PasswordListID)
            Dim drColumnSettings As Data.OleDb.OleDbDataReader = cmdColumnSettings.ExecuteReader

            If drColumnSettings.HasRows = True Then
                ' If several settings rows exist for the list, each read overwrites the arrays, so
                ' the last row returned wins.
                Do While drColumnSettings.Read()
                    ' Each settings value is a semicolon-separated string whose element 7 is the
                    ' encryption flag tested below. A stored string must therefore split into at
                    ' least eight parts (seven semicolons), or indexing element 7 throws.
                    GenericField1_Settings = drColumnSettings.Item("GenericField1_Settings").Split(New Char() {";"c})
                    GenericField2_Settings = drColumnSettings.Item("GenericField2_Settings").Split(New Char() {";"c})
                    GenericField3_Settings = drColumnSettings.Item("GenericField3_Settings").Split(New Char() {";"c})
                    GenericField4_Settings = drColumnSettings.Item("GenericField4_Settings").Split(New Char() {";"c})
                    GenericField5_Settings = drColumnSettings.Item("GenericField5_Settings").Split(New Char() {";"c})
                    GenericField6_Settings = drColumnSettings.Item("GenericField6_Settings").Split(New Char() {";"c})
                    GenericField7_Settings = drColumnSettings.Item("GenericField7_Settings").Split(New Char() {";"c})
                    GenericField8_Settings = drColumnSettings.Item("GenericField8_Settings").Split(New Char() {";"c})
                    GenericField9_Settings = drColumnSettings.Item("GenericField9_Settings").Split(New Char() {";"c})
                    GenericField10_Settings = drColumnSettings.Item("GenericField10_Settings").Split(New Char() {";"c})
                Loop
            End If

            drColumnSettings.Dispose()

        End Using

        Using cnPasswords As New Data.OleDb.OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)

            ' The statement has eighteen value markers followed by two in the WHERE clause, and
            ' the AddWithValue calls below must follow exactly this order.
            sSQL = "UPDATE [Passwords] SET "
            sSQL = sSQL & "Title = ?, "
            sSQL = sSQL & "UserName = ?, "
            sSQL = sSQL & "Description = ?, "
            sSQL = sSQL & "GenericField1 = ?, "
            sSQL = sSQL & "GenericField2 = ?, "
            sSQL = sSQL & "GenericField3 = ?, "
            sSQL = sSQL & "GenericField4 = ?, "
            sSQL = sSQL & "GenericField5 = ?, "
            sSQL = sSQL & "GenericField6 = ?, "
            sSQL = sSQL & "GenericField7 = ?, "
            sSQL = sSQL & "GenericField8 = ?, "
            sSQL = sSQL & "GenericField9 = ?, "
            sSQL = sSQL & "GenericField10 = ?, "
            sSQL = sSQL & "AccountTypeID = ?, "
            sSQL = sSQL & "Notes = ?, "
            sSQL = sSQL & "URL = ?, "
            sSQL = sSQL & "Password = ?, "
            sSQL = sSQL & "ExpiryDate = ?, "
            ' Timestamps come from the database server's clock via GETDATE(), not the service
            ' host's, and every full update forces ResetStatus and HeartbeatStatus to 1.
            sSQL = sSQL & "LastUpdated = GETDATE(), "
            sSQL = sSQL & "LastResetDate = GETDATE(), "
            sSQL = sSQL & "ResetStatus = 1, "
            sSQL = sSQL & "HeartbeatStatus = 1, "
            sSQL = sSQL & "HeartbeatPoll = GETDATE() " ' When doing an API lookup in the future, we not wait for the heartbeat to kick in to go green
            sSQL = sSQL & "WHERE (PasswordID = ?) AND (PasswordListID = ?)"

            Dim cmdUpdatePassword As New OleDbCommand(sSQL, cnPasswords)

            ' Title, UserName and Description are bound as given. Only the generic fields and the
            ' password go through encryption here.
            cmdUpdatePassword.Parameters.AddWithValue("Title", Title)
            cmdUpdatePassword.Parameters.AddWithValue("UserName", UserName)
            cmdUpdatePassword.Parameters.AddWithValue("Description", Description)


            ' GenericField1
            If (GenericField1 Is DBNull.Value) Or (GenericField1 Is Nothing) Then
                ' Both DBNull and Nothing become a database NULL, and such a field skips the
                ' settings check entirely.
                cmdUpdatePassword.Parameters.AddWithValue("GenericField1", DBNull.Value)
            Else
                ' Check to see if Field is Encrypted
                If GenericField1_Settings(7) = "True" Then
                    ' The encryption input is the PasswordID, the ¿ separator and the field value,
                    ' so ID 42 with value "abc" encrypts the text "42¿abc". The cipher bytes are
                    ' stored as the text ToHexString returns.
                    Dim encText As Byte() = AES_Encrypt(PasswordID & "¿" & GenericField1)
                    cmdUpdatePassword.Parameters.AddWithValue("GenericField1", ToHexString(encText))
                    ' The argument is overwritten with the hex form, so the history row written
                    ' after the update receives the stored encrypted value rather than the plain
                    ' text.
                    GenericField1 = ToHexString(encText)
                Else
                    cmdUpdatePassword.Parameters.AddWithValue("GenericField1", GenericField1)
                End If
            End If

            ' GenericField2
            If (GenericField2 Is DBNull.Value) Or (GenericField2 Is Nothing) Then
                cmdUpdatePassword.Parameters.AddWithValue("GenericField2", DBNull.Value)
            Else
                ' Check to see if Field is Encrypted
                If GenericField2_Settings(7) = "True" Then
                    Dim encText As Byte() = AES_Encrypt(PasswordID & "¿" & GenericField2)
                    cmdUpdatePassword.Parameters.AddWithValue("GenericField2", ToHexString(encText))
                    GenericField2 = ToHexString(encText)
                Else
                    cmdUpdatePassword.Parameters.AddWithValue("GenericField2", GenericField2)
                End If
            End If

            ' GenericField3
            If (GenericField3 Is DBNull.Value) Or (GenericField3 Is Nothing) Then
                cmdUpdatePassword.Parameters.AddWithValue("GenericField3", DBNull.Value)
            Else
                ' Check to see if Field is Encrypted
                If GenericField3_Settings(7) = "True" Then
                    Dim encText As Byte() = AES_Encrypt(PasswordID & "¿" & GenericField3)
                    cmdUpdatePassword.Parameters.AddWithValue("GenericField3", ToHexString(encText))
                    GenericField3 = ToHexString(encText)
                Else
                    cmdUpdatePassword.Parameters.AddWithValue("GenericField3", GenericField3)
                End If
            End If

            ' GenericField4
            If (GenericField4 Is DBNull.Value) Or (GenericField4 Is Nothing) Then
                cmdUpdatePassword.Parameters.AddWithValue("GenericField4", DBNull.Value)
            Else
                ' Check to see if Field is Encrypted
                If GenericField4_Settings(7) = "True" Then
                    Dim encText As Byte() = AES_Encrypt(PasswordID & "¿" & GenericField4)
                    cmdUpdatePassword.Parameters.AddWithValue("GenericField4", ToHexString(encText))
                    GenericField4 = ToHexString(encText)
                Else
                    cmdUpdatePassword.Parameters.AddWithValue("GenericField4", GenericField4)
                End If
            End If

            ' GenericField5
            If (GenericField5 Is DBNull.Value) Or (GenericField5 Is Nothing) Then
                cmdUpdatePassword.Parameters.AddWithValue("GenericField5", DBNull.Value)
            Else
                ' Check to see if Field is Encrypted
                If GenericField5_Settings(7) = "True" Then
                    Dim encText As Byte() = AES_Encrypt(PasswordID & "¿" & GenericField5)
                    cmdUpdatePassword.Parameters.AddWithValue("GenericField5", ToHexString(encText))
                    GenericField5 = ToHexString(encText)
                Else
                    cmdUpdatePassword.Parameters.AddWithValue("GenericField5", GenericField5)
                End If
            End If

            ' GenericField6
            If (GenericField6 Is DBNull.Value) Or (GenericField6 Is Nothing) Then
                cmdUpdatePassword.Parameters.AddWithValue("GenericField6", DBNull.Value)
            Else
                ' Check to see if Field is Encrypted
                If GenericField6_Settings(7) = "True" Then
                    Dim encText As Byte() = AES_Encrypt(PasswordID & "¿" & GenericField6)
                    cmdUpdatePassword.Parameters.AddWithValue("GenericField6", ToHexString(encText))
                    GenericField6 = ToHexString(encText)
                Else
                    cmdUpdatePassword.Parameters.AddWithValue("GenericField6", GenericField6)
                End If
            End If

            ' GenericField7
            If (GenericField7 Is DBNull.Value) Or (GenericField7 Is Nothing) Then
                cmdUpdatePassword.Parameters.AddWithValue("GenericField7", DBNull.Value)
            Else
                ' Check to see if Field is Encrypted
                If GenericField7_Settings(7) = "True" Then
                    Dim encText As Byte() = AES_Encrypt(PasswordID & "¿" & GenericField7)
                    cmdUpdatePassword.Parameters.AddWithValue("GenericField7", ToHexString(encText))
                    GenericField7 = ToHexString(encText)
                Else
                    cmdUpdatePassword.Parameters.AddWithValue("GenericField7", GenericField7)
                End If
            End If

            ' GenericField8
            If (GenericField8 Is DBNull.Value) Or (GenericField8 Is Nothing) Then
                cmdUpdatePassword.Parameters.AddWithValue("GenericField8", DBNull.Value)
            Else
                ' Check to see if Field is Encrypted
                If GenericField8_Settings(7) = "True" Then
                    Dim encText As Byte() = AES_Encrypt(PasswordID & "¿" & GenericField8)
                    cmdUpdatePassword.Parameters.AddWithValue("GenericField8", ToHexString(encText))
                    GenericField8 = ToHexString(encText)
                Else
                    cmdUpdatePassword.Parameters.AddWithValue("GenericField8", GenericField8)
                End If
            End If

            ' GenericField9
            If (GenericField9 Is DBNull.Value) Or (GenericField9 Is Nothing) Then
                cmdUpdatePassword.Parameters.AddWithValue("GenericField9", DBNull.Value)
            Else
                ' Check to see if Field is Encrypted
                If GenericField9_Settings(7) = "True" Then
                    Dim encText As Byte() = AES_Encrypt(PasswordID & "¿" & GenericField9)
                    cmdUpdatePassword.Parameters.AddWithValue("GenericField9", ToHexString(encText))
                    GenericField9 = ToHexString(encText)
                Else
                    cmdUpdatePassword.Parameters.AddWithValue("GenericField9", GenericField9)
                End If
            End If

            ' GenericField10
            If (GenericField10 Is DBNull.Value) Or (GenericField10 Is Nothing) Then
                cmdUpdatePassword.Parameters.AddWithValue("GenericField10", DBNull.Value)
            Else
                ' Check to see if Field is Encrypted
                If GenericField10_Settings(7) = "True" Then
                    Dim encText As Byte() = AES_Encrypt(PasswordID & "¿" & GenericField10)
                    cmdUpdatePassword.Parameters.AddWithValue("GenericField10", ToHexString(encText))
                    GenericField10 = ToHexString(encText)
                Else
                    cmdUpdatePassword.Parameters.AddWithValue("GenericField10", GenericField10)
                End If
            End If

            cmdUpdatePassword.Parameters.AddWithValue("AccountTypeID", AccountTypeID)
            cmdUpdatePassword.Parameters.AddWithValue("Notes", Notes)
            cmdUpdatePassword.Parameters.AddWithValue("URL", URL)
            ' Unlike the generic fields, the password is always encrypted. It uses the same
            ' ID¿value input, and the byte array from AES_Encrypt is bound directly with no hex
            ' conversion.
            cmdUpdatePassword.Parameters.AddWithValue("Password", AES_Encrypt(PasswordID & "¿" & Password))

            ' Only DBNull is turned into NULL here; any other object is handed to the provider as
            ' it is.
            If ExpiryDate Is DBNull.Value Then
                cmdUpdatePassword.Parameters.AddWithValue("ExpiryDate", DBNull.Value)
            Else
                cmdUpdatePassword.Parameters.AddWithValue("ExpiryDate", ExpiryDate)
            End If

            ' The two key parameters come last because their markers are last in the statement.
            cmdUpdatePassword.Parameters.AddWithValue("PasswordID", PasswordID)
            cmdUpdatePassword.Parameters.AddWithValue("PasswordListID", PasswordListID)

            ' The connection is opened only after every parameter is built, so it stays open just
            ' for the single ExecuteNonQuery.
            cnPasswords.Open()
            rc = cmdUpdatePassword.ExecuteNonQuery()
            cnPasswords.Close()

            cmdUpdatePassword.Dispose()
            cnPasswords.Dispose()

        End Using

        ' Add a row into the password history table
        AddPasswordHistory(Title, UserName, Description, GenericField1, GenericField2, GenericField3, GenericField4, GenericField5, GenericField6, GenericField7, GenericField8, GenericField9, GenericField10, AccountTypeID, Notes, URL, PasswordID & "¿" & Password, ExpiryDate, PasswordList, PasswordID)

        ' Send Email Notifications - if necessary
        If NotifyUsers = True Then
            ' The notification goes out only after both the update and the history call have
            ' returned. If either throws, no notification is sent.
            NotifySubscribers("Password Updated", PasswordListID, PasswordList, PasswordID, Title)
        End If

    End Sub

    ''' <summary>
    ''' Records the outcome of a reset attempt. ResetStatus takes the given Boolean, and
    ''' LastResetDate is stamped with the server time whether the reset succeeded or not. Only
    ''' PasswordID is matched, so the list is not checked, and no history, notification or audit
    ''' entry is written.
    ''' </summary>
    Public Sub UpdatePasswordResetStatus(ByVal PasswordID As Integer, ByVal ResetStatus As Boolean)

        Dim ServerName As String = ""
        Dim rc As Integer = 0
        Dim sSQL As String = ""

        Using cnPasswords As New Data.OleDb.OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)

            sSQL = "UPDATE [Passwords] SET "
            sSQL = sSQL & "ResetStatus = ?, "
            sSQL = sSQL & "LastResetDate = GETDATE() "
            sSQL = sSQL & "WHERE (PasswordID = ?)"

            Dim cmdUpdatePassword As New OleDbCommand(sSQL, cnPasswords)

            cmdUpdatePassword.Parameters.AddWithValue("ResetStatus", ResetStatus)

            cmdUpdatePassword.Parameters.AddWithValue("PasswordID", PasswordID)

            cnPasswords.Open()
            rc = cmdUpdatePassword.ExecuteNonQuery()
            cnPasswords.Close()

            cmdUpdatePassword.Dispose()
            cnPasswords.Dispose()

        End Using

    End Sub

    ''' <summary>
    ''' Changes only the stored password, the expiry date and LastUpdated for one record, matched on
    ''' PasswordID alone. The title, user name, generic fields, notes and URL do not alter the row;
    ''' they feed only the history entry, the notification and the audit text. Unlike
    ''' UpdatePassword, the generic fields reach AddPasswordHistory exactly as received, with no
    ''' encryption step here.
    ''' </summary>
    Public Sub UpdatePasswordValue(ByVal PasswordID As Integer, ByVal Title As String, ByVal UserName As String, ByVal Description As String, ByVal GenericField1 As Object,
                              ByVal GenericField2 As Object, ByVal GenericField3 As Object, ByVal GenericField4 As Object, ByVal GenericField5 As Object, ByVal GenericField6 As Object,
                              ByVal GenericField7 As Object, ByVal GenericField8 As Object, ByVal GenericField9 As Object, ByVal GenericField10 As Object, ByVal AccountTypeID As Integer,
                              ByVal Notes As String, ByVal URL As String, ByVal Password As String, ByVal ExpiryDate As Object, ByVal PasswordList As String, ByVal PasswordListID As Integer, ByVal NotifyUsers As Boolean, ByVal ScheduledReset As Boolean, ByVal InitiatedBy As String)

        Dim ServerName As String = ""
        Dim rc As Integer = 0
        Dim sSQL As String = ""

        Using cnPasswords As New Data.OleDb.OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)

            sSQL = "UPDATE [Passwords] SET "
            sSQL = sSQL & "Password = ?, "
            sSQL = sSQL & "ExpiryDate = ?, "
            sSQL = sSQL & "LastUpdated = GETDATE() "
            sSQL = sSQL & "WHERE (PasswordID = ?)"

            Dim cmdUpdatePassword As New OleDbCommand(sSQL, cnPasswords)

            ' The password uses the same ID¿password input and raw byte form as UpdatePassword, so
            ' both methods leave the column in one format.
            cmdUpdatePassword.Parameters.AddWithValue("Password", AES_Encrypt(PasswordID & "¿" & Password))

            ' As in UpdatePassword, only DBNull becomes NULL.
            If ExpiryDate Is DBNull.Value Then
                cmdUpdatePassword.Parameters.AddWithValue("ExpiryDate", DBNull.Value)
            Else
                cmdUpdatePassword.Parameters.AddWithValue("ExpiryDate", ExpiryDate)
            End If

            cmdUpdatePassword.Parameters.AddWithValue("PasswordID", PasswordID)

            cnPasswords.Open()
            rc = cmdUpdatePassword.ExecuteNonQuery()
            cnPasswords.Close()

            cmdUpdatePassword.Dispose()
            cnPasswords.Dispose()

        End Using

        ' Add a row into the password history table
        AddPasswordHistory(Title, UserName, Description, GenericField1, GenericField2, GenericField3, GenericField4, GenericField5, GenericField6, GenericField7, GenericField8, GenericField9, GenericField10, AccountTypeID, Notes, URL, PasswordID & "¿" & Password, ExpiryDate, PasswordList, PasswordID)

        ' Send Email Notifications - if necessary
        If NotifyUsers = True Then
            NotifySubscribers("Password Updated", PasswordListID, PasswordList, PasswordID, Title)
        End If

        ' Add Audit Records
        Dim AuditMessage As String
        ' These copies are used only to build the field list that is appended to the audit
        ' message.
        Dim CurrTitle As String = Title
        Dim CurrDescription As String = Description
        Dim CurrUserName As String = UserName
        Dim CurrLogFields As String = ""

        AuditMessage = ""

        ' A scheduled reset takes precedence over InitiatedBy. Otherwise InitiatedBy must equal
        ' one of two exact strings, and any other value leaves the lead sentence empty, so the
        ' audit text is just the field list.
        If ScheduledReset = True Then
            AuditMessage = "The Passwordstate Windows Service updated the Password '" & Title & "' (" & PasswordList & ") as a result of an 'Scheduled Password Reset' option being set for the record. "
        Else
            If InitiatedBy = "Time Based Access" Then
                AuditMessage = "The Passwordstate Windows Service updated the Password '" & Title & "' (" & PasswordList & ") as a result of a 'Time Based Access' settings for the password record. "
            End If

            If InitiatedBy = "Password Checkin" Then
                AuditMessage = "The Passwordstate Windows Service updated the Password '" & Title & "' (" & PasswordList & ") as a result of a 'Password Checkin' settings for the password record. "
            End If
        End If

        'Get Audit Record Fields
        CurrLogFields = "(Title = " & CurrTitle

        ' Empty fields are left out, and in Visual Basic comparing a Nothing string with "" is
        ' also True, so Nothing is skipped too. Example: Title "Router", UserName "" and
        ' Description "Core" give "(Title = Router, Description = Core).".
        If CurrUserName <> "" Then
            CurrLogFields = CurrLogFields & ", UserName = " & CurrUserName
        End If

        If CurrDescription <> "" Then
            CurrLogFields = CurrLogFields & ", Description = " & CurrDescription
        End If

        AuditMessage = AuditMessage & CurrLogFields & ")."
        ' The audit entry is written last, after the update, the history row and any notification.
        AddAuditing("Password Updated", AuditMessage, PasswordListID, PasswordID, "")

    End Sub


#End Region

#Region "Private Functions"

    ''' <summary>
    ''' Runs script text in a fresh local runspace and returns its output as one string. Out-String
    ''' is added to the pipeline so objects are rendered as formatted text, as a console would show
    ''' them, rather than through each object's own ToString.
    ''' </summary>
    Private Function RunPowerShellScript(ByVal scriptText As String) As String

        Dim returnString As New StringBuilder()

        Using PowerShellInstance As Runspace = RunspaceFactory.CreateRunspace()

            PowerShellInstance.Open()
            Dim cmd As Pipeline = PowerShellInstance.CreatePipeline()
            cmd.Commands.AddScript(scriptText)
            cmd.Commands.Add("Out-String")
            ' Invoke runs synchronously and returns the complete output collection, so the
            ' runspace can be closed before the results are read.
            Dim psOutput As Collection(Of PSObject) = cmd.Invoke()
            PowerShellInstance.Close()
            PowerShellInstance.Dispose()

            ' Each output object is appended followed by a line break, which is then removed again
            ' below.
            For Each obj As PSObject In psOutput
                returnString.AppendLine(obj.ToString())
            Next

            If psOutput IsNot Nothing Then
                psOutput = Nothing
            End If

            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If

        End Using

        ' Every line break is removed, both those inside the Out-String text and those added by
        ' AppendLine. Multi-line output is therefore joined with no separator: lines "a" and "b"
        ' come back as "ab".
        Return returnString.ToString().Replace(Environment.NewLine, "")

    End Function

    ''' <summary>
    ''' Renders a reset result table as an inline-styled HTML table, with a header row of column
    ''' names on a BaseColor background and then one row per DataRow. Column 4 is never shown; its
    ''' text decides the colour of column 5, green when it is exactly "Success" and red otherwise.
    ''' </summary>
    Public Function FormatResetResultsDataTable(ByVal dt As DataTable) As String

        Dim tableString As String

        tableString = "<table style=""font-size: 10pt; font-family: verdana; border-width: 0 0 1px 1px; border-spacing: 0; border-collapse: collapse; border-style: solid; border-color: #ebebeb;"">"

        tableString = tableString & "<tr>"

        Dim c As Integer = 0
        ' With six columns the header shows columns 0 to 3 and 5. With zero columns the loop does
        ' not run and an empty header row is emitted.
        Do Until c = dt.Columns.Count

            If c = 4 Then
                ' do nothing
            Else
                ' display data
                tableString = tableString & "<td style='background-color: " & BaseColor & "; color: #ffffff; margin: 0; padding: 4px; border-width: 1px 1px 0 0; border-style: solid; vertical-align: top; border-color: #ebebeb;'>" & dt.Columns(c).ColumnName & "</td>"
            End If

            c += 1
        Loop

        tableString = tableString & "</tr>"
        c = 0

        ' Here c counts rows, while r counts columns in the inner loop. An empty table yields only
        ' the header row.
        Do Until c = dt.Rows.Count
            tableString = tableString & "<tr>"
            Dim r As Integer = 0
            Do Until r = dt.Columns.Count
                If r = 4 Then
                    ' do nothing
                Else
                    If r = 5 Then
                        ' The comparison is exact and case-sensitive, so "success" or "Success "
                        ' gets the red style. A table with only five columns never reaches index
                        ' 5, so column 4 is hidden but no cell is coloured.
                        If dt.Rows(c).Item(4).ToString = "Success" Then
                            tableString = tableString & "<td style='margin: 0; padding: 4px; border-width: 1px 1px 0 0; border-style: solid; vertical-align: top; border-color: #ebebeb; background-color: #c6efce; color: #007b74;'>" & dt.Rows(c).Item(r).ToString & "</td>"
                        Else
                            tableString = tableString & "<td style='margin: 0; padding: 4px; border-width: 1px 1px 0 0; border-style: solid; vertical-align: top; border-color: #ebebeb; background-color: #ffc7ce; color: #9c0006;'>" & dt.Rows(c).Item(r).ToString & "</td>"
                        End If
                    Else
                        tableString = tableString & "<td style='margin: 0; padding: 4px; border-width: 1px 1px 0 0; border-style: solid; vertical-align: top; border-color: #ebebeb;'>" & dt.Rows(c).Item(r).ToString & "</td>"
                    End If
                End If

                r += 1
            Loop

            tableString = tableString & "</tr>"
            c += 1

        Loop

        tableString = tableString & "</table>"

        Return tableString

    End Function

    ''' <summary>
    ''' Uses the same layout as FormatResetResultsDataTable, but hides column 6 and colours column 7
    ''' by it. The table therefore needs at least eight columns before any cell is coloured.
    ''' </summary>
    Public Function FormatPasswordValidationResultsDataTable(ByVal dt As DataTable) As String

        Dim tableString As String

        tableString = "<table style='font-size: 10pt; font-family: verdana; border-width: 0 0 1px 1px; border-spacing: 0; border-collapse: collapse; border-style: solid; border-color: #ebebeb;'>"

        tableString = tableString & "<tr>"

        Dim c As Integer = 0
        Do Until c = dt.Columns.Count

            If c = 6 Then
                ' do nothing
            Else
                ' display data
                tableString = tableString & "<td style='background-color: " & BaseColor & "; color: #ffffff; margin: 0; padding: 4px; border-width: 1px 1px 0 0; border-style: solid; vertical-align: top; border-color: #ebebeb;'>" & dt.Columns(c).ColumnName & "</td>"
            End If

            c += 1
        Loop

        tableString = tableString & "</tr>"
        c = 0

        Do Until c = dt.Rows.Count
            tableString = tableString & "<tr>"
            Dim r As Integer = 0
            Do Until r = dt.Columns.Count
                If r = 6 Then
                    ' do nothing
                Else
                    If r = 7 Then
                        ' The status is read from column 6 of the same row, not from the cell
                        ' being rendered.
                        If dt.Rows(c).Item(6).ToString = "Success" Then
                            tableString = tableString & "<td style='margin: 0; padding: 4px; border-width: 1px 1px 0 0; border-style: solid; vertical-align: top; border-color: #ebebeb; background-color: #c6efce; color: #007b74;'>" & dt.Rows(c).Item(r).ToString & "</td>"
                        Else
                            tableString = tableString & "<td style='margin: 0; padding: 4px; border-width: 1px 1px 0 0; border-style: solid; vertical-align: top; border-color: #ebebeb; background-color: #ffc7ce; color: #9c0006;'>" & dt.Rows(c).Item(r).ToString & "</td>"
                        End If
                    Else
                        tableString = tableString & "<td style='margin: 0; padding: 4px; border-width: 1px 1px 0 0; border-style: solid; vertical-align: top; border-color: #ebebeb;'>" & dt.Rows(c).Item(r).ToString & "</td>"
                    End If
                End If

                r += 1
            Loop

            tableString = tableString & "</tr>"
            c += 1

        Loop

        tableString = tableString & "</table>"

        Return tableString

    End Function

    ''' <summary>
    ''' Uses the same layout again, with column 3 hidden and column 4 coloured green or red by it.
    ''' At least five columns are needed for the colouring to take effect.
    ''' </summary>
    Public Function FormatValidateResultsDataTable(ByVal dt As DataTable) As String

        Dim tableString As String

        tableString = "<table style=""font-size: 10pt; font-family: verdana; border-width: 0 0 1px 1px; border-spacing: 0; border-collapse: collapse; border-style: solid; border-color: #ebebeb;"">"

        tableString = tableString & "<tr>"

        Dim c As Integer = 0
        Do Until c = dt.Columns.Count

            If c = 3 Then
                ' do nothing
            Else
                ' display data
                tableString = tableString & "<td style='background-color: " & BaseColor & "; color: #ffffff; margin: 0; padding: 4px; border-width: 1px 1px 0 0; border-style: solid; vertical-align: top; border-color: #ebebeb;'>" & dt.Columns(c).ColumnName & "</td>"
            End If

            c += 1
        Loop

        tableString = tableString & "</tr>"
        c = 0

        Do Until c = dt.Rows.Count
            tableString = tableString & "<tr>"
            Dim r As Integer = 0
            Do Until r = dt.Columns.Count
                If r = 3 Then
                    ' do nothing
                Else
                    If r = 4 Then
                        ' The status is read from column 3 of the same row; only the exact text
                        ' "Success" gives the green style.
                        If dt.Rows(c).Item(3).ToString = "Success" Then
                            tableString = tableString & "<td style='margin: 0; padding: 4px; border-width: 1px 1px 0 0; border-style: solid; vertical-align: top; border-color: #ebebeb; background-color: #c6efce; color: #007b74;'>" & dt.Rows(c).Item(r).ToString & "</td>"
                        Else
                            tableString = tableString & "<td style='margin: 0; padding: 4px; border-width: 1px 1px 0 0; border-style: solid; vertical-align: top; border-color: #ebebeb; background-color: #ffc7ce; color: #9c0006;'>" & dt.Rows(c).Item(r).ToString & "</td>"
                        End If
                    Else
                        tableString = tableString & "<td style='margin: 0; padding: 4px; border-width: 1px 1px 0 0; border-style: solid; vertical-align: top; border-color: #ebebeb;'>" & dt.Rows(c).Item(r).ToString & "</td>"
                    End If
                End If

                r += 1
            Loop

            tableString = tableString & "</tr>"
            c += 1

        Loop

        tableString = tableString & "</table>"

        Return tableString

    End Function

    ''' <summary>
    ''' Returns a sorted copy built from the table's default view. The direction is appended as
    ''' given, so it must be a sort keyword the DataView accepts, such as ASC or DESC; colName
    ''' "Title" with "DESC" gives the sort "Title DESC". The input table's rows keep their order,
    ''' but its DefaultView.Sort keeps the new expression afterwards.
    ''' </summary>
    Public Shared Function SortDataTable(ByVal dt As DataTable, ByVal colName As String, ByVal direction As String) As DataTable

        dt.DefaultView.Sort = colName & " " & direction
        dt = dt.DefaultView.ToTable
        Return dt

    End Function

#End Region

#Region "Timers For Cleanup Activity"

    ''' <summary>
    ''' On each tick of CleanupUploadTimer, deletes files in the upload folder under
    ''' PasswordstatePath whose last write was more than five minutes ago. The whole tick is skipped
    ''' while maintenance mode is on. Only files directly in the folder are examined; subfolders are
    ''' left alone.
    ''' </summary>
    Private Sub CleanupUploadTimer_Elapsed(sender As Object, e As ElapsedEventArgs) Handles CleanupUploadTimer.Elapsed

        If MainenanceModeEnabled = True Then        ' Do not run if the service is in Maintenance_Mode
            Return
        End If

        Dim UploadPath As String
        UploadPath = PasswordstatePath & "\upload\"
        'Creating an array to hold file names
        Dim arrFiles As String()
        'Populate array with file names
        arrFiles = Directory.GetFiles(UploadPath)
        'Create a file info object
        Dim fi As FileInfo
        'Loop through files
        For Each strFile As String In arrFiles
            'Assign one file to file info
            fi = New FileInfo(strFile)
            'Cannot delete the text file
            If fi.Name = "dummyfile.txt" Then
                ' This is the only file exempt from the age check.
                Continue For
            End If

            'Now check last write time of file
            Dim lwt As DateTime
            ' LastWriteTime is local time and is compared with local Date.Now, so both sides use
            ' the same clock.
            lwt = fi.LastWriteTime
            'If older than five minutes, remove it.
            If lwt < Date.Now - (New TimeSpan(0, 5, 0)) Then
                ' On a tick at 10:00:00, a file last written at 09:54:59 is deleted, while one
                ' written at exactly 09:55:00 is kept because the test is strictly older. A file
                ' that cannot be deleted makes Delete throw, which ends this tick and leaves the
                ' remaining files for a later one.
                fi.Delete()
            End If

        Next


    End Sub

#End Region

End Class
