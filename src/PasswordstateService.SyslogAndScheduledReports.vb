' Adds database helper routines to the service class: display-name lookups, clean-up of
' access-control rows for password lists, forwarding of new audit rows to a syslog server over
' UDP, a 0–4 password strength score, and selecting and running the scheduled reports that are due
' now. Every database method opens its own OLE DB connections from strDBConnectionString, using
' the SQLOLEDB provider. Most of these methods write errors to the event log instead of throwing;
' UpdateOneTimeReportSchedule and getPasswordStrength do not catch at all. The state they share
' lives in the database: the SystemSettings.SyslogLastAuditRecord watermark, which
' SendPendingSysLogEvents reads and advances, and Reports.ExecuteReportAt, which
' QueryScheduledReports matches and then resets through UpdateOneTimeReportSchedule or
' ClearExecuteReportAtValue.
Imports System.ServiceProcess
Imports System.DirectoryServices.AccountManagement
Imports System.Security
Imports System.Security.Principal
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Net.Mail
Imports System.ComponentModel
Imports System.Threading
Imports System.Configuration.Install
Imports System.Net.WebRequestMethods
Imports System.Net
Imports System.Xml.XPath
Imports System.Security.AccessControl
Imports Microsoft.Win32
Imports Moserware.Security.Cryptography
Imports Moserware.Security
Imports System.Runtime.InteropServices
Imports System.Web.UI
Imports System.Web
Imports System.Management
Imports System.Management.Automation
Imports System.Management.Automation.Runspaces
Imports System.Web.Script
Imports System.Web.Script.Serialization
Imports System.windows.Forms
Imports Newtonsoft.Json
Imports System.Net.Security
Imports System.IO.Compression


Partial Public Class PasswordstateService
    Inherits ServiceBase

#Region "Private Functions"
    ''' <summary>
    ''' Returns the name of the group with this ID. The result is the empty string when no row
    ''' matches or when any error occurs, because the error is logged and not rethrown. If several
    ''' rows match, the last one read wins.
    ''' </summary>
    Public Function GetSecurityGroupName(SecurityGroupID As String) As String
        Dim strCurrentFunction As String = ""
        Dim strSQL As String = ""
        Dim strSecurityGroupName As String = ""

        'Open up our database connection
        Try

            Using conn As New System.Data.OleDb.OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
                conn.Open()

                strSQL = "SELECT SecurityGroupName "
                strSQL = strSQL + "FROM [SecurityGroups] "
                strSQL = strSQL + "WHERE (SecurityGroupID = ?)"

                Dim cmd As New System.Data.OleDb.OleDbCommand(strSQL, conn)
                ' OLE DB binds parameters by position to the ? placeholders, so the name given
                ' here is only a label and the order of AddWithValue calls must follow the order
                ' of the placeholders.
                cmd.Parameters.AddWithValue("SecurityGroupID", SecurityGroupID)

                Dim reader As System.Data.OleDb.OleDbDataReader = cmd.ExecuteReader()

                If reader.HasRows Then
                    While reader.Read()
                        strSecurityGroupName = reader("SecurityGroupName").ToString()
                    End While
                End If

                reader.Dispose()
                cmd.Dispose()
                conn.Dispose()
            End Using

        Catch ex As Exception
            ' Callers cannot tell a logged failure from a missing group, since both return the
            ' empty string.
            EventLog.WriteEntry("An error has occurred executing the call 'GetSecurityGroupName' - " & ex.Message & "&stacktrace=" & ex.StackTrace, EventLogEntryType.Error)
        End Try

        Return strSecurityGroupName
    End Function

    ''' <summary>
    ''' Builds "FirstName Surname" for the user, or the empty string if there is no match or an
    ''' error is logged.
    ''' </summary>
    Public Function GetUsersFullName(UserID As String) As String
        Dim strCurrentFunction As String = ""
        Dim strSQL As String = ""
        Dim strUsersFullName As String = ""

        'Open up our database connection
        Try
            Using conn As New System.Data.OleDb.OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
                conn.Open()

                strSQL = "SELECT FirstName, Surname "
                strSQL = strSQL + "FROM [UserAccounts] "
                strSQL = strSQL + "WHERE (UserID = ?)"

                Dim cmd As New System.Data.OleDb.OleDbCommand(strSQL, conn)
                cmd.Parameters.AddWithValue("UserID", UserID)

                Dim reader As System.Data.OleDb.OleDbDataReader = cmd.ExecuteReader()

                If reader.HasRows Then
                    While reader.Read()
                        ' A NULL column becomes the empty string through DBNull.ToString. For
                        ' example, FirstName "Ann" with a NULL Surname gives "Ann " with a
                        ' trailing space.
                        strUsersFullName = reader("FirstName").ToString() + " " + reader("Surname").ToString()
                    End While
                End If

                reader.Dispose()
                cmd.Dispose()
                conn.Dispose()
            End Using

        Catch ex As Exception
            EventLog.WriteEntry("An error has occurred executing the call 'GetUsersFullName' - " & ex.Message & "&stacktrace=" & ex.StackTrace, EventLogEntryType.Error)
        End Try

        Return strUsersFullName
    End Function

    ''' <summary>
    ''' For each guest-permission ('G') row in PasswordListsACL for this list, deletes that row
    ''' unless the same group or user still has at least one direct PasswordsACL entry on a password
    ''' in the list. Example: list 7 has a guest row for user 12. If user 12 holds any PasswordsACL
    ''' row on a password in list 7, the guest row stays; otherwise it is deleted.
    ''' </summary>
    Public Sub CleanupGuestAccess(PasswordListID As Integer)
        Dim strCurrentFunction As String = ""
        Dim strSQL As String = ""
        Dim strCount As String = ""
        Dim intReturnCode As Integer = 0

        Try
            ' The outer reader stays open on this connection for the whole loop, so each lookup
            ' (conn2) and each delete (conn3) runs on a separate connection.
            Using conn As New System.Data.OleDb.OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
                Dim cmd As New System.Data.OleDb.OleDbCommand(strSQL, conn)

                conn.Open()

                strSQL = "SELECT PasswordListACLID, SecurityGroupID, UserID "
                strSQL = strSQL + "FROM [PasswordListsACL] "
                strSQL = strSQL + "WHERE (PasswordListsACL.Permissions = 'G') AND (PasswordListsACL.PasswordListID = ?)"

                cmd = New System.Data.OleDb.OleDbCommand(strSQL, conn)
                cmd.Parameters.AddWithValue("@PasswordListID", PasswordListID)

                Dim reader As System.Data.OleDb.OleDbDataReader = cmd.ExecuteReader()

                If reader.HasRows Then
                    While reader.Read()
                        ' A row with a non-empty SecurityGroupID is treated as a group grant. Any
                        ' other row is treated as a user grant and matched on UserID.
                        If reader("SecurityGroupID").ToString() <> "" Then ' delete all relevant passwordsACL records for guest access for users within a security group

                            Using conn2 As New System.Data.OleDb.OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
                                Dim cmd2 As New System.Data.OleDb.OleDbCommand(strSQL, conn2)

                                conn2.Open()

                                ' Only the existence of rows matters here. HasRows below decides
                                ' the outcome and the IDs are never read.
                                strSQL = "SELECT PasswordsACL.PasswordACLID "
                                strSQL = strSQL + "FROM [PasswordsACL] "
                                strSQL = strSQL + "INNER JOIN [Passwords] ON Passwords.PasswordID = PasswordsACL.PasswordID "
                                strSQL = strSQL + "INNER JOIN [PasswordLists] ON PasswordLists.PasswordListID = Passwords.PasswordListID "
                                strSQL = strSQL + "WHERE ([PasswordLists].PasswordListID = ?) AND (PasswordsACL.SecurityGroupID = ?)"

                                cmd2 = New System.Data.OleDb.OleDbCommand(strSQL, conn2)
                                cmd2.Parameters.AddWithValue("@PasswordListID", PasswordListID)
                                cmd2.Parameters.AddWithValue("@SecurityGroupID", reader("SecurityGroupID"))

                                Dim reader2 As System.Data.OleDb.OleDbDataReader = cmd2.ExecuteReader()

                                If reader2.HasRows Then
                                    ' do nothing - we have found a Users Direct ACL entry for a Password, so ignore the guest access
                                Else

                                    'If we get to here, we haven't found Direct ACL entries to Password records for this User, so delete the guest access record
                                    Using conn3 As New System.Data.OleDb.OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
                                        Dim cmd3 As New System.Data.OleDb.OleDbCommand(strSQL, conn3)

                                        ' Deletes just the single guest row currently held by the
                                        ' outer reader, identified by its PasswordListACLID.
                                        strSQL = "DELETE FROM [PasswordListsACL] WHERE (PasswordListACLID = ?)"
                                        cmd3 = New System.Data.OleDb.OleDbCommand(strSQL, conn3)
                                        cmd3.Parameters.AddWithValue("PasswordListACLID", reader("PasswordListACLID"))

                                        conn3.Open()
                                        intReturnCode = cmd3.ExecuteNonQuery()
                                        conn3.Close()

                                        cmd3.Dispose()
                                        conn3.Dispose()
                                    End Using

                                End If

                                reader2.Dispose()
                                cmd2.Dispose()
                                conn2.Dispose()
                            End Using

                        Else ' delete all relevant passwordsACL records for guest access for a single user

                            Using conn2 As New System.Data.OleDb.OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
                                Dim cmd2 As New System.Data.OleDb.OleDbCommand(strSQL, conn2)

                                conn2.Open()

                                ' Same check as the group branch, but it matches direct
                                ' PasswordsACL entries on the user's ID.
                                strSQL = "SELECT PasswordsACL.PasswordACLID "
                                strSQL = strSQL + "FROM [PasswordsACL] "
                                strSQL = strSQL + "INNER JOIN [Passwords] ON Passwords.PasswordID = PasswordsACL.PasswordID "
                                strSQL = strSQL + "INNER JOIN [PasswordLists] ON PasswordLists.PasswordListID = Passwords.PasswordListID "
                                strSQL = strSQL + "WHERE ([PasswordLists].PasswordListID = ?) AND (PasswordsACL.UserID = ?)"

                                cmd2 = New System.Data.OleDb.OleDbCommand(strSQL, conn2)
                                cmd2.Parameters.AddWithValue("@PasswordListID", PasswordListID)
                                cmd2.Parameters.AddWithValue("@UserID", reader("UserID"))

                                Dim reader2 As System.Data.OleDb.OleDbDataReader = cmd2.ExecuteReader()

                                If reader2.HasRows Then
                                    ' do nothing - we have found a Users Direct ACL entry for a Password, so ignore the guest access
                                Else

                                    'If we get to here, we haven't found Direct ACL entries to Password records for this User, so delete the guest access record
                                    Using conn3 As New System.Data.OleDb.OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
                                        Dim cmd3 As New System.Data.OleDb.OleDbCommand(strSQL, conn3)

                                        ' Deletes the guest row for this user. Other guest rows
                                        ' are handled on later iterations of the outer loop.
                                        strSQL = "DELETE FROM [PasswordListsACL] WHERE (PasswordListACLID = ?)"
                                        cmd3 = New System.Data.OleDb.OleDbCommand(strSQL, conn3)
                                        cmd3.Parameters.AddWithValue("PasswordListACLID", reader("PasswordListACLID"))

                                        conn3.Open()
                                        intReturnCode = cmd3.ExecuteNonQuery()
                                        conn3.Close()

                                        cmd3.Dispose()
                                        conn3.Dispose()
                                    End Using

                                End If

                                reader2.Dispose()
                                cmd2.Dispose()
                                conn2.Dispose()
                            End Using

                        End If
                    End While
                End If

                reader.Dispose()
                cmd.Dispose()
                conn.Dispose()
            End Using

        Catch ex As Exception
            EventLog.WriteEntry("An error has occurred executing the call 'CleanupGuestAccess' - " & ex.Message & "&stacktrace=" & ex.StackTrace, EventLogEntryType.Error)
        End Try

    End Sub

    ''' <summary>
    ''' Removes every PasswordsACL row the member holds on passwords in this list, but only when the
    ''' member has no PasswordListsACL row on the list at all, of any permission. MemberType must be
    ''' exactly "User Account" to match on UserID; any other value treats IDValue as a
    ''' SecurityGroupID.
    ''' </summary>
    Public Sub CleanOrphanedPasswordACLRecords(MemberType As String, IDValue As String, PasswordListID As Integer)
        Dim strCurrentFunction As String = ""
        Dim strSQL As String = ""
        Dim intReturnCode As Integer = 0

        Try
            If MemberType = "User Account" Then

                Using conn As New System.Data.OleDb.OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
                    conn.Open()

                    strSQL = "SELECT PasswordListACLID "
                    strSQL = strSQL + "FROM [PasswordListsACL] "
                    strSQL = strSQL + "WHERE (PasswordListID = ?) AND (UserID = ?)"

                    Dim cmd As New System.Data.OleDb.OleDbCommand(strSQL, conn)
                    cmd.Parameters.AddWithValue("@PasswordListID", PasswordListID)
                    cmd.Parameters.AddWithValue("@UserID", IDValue)

                    Dim reader As System.Data.OleDb.OleDbDataReader = cmd.ExecuteReader()

                    ' Any list-level row for the member, guest rows included, leaves the member's
                    ' password-level rows untouched.
                    If reader.HasRows Then
                        ' do nothing
                    Else

                        Using conn2 As New System.Data.OleDb.OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
                            ' A single DELETE with an IN subquery walks PasswordLists, Passwords
                            ' and PasswordsACL, so every matching password-level row goes in one
                            ' statement.
                            strSQL = "DELETE FROM PasswordsACL "
                            strSQL = strSQL + "WHERE PasswordACLID IN ("
                            strSQL = strSQL + "SELECT PasswordsACL.PasswordACLID "
                            strSQL = strSQL + "FROM PasswordLists "
                            strSQL = strSQL + "INNER JOIN Passwords ON PasswordLists.PasswordListID = Passwords.PasswordListID "
                            strSQL = strSQL + "INNER JOIN PasswordsACL ON Passwords.PasswordID = PasswordsACL.PasswordID "
                            strSQL = strSQL + "WHERE (PasswordLists.PasswordListID = ?) AND (PasswordsACL.UserID = ?))"

                            Dim cmd2 As New System.Data.OleDb.OleDbCommand(strSQL, conn2)
                            cmd2.Parameters.AddWithValue("PasswordListID", PasswordListID)
                            cmd2.Parameters.AddWithValue("UserID", IDValue)

                            conn2.Open()
                            intReturnCode = cmd2.ExecuteNonQuery()
                            conn2.Close()

                            cmd2.Dispose()
                            conn2.Dispose()
                        End Using

                    End If

                    reader.Dispose()
                    cmd.Dispose()
                    conn.Dispose()
                End Using

            Else

                Using conn As New System.Data.OleDb.OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
                    conn.Open()

                    strSQL = "SELECT PasswordListACLID "
                    strSQL = strSQL + "FROM [PasswordListsACL] "
                    strSQL = strSQL + "WHERE (PasswordListID = ?) AND (SecurityGroupID = ?)"

                    Dim cmd As New System.Data.OleDb.OleDbCommand(strSQL, conn)
                    cmd.Parameters.AddWithValue("@PasswordListID", PasswordListID)
                    cmd.Parameters.AddWithValue("@SecurityGroupID", IDValue)

                    Dim reader As System.Data.OleDb.OleDbDataReader = cmd.ExecuteReader()

                    ' Group branch, mirroring the user branch: it deletes only when the group has
                    ' no row left in PasswordListsACL for this list.
                    If reader.HasRows Then
                        ' do nothing
                    Else

                        Using conn2 As New System.Data.OleDb.OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
                            strSQL = "DELETE FROM PasswordsACL "
                            strSQL = strSQL + "WHERE PasswordACLID IN ("
                            strSQL = strSQL + "SELECT PasswordsACL.PasswordACLID "
                            strSQL = strSQL + "FROM PasswordLists "
                            strSQL = strSQL + "INNER JOIN Passwords ON PasswordLists.PasswordListID = Passwords.PasswordListID "
                            strSQL = strSQL + "INNER JOIN PasswordsACL ON Passwords.PasswordID = PasswordsACL.PasswordID "
                            strSQL = strSQL + "WHERE (PasswordLists.PasswordListID = ?) AND (PasswordsACL.SecurityGroupID = ?))"

                            Dim cmd2 As New System.Data.OleDb.OleDbCommand(strSQL, conn2)
                            cmd2.Parameters.AddWithValue("PasswordListID", PasswordListID)
                            cmd2.Parameters.AddWithValue("SecurityGroupID", IDValue)

                            conn2.Open()
                            intReturnCode = cmd2.ExecuteNonQuery()
                            conn2.Close()

                            cmd2.Dispose()
                            conn2.Dispose()
                        End Using

                    End If

                    reader.Dispose()
                    cmd.Dispose()
                    conn.Dispose()
                End Using

            End If

        Catch ex As Exception
            EventLog.WriteEntry("An error has occurred executing the call 'CleanOrphanedPasswordACLRecords' - " & ex.Message & "&stacktrace=" & ex.StackTrace, EventLogEntryType.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Sends every Auditing row whose AuditID is above SystemSettings.SyslogLastAuditRecord as one
    ''' UDP datagram to strSyslogServer on strSyslogServerPort. It then stores the AuditID of the
    ''' last row read as the new watermark, so the next call starts after it.
    ''' </summary>
    Public Sub SendPendingSysLogEvents()
        Dim strSQL As String = ""

        Dim LastAuditRecordProcessed As Integer = 0
        Dim intNumberOfUpdates As Integer = 0

        ' Get the primary IP of the current machine that Passwordstate is running on and use for SysLog enetries
        Dim ipAddress As String = (System.Net.Dns.GetHostEntry(System.Net.Dns.GetHostName()).AddressList.FirstOrDefault(
                                    Function(ip As System.Net.IPAddress) ip.AddressFamily = System.Net.Sockets.AddressFamily.InterNetwork)).ToString()

        Dim syslogClient As System.Net.Sockets.UdpClient = Nothing
        Dim asen As New System.Text.ASCIIEncoding

        Try
            ' Get the audit records not yet processed from the Syslog perspective
            Using conn As New System.Data.OleDb.OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
                conn.Open()

                strSQL = "SELECT * "
                strSQL = strSQL + "FROM [Auditing] "
                strSQL = strSQL + "WHERE (AuditID > (SELECT SyslogLastAuditRecord FROM [SystemSettings]))"

                Dim cmd As New System.Data.OleDb.OleDbCommand(strSQL, conn)
                Dim reader As System.Data.OleDb.OleDbDataReader = cmd.ExecuteReader()

                If reader.HasRows Then

                    While reader.Read()
                        ' The watermark is taken before the send, so a row whose send fails still
                        ' counts as processed (see the Catch block).
                        LastAuditRecordProcessed = reader("AuditID")

                        ' A new client is created and closed for each record. Because the
                        ' constructor fixes the remote host and port, Send needs no endpoint
                        ' argument.
                        syslogClient = New System.Net.Sockets.UdpClient(strSyslogServer, strSyslogServerPort) 'connect to syslog-ng server

                        ' This fixed value fills the leading angle-bracket field of every message.
                        Dim input = 110 ' from http://serverfault.com/questions/377855/whats-the-syslog-direction-number-facility-and-severity-levels

                        ' Produces "<110>yyyy-MM-dd HH:mm:ss <host IPv4>   <label>: <Description>
                        ' Client IP Address = <IPAddress>". Argument {3} is a single space, so
                        ' three spaces separate the host IP from the text. The quoted '-' and ':'
                        ' stay literal whatever the current culture's separators are.
                        Dim msg = String.Format("<{0}>{1} {2} {3} {4}", _
                            input,
                            CType(reader("AuditDate"), DateTime).ToString("yyyy'-'MM'-'dd HH':'mm':'ss"),
                            ipAddress,
                            " ",
                            "Passwordstate: " + reader("Description").ToString() + " Client IP Address = " + reader("IPAddress").ToString)

                        ' ASCII encoding replaces any character outside ASCII with '?', so
                        ' accented text in descriptions arrives altered.
                        Dim bytesSent = asen.GetBytes(msg)

                        syslogClient.Send(bytesSent, bytesSent.Length)

                        syslogClient.Close()
                        syslogClient = Nothing

                    End While

                End If

                reader.Dispose()
                cmd.Dispose()
                conn.Dispose()
            End Using

            ' Update our last audit record processed in the database
            If LastAuditRecordProcessed > 0 Then
                Using conn2 As New System.Data.OleDb.OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
                    strSQL = "UPDATE [SystemSettings] SET SyslogLastAuditRecord = ?"

                    Dim cmd2 As New System.Data.OleDb.OleDbCommand(strSQL, conn2)
                    cmd2.Parameters.AddWithValue("SyslogLastAuditRecord", LastAuditRecordProcessed)

                    conn2.Open()
                    intNumberOfUpdates = cmd2.ExecuteNonQuery()
                    conn2.Close()

                    cmd2.Dispose()
                    conn2.Dispose()
                End Using
            End If

        Catch ex As Exception

            ' Update our last audit record processed in the database so we don't send the same message over and over again
            If LastAuditRecordProcessed > 0 Then
                Using conn2 As New System.Data.OleDb.OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
                    strSQL = "UPDATE [SystemSettings] SET SyslogLastAuditRecord = ?"

                    Dim cmd2 As New System.Data.OleDb.OleDbCommand(strSQL, conn2)
                    cmd2.Parameters.AddWithValue("SyslogLastAuditRecord", LastAuditRecordProcessed)

                    conn2.Open()
                    intNumberOfUpdates = cmd2.ExecuteNonQuery()
                    conn2.Close()

                    cmd2.Dispose()
                    conn2.Dispose()
                End Using
            End If

            EventLog.WriteEntry("An error has occurred executing the call 'SendPendingSysLogEvents' - " & ex.Message & "&stacktrace=" & ex.StackTrace, EventLogEntryType.Error)
        End Try
    End Sub


    ''' <summary>
    ''' Returns floor(score / 100 × 4). The score is the sum of four weighted parts read from
    ''' strWeightings as "length;numeric;case;symbol", so weightings totalling 100 map a perfect
    ''' password to 4, and larger totals can exceed 4. Example with "25;25;25;25", preferred length
    ''' 12, an 8-character password with 2 digits and both cases, minimum symbols 0: length 8/12×25
    ''' = 16.67, numeric +25, case +25, symbols 8/12×25 = 16.67. The total is 83.33, giving 3.33,
    ''' which floors to 3.
    ''' </summary>
    Public Function getPasswordStrength(strPassword As String, strWeightings As String, intPreferredPasswordLength As Integer, intMinLowerCaseChars As Integer,
                                        intMinimumNumericCharacters As Integer, intMinimumSymbolCharacters As Integer, intMinUpperCaseChars As Integer,
                                        boolRequiresUpperAndLowerCaseCharacters As Boolean) As Integer

        ' Default score. 
        Dim decScore As Decimal = 0

        Dim Weightings As String() = strWeightings.Split(";"c)
        ' Each part goes through CInt, so fewer than four parts or a non-numeric part throws. This
        ' method has no Try, so the exception reaches the caller.
        Dim intWeightingLength = CInt(Weightings(0))
        Dim intWeightingNumeric = CInt(Weightings(1))
        Dim intWeightingUpperLowerCase = CInt(Weightings(2))
        Dim intWeightingNonAlphaNumeric = CInt(Weightings(3))

        ' PASSWORD LENGTH  
        Dim intPasswordLengthRatio As Double = CType(strPassword.Length, Double) / CType(intPreferredPasswordLength, Double)
        ' The cap means passwords longer than the preferred length earn no more than the full
        ' length weighting.
        If (intPasswordLengthRatio > 1) Then
            intPasswordLengthRatio = 1
        End If
        Dim intLength As Decimal = CDec(intPasswordLengthRatio * intWeightingLength)

        decScore += intLength

        ' NUMERIC  
        If intMinimumNumericCharacters > 0 Then

            Dim intNumbers As Integer = getRegexCount("[0-9]", strPassword)

            ' Once a minimum is set, the part is all or nothing. For example, a minimum of 2 with
            ' one digit adds 0.
            If intNumbers >= intMinimumNumericCharacters Then
                decScore += intWeightingNumeric

            End If
        Else
            ' we don't have a minimum number of characters, so add a percentage of the full scoring
            decScore += CType(intPasswordLengthRatio * intWeightingNumeric, Double)
        End If

        ' UPPER & LOWER CASE  

        If boolRequiresUpperAndLowerCaseCharacters Then

            Dim intLowerCase As Integer = getRegexCount("[a-z]", strPassword)
            Dim intUpperCase As Integer = getRegexCount("[A-Z]", strPassword)

            ' Points are awarded when at least one letter exists and both minimums are met. With a
            ' minimum of 0 for upper case, "abc" still earns the full weighting, since 3 ≥ its
            ' lower-case minimum and 0 ≥ 0.
            If (intLowerCase > 0) Or (intUpperCase > 0) Then
                If (intLowerCase >= intMinLowerCaseChars) And (intUpperCase >= intMinUpperCaseChars) Then
                    decScore += intWeightingUpperLowerCase
                End If
            End If
        Else
            ' we don't require Uppper and Lower case characters to be present, anything we find will have to increase the score
            decScore += CType(intPasswordLengthRatio * intWeightingUpperLowerCase, Double)
        End If

        ' NON-ALPHANUMERIC  
        If intMinimumSymbolCharacters > 0 Then

            ' Anything other than an ASCII letter, digit, space or comma counts as a symbol. The
            ' commas inside the class are literal, so ',' is not counted.
            Dim SymbolMatches As Integer = getRegexCount("[^a-z,A-Z,0-9,\x20]", strPassword)

            If (SymbolMatches >= intMinimumSymbolCharacters) Then
                decScore += intWeightingNonAlphaNumeric
            End If

        Else
            ' we don't have a minimum number of characters, so add a percentage of the full scoring
            decScore += CType(intPasswordLengthRatio * intWeightingNonAlphaNumeric, Double)
        End If

        ' Divide our score by our maximum possible score which will result in a decimal value representing our total score as a percentage.  
        ' Then multiply by 4 to get a score out of 4. Round down to nearest whole number. Should now be a value between "0" and "4".  
        Dim result As Integer = Convert.ToInt32(Math.Floor((decScore / 100) * 4))

        Return result

    End Function

    ''' <summary>
    ''' Returns the number of non-overlapping matches of the pattern in testString, or 0 when
    ''' testString is Nothing or empty. In VB, comparing a String with Nothing treats Nothing as the
    ''' empty string, so both tests check the same thing.
    ''' </summary>
    Public Function getRegexCount(regex As String, testString As String) As Integer
        Dim matchCount As Integer = 0

        If ((testString <> Nothing) And (testString <> "")) Then
            ' Matching is case-sensitive, which is why the caller passes separate [a-z] and [A-Z]
            ' classes.
            Dim matches As MatchCollection = System.Text.RegularExpressions.Regex.Matches(testString, regex, RegexOptions.Compiled)
            If (matches.Count <> 0) Then
                matchCount = matches.Count
            End If
        End If

        Return matchCount
    End Function


    ''' <summary>
    ''' Loads the enabled reports that are due in the current minute and keeps those whose owner has
    ''' an email address and passes CheckSecurityAdminRole. It starts one Task per report through
    ''' ReportJob, updates each report's one-off execution time, then blocks until all tasks finish.
    ''' Failures inside tasks are logged one by one through the AggregateException handler.
    ''' </summary>
    Public Sub QueryScheduledReports()
        Dim strSQL As String = ""

        Dim tblScheduledReports As New DataTable

        'Add the columns to this table
        tblScheduledReports.Columns.Add("ReportID").DataType = GetType(System.Int32)
        tblScheduledReports.Columns.Add("ReportName")
        tblScheduledReports.Columns.Add("Description")
        tblScheduledReports.Columns.Add("ReportType").DataType = GetType(System.Int32)
        tblScheduledReports.Columns.Add("FileName")
        tblScheduledReports.Columns.Add("AppendDate")
        tblScheduledReports.Columns.Add("ExpiringPasswordsPeriod")
        tblScheduledReports.Columns.Add("AuditingPasswordListID")
        tblScheduledReports.Columns.Add("AuditingActivity")
        tblScheduledReports.Columns.Add("AuditingQueryLastDays")
        tblScheduledReports.Columns.Add("AuditingPlatform")
        tblScheduledReports.Columns.Add("ReportHour")
        tblScheduledReports.Columns.Add("ReportMinute")
        tblScheduledReports.Columns.Add("Interval")
        tblScheduledReports.Columns.Add("DayOfWeek")
        tblScheduledReports.Columns.Add("DayOfMonth")
        tblScheduledReports.Columns.Add("UserID")
        tblScheduledReports.Columns.Add("FirstName")
        tblScheduledReports.Columns.Add("Surname")
        tblScheduledReports.Columns.Add("EmailAddress")
        tblScheduledReports.Columns.Add("IsSecurityAdmin")
        tblScheduledReports.Columns.Add("HasRole")
        tblScheduledReports.Columns.Add("AuditingHAInstance")
        tblScheduledReports.Columns.Add("DoNotSendEmailNoResults").DataType = GetType(System.Boolean)
        tblScheduledReports.Columns.Add("CCEmailAddresses")
        tblScheduledReports.Columns.Add("QueryExpiredPasswords").DataType = GetType(System.Boolean)
        tblScheduledReports.Columns.Add("RepeatReport").DataType = GetType(System.Boolean)
        tblScheduledReports.Columns.Add("RepeatReportHour")
        tblScheduledReports.Columns.Add("RepeatReportMinute")
        tblScheduledReports.Columns.Add("ExecuteReportAt")
        tblScheduledReports.Columns.Add("AuditingQueryLastHours")
        tblScheduledReports.Columns.Add("AuditingQueryLastMins")

        Try

            Using conn As New System.Data.OleDb.OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
                conn.Open()

                ' The current time is captured once so every condition compares against the same
                ' instant.
                strSQL = "DECLARE @CurrentDateTime DATETIME "
                strSQL = strSQL + "SET @CurrentDateTime = GETDATE() "

                strSQL = strSQL + "SELECT Reports.*, UserAccounts.FirstName, UserAccounts.Surname, UserAccounts.EmailAddress "
                strSQL = strSQL + "FROM [Reports] "
                strSQL = strSQL + "INNER JOIN [UserAccounts] ON UserAccounts.UserID = Reports.UserID "
                strSQL = strSQL + "WHERE (Reports.Enabled = 1) "
                ' Daily ('D') reports match on hour and minute only, so a report is selected only
                ' in the single minute whose hour and minute equal its own.
                strSQL = strSQL + "AND (((Interval = 'D') AND (DATEPART(HOUR, @CurrentDateTime) = ReportHour) AND (DATEPART(MINUTE, @CurrentDateTime) = ReportMinute)) "
                ' Weekly ('W') reports also compare DayOfWeek with the weekday number that SQL
                ' Server reports, which depends on the server's DATEFIRST setting.
                strSQL = strSQL + "OR ((Interval = 'W') AND (DATEPART(HOUR, @CurrentDateTime) = ReportHour) AND (DATEPART(MINUTE, @CurrentDateTime) = ReportMinute) AND (DATEPART(WEEKDAY, @CurrentDateTime) = DayOfWeek)) "
                strSQL = strSQL + "OR ((Interval = 'M') AND (DATEPART(HOUR, @CurrentDateTime) = ReportHour) AND (DATEPART(MINUTE, @CurrentDateTime) = ReportMinute) AND (DATEPART(DAY, @CurrentDateTime) = DayOfMonth)) "
                ' DayOfMonth 0 means the last day of the month. DATEADD(mm, DATEDIFF(m,0,...)+1,
                ' 0) gives the first day of next month; one second earlier is the last day of this
                ' month at 23:59:59. Both sides are truncated to whole days before comparing.
                strSQL = strSQL + "OR ((Interval = 'M') AND (DATEPART(HOUR, @CurrentDateTime) = ReportHour) AND (DATEPART(MINUTE, @CurrentDateTime) = ReportMinute) AND ((DATEADD(dd, 0, DATEDIFF(dd, 0, @CurrentDateTime)) = DATEADD(dd, 0, DATEDIFF(dd, 0, DATEADD(s,-1,DATEADD(mm, DATEDIFF(m,0,GETDATE())+1,0))))) AND DayOfMonth = 0)) "
                ' Any report, whatever its Interval, is also due when ExecuteReportAt falls in the
                ' current minute. Both times are truncated to the minute first, so seconds are
                ' ignored.
                strSQL = strSQL + "OR ((DATEADD(MINUTE, DATEDIFF(MINUTE, 0, @CurrentDateTime), 0) = DATEADD(MINUTE, DATEDIFF(MINUTE, 0, Reports.ExecuteReportAt), 0)))) "

                Dim cmd As New System.Data.OleDb.OleDbCommand(strSQL, conn)
                Dim reader As System.Data.OleDb.OleDbDataReader = cmd.ExecuteReader()

                Dim strIsSecurityAdmin As String = ""
                Dim strHasRole As String = ""

                If reader.HasRows Then
                    While reader.Read()

                        ' Reports whose owner has no email address are skipped entirely.
                        If reader("EmailAddress").ToString() <> "" Then
                            Dim returnValues As String = CheckSecurityAdminRole(reader("ReportType").ToString(), reader("UserID").ToString())

                            ' The role check returns "value:value". Element 0 is stored as
                            ' IsSecurityAdmin and element 1 must be exactly "True" for the report
                            ' to run. A result with no colon makes index 1 throw, which the
                            ' general Catch logs and which ends the whole batch.
                            Dim arrReturnvalues As String() = returnValues.Split(":"c)

                            ' only add reports to our DataTable that the user has permissions to execute
                            If arrReturnvalues(1) = "True" Then
                                tblScheduledReports.Rows.Add(reader("ReportID").ToString(), reader("ReportName").ToString(), reader("Description").ToString(), reader("ReportType").ToString(), reader("FileName").ToString(), reader("AppendDate"),
                                                             reader("ExpiringPasswordsPeriod").ToString(), reader("AuditingPasswordListID").ToString(), reader("AuditingActivity").ToString(), reader("AuditingQueryLastDays").ToString(),
                                                             reader("AuditingPlatform").ToString(), reader("ReportHour").ToString(), reader("ReportMinute").ToString(), reader("Interval").ToString(), reader("DayOfWeek").ToString(),
                                                             reader("DayOfMonth").ToString(), reader("UserID").ToString(), reader("FirstName").ToString(), reader("Surname").ToString(), reader("EmailAddress").ToString(),
                                                             arrReturnvalues(0), arrReturnvalues(1), reader("AuditingHAInstance").ToString(), reader("DoNotSendEmailNoResults"), reader("CCEmailAddresses").ToString(),
                                                             reader("QueryExpiredPasswords"), reader("RepeatReport"), reader("RepeatReportHour"), reader("RepeatReportMinute"), reader("ExecuteReportAt"), reader("AuditingQueryLastHours"), reader("AuditingQueryLastMins"))

                            End If
                        End If

                    End While
                End If

                reader.Dispose()
            End Using

            ' Now execute our reports async, each in a separate task
            If tblScheduledReports.Rows.Count > 0 Then

                Dim HasResults As Boolean = False
                Dim ReportData As DataTable = Nothing

                ' The array is sized to the filtered row count, and x advances once per row so
                ' every slot receives a task before WaitAll.
                Dim Tasks(tblScheduledReports.Rows.Count - 1) As Tasks.Task
                Dim x As Integer = 0

                For Each row As DataRow In tblScheduledReports.Rows

                    ' Each task runs its row with its own ReportData and HasResults.
                    Tasks(x) = Task.Factory.StartNew(Sub()
                                                         ' row is the For Each variable, which VB binds anew
                                                         ' on each iteration, so each task captures its own
                                                         ' row rather than the last one.
                                                         Call New ReportJob(Nothing) With {.ReportRow = row, .State = New ReportBatchState(Nothing) With {.Service = Me}}.ExecuteReport()
                                                     End Sub)

                    x += 1

                    ' If we have a repeating one time report, schedule its next execution time
                    If row("Interval") = "O" And row("RepeatReport") = "True" Then
                        UpdateOneTimeReportSchedule(row("ReportID"), row("RepeatReportHour"), row("RepeatReportMinute"))
                    End If

                    ' If a scheduled report also had an execution time set, clear it, so it doesn't get executed again
                    If row("Interval") <> "O" And row("ExecuteReportAt").ToString <> "" Then
                        ClearExecuteReportAtValue(row("ReportID"))
                    End If
                Next

                tblScheduledReports = Nothing
                ReportData = Nothing
                ' WaitAll blocks until all tasks finish. If any task threw, it raises a single
                ' AggregateException holding every failure.
                Task.WaitAll(Tasks)
            End If

        Catch aex As AggregateException ' this try/catch is used when executing multiple reports at once

            ' Flatten unwraps nested AggregateExceptions so each task failure gets its own event
            ' log entry.
            aex = aex.Flatten()

            For Each ex As Exception In aex.InnerExceptions

                EventLog.WriteEntry("An error has occurred executing the call 'QueryScheduledReports' - " & ex.Message & "&stacktrace=" & ex.StackTrace, EventLogEntryType.Error)

            Next

        Catch ex As Exception
            EventLog.WriteEntry("An error has occurred executing the call 'QueryScheduledReports' - " & ex.Message & "&stacktrace=" & ex.StackTrace, EventLogEntryType.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Sets the report's ExecuteReportAt to the current time, truncated to the minute, plus
    ''' RepeatReportHour hours and RepeatReportMinute minutes. Example: at 14:37:52 with "1" and
    ''' "30", the next run becomes 16:07:00. There is no Try here, so a database error or a
    ''' non-numeric argument reaches the caller.
    ''' </summary>
    Public Sub UpdateOneTimeReportSchedule(ReportID As String, RepeatReportHour As String, RepeatReportMinute As String)
        Dim strSQL As String = ""
        Dim intNumberOfUpdates As Integer = 0

        Using conn As New System.Data.OleDb.OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)

            ' Formatting with "g" and converting back to a DateTime drops the seconds; both steps
            ' use the current culture.
            Dim ScheduleDateTime As DateTime = Now.ToString("g")

            If RepeatReportHour <> "0" Then
                ' The string argument is converted to a number implicitly. The "0" checks only
                ' skip additions that would not change the value.
                ScheduleDateTime = ScheduleDateTime.AddHours(RepeatReportHour)
            End If

            If RepeatReportMinute <> "0" Then
                ScheduleDateTime = ScheduleDateTime.AddMinutes(RepeatReportMinute)
            End If

            ' Set the next execution time of the report
            strSQL = "UPDATE [Reports] SET ExecuteReportAt = ? WHERE ReportID = ?"

            Dim cmd As New System.Data.OleDb.OleDbCommand(strSQL, conn)
            cmd.Parameters.AddWithValue("ExecuteReportAt", CType(ScheduleDateTime, DateTime))
            cmd.Parameters.AddWithValue("ReportID", ReportID)

            conn.Open()
            intNumberOfUpdates = cmd.ExecuteNonQuery()
            conn.Close()

            cmd.Dispose()
            conn.Dispose()

        End Using

    End Sub

#End Region

End Class
