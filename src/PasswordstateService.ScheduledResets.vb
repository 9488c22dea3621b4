' Carries out password resets for the service. ProcessScheduledPasswordResets finds due passwords
' whose hour:minute schedule matches the current time and hands each one to ResetPassword with a
' generated password. ResetPassword reads one password row together with its list, column
' settings, account type, AD domain and host, then takes one of two paths. When
' PasswordResetEnabled is set, it queues a reset task carrying the current and new passwords and
' the rest of the record. Otherwise it writes the new value straight into the record, or into
' every record sharing its LinkID, and then checks whether access should be removed. Both methods
' open their own connections from strDBConnectionString and report failures only to the event log.
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Security
Imports System.Security.Cryptography
Imports System.IO
Imports System.Net.Mail
Imports System.DirectoryServices
Imports System.Management.Automation
Imports Newtonsoft.Json

Partial Public Class PasswordstateService
    Inherits System.ServiceProcess.ServiceBase



    #Region "Password Reset Functions"

    ''' <summary>
    ''' Resets one password record. An empty UseNewPassword means a password is generated from the
    ''' list's generator; any other value is used as given. ScheduledReset decides, on the queued
    ''' path, whether the expiry date moves forward or stays. It is also passed on to the called
    ''' methods, together with InitiatedBy.
    ''' </summary>
    Public Sub ResetPassword(ByVal PasswordID As Integer, ByVal ScheduledReset As Boolean, ByVal InitiatedBy As String, ByVal UseNewPassword As String)

	    Dim Now_Renamed As DateTime = Now()
	    Dim _SQL As String = ""
	    Dim NewPassword As String = ""
	    Dim CurrentPassword As String = ""
	    Dim Notes As String = ""
	    Dim IsADAccount As Boolean = False
	    Dim TreePath As String = ""
	    Dim PasswordListID As Integer = 0
	    Dim AccountTypeID As Integer = 0
	    Dim DaysToAddToExpiryDate As Integer = 0
	    Dim LinkID As String = ""
	    Dim ExpiryDate As Object = Now()
	    Dim PasswordListIDAccess As Integer = 0
	    Dim PasswordListAccess As String = ""
	    Dim TitleAccess As String = ""
	    Dim TreePathAccess As String = ""
	    Dim UserNameAccess As String = ""

	    Try

		    ' The OLE DB provider name is prefixed to the shared connection string. This
		    ' connection and its reader stay open for the whole loop, so nested queries need
		    ' connections of their own.
		    Using objConnection As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)

			    objConnection.Open()

			    ' The joins let one row carry everything the reset needs. The INNER JOIN on
			    ' PasswordLists means a password without a list yields no row, and then nothing
			    ' happens. The LEFT joins leave domain and host columns null for passwords without
			    ' them, and ToString turns those nulls into empty strings.
			    _SQL = "SELECT Passwords.*, AccountTypes.AccountType, PasswordListColumnSettings.*, PasswordLists.PasswordList, PasswordLists.PasswordGeneratorID, PasswordLists.TreePath, PasswordLists.AddDaysToExpiryDate AS PasswordListAddDaysToExpiryDate, ADDomains.ADDomainNetBIOS, ADDomains.ADDomainLDAP, ADDomains.FQDN, "
			    _SQL &= "Hosts.HostName, Hosts.HostType, Hosts.OperatingSystem, Hosts.SQLInstanceName, Hosts.DatabasePortNumber, Hosts.RemoteConnectionPortNumber "
			    _SQL &= "FROM [Passwords] "
			    _SQL &= "INNER JOIN [PasswordLists] ON PasswordLists.PasswordListID = Passwords.PasswordListID "
			    _SQL &= "FULL OUTER JOIN [PasswordListColumnSettings] ON Passwords.PasswordListID = PasswordListColumnSettings.PasswordListID "
			    _SQL &= "FULL OUTER JOIN [AccountTypes] ON AccountTypes.AccountTypeID = Passwords.AccountTypeID "
			    _SQL &= "LEFT OUTER JOIN [ADDomains] ON ADDomains.ADDomainID = Passwords.ADDomainID "
			    _SQL &= "LEFT OUTER JOIN [Hosts] ON Hosts.HostID = Passwords.HostID "
			    ' The ? placeholder is positional in OLE DB, so the parameter name added below
			    ' serves only as a label.
			    _SQL &= "WHERE (Passwords.PasswordID = ?)"

			    Dim command As New OleDbCommand(_SQL, objConnection)

			    command.Parameters.AddWithValue("PasswordID", PasswordID)

			    Dim reader As OleDbDataReader = command.ExecuteReader()

			    If reader.HasRows = True Then

				    Do While reader.Read()

					    ' we only need do the following if we want to call a program after a password is changed - if not, we can skip ahead in the code until there are links passwords to reset
					    If reader("PasswordResetEnabled") = "True" Then

						    Dim GenericField1_Settings() As String = New String() {"", "", "", "", "", "", "", ""}
						    Dim GenericField2_Settings() As String = New String() {"", "", "", "", "", "", "", ""}
						    Dim GenericField3_Settings() As String = New String() {"", "", "", "", "", "", "", ""}
						    Dim GenericField4_Settings() As String = New String() {"", "", "", "", "", "", "", ""}
						    Dim GenericField5_Settings() As String = New String() {"", "", "", "", "", "", "", ""}
						    Dim GenericField6_Settings() As String = New String() {"", "", "", "", "", "", "", ""}
						    Dim GenericField7_Settings() As String = New String() {"", "", "", "", "", "", "", ""}
						    Dim GenericField8_Settings() As String = New String() {"", "", "", "", "", "", "", ""}
						    Dim GenericField9_Settings() As String = New String() {"", "", "", "", "", "", "", ""}
						    Dim GenericField10_Settings() As String = New String() {"", "", "", "", "", "", "", ""}

						    ' Split replaces the eight-element default arrays, so the element
						    ' count comes from the stored string. Index 7 is read below, and a
						    ' settings value with fewer than eight semicolon-separated parts
						    ' throws there, ending the reset in the catch block.
						    GenericField1_Settings = reader("GenericField1_Settings").ToString.Split(";")
						    GenericField2_Settings = reader("GenericField2_Settings").ToString.Split(";")
						    GenericField3_Settings = reader("GenericField3_Settings").ToString.Split(";")
						    GenericField4_Settings = reader("GenericField4_Settings").ToString.Split(";")
						    GenericField5_Settings = reader("GenericField5_Settings").ToString.Split(";")
						    GenericField6_Settings = reader("GenericField6_Settings").ToString.Split(";")
						    GenericField7_Settings = reader("GenericField7_Settings").ToString.Split(";")
						    GenericField8_Settings = reader("GenericField8_Settings").ToString.Split(";")
						    GenericField9_Settings = reader("GenericField9_Settings").ToString.Split(";")
						    GenericField10_Settings = reader("GenericField10_Settings").ToString.Split(";")

						    ' The stored password is passed through CheckNullByte and AES_Decrypt
						    ' before ExtractPasswordValue, and the result goes to the task as the
						    ' current password.
						    CurrentPassword = ExtractPasswordValue("Passwords", "PasswordID", reader("PasswordID"), "Password", AES_Decrypt(CheckNullByte(reader("Password"))))

						    If UseNewPassword = "" Then
							    NewPassword = GetRandomPassword(reader("PasswordGeneratorID"), reader("PasswordListID"))
						    Else
							    NewPassword = UseNewPassword
						    End If

						    ' Only scheduled resets move the expiry forward. The password's own
						    ' AddDaysToExpiryDate wins when it is not empty; otherwise the list
						    ' value is used. For example, an empty password value and a list value
						    ' of 30 give midnight today plus 30 days, while a password value of 0
						    ' sets the expiry to today.
						    If ScheduledReset = True Then

							    If reader("AddDaysToExpiryDate").ToString <> "" Then
								    DaysToAddToExpiryDate = reader("AddDaysToExpiryDate")
							    Else
								    DaysToAddToExpiryDate = reader("PasswordListAddDaysToExpiryDate")
							    End If

							    ExpiryDate = Now.Date.AddDays(DaysToAddToExpiryDate)

						    Else
							    ' Manual resets keep the stored expiry date unchanged.
							    ExpiryDate = reader("ExpiryDate")
						    End If

						    ' The account-type name is matched case-insensitively to flag Active
						    ' Directory accounts for the task.
						    If reader("AccountType").ToString.ToLower = "active directory" Then
							    IsADAccount = True
						    End If

						    ' The reset itself is not done here. All record, domain and host
						    ' details, plus both passwords, go to QueueNewResetTask. Each generic
						    ' field value is taken through ExtractGenericFieldValue together with
						    ' element 7 of its settings. DelayPasswordResetTasks is passed through
						    ' from the class.
						    QueueNewResetTask(reader("PasswordID"), reader("Title").ToString(), reader("UserName").ToString(), reader("Description").ToString(), ExpiryDate, reader("URL").ToString(),
							    NewPassword, CurrentPassword,
							    ExtractGenericFieldValue(reader("PasswordID"), reader("GenericField1").ToString(), "Generic Field 1", GenericField1_Settings(7)),
							    ExtractGenericFieldValue(reader("PasswordID"), reader("GenericField2").ToString(), "Generic Field 2", GenericField2_Settings(7)),
							    ExtractGenericFieldValue(reader("PasswordID"), reader("GenericField3").ToString(), "Generic Field 3", GenericField3_Settings(7)),
							    ExtractGenericFieldValue(reader("PasswordID"), reader("GenericField4").ToString(), "Generic Field 4", GenericField4_Settings(7)),
							    ExtractGenericFieldValue(reader("PasswordID"), reader("GenericField5").ToString(), "Generic Field 5", GenericField5_Settings(7)),
							    ExtractGenericFieldValue(reader("PasswordID"), reader("GenericField6").ToString(), "Generic Field 6", GenericField6_Settings(7)),
							    ExtractGenericFieldValue(reader("PasswordID"), reader("GenericField7").ToString(), "Generic Field 7", GenericField7_Settings(7)),
							    ExtractGenericFieldValue(reader("PasswordID"), reader("GenericField8").ToString(), "Generic Field 8", GenericField8_Settings(7)),
							    ExtractGenericFieldValue(reader("PasswordID"), reader("GenericField9").ToString(), "Generic Field 9", GenericField9_Settings(7)),
							    ExtractGenericFieldValue(reader("PasswordID"), reader("GenericField10").ToString(), "Generic Field 10", GenericField10_Settings(7)),
							    reader("AccountTypeID").ToString(), reader("AccountType").ToString(), reader("Notes").ToString(), reader("PasswordListID"),
							    reader("PasswordList").ToString(), reader("TreePath").ToString(), IsADAccount, reader("ADDomainNetBIOS").ToString(), reader("FQDN").ToString(), reader("ADDomainLDAP").ToString(),
							    ScheduledReset, reader("ScriptID").ToString(), reader("PrivilegedAccountID").ToString(), reader("HostID").ToString(), reader("HostName").ToString(), reader("HostType").ToString(),
							    reader("OperatingSystem").ToString(), reader("SQLInstanceName").ToString(), reader("DatabasePortNumber").ToString(), reader("RemoteConnectionPortNumber").ToString(), DelayPasswordResetTasks, InitiatedBy)

					    Else

						    ' On this path the new value is written straight into the database.
						    ' These copies of the row hold the details needed for the access check
						    ' after the update.
						    PasswordListIDAccess = reader("PasswordListID")
						    PasswordListAccess = reader("PasswordList").ToString()
						    ' Reassigning the ByVal parameter from the row keeps its value, since
						    ' the query filtered on it.
						    PasswordID = reader("PasswordID")
						    TitleAccess = reader("Title").ToString()
						    UserNameAccess = reader("UserName").ToString()
						    TreePathAccess = reader("TreePath").ToString()

					        LinkID = reader("LinkID").ToString()

                            ' Unlike the queued path, this path always moves the expiry date
                            ' forward, even for a manual reset, using the same password-then-list
                            ' rule.
                            If reader("AddDaysToExpiryDate").ToString <> "" Then
                                DaysToAddToExpiryDate = reader("AddDaysToExpiryDate")
                            Else
                                DaysToAddToExpiryDate = reader("PasswordListAddDaysToExpiryDate")
                            End If

                            ExpiryDate = Now.Date.AddDays(DaysToAddToExpiryDate)

                            CurrentPassword = ExtractPasswordValue("Passwords", "PasswordID", reader("PasswordID"), "Password", AES_Decrypt(CheckNullByte(reader("Password"))))

						    If UseNewPassword = "" Then
							    NewPassword = GetRandomPassword(reader("PasswordGeneratorID"), reader("PasswordListID"))
						    Else
							    NewPassword = UseNewPassword
						    End If

                            If reader("TreePath").ToString() = "\" Then
                                TreePath = reader("TreePath").ToString() & reader("PasswordList").ToString()
                            Else
                                TreePath = reader("TreePath").ToString() & "\" & reader("PasswordList").ToString()
                            End If

                            ' A non-empty LinkID means the password is shared. Every record with
                            ' that LinkID receives the new value, and this record is included
                            ' because it carries the same LinkID.
                            If LinkID <> "" Then

                                Dim LinkedPasswordID As Integer = 0

                                ' A second connection is opened because the outer reader still
                                ' occupies objConnection.
                                Using objConnectionLinked As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)

                                    objConnectionLinked.Open()

                                    _SQL = "Select Passwords.PasswordID, Passwords.Title, PasswordLists.PasswordList, Passwords.PasswordListID "
                                    _SQL &= "FROM [Passwords] "
                                    _SQL &= "INNER JOIN [PasswordLists] On PasswordLists.PasswordListID = Passwords.PasswordListID "
                                    _SQL &= "WHERE (Passwords.LinkID = ?)"

                                    Dim commandLinkedPasswordReset As New OleDbCommand(_SQL, objConnectionLinked)

                                    commandLinkedPasswordReset.Parameters.AddWithValue("LinkID", LinkID)

                                    Dim readerLinkedPasswordReset As OleDbDataReader = commandLinkedPasswordReset.ExecuteReader()

                                    If readerLinkedPasswordReset.HasRows = True Then

                                        Do While readerLinkedPasswordReset.Read()

                                            ' Each linked record gets the source row's title, user
                                            ' name, description, generic fields, account type,
                                            ' notes, URL, new password and expiry date. It keeps
                                            ' its own PasswordID and list name and ID.
                                            UpdatePasswordValue(readerLinkedPasswordReset("PasswordID").ToString, reader("Title").ToString(), reader("UserName").ToString(), reader("Description").ToString(), reader("GenericField1"), reader("GenericField2"), reader("GenericField3"), reader("GenericField4"), reader("GenericField5"), reader("GenericField6"), reader("GenericField7"), reader("GenericField8"), reader("GenericField9"), reader("GenericField10"), reader("AccountTypeID").ToString(), reader("Notes").ToString(), reader("URL").ToString(), NewPassword, ExpiryDate, readerLinkedPasswordReset("PasswordList").ToString(), readerLinkedPasswordReset("PasswordListID"), True, ScheduledReset, InitiatedBy)

                                            ' Access is checked, and removed where required, for
                                            ' each linked record, using that record's own title
                                            ' and list.
                                            If QueryAccessExpiresOnPasswordChange(readerLinkedPasswordReset("PasswordID")) Then
                                                RemovePasswordAccess("", readerLinkedPasswordReset("PasswordID"), readerLinkedPasswordReset("Title").ToString(), readerLinkedPasswordReset("PasswordListID"), readerLinkedPasswordReset("PasswordList").ToString, "", "")
                                            End If

                                        Loop

                                    End If

                                    readerLinkedPasswordReset.Dispose()
                                    commandLinkedPasswordReset.Dispose()
                                    objConnectionLinked.Dispose()

                                End Using

                            Else

                                ' Unlinked passwords are updated alone. RemovePasswordAccess is
                                ' then called with the values saved earlier if
                                ' QueryAccessExpiresOnPasswordChange returns True.
                                UpdatePasswordValue(reader("PasswordID"), reader("Title").ToString(), reader("UserName").ToString(), reader("Description").ToString(), reader("GenericField1"), reader("GenericField2"), reader("GenericField3"), reader("GenericField4"), reader("GenericField5"), reader("GenericField6"), reader("GenericField7"), reader("GenericField8"), reader("GenericField9"), reader("GenericField10"), reader("AccountTypeID").ToString(), reader("Notes").ToString(), reader("URL").ToString(), NewPassword, ExpiryDate, reader("PasswordList").ToString(), reader("PasswordListID"), True, ScheduledReset, InitiatedBy)

                                If QueryAccessExpiresOnPasswordChange(PasswordID) Then
                                    RemovePasswordAccess("", PasswordID, TitleAccess, PasswordListIDAccess, PasswordListAccess, "", "")
                                End If

                            End If

					    End If

				    Loop

			    End If

			    reader.Dispose()

		    End Using

	    Catch ex As Exception

		    ' Any exception, whether from the queries, a conversion or a called method, ends the
		    ' reset and is only written to the service event log; the caller is not told.
		    Dim ErrorDescription As String = "The following Error has occurred When executing the process ResetPassword() - " & ex.Message.ToString()

		    EventLog.WriteEntry(ErrorDescription, EventLogEntryType.Error)

	    End Try


    End Sub


    ''' <summary>
    ''' Resets each due password whose schedule matches the current minute, using a generated
    ''' password. Only an exact hour and minute match triggers a reset, so a schedule is caught only
    ''' if a call happens within that minute.
    ''' </summary>
    Public Sub ProcessScheduledPasswordResets()

	    ' The time is captured once, so every row in a pass is compared against the same minute.
	    Dim Now_Renamed As DateTime = Now()
	    Dim _SQL As String = ""

	    Dim ResetHour As Integer = 0
	    Dim ResetMinute As Integer = 0

	    Dim PasswordID As Integer = 0

	    Try

		    Using objConnection As New OleDbConnection("Provider= SQLOLEDB;" & strDBConnectionString)

			    objConnection.Open()

			    _SQL = "Select Passwords.PasswordID, Passwords.PasswordResetSchedule "
			    _SQL &= "FROM [Passwords] "
			    ' Candidates are passwords whose expiry has passed, with scheduling and resets
			    ' enabled, that are not deleted.
			    _SQL &= "WHERE (Passwords.ExpiryDate <= GETDATE()) And (Passwords.EnablePasswordResetSchedule = 1) And (Passwords.Deleted = 0) And (Passwords.PasswordResetEnabled = 1)"

			    Dim command As New OleDbCommand(_SQL, objConnection)

			    Dim reader As OleDbDataReader = command.ExecuteReader()

			    If reader.HasRows = True Then

				    Do While reader.Read()

					    ' The schedule is expected as "hour:minute". A value without a colon is
					    ' skipped, and processing continues with the next row.
					    Dim ScheduleArray() As String = reader("PasswordResetSchedule").ToString.Split(":")

					    If ScheduleArray.Length < 2 Then Continue Do

					    ' The parts are converted to Integer. A non-numeric part throws and ends
					    ' the whole pass in the catch block, so later rows are not checked.
					    ResetHour = ScheduleArray(0)
					    ResetMinute = ScheduleArray(1)

					    ' DatePart gives a zero-padded string such as 07, which VB compares
					    ' numerically with the integer hour. For a schedule of 7:05, a pass at
					    ' 07:05 gives 07 = 7 and 05 = 5, so the reset runs; at 07:06 it does not.
					    If DatePart("h", Now_Renamed).ToString("D2") = ResetHour And DatePart("n", Now_Renamed).ToString("D2") = ResetMinute Then
						    ' Scheduled Reset is passed as the initiator, and the empty string
						    ' makes ResetPassword generate the new password.
						    ResetPassword(reader("PasswordID"), True, "Scheduled Reset", "")
					    End If

				    Loop

			    End If

			    reader.Dispose()

		    End Using

	    Catch ex As Exception

		    ' Errors are logged and end this pass; rows not yet read are only checked again on the
		    ' next call.
		    Dim ErrorDescription As String = "The following error has occurred when executing the process ProcessScheduledPasswordResets() - " & ex.Message.ToString()

		    EventLog.WriteEntry(ErrorDescription, EventLogEntryType.Error)

	    End Try


    End Sub

    #End Region


End Class
