' Maps Active Directory identities to lowercase "domain\account" user IDs and keeps the related
' SQL Server records current over OLE DB. QueryAllDomains loads the configured domains into a
' DataTable. GetUsersDomainNetBIOSFromDistinguishedName matches a user's distinguished name
' against the LDAP suffixes in that table, and falls back to an LDAP search against the domain
' that GetDomainFQDN derives from the DN. The other members stamp group sync times, remove group
' memberships, derive user IDs from UPNs or DNs, look up a NetBIOS name by FQDN, and insert new
' users with fixed defaults. Each database method opens its own connection by prefixing the
' SQLOLEDB provider to strDBConnectionString.
Imports System.IO
Imports System.IO.Compression
Imports System.Threading
Imports System.Security.AccessControl
Imports System.Text
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.DirectoryServices
Imports System.DirectoryServices.AccountManagement
Imports System.Web.Script.Serialization
Imports System.Data.OleDb
Imports System.Dynamic
Imports System.Text.RegularExpressions
Imports System.Configuration.Install
Imports System.ServiceProcess
Imports System.Data.SqlClient
Imports Microsoft.Win32
Imports Moserware.Security.Cryptography
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json.Serialization

Partial Public Class PasswordstateService
	Inherits System.ServiceProcess.ServiceBase

	''' <summary>
	''' Returns every ADDomains row ordered by NetBIOS name in a table with typed ID and
	''' DefaultDomain columns. When the database has no domains, the table is empty but still has
	''' all five columns.
	''' </summary>
	Function QueryAllDomains() As DataTable

		Dim strSQL As String = ""
		Dim strName As String = ""
		Dim dt As New DataTable

		dt = New DataTable
		dt.Columns.Add("ADDomainID").DataType = GetType(Integer)
		dt.Columns.Add("ADDomainNetBIOS")
		dt.Columns.Add("ADDomainLDAP")
		dt.Columns.Add("DefaultDomain").DataType = GetType(Boolean)
		dt.Columns.Add("FQDN")

		Using conn As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)

			conn.Open()

			strSQL = "SELECT ADDomains.* "
			strSQL = strSQL + "FROM [ADDomains] "
			strSQL = strSQL + "ORDER BY ADDomainNetBIOS "

			Dim command As New OleDbCommand(strSQL, conn)
			Dim dr As OleDbDataReader = command.ExecuteReader()

			If dr.HasRows Then

				While dr.Read()

					' The string columns are converted with ToString, while ADDomainID and
					' DefaultDomain are passed as raw reader values for the typed columns to
					' convert.
					dt.Rows.Add(dr("ADDomainID"), dr("ADDomainNetBIOS").ToString(), dr("ADDomainLDAP").ToString(), dr("DefaultDomain"), dr("FQDN").ToString())

				End While

			End If

			' The End Using disposes conn a second time, which has no further effect.
			dr.Dispose()
			command.Dispose()
			conn.Dispose()

		End Using

		Return dt

	End Function


	''' <summary>
	''' The first row whose ADDomainLDAP appears anywhere in the DN, compared case-insensitively,
	''' wins. For example, DN "CN=Ann,OU=Staff,DC=corp,DC=example,DC=com" matching LDAP
	''' "DC=corp,DC=example,DC=com" with NetBIOS "CORP" and SamAccountName "Ann" gives "corp\ann".
	''' If nothing matches, it asks AD directly using the privileged credentials. It returns an
	''' empty string when both approaches fail.
	''' </summary>
	Function GetUsersDomainNetBIOSFromDistinguishedName(ADDomainsTable As System.Data.DataTable, SamAccountName As String, DistinguishedName As String, PrivilegedAccountUserName As String, PrivilegedAccountPassword As String) As String

		Dim x As Integer = 0
		Dim UserDomain As String = ""

		For Each row As DataRow In ADDomainsTable.Rows

			If UserDomain = "" Then

				If DistinguishedName.ToLower().Contains(row.Item("ADDomainLDAP").ToString.ToLower) Then

					UserDomain = LCase(row.Item("ADDomainNetBIOS").ToString & "\" & SamAccountName)

				End If

			End If

		Next

		' The caller's table is disposed here. Setting the ByVal parameter to Nothing only clears
		' this method's own reference.
		ADDomainsTable.Dispose()
		ADDomainsTable = Nothing

		If UserDomain = "" Then	' This could occur for accounts in the System and Exchange Mailboxes containers

			Dim FQDN As String = GetDomainFQDN(DistinguishedName)

			Using DirEntry As New DirectoryEntry("LDAP://" & FQDN, PrivilegedAccountUserName, PrivilegedAccountPassword, AuthenticationTypes.Secure)

				Using Searcher As DirectorySearcher = New DirectorySearcher(DirEntry)

					Searcher.PageSize = 1000
					Searcher.SearchScope = SearchScope.Subtree
					Dim retval = Searcher.ServerTimeLimit
					Searcher.ServerTimeLimit = retval
					Searcher.PropertiesToLoad.Add("msDS-PrincipalName")
					' Backslashes are escaped first so the backslashes added by the later
					' replacements are not escaped again, following LDAP filter escaping rules.
					Dim escapedDN As String = DistinguishedName.Replace("\", "\5c").Replace("*", "\2a").Replace("(", "\28").Replace(")", "\29").Replace(Chr(0), "\00")
					' The filter matches only person objects whose DN equals the given one
					' exactly.
					Searcher.Filter = "(&(objectCategory=person)(|(DistinguishedName=" & escapedDN & ")))"

					Using SearchResults As SearchResultCollection = Searcher.FindAll()

						' If several results carry exactly one msDS-PrincipalName value, the last
						' one overwrites the earlier ones. Results with zero or several values
						' leave UserDomain unchanged.
						For Each resultCol As Object In SearchResults

							Dim properties As Object = resultCol.Properties("msDS-PrincipalName")

							If properties.Count = 1 Then

								UserDomain = properties(0)

							End If

						Next

					End Using

				End Using

			End Using

			' Only a successful directory lookup is logged; an empty result is returned silently.
			If UserDomain <> "" Then

				If EnableADSyncDebug Then

					AddDebugInfoData("AD Synchronization", "Found UserID in GetUsersDomainNetBIOSFromDistinguishedName() by using DirectorySearcher.", "Information")

				End If

			End If

		Else

			If EnableADSyncDebug Then

				AddDebugInfoData("AD Synchronization", "Found UserID in GetUsersDomainNetBIOSFromDistinguishedName() while looping through ADDomainsTable.", "Information")

			End If


		End If

		' Lowercasing again covers the directory value, which is stored as AD returns it.
		Return LCase(UserDomain)

	End Function


	''' <summary>
	''' Joins the values of the "dc=" components with dots, matching the key case-insensitively. For
	''' example, "CN=Ann,OU=Staff,DC=corp,DC=example,DC=com" becomes "corp.example.com". A DN with
	''' no DC components gives an empty string.
	''' </summary>
	Shared Function GetDomainFQDN(ByVal dn As String) As String

		Dim sb As New StringBuilder
		Dim dcParts As String() = dn.Split(","c)
		Dim j As Integer = 0

		While j < dcParts.Length

			Dim dcName As String() = dcParts(j).Split("="c)

			If dcName(0).ToLower() = "dc" Then

				' The dot is left off only when the DC component is the last part of the whole DN,
				' not the last DC part.
				If j <> (dcParts.Length - 1) Then

					sb.AppendFormat("{0}.", dcName(1))

				Else

					sb.Append(dcName(1))

				End If

			End If

			' Advances j by one; the result of Max is discarded.
			System.Math.Max(System.Threading.Interlocked.Increment(j), j - 1)

		End While

		Return sb.ToString()

	End Function


	''' <summary>
	''' ADSyncTime is set by GetDate(), so the stamp uses the database server's clock rather than
	''' this machine's.
	''' </summary>
	Sub UpdateADSyncTime(SecurityGroupID As Integer)

		Dim strSQL As String = ""

		Using conn As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)

			strSQL = "UPDATE [SecurityGroups] SET ADSyncTime = GetDate() WHERE (SecurityGroupID = ?)"

			Dim command As New OleDbCommand(strSQL, conn)
			command.Parameters.AddWithValue("SecurityGroupID", SecurityGroupID)
			conn.Open()

			Dim result = command.ExecuteNonQuery()

			command.Dispose()
			conn.Dispose()

		End Using

	End Sub


	''' <summary>
	''' Removes the membership row, then sends notifications and writes an audit entry. Both follow
	''' the delete even if no row was affected, because the row count is not checked.
	''' </summary>
	Sub RemoveUserFromSecurityGroup(SecurityGroupID As Integer, SecurityGroupName As String, UserName As String, UserID As String)

		Dim strSQL As String = ""

		Using conn As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)

			strSQL = "DELETE FROM [SecurityGroupsMembership] WHERE (SecurityGroupID = ?) AND (UserID = ?)"

			Dim command As New OleDbCommand(strSQL, conn)
			command.Parameters.AddWithValue("SecurityGroupID", SecurityGroupID)
			command.Parameters.AddWithValue("UserID", UserID)
			conn.Open()

			Dim result = command.ExecuteNonQuery()

			command.Dispose()
			conn.Dispose()

		End Using

		SendEmailNotificationsForRemovedSecurityGroupAccess(SecurityGroupID, UserID)

		AddAuditing("User Removed From Security Group", "The Passwordstate Windows Service removed " & UserName & " (" & UserID & ") from the Active Directory Security Group '" & SecurityGroupName & "'.", 0, 0, "")

	End Sub


	Function ReturnUserIDFromUserPrincipalName(UserPrincipalName As String) As String

		Dim returnUserID As String = ""

		Dim upn As String() = Convert.ToString(UserPrincipalName).Split(New [Char]() {"@"c})
		Dim upnNameParts As String() = Convert.ToString(upn(1)).Split(New [Char]() {"."c})
		Dim netBIOS_Domain As String = upnNameParts(0)
		returnUserID = upnNameParts(0) + "\" + upn(0)

		Return returnUserID

	End Function


	''' <summary>
	''' Builds the dotted domain the same way GetDomainFQDN does and keeps its first label. For
	''' example, "CN=Ann,DC=corp,DC=example,DC=com" with "ann" gives "corp\ann". With no DC parts
	''' the prefix is empty, giving "\ann".
	''' </summary>
	Function ReturnUserIDFromDistinguishedName(dn As String, SamAccount As String) As String

		Dim returnUserID As String = ""
		Dim dcParts As String() = dn.Split(","c)
		Dim sb As New StringBuilder()
		Dim j As Integer = 0

		While j < dcParts.Length

			Dim dcName As String() = dcParts(j).Split("="c)

			If dcName(0).ToLower() = "dc" Then

				If j <> (dcParts.Length - 1) Then

					sb.AppendFormat("{0}.", dcName(1))

				Else

					sb.Append(dcName(1))

				End If

			End If

			System.Math.Max(System.Threading.Interlocked.Increment(j), j - 1)

		End While

		Dim upn As String() = Convert.ToString(sb.ToString()).Split(New [Char]() {"."c})
		Dim netBIOS_Domain As String = upn(0)
		returnUserID = upn(0) + "\" + SamAccount

		Return returnUserID

	End Function


	''' <summary>
	''' Looks up the NetBIOS name configured for an FQDN, and the last row read wins if several
	''' match. Any exception is written to the event log and an empty string is returned.
	''' </summary>
	Function GetUsersNetBIOSDomain(FQDN As String) As String

		Dim ADDomain As String = ""
		Dim strSQL As String = ""

		Try

			Using conn As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)

				conn.Open()

				strSQL = "SELECT ADDomainNetBIOS FROM [ADDomains] WHERE (FQDN = ?)"

				Dim command As New OleDbCommand(strSQL, conn)
				' A Nothing FQDN is sent as an empty string rather than as a null parameter.
				command.Parameters.AddWithValue("FQDN", If(FQDN, ""))
				Dim dr As OleDbDataReader = command.ExecuteReader()

				If dr.HasRows Then

					While dr.Read()

						ADDomain = dr("ADDomainNetBIOS").ToString()

					End While

				End If

				dr.Dispose()
				command.Dispose()
				conn.Dispose()

			End Using

		Catch ex As Exception

			EventLog.WriteEntry("An error has occurred executing the call 'GetUsersNetBIOSDomain' - " & ex.Message & "&stacktrace=" & ex.StackTrace, EventLogEntryType.Error)

		End Try

		Return ADDomain

	End Function


	''' <summary>
	''' Inserts a user with the default preferences only when the user ID is not already present,
	''' then audits the insert and optionally queues a welcome email.
	''' </summary>
	Sub AddNewUserViaManualADSync(strUserID As String, strFirstName As String, strSurname As String, strEmailAddress As String, Enabled As Boolean, Department As String, Office As String)

		Dim strSQL As String = ""

		If Not QueryUserExistsInUsersAccounts(strUserID) Then 'No point checking if there is an existing ID, as they should be found in the earlier query

			Using conn As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)

				strSQL = "INSERT INTO [UserAccounts] (UserID, FirstName, Surname, EmailAddress, DateCreated, Enabled, UAPAccepted, PasswordVisibility, "
				strSQL = strSQL + "PG_IncludeAlphaSpecial, PG_IncludeWordPhrases, PG_MinLength, PG_MaxLength, PG_LowerCaseChars, PG_UpperCaseChars, PG_NumericChars, PG_HigherAlphaRatio, PG_AmbiguousChars, PG_SpecialChars, "
				strSQL = strSQL + "PG_BracketChars, PG_SpecialCharsText, PG_BracketCharsText, PG_NumberOfWords, PG_MaximumWordLength, PG_PrefixAppendWords, PG_SeparateWordsWith, ShowActionsToolbar, "
				strSQL = strSQL + "DefaultPasswordListTemplate, EnableSearchStickiness, AuthenticationOption, StatisticsGraphType, StatisticsGraphStacked, StatisticsGraphTheme, MobileHomePage, MobileMaxRecords, SecurIDUserID, TempPinCodeEmailAddress, DefaultPasswordListTemplatePermissions, AuthAnvilUsername, PG_GeneratePattern, Department, Office, DuoUserName, SafeNetUserName, TOTPTimeStep, HOTPOTPDigits, RADIUSUserName, GUID) "
				strSQL = strSQL + "VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?)"

				' OLE DB binds "?" placeholders by position and ignores parameter names, so the
				' order of the AddWithValue calls must match the column list exactly.
				Dim command As New OleDbCommand(strSQL, conn)
				' Values are cut to fixed lengths with Left, and the user ID is stored lowercase.
				command.Parameters.AddWithValue("UserID", Left(LCase(strUserID), 100))
				command.Parameters.AddWithValue("FirstName", Left(strFirstName, 50))
				command.Parameters.AddWithValue("Surname", Left(strSurname, 50))
				command.Parameters.AddWithValue("EmailAddress", Left(strEmailAddress, 100))
				command.Parameters.AddWithValue("DateCreated", Now)
				command.Parameters.AddWithValue("Enabled", Enabled)
				command.Parameters.AddWithValue("UAPAccepted", False)
				command.Parameters.AddWithValue("PasswordVisibility", False)
				command.Parameters.AddWithValue("PG_IncludeAlphaSpecial", True)
				command.Parameters.AddWithValue("PG_IncludeWordPhrases", True)
				command.Parameters.AddWithValue("PG_MinLength", "5")
				command.Parameters.AddWithValue("PG_MaxLength", "7")
				command.Parameters.AddWithValue("PG_LowerCaseChars", True)
				command.Parameters.AddWithValue("PG_UpperCaseChars", True)
				command.Parameters.AddWithValue("PG_NumericChars", True)
				command.Parameters.AddWithValue("PG_HigherAlphaRatio", True)
				command.Parameters.AddWithValue("PG_AmbiguousChars", False)
				command.Parameters.AddWithValue("PG_SpecialChars", True)
				command.Parameters.AddWithValue("PG_BracketChars", False)
				command.Parameters.AddWithValue("PG_SpecialCharsText", "!@#$%^&*+/=_-")
				command.Parameters.AddWithValue("PG_BracketCharsText", "[](){}<>")
				command.Parameters.AddWithValue("PG_NumberOfWords", "1")
				command.Parameters.AddWithValue("PG_MaximumWordLength", "5")
				command.Parameters.AddWithValue("PG_PrefixAppendWords", "P")
				command.Parameters.AddWithValue("PG_SeparateWordsWith", "D")
				command.Parameters.AddWithValue("ShowActionsToolbar", "1")
				command.Parameters.AddWithValue("DefaultPasswordListTemplate", "0")
				command.Parameters.AddWithValue("EnableSearchStickiness", True)
				command.Parameters.AddWithValue("AuthenticationOption", "-1")	' Either Windows or Forms, depends on what is enabled/disabled in System Wide Options
				command.Parameters.AddWithValue("StatisticsGraphType", "area")
				command.Parameters.AddWithValue("StatisticsGraphStacked", False)
				command.Parameters.AddWithValue("StatisticsGraphTheme", "blueopal")
				command.Parameters.AddWithValue("MobileHomePage", "L")
				command.Parameters.AddWithValue("MobileMaxRecords", "100")
				' The SecurID, AuthAnvil, Duo, SafeNet and RADIUS user names all receive the same
				' truncated ReturnBaseUserID value.
				command.Parameters.AddWithValue("SecurIDUserID", Left(ReturnBaseUserID(strUserID), 100))
				' The temporary PIN address is stored AES-encrypted as the user ID and email
				' joined by "¿". An empty email stores NULL instead.
				If strEmailAddress <> "" Then
					command.Parameters.AddWithValue("TempPinCodeEmailAddress", AES_Encrypt(strUserID & "¿" & strEmailAddress))
				Else
					command.Parameters.AddWithValue("TempPinCodeEmailAddress", DBNull.Value)
				End If
				command.Parameters.AddWithValue("DefaultPasswordListTemplatePermissions", "0")
				command.Parameters.AddWithValue("AuthAnvilUsername", Left(ReturnBaseUserID(strUserID), 100))
				command.Parameters.AddWithValue("PG_GeneratePattern", False)
				command.Parameters.AddWithValue("Department", Left(Department, 300))
				command.Parameters.AddWithValue("Office", Left(Office, 300))
				command.Parameters.AddWithValue("DuoUserName", Left(ReturnBaseUserID(strUserID), 100))
				command.Parameters.AddWithValue("SafeNetUserName", Left(ReturnBaseUserID(strUserID), 100))
				command.Parameters.AddWithValue("TOTPTimeStep", TOTPDefaultTimeStep)
				command.Parameters.AddWithValue("HOTPOTPDigits", HOTPDefaultOTPDigits)
				command.Parameters.AddWithValue("RADIUSUserName", Left(ReturnBaseUserID(strUserID), 100))
				' GUID holds an HMAC of the lowercased user ID followed by "-1", so the same ID
				' always produces the same value.
				Dim tempHashFormat As String = LCase(strUserID).ToString() + "-1"
				command.Parameters.AddWithValue("GUID", GenerateHMACHash(tempHashFormat))
				conn.Open()

				Dim result = command.ExecuteNonQuery()

				command.Dispose()
				conn.Dispose()

			End Using

			' The audit entry and the optional email happen only when a row was inserted, and the
			' email is queued only while boolNew_User_Account is True.
			AddAuditing("User Account Added", "The Passwordstate Windows Service added new user " & strFirstName & " " & strSurname & " (" & strUserID & ").", 0, 0, "")

			If boolNew_User_Account = True Then

				QueueEmail("New User Account", LCase(strUserID), strEmailAddress, strFirstName, "", "", "", "", "", "", "", "")

			End If

		End If

	End Sub


End Class
