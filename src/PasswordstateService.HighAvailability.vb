' Moves work queued locally while the primary site was unreachable, and keeps image files on disk
' in step with the database. PrimaryInstanceAvailable asks the site's high-availability API for
' the primary's status and returns the XML root text, or "False" on any error. MoveAuditingData
' and MoveQueuedEmails each copy every row of one table in the local SQLite file
' App_Data\HighAvailability.db into a DataTable. They then POST each row as JSON to the site's API
' and delete it by rowid once the call returns. CheckIfImagesNeedWritingToDisk picks one of two
' writers that read AccountTypes and SystemSettings and write each stored image when its file is
' absent or ArrayDif reports different bytes; one writer impersonates the backup account for each
' row. Errors raised inside the Try blocks go to the event log instead of reaching the caller.
Imports System.ServiceProcess
Imports System.Data.SqlClient
Imports System.IO
Imports System.Threading
Imports System.Security.Principal
Imports System.Security.Permissions
Imports System.Management.Automation
Imports System.Management.Automation.Runspaces
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports System.Security.Cryptography
Imports System.Data.OleDb
Imports Newtonsoft.Json
Imports System.Web.Script.Serialization
Imports System.Web
Imports System.Net
Imports System.Data.SQLite
Imports System.Runtime.Serialization.Json
Imports System.Net.Mail
Imports System.DirectoryServices
Imports System.DirectoryServices.AccountManagement
Imports System.Security.Cryptography.X509Certificates

Partial Public Class PasswordstateService
	Inherits System.ServiceProcess.ServiceBase

	''' <summary>
	''' Returns the status as text, not a Boolean: the root element's text on success, otherwise the
	''' initial "False". Callers must compare strings, and a timeout, TLS failure or unparsable body
	''' all look like "False".
	''' </summary>
	Public Function PrimaryInstanceAvailable() As String

		Dim strResponse As String = "False"

		Try
			' The callback is set on ServicePointManager, so it applies process-wide, including
			' the later POSTs in this class. A certificate passes only when SslPolicyErrors is
			' None, so a name mismatch or an untrusted chain makes the request throw and the
			' method return "False".
			ServicePointManager.ServerCertificateValidationCallback = _
				(Function(sender As Object, certificate As X509Certificate, chain As X509Chain, policyErrors As Net.Security.SslPolicyErrors) policyErrors = Net.Security.SslPolicyErrors.None)

			Dim strURL As String = strSiteURL.TrimEnd("/") + "/api/highavailability/GetPrimaryStatus?format=xml"
			Dim request As Net.WebRequest = Net.WebRequest.Create(strURL)
			request.Method = "GET"
			' Timeout is in milliseconds, so the check gives up after 10 seconds and the catch
			' block returns "False".
			request.Timeout = 10000

			Using response As Net.WebResponse = request.GetResponse()
			Using reader As New Xml.XmlTextReader(response.GetResponseStream)
			Dim xmlResponseDocument As New Xml.XmlDocument
			xmlResponseDocument.Load(reader)

			' Output the root of the doc.
			Dim root As Xml.XmlElement
			root = xmlResponseDocument.DocumentElement

			' InnerText joins the text of all descendants. A root element holding only the text
			' True gives "True"; child elements would have their text concatenated.
			strResponse = root.InnerText.ToString()

			xmlResponseDocument = Nothing
			reader.Dispose()
			root = Nothing
			End Using
			End Using
		Catch ex As Exception
			' Only the message is logged here, without the stack trace that the queue movers
			' append.
			EventLog.WriteEntry("An error has occurred executing the call 'PrimaryInstanceAvailable' - " + ex.Message, EventLogEntryType.Error)
			Return strResponse
		End Try

		Return strResponse

	End Function

	''' <summary>
	''' Drains the local Auditing queue into the site in two phases. The rows are first copied into
	''' a DataTable and the SQLite connection closed. Each row is then posted and deleted through
	''' its own short-lived connection, so no delete runs while the read cursor is open.
	''' </summary>
	Public Sub MoveAuditingData()

		Dim strURL As String = strSiteURL.TrimEnd("/") + "/api/Auditing"
		Dim strSQLCommand As String = ""

		Try
			Dim dtAuditing As New DataTable

			dtAuditing = New DataTable
			dtAuditing.Columns.Add("AuditDate")
			dtAuditing.Columns.Add("UserID")
			dtAuditing.Columns.Add("FirstName")
			dtAuditing.Columns.Add("Surname")
			dtAuditing.Columns.Add("Activity")
			dtAuditing.Columns.Add("Description")
			dtAuditing.Columns.Add("IPAddress")
			dtAuditing.Columns.Add("PasswordListID")
			dtAuditing.Columns.Add("PasswordID")
			dtAuditing.Columns.Add("Platform")
			dtAuditing.Columns.Add("HostID")
			' QueueRowID carries the SQLite rowid and is used only to delete the row after
			' posting; it is not part of the JSON body.
			dtAuditing.Columns.Add("QueueRowID")

			' Connecting to SQLite DB and adding queued auditing records to datatable
			Using SQLConnection_SQLite As SQLiteConnection = New SQLiteConnection("data source=" + PasswordstatePath + "\App_Data\HighAvailability.db")
				SQLConnection_SQLite.Open()

				Dim cmd As SQLiteCommand
				Dim reader As SQLiteDataReader

				cmd = New SQLiteCommand(SQLConnection_SQLite)
				' Aliasing rowid gives it a fixed column name. The * columns must include every
				' name read below, or reader.Item throws and the whole batch ends before any POST.
				cmd.CommandText = "SELECT rowid AS QueueRowID, * from [Auditing]"
				reader = cmd.ExecuteReader()

				While reader.Read()
					' Each value goes through ToString, so a NULL column becomes an empty string
					' in the table and in the JSON.
					dtAuditing.Rows.Add(New Object() {reader.Item("AuditDate").ToString(), reader.Item("UserID").ToString(), reader.Item("FirstName").ToString(), reader.Item("Surname").ToString(), reader.Item("Activity").ToString(), reader.Item("Description").ToString(), reader.Item("IPAddress").ToString(), reader.Item("PasswordListID").ToString(), reader.Item("PasswordID").ToString(), reader.Item("Platform").ToString(), reader.Item("HostID").ToString(), reader.Item("QueueRowID").ToString()})
				End While

				reader.Close()
			End Using

			If dtAuditing.Rows.Count > 0 Then
				For Each drAuditing As DataRow In dtAuditing.Rows
					' A fresh request is built per row because an HttpWebRequest can be sent only
					' once.
					Dim request As HttpWebRequest = WebRequest.Create(strURL)

					request.ContentType = "text/json"
					request.Method = "POST"

					' Disposing the writer completes the request body. This must happen before
					' GetResponse, which sends the request and waits for the reply.
					Using streamWriter = New StreamWriter(request.GetRequestStream())
						' The anonymous type's property names become the JSON keys, for example
						' {"AuditDate":"...","UserID":"...",...}; QueueRowID is left out of the
						' body.
						Dim json = (New JavaScriptSerializer).Serialize(New With {
							.AuditDate = drAuditing.Item("AuditDate"),
							.UserID = drAuditing.Item("UserID"),
							.FirstName = drAuditing.Item("FirstName"),
							.Surname = drAuditing.Item("Surname"),
							.Activity = drAuditing.Item("Activity"),
							.Description = drAuditing.Item("Description"),
							.IPAddress = drAuditing.Item("IPAddress"),
							.PasswordListID = drAuditing.Item("PasswordListID"),
							.PasswordID = drAuditing.Item("PasswordID"),
							.Platform = drAuditing.Item("Platform"),
							.HostID = drAuditing.Item("HostID")
						})

						streamWriter.Write(json)
					End Using

					' GetResponse throws a WebException for an error HTTP status as well as for
					' network failures. Either way the delete below is skipped, so a row the API
					' rejects stays queued.
					Dim response As HttpWebResponse = request.GetResponse()

					Using sr = New StreamReader(response.GetResponseStream())
						' The reply body is read and discarded; its content has no bearing on
						' whether the row is deleted.
						Dim val = sr.ReadToEnd()
					End Using

					Using SDFConnection As SQLiteConnection = New SQLiteConnection("data source=" + PasswordstatePath + "\App_Data\HighAvailability.db")

						' A queued audit row is removed only after its POST has been sent. If a POST
						' throws, the catch block logs it, and that row and the rest stay in the
						' queue for the next run.
						strSQLCommand = "DELETE FROM [Auditing] WHERE rowid = @QueueRowID"
						Dim SDFCmd As SQLiteCommand = New SQLiteCommand(strSQLCommand, SDFConnection)
						' The rowid was stored as text in the DataTable, so it is converted back
						' to a 64-bit integer to match SQLite's rowid; "42" becomes 42.
						SDFCmd.Parameters.AddWithValue("@QueueRowID", Convert.ToInt64(drAuditing.Item("QueueRowID")))
						SDFConnection.Open()
						SDFCmd.ExecuteNonQuery()
						SDFCmd.Dispose()
					End Using
				Next
			End If

			dtAuditing.Dispose()
		Catch ex As Exception
			' Rows already posted and deleted before a failure are not resent on the next run; the
			' failing row and all later rows are retried.
			EventLog.WriteEntry("An error has occurred executing the call 'MoveAuditingData' - " + ex.Message + "&stacktrace=" + ex.StackTrace, EventLogEntryType.Error)
		End Try

	End Sub

	''' <summary>
	''' Applies the same two-phase drain as MoveAuditingData to the QueuedEmail table and posts to
	''' /api/QueuedEmail. The rows are read into a DataTable first, then each is posted and deleted
	''' by its rowid.
	''' </summary>
	Public Sub MoveQueuedEmails()

		Dim strURL As String = strSiteURL.TrimEnd("/") + "/api/QueuedEmail"
		Dim strSQLCommand As String = ""

		Try
			Dim dtQueuedEmail As New DataTable

			dtQueuedEmail = New DataTable
			dtQueuedEmail.Columns.Add("Category")
			dtQueuedEmail.Columns.Add("ToEmailAddress")
			dtQueuedEmail.Columns.Add("ToFirstName")
			dtQueuedEmail.Columns.Add("PasswordList")
			dtQueuedEmail.Columns.Add("PasswordTitle")
			dtQueuedEmail.Columns.Add("PermissionType")
			dtQueuedEmail.Columns.Add("AccessExpiresAt")
			dtQueuedEmail.Columns.Add("AccessExpiresOnPasswordChange")
			dtQueuedEmail.Columns.Add("AdditionalBodyText")
			dtQueuedEmail.Columns.Add("FromFirstName")
			dtQueuedEmail.Columns.Add("FromSurname")
			dtQueuedEmail.Columns.Add("EmailDate")
			dtQueuedEmail.Columns.Add("PasswordListID")
			dtQueuedEmail.Columns.Add("PasswordID")
			dtQueuedEmail.Columns.Add("ToUserID")
			dtQueuedEmail.Columns.Add("QueueRowID")

			' Connecting to SQLite DB and adding queued emails to datatable
			Using SQLConnection_SQLite As SQLiteConnection = New SQLiteConnection("data source=" + PasswordstatePath + "\App_Data\HighAvailability.db")
				SQLConnection_SQLite.Open()

				Dim CmdQueuedEmails As SQLiteCommand
				Dim reader As SQLiteDataReader

				CmdQueuedEmails = New SQLiteCommand(SQLConnection_SQLite)
				' As in the audit queue, rowid is aliased to QueueRowID. Every column named in the
				' row copy below must exist in QueuedEmail, or the read fails before anything is
				' posted.
				CmdQueuedEmails.CommandText = "SELECT rowid AS QueueRowID, * from [QueuedEmail]"
				reader = CmdQueuedEmails.ExecuteReader()

				While reader.Read()
					' Unlike the audit path, values are handed to the DataTable as read, without
					' ToString. The untyped columns created above take them as strings.
					dtQueuedEmail.Rows.Add(New Object() {reader.Item("Category"), reader.Item("ToEmailAddress"), reader.Item("ToFirstName"), reader.Item("PasswordList"), reader.Item("PasswordTitle"), reader.Item("PermissionType"), reader.Item("AccessExpiresAt"), reader.Item("AccessExpiresOnPasswordChange"), reader.Item("AdditionalBodyText"), reader.Item("FromFirstName"), reader.Item("FromSurname"), reader.Item("EmailDate"), reader.Item("PasswordListID"), reader.Item("PasswordID"), reader.Item("ToUserID"), reader.Item("QueueRowID")})
				End While

				reader.Close()
			End Using

			If dtQueuedEmail.Rows.Count > 0 Then
				For Each drEmail As DataRow In dtQueuedEmail.Rows
					Dim request As HttpWebRequest = WebRequest.Create(strURL)

					request.ContentType = "text/json"
					request.Method = "POST"

					Using streamWriter = New StreamWriter(request.GetRequestStream())
						' The JSON keys match the DataTable columns except QueueRowID, which is
						' kept only for the delete.
						Dim json = (New JavaScriptSerializer).Serialize(New With {
							.Category = drEmail.Item("Category"),
							.ToEmailAddress = drEmail.Item("ToEmailAddress"),
							.ToFirstName = drEmail.Item("ToFirstName"),
							.PasswordList = drEmail.Item("PasswordList"),
							.PasswordTitle = drEmail.Item("PasswordTitle"),
							.PermissionType = drEmail.Item("PermissionType"),
							.AccessExpiresAt = drEmail.Item("AccessExpiresAt"),
							.AccessExpiresOnPasswordChange = drEmail.Item("AccessExpiresOnPasswordChange"),
							.AdditionalBodyText = drEmail.Item("AdditionalBodyText"),
							.FromFirstName = drEmail.Item("FromFirstName"),
							.FromSurname = drEmail.Item("FromSurname"),
							.EmailDate = drEmail.Item("EmailDate"),
							.PasswordListID = drEmail.Item("PasswordListID"),
							.PasswordID = drEmail.Item("PasswordID"),
							.ToUserID = drEmail.Item("ToUserID")
						})

						streamWriter.Write(json)
					End Using

					' An error HTTP status or a lost connection throws here, so the delete below
					' never runs for that row.
					Dim response As HttpWebResponse = request.GetResponse()

					Using sr = New StreamReader(response.GetResponseStream())
						Dim val = sr.ReadToEnd()
					End Using

					Using SDFConnection As SQLiteConnection = New SQLiteConnection("data source=" + PasswordstatePath + "\App_Data\HighAvailability.db")

						' As with auditing, an email is removed from the queue only after it has been
						' posted. A failed POST ends the loop, and the unsent emails stay queued.
						strSQLCommand = "DELETE FROM [QueuedEmail] WHERE rowid = @QueueRowID"
						Dim SDFCmd As SQLiteCommand = New SQLiteCommand(strSQLCommand, SDFConnection)
						' The rowid round-trips through the DataTable as text and is converted
						' back to Int64 for the DELETE parameter.
						SDFCmd.Parameters.AddWithValue("@QueueRowID", Convert.ToInt64(drEmail.Item("QueueRowID")))
						SDFConnection.Open()
						SDFCmd.ExecuteNonQuery()
						SDFCmd.Dispose()
					End Using
				Next
			End If

			dtQueuedEmail.Dispose()
		Catch ex As Exception
			' The stack trace is appended after an "&stacktrace=" marker, so the entry holds both
			' the message and where it was raised.
			EventLog.WriteEntry("An error has occurred executing the call 'MoveQueuedEmails' - " + ex.Message + "&stacktrace=" + ex.StackTrace, EventLogEntryType.Error)
		End Try

	End Sub

	Public Sub CheckIfImagesNeedWritingToDisk()

		Dim strSQLCommand As String = ""
		Dim qsval As String = ""
		Dim message As String = ""

		Try

			If MSAAccountInUse Then
				' Will be using the 'BackupServerConnection' Account
				If Not BackupUserName.ToString() = "" Then
					WriteImagesToDiskUsingBackupAccount()
				Else
					' This means we haven't configured a Backup Server Connection Account, so we will just attempt to write to disk using the MSA Account
					WriteImagesToDiskWithoutBackupAccount()
				End If
			Else
				' This means MSA Account is not in use, so we will just attempt to write to disk using the MSA Account
				WriteImagesToDiskWithoutBackupAccount()
			End If

		Catch ex As Exception
			EventLog.WriteEntry("An error has occurred executing the call 'CheckIfImagesNeedWritingToDisk' - " + ex.Message, EventLogEntryType.Error)
		End Try

	End Sub

	''' <summary>
	''' Syncs account type images and system logos from the database to files under
	''' PasswordstatePath, doing each file operation while impersonating the backup account.
	''' Impersonation is set up per row. A row whose logon fails is skipped with no log entry.
	''' </summary>
	Public Sub WriteImagesToDiskUsingBackupAccount()

		Dim strSQLCommand As String = ""
		Dim qsval As String = ""
		Dim message As String = ""
		Dim PathToWriteImage As String = ""

		Dim logonToken As IntPtr
		Dim CheckBuild As WindowsIdentity = Nothing
		Dim CheckContext As WindowsImpersonationContext = Nothing
		' An empty handle that LogonUser fills with a new token on success; it is reused for every
		' row.
		logonToken = New IntPtr(0)

		' For "DOMAIN\name", strDomain is "DOMAIN" and strUsername is "name". Text after a second
		' backslash is ignored.
		Dim userInfo As String() = BackupUserName.Split("\")
		Dim strDomain As String = userInfo(0)
		Dim strUsername As String = userInfo(1)

		Try
			' SQLOLEDB is prepended to the shared connection string, so that string must use
			' keywords the OLE DB provider accepts. A failure to open is recognised by its message
			' text in the catch block.
			Using OleConnectionImages As OleDbConnection = New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
				OleConnectionImages.Open()

				' Check to see if Account Type Images need writing to disk
				strSQLCommand = "SELECT * "
				strSQLCommand += "FROM [AccountTypes] "
				' The order only decides which row writes last. If two rows share an
				' ImageFileName, the later row's image ends up on disk.
				strSQLCommand += "ORDER BY AccountTypes.AccountType"

				Dim OleCmd As OleDbCommand = New OleDbCommand(strSQLCommand, OleConnectionImages)
				Dim OleReader As OleDbDataReader = OleCmd.ExecuteReader

				If OleReader.HasRows Then
					While (OleReader.Read())

						' Logon and impersonation are repeated for every row. Each file operation
						' in this block runs as the backup account, and the context is undone and
						' the token closed at the end of the row.
						If LogonUser(strUsername, strDomain, BackupPassword, LOGON32_LOGON_NETWORK_CLEARTEXT, LOGON32_PROVIDER_DEFAULT, logonToken) <> 0 Then

							' A nonzero LogonUser result means success. When it returns zero, this
							' row is skipped and the next row tries the logon again.
							CheckBuild = New WindowsIdentity(logonToken)
							' Impersonate switches the current thread to the backup account until
							' Undo in the Finally. The Finally keeps a failed write from leaving
							' the thread impersonated for later rows.
							CheckContext = CheckBuild.Impersonate()
							Try

							' VB strings have no backslash escape, so the path holds doubled
							' separators, such as ...\\images\\lookupimages\\name.png; Windows
							' path normalisation treats each pair as one.
							PathToWriteImage = PasswordstatePath & "\\images\\lookupimages\\" & OleReader("ImageFileName").ToString()
							' A NULL CustomImage gives "" from ToString, so only rows with a
							' stored image are written. The CType to Byte() relies on the column
							' holding binary data.
							If OleReader("CustomImage").ToString() <> "" Then
								' Three cases: no file means write it; a file whose bytes differ
								' per ArrayDif is deleted and rewritten; a matching file is left
								' untouched.
								If Not File.Exists(PathToWriteImage) Then
									System.IO.File.WriteAllBytes(PathToWriteImage, CType(OleReader("CustomImage"), Byte()))
								Else
									Dim bytFile1() As Byte = File.ReadAllBytes(PathToWriteImage)
									Dim bytFile2() As Byte = CType(OleReader("CustomImage"), Byte())

									If Me.ArrayDif(bytFile1, bytFile2) = True Then
										File.Delete(PathToWriteImage)
										System.IO.File.WriteAllBytes(PathToWriteImage, CType(OleReader("CustomImage"), Byte()))
									End If
								End If
							End If

							' The second copy under mobile\images\lookupimages is written only
							' when boolMobileClient is False. On a mobile client, the
							' images\lookupimages copy is the only one.
							If Not boolMobileClient Then
								PathToWriteImage = PasswordstatePath & "\\mobile\\images\\lookupimages\\" & OleReader("ImageFileName").ToString()
								If OleReader("CustomImage").ToString() <> "" Then
									If Not File.Exists(PathToWriteImage) Then
										System.IO.File.WriteAllBytes(PathToWriteImage, CType(OleReader("CustomImage"), Byte()))
									Else
										Dim bytFile1() As Byte = File.ReadAllBytes(PathToWriteImage)
										Dim bytFile2() As Byte = CType(OleReader("CustomImage"), Byte())

										If Me.ArrayDif(bytFile1, bytFile2) = True Then
											File.Delete(PathToWriteImage)
											System.IO.File.WriteAllBytes(PathToWriteImage, CType(OleReader("CustomImage"), Byte()))
										End If
									End If
								End If
							End If
							Finally
								' Undo restores the service identity first. The WindowsIdentity is
								' then disposed and the token handle closed, so each row starts
								' with a fresh token from LogonUser.
								CheckContext.Undo()
								CheckBuild.Dispose()
								CheckBuild = Nothing
								CloseTokenHandle(logonToken)
							End Try
						End If

					End While
				End If

				' Check to see if System Images need writing to disk
				strSQLCommand = "SELECT CustomLogoFileName, CustomLogoImage, DialogLogoFileName, DialogLogoImage, MobileLogoFileName, MobileLogoImage "
				strSQLCommand += "FROM [SystemSettings] "

				' The same connection serves the SystemSettings query. Each row found can supply
				' up to three logos, each with a file name and image column.
				OleCmd = New OleDbCommand(strSQLCommand, OleConnectionImages)
				OleReader = OleCmd.ExecuteReader

				If OleReader.HasRows Then
					While (OleReader.Read())

						Dim PathToWriteImage2 As String = ""

						If LogonUser(strUsername, strDomain, BackupPassword, LOGON32_LOGON_NETWORK_CLEARTEXT, LOGON32_PROVIDER_DEFAULT, logonToken) <> 0 Then

							' The logon and impersonation are again done per row, under the same
							' success and skip rules as the account type images.
							CheckBuild = New WindowsIdentity(logonToken)
							CheckContext = CheckBuild.Impersonate()
							Try

							' The custom and dialog logos go to images\logos only when
							' boolMobileClient is False; on a mobile client only the mobile logo
							' is written.
							If Not boolMobileClient Then
								If OleReader("CustomLogoFileName").ToString() <> "" Then
									' An empty file name skips that logo, and the check is on the
									' name column, not on the image column.
									PathToWriteImage2 = PasswordstatePath & "\\images\\logos\\" & OleReader("CustomLogoFileName").ToString()
									If Not File.Exists(PathToWriteImage2) Then
										System.IO.File.WriteAllBytes(PathToWriteImage2, CType(OleReader("CustomLogoImage"), Byte()))
									Else
										Dim bytFile1() As Byte = File.ReadAllBytes(PathToWriteImage2)
										Dim bytFile2() As Byte = CType(OleReader("CustomLogoImage"), Byte())

										If Me.ArrayDif(bytFile1, bytFile2) = True Then
											File.Delete(PathToWriteImage2)
											System.IO.File.WriteAllBytes(PathToWriteImage2, CType(OleReader("CustomLogoImage"), Byte()))
										End If
									End If
								End If
							End If

							If Not boolMobileClient Then
								If OleReader("DialogLogoFileName").ToString() <> "" Then
									PathToWriteImage2 = PasswordstatePath & "\\images\\logos\\" & OleReader("DialogLogoFileName").ToString()
									If Not File.Exists(PathToWriteImage2) Then
										System.IO.File.WriteAllBytes(PathToWriteImage2, CType(OleReader("DialogLogoImage"), Byte()))
									Else
										Dim bytFile1() As Byte = File.ReadAllBytes(PathToWriteImage2)
										Dim bytFile2() As Byte = CType(OleReader("DialogLogoImage"), Byte())
										If Me.ArrayDif(bytFile1, bytFile2) = True Then
											File.Delete(PathToWriteImage2)
											System.IO.File.WriteAllBytes(PathToWriteImage2, CType(OleReader("DialogLogoImage"), Byte()))
										End If
									End If
								End If
							End If

							' The mobile logo's folder depends on boolMobileClient: images\ when
							' True, mobile\images\ when False. A name m.png is written to
							' PasswordstatePath\images\m.png on a mobile client and to
							' PasswordstatePath\mobile\images\m.png otherwise.
							If OleReader("MobileLogoFileName").ToString() <> "" Then
								If boolMobileClient Then
									PathToWriteImage2 = PasswordstatePath & "\\images\\" & OleReader("MobileLogoFileName").ToString()
								Else
									PathToWriteImage2 = PasswordstatePath & "\\mobile\\images\\" & OleReader("MobileLogoFileName").ToString()
								End If
								If Not File.Exists(PathToWriteImage2) Then
									System.IO.File.WriteAllBytes(PathToWriteImage2, CType(OleReader("MobileLogoImage"), Byte()))
								Else
									Dim bytFile1() As Byte = File.ReadAllBytes(PathToWriteImage2)
									Dim bytFile2() As Byte = CType(OleReader("MobileLogoImage"), Byte())

									If Me.ArrayDif(bytFile1, bytFile2) = True Then
										File.Delete(PathToWriteImage2)
										System.IO.File.WriteAllBytes(PathToWriteImage2, CType(OleReader("MobileLogoImage"), Byte()))
									End If
								End If
							End If
							Finally
								' Runs whether or not a write above threw, so the thread is back
								' under the service identity before the next row or the catch
								' block.
								CheckContext.Undo()
								CheckBuild.Dispose()
								CheckBuild = Nothing
								CloseTokenHandle(logonToken)
							End Try
						End If
					End While
				End If

				OleReader.Dispose()
				OleCmd.Dispose()
				OleConnectionImages.Dispose()
			End Using
		Catch ex As System.Exception
			' Connection failures are recognised by the exact provider message or by "No error
			' message available". They are logged as information, not as an error, and the method
			' exits; other wording falls through to the checks below.
			If ex.Message = "[DBNETLIB][ConnectionOpen (Connect()).]SQL Server does not exist or access denied." Or ex.Message.Contains("No error message available") Then
				EventLog.WriteEntry("It appears the initial setup of Passwordstate is not complete yet, meaning the Passwordstate Windows Service cannot query the database. Once you have finished running through the initial setup wizard, this message will no longer occur.", EventLogEntryType.Information)

				Exit Sub
			End If

			' Lowercasing makes the match case-insensitive, so "Access Denied" and "access denied"
			' both lead to the permissions message.
			If ex.Message.ToString().ToLower().Contains("denied") Then
				EventLog.WriteEntry("An error has occurred trying to write Custom Images or Logos to disk, as it appears the Identity of the Passwordstate Windows Service does not have write access to the Passwordstate folder - please investigate NTFS permissions.", EventLogEntryType.Error)
				Exit Sub
			End If
			' Anything else is logged with its message under this method's name.
			EventLog.WriteEntry("An error has occurred executing the call 'WriteImagesToDiskUsingBackupAccount' - " + ex.Message, EventLogEntryType.Error)
		End Try
	End Sub

	''' <summary>
	''' Performs the same image and logo sync as WriteImagesToDiskUsingBackupAccount, with the same
	''' queries, paths and compare-then-rewrite rule. Every read and write runs under the service's
	''' own identity, with no logon or impersonation.
	''' </summary>
	Public Sub WriteImagesToDiskWithoutBackupAccount()

		Dim strSQLCommand As String = ""
		Dim qsval As String = ""
		Dim message As String = ""
		Dim PathToWriteImage As String = ""

		Try
			Using OleConnectionImages As OleDbConnection = New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
				OleConnectionImages.Open()

				' Check to see if Account Type Images need writing to disk
				strSQLCommand = "SELECT * "
				strSQLCommand += "FROM [AccountTypes] "
				strSQLCommand += "ORDER BY AccountTypes.AccountType"

				Dim OleCmd As OleDbCommand = New OleDbCommand(strSQLCommand, OleConnectionImages)
				Dim OleReader As OleDbDataReader = OleCmd.ExecuteReader

				If OleReader.HasRows Then
					While (OleReader.Read())

						' The target path depends only on ImageFileName, so rows sharing a name
						' overwrite each other's file in AccountType order.
						PathToWriteImage = PasswordstatePath & "\\images\\lookupimages\\" & OleReader("ImageFileName").ToString()
						' Rows whose CustomImage is NULL give "" here and are skipped.
						If OleReader("CustomImage").ToString() <> "" Then
							If Not File.Exists(PathToWriteImage) Then
								System.IO.File.WriteAllBytes(PathToWriteImage, CType(OleReader("CustomImage"), Byte()))
							Else
								Dim bytFile1() As Byte = File.ReadAllBytes(PathToWriteImage)
								Dim bytFile2() As Byte = CType(OleReader("CustomImage"), Byte())

								' ArrayDif returns True only on a difference, so an identical file
								' is not rewritten.
								If Me.ArrayDif(bytFile1, bytFile2) = True Then
									File.Delete(PathToWriteImage)
									System.IO.File.WriteAllBytes(PathToWriteImage, CType(OleReader("CustomImage"), Byte()))
								End If
							End If
						End If

						' The mobile copy of each lookup image is kept only when boolMobileClient
						' is False.
						If Not boolMobileClient Then
							PathToWriteImage = PasswordstatePath & "\\mobile\\images\\lookupimages\\" & OleReader("ImageFileName").ToString()
							If OleReader("CustomImage").ToString() <> "" Then
								If Not File.Exists(PathToWriteImage) Then
									System.IO.File.WriteAllBytes(PathToWriteImage, CType(OleReader("CustomImage"), Byte()))
								Else
									Dim bytFile1() As Byte = File.ReadAllBytes(PathToWriteImage)
									Dim bytFile2() As Byte = CType(OleReader("CustomImage"), Byte())

									If Me.ArrayDif(bytFile1, bytFile2) = True Then
										File.Delete(PathToWriteImage)
										System.IO.File.WriteAllBytes(PathToWriteImage, CType(OleReader("CustomImage"), Byte()))
									End If
								End If
							End If
						End If

					End While
				End If

				' Check to see if System Images need writing to disk
				strSQLCommand = "SELECT CustomLogoFileName, CustomLogoImage, DialogLogoFileName, DialogLogoImage, MobileLogoFileName, MobileLogoImage "
				strSQLCommand += "FROM [SystemSettings] "

				OleCmd = New OleDbCommand(strSQLCommand, OleConnectionImages)
				OleReader = OleCmd.ExecuteReader

				If OleReader.HasRows Then
					While (OleReader.Read())

						Dim PathToWriteImage2 As String = ""

						' On a mobile client the custom and dialog logos are not written at all.
						If Not boolMobileClient Then
							If OleReader("CustomLogoFileName").ToString() <> "" Then
								PathToWriteImage2 = PasswordstatePath & "\\images\\logos\\" & OleReader("CustomLogoFileName").ToString()
								If Not File.Exists(PathToWriteImage2) Then
									System.IO.File.WriteAllBytes(PathToWriteImage2, CType(OleReader("CustomLogoImage"), Byte()))
								Else
									Dim bytFile1() As Byte = File.ReadAllBytes(PathToWriteImage2)
									Dim bytFile2() As Byte = CType(OleReader("CustomLogoImage"), Byte())

									If Me.ArrayDif(bytFile1, bytFile2) = True Then
										File.Delete(PathToWriteImage2)
										System.IO.File.WriteAllBytes(PathToWriteImage2, CType(OleReader("CustomLogoImage"), Byte()))
									End If
								End If
							End If
						End If

						If Not boolMobileClient Then
							If OleReader("DialogLogoFileName").ToString() <> "" Then
								PathToWriteImage2 = PasswordstatePath & "\\images\\logos\\" & OleReader("DialogLogoFileName").ToString()
								If Not File.Exists(PathToWriteImage2) Then
									System.IO.File.WriteAllBytes(PathToWriteImage2, CType(OleReader("DialogLogoImage"), Byte()))
								Else
									Dim bytFile1() As Byte = File.ReadAllBytes(PathToWriteImage2)
									Dim bytFile2() As Byte = CType(OleReader("DialogLogoImage"), Byte())

									If Me.ArrayDif(bytFile1, bytFile2) = True Then
										File.Delete(PathToWriteImage2)
										System.IO.File.WriteAllBytes(PathToWriteImage2, CType(OleReader("DialogLogoImage"), Byte()))
									End If
								End If
							End If
						End If

						' As in the impersonating writer, boolMobileClient picks images\ or
						' mobile\images\ for the mobile logo.
						If OleReader("MobileLogoFileName").ToString() <> "" Then
							If boolMobileClient Then
								PathToWriteImage2 = PasswordstatePath & "\\images\\" & OleReader("MobileLogoFileName").ToString()
							Else
								PathToWriteImage2 = PasswordstatePath & "\\mobile\\images\\" & OleReader("MobileLogoFileName").ToString()
							End If
							If Not File.Exists(PathToWriteImage2) Then
								System.IO.File.WriteAllBytes(PathToWriteImage2, CType(OleReader("MobileLogoImage"), Byte()))
							Else
								Dim bytFile1() As Byte = File.ReadAllBytes(PathToWriteImage2)
								Dim bytFile2() As Byte = CType(OleReader("MobileLogoImage"), Byte())

								If Me.ArrayDif(bytFile1, bytFile2) = True Then
									File.Delete(PathToWriteImage2)
									System.IO.File.WriteAllBytes(PathToWriteImage2, CType(OleReader("MobileLogoImage"), Byte()))
								End If
							End If
						End If
					End While
				End If

				OleReader.Dispose()
				OleCmd.Dispose()
				OleConnectionImages.Dispose()
			End Using
		Catch ex As System.Exception
			' The same message tests as the impersonating writer decide between an information
			' entry for an incomplete setup and an error entry.
			If ex.Message = "[DBNETLIB][ConnectionOpen (Connect()).]SQL Server does not exist or access denied." Or ex.Message.Contains("No error message available") Then
				EventLog.WriteEntry("It appears the initial setup of Passwordstate is not complete yet, meaning the Passwordstate Windows Service cannot query the database. Once you have finished running through the initial setup wizard, this message will no longer occur.", EventLogEntryType.Information)

				Exit Sub
			End If

			' Any message containing "denied", in any case, is reported as a write-permission
			' problem on the folder.
			If ex.Message.ToString().ToLower().Contains("denied") Then
				EventLog.WriteEntry("An error has occurred trying to write Custom Images or Logos to disk, as it appears the Identity of the Passwordstate Windows Service does not have write access to the Passwordstate folder - please investigate NTFS permissions.", EventLogEntryType.Error)
				Exit Sub
			End If
			EventLog.WriteEntry("An error has occurred executing the call 'WriteImagesToDiskWithoutBackupAccount' - " + ex.Message, EventLogEntryType.Error)
		End Try
	End Sub

	''' <summary>
	''' Returns True when the arrays differ, judged by their SHA-256 digests. The loop checks digest
	''' bytes 0 to 15, the first half of the 32-byte digest, and does not stop at the first
	''' mismatch; once True, the flag never goes back to False. Equal inputs always give False, and
	''' a one-byte change alters the digest. With no As clause, the Boolean is returned as Object,
	''' and callers compare it with = True.
	''' </summary>
	Public Function ArrayDif(ByVal array1() As Byte, ByVal array2() As Byte)

		Dim blnisDif As Boolean = False
		Dim x As Integer
		Dim hashA() As Byte = New SHA256CryptoServiceProvider().ComputeHash(array1)
		Dim hashB() As Byte = New SHA256CryptoServiceProvider().ComputeHash(array2)
		' The digests are compared byte by byte over indexes 0 to 15; any unequal pair sets the
		' flag.
		For x = 0 To 15
			If hashA(x) <> hashB(x) Then
				blnisDif = True
			End If
		Next

		Return blnisDif
	End Function

End Class
