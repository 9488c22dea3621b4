' Reads and writes the settings a password list draws from the database: the default list
' templates named by a user's enabled account policies, a template's full record, a template's
' per-column settings, and a list's per-column settings, which are updated in place or inserted.
' Each routine opens its own OLE DB connection from strDBConnectionString with the SQLOLEDB
' provider prefixed. It then runs SQL with positional '?' parameters and copies the results into a
' DataTable built column by column. The methods share no field besides that connection string, and
' none depends on another having run first.
Imports System.Data.OleDb

Partial Public Class PasswordstateService
	Inherits System.ServiceProcess.ServiceBase

#Region "User Account Policy Functions"

	''' <summary>
	''' Returns a one-row table of the four template settings found for UserID across enabled
	''' account policies. With no matching policy, the row holds four empty strings.
	''' PrivatePasswordList only decides which template column must be non-empty for a policy to
	''' count.
	''' </summary>
	Public Function QueryUAPNewUserPasswordListSettings(PrivatePasswordList As Boolean, UserID As String) As DataTable

		Dim SQL As String = ""
		Dim SQL2 As String = ""
		Dim dt As New DataTable
		Dim dr As DataRow

		Dim DefaultPasswordListTemplate As String = ""
		Dim LinkToTemplate As String = ""
		Dim DefaultPrivatePasswordListTemplate As String = ""
		Dim LinkPrivateToTemplate As String = ""

		dt = New DataTable
		' Column order here must match the argument order of the dt.Rows.Add call after the read
		' loop, which fills by position.
		dt.Columns.Add("DefaultPasswordListTemplate")
		dt.Columns.Add("LinkToTemplate")
		dt.Columns.Add("DefaultPrivatePasswordListTemplate")
		dt.Columns.Add("LinkPrivateToTemplate")

		' The provider is fixed here; everything else about the connection comes from
		' strDBConnectionString.
		Dim oleDbConn As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
		oleDbConn.Open()

		' The first branch matches policies whose ACL names the user directly; the INNER JOIN on
		' UserAccounts keeps only ACL rows whose UserID matches an existing account.
		SQL2 = "SELECT UserAccountPolicies.* "
		SQL2 += "FROM [UserAccountPolicies] "
		SQL2 += "LEFT OUTER JOIN [UserAccountPoliciesACL] ON UserAccountPoliciesACL.UserAccountPolicyID = UserAccountPolicies.UserAccountPolicyID "
		SQL2 += "INNER JOIN [UserAccounts] ON UserAccounts.UserID = UserAccountPoliciesACL.UserID "
		If PrivatePasswordList Then
			SQL2 += "WHERE (UserAccountPolicies.Enabled = 1) AND (UserAccounts.UserID = ?) AND (UserAccountPolicies.DefaultPrivatePasswordListTemplate <> '') "
		Else
			SQL2 += "WHERE (UserAccountPolicies.Enabled = 1) AND (UserAccounts.UserID = ?) AND (UserAccountPolicies.DefaultPasswordListTemplate <> '') "
		End If
		' UNION ALL keeps duplicates, so a policy reached both directly and through a group comes
		' back more than once; the read loop copes with that because it only overwrites values.
		SQL2 += "UNION ALL "
		SQL2 += "SELECT UserAccountPolicies.* "
		SQL2 += "FROM [UserAccountPolicies] "
		SQL2 += "LEFT OUTER JOIN [UserAccountPoliciesACL] ON UserAccountPoliciesACL.UserAccountPolicyID = UserAccountPolicies.UserAccountPolicyID "
		' The second branch matches policies granted to a security group that lists the user as a
		' member.
		SQL2 += "LEFT OUTER JOIN SecurityGroupsMembership ON SecurityGroupsMembership.SecurityGroupID = UserAccountPoliciesACL.SecurityGroupID "
		SQL2 += "INNER JOIN [UserAccounts] ON UserAccounts.UserID = SecurityGroupsMembership.UserID "
		If PrivatePasswordList Then
			SQL2 += "WHERE (UserAccountPolicies.Enabled = 1) AND (SecurityGroupsMembership.UserID = ?) AND (UserAccountPolicies.DefaultPrivatePasswordListTemplate <> '') "
		Else
			SQL2 += "WHERE (UserAccountPolicies.Enabled = 1) AND (SecurityGroupsMembership.UserID = ?) AND (UserAccountPolicies.DefaultPasswordListTemplate <> '') "
		End If
		SQL2 += "UNION ALL "
		' The third branch takes no parameter: it selects policies whose ACL row has UserID '0'
		' and SecurityGroupID 0, without reference to the requested user. UserAccounts is joined
		' with no condition, so each such policy is repeated once per user account row.
		SQL2 += "SELECT UserAccountPolicies.* "
		SQL2 += "FROM [UserAccounts], [UserAccountPolicies] "
		SQL2 += "INNER JOIN [UserAccountPoliciesACL] ON UserAccountPoliciesACL.UserAccountPolicyID = UserAccountPolicies.UserAccountPolicyID "
		If PrivatePasswordList Then
			SQL2 += "WHERE (UserAccountPolicies.Enabled = 1) AND (UserAccountPoliciesACL.UserID = '0') AND (UserAccountPoliciesACL.SecurityGroupID = 0) AND (UserAccountPolicies.DefaultPrivatePasswordListTemplate <> '') "
		Else
			SQL2 += "WHERE (UserAccountPolicies.Enabled = 1) AND (UserAccountPoliciesACL.UserID = '0') AND (UserAccountPoliciesACL.SecurityGroupID = 0) AND (UserAccountPolicies.DefaultPasswordListTemplate <> '')"
		End If

		' OLE DB binds '?' markers by position, not by name. The two parameters therefore fill the
		' placeholders of the first and second branches in that order, and the repeated name is
		' harmless. Adding a '?' to any branch needs another parameter in the matching slot.
		Dim oleDbCmd2 As New OleDbCommand(SQL2, oleDbConn)
		oleDbCmd2.Parameters.AddWithValue("UserID", UserID)
		oleDbCmd2.Parameters.AddWithValue("UserID", UserID)

		Dim dbReader2 As OleDbDataReader = oleDbCmd2.ExecuteReader()
		If dbReader2.HasRows = True Then
			' Each non-empty column overwrites the value kept so far, so for each column the last
			' non-empty value read wins, and the four results may come from different policies.
			' For example, rows giving ('12', '') and then ('15', 'True') for the first two
			' columns yield '15' and 'True'. With no ORDER BY, the server decides the row order,
			' so which policy wins is not fixed.
			Do While dbReader2.Read()
				If dbReader2.Item("DefaultPasswordListTemplate").ToString <> "" Then
					DefaultPasswordListTemplate = dbReader2.Item("DefaultPasswordListTemplate").ToString
				End If
				If dbReader2.Item("LinkToTemplate").ToString <> "" Then
					LinkToTemplate = dbReader2.Item("LinkToTemplate").ToString
				End If
				If dbReader2.Item("DefaultPrivatePasswordListTemplate").ToString <> "" Then
					DefaultPrivatePasswordListTemplate = dbReader2.Item("DefaultPrivatePasswordListTemplate").ToString
				End If
				If dbReader2.Item("LinkPrivateToTemplate").ToString <> "" Then
					LinkPrivateToTemplate = dbReader2.Item("LinkPrivateToTemplate").ToString
				End If
			Loop
		End If

		' Exactly one row is added, even when the reader returned no rows.
		dt.Rows.Add(DefaultPasswordListTemplate, LinkToTemplate, DefaultPrivatePasswordListTemplate, LinkPrivateToTemplate)

		dbReader2.Dispose()
		oleDbCmd2.Dispose()
		oleDbConn.Dispose()

		Return dt

	End Function

#End Region

#Region "Password List Template Functions"

	'Query a Password List Template by its ID, sorted by the Password List column
	Public Function QueryAllPasswordListTemplates(PasswordListTemplateID As String) As DataTable
		Dim SQL As String = ""
		Dim sReturnVariable As String = ""
		Dim dt As New DataTable

		' Columns given a DataType convert incoming values (DBNull is accepted); the others are
		' String columns. The order must match the Rows.Add call in the read loop, which fills by
		' position.
		dt.Columns.Add("PasswordListTemplateID").DataType = System.Type.GetType("System.Int32")
		dt.Columns.Add("PasswordList")
		dt.Columns.Add("Description")
		dt.Columns.Add("ImageFileName")
		dt.Columns.Add("Guide")
		dt.Columns.Add("AllowExport").DataType = System.Type.GetType("System.Boolean")
		dt.Columns.Add("PrivatePasswordList").DataType = System.Type.GetType("System.Boolean")
		dt.Columns.Add("TimeBasedAccessRequired").DataType = System.Type.GetType("System.Boolean")
		dt.Columns.Add("HandshakeApprovalRequired").DataType = System.Type.GetType("System.Boolean")
		dt.Columns.Add("PasswordStrengthPolicyID").DataType = System.Type.GetType("System.Int32")
		dt.Columns.Add("PasswordGeneratorID").DataType = System.Type.GetType("System.Int32")
		dt.Columns.Add("CodePage")
		dt.Columns.Add("PreventPasswordReuse")
		dt.Columns.Add("AuthenticationType").DataType = System.Type.GetType("System.Int32")
		dt.Columns.Add("AuthenticationPassword")
		dt.Columns.Add("AuthenticationPerSession").DataType = System.Type.GetType("System.Boolean")
		dt.Columns.Add("PreventExpiryDateModification").DataType = System.Type.GetType("System.Boolean")
		dt.Columns.Add("ResetExpiryDate").DataType = System.Type.GetType("System.Int32")
		dt.Columns.Add("PreventDragDrop").DataType = System.Type.GetType("System.Boolean")
		dt.Columns.Add("PreventBadPasswordUse").DataType = System.Type.GetType("System.Boolean")
		dt.Columns.Add("ProvideAccessReason").DataType = System.Type.GetType("System.Boolean")
		dt.Columns.Add("SetExpiryDate")
		dt.Columns.Add("ShowActiveDirectoryActions").DataType = System.Type.GetType("System.Boolean")
		dt.Columns.Add("EnablePasswordResetSchedule").DataType = System.Type.GetType("System.Boolean")
		dt.Columns.Add("PasswordResetSchedule")
		dt.Columns.Add("AddDaysToExpiryDate")
		dt.Columns.Add("PasswordResetEnabled").DataType = System.Type.GetType("System.Boolean")
		dt.Columns.Add("ForcePasswordGenerator").DataType = System.Type.GetType("System.Boolean")
		dt.Columns.Add("HidePasswords").DataType = System.Type.GetType("System.Boolean")
		dt.Columns.Add("ShowGuide").DataType = System.Type.GetType("System.Boolean")

		Using oleDbConn As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
			oleDbConn.Open()
			SQL = "SELECT PasswordListTemplates.* "
			SQL += "FROM [PasswordListTemplates] "
			' PasswordListTemplateID arrives as a String and is bound as one. The ORDER BY only
			' matters if more than one row matches.
			SQL += "WHERE (PasswordListTemplates.PasswordListTemplateID = ?) "
			SQL += "ORDER BY PasswordListTemplates.PasswordList"

			Dim oleDbCmd As New OleDbCommand(SQL, oleDbConn)
			oleDbCmd.Parameters.AddWithValue("PasswordListTemplateID", PasswordListTemplateID)

			Dim dbReader As OleDbDataReader = oleDbCmd.ExecuteReader()
			If dbReader.HasRows Then
				While dbReader.Read()
					' Values are passed in the same order as the columns above.
					' AuthenticationPassword is the only value transformed: the raw value goes
					' through CheckNullByte and then AES_Decrypt. That result, together with the
					' table name, key column, this row's ID and the column name, is passed to
					' ExtractPasswordValue, and its return is what the table stores.
					dt.Rows.Add(dbReader.Item("PasswordListTemplateID"), dbReader.Item("PasswordList"), dbReader.Item("Description"), dbReader.Item("ImageFileName"), dbReader.Item("Guide"), dbReader.Item("AllowExport"),
											dbReader.Item("PrivatePasswordList"), dbReader.Item("TimeBasedAccessRequired"), dbReader.Item("HandshakeApprovalRequired"),
											dbReader.Item("PasswordStrengthPolicyID"), dbReader.Item("PasswordGeneratorID"), dbReader.Item("CodePage"), dbReader.Item("PreventPasswordReuse"),
											dbReader.Item("AuthenticationType"), ExtractPasswordValue("PasswordListTemplates", "PasswordListTemplateID", dbReader.Item("PasswordListTemplateID"), "AuthenticationPassword", AES_Decrypt(CheckNullByte(dbReader.Item("AuthenticationPassword")))),
											dbReader.Item("AuthenticationPerSession"), dbReader.Item("PreventExpiryDateModification"), dbReader.Item("ResetExpiryDate"), dbReader.Item("PreventDragDrop"),
											dbReader.Item("PreventBadPasswordUse"), dbReader.Item("ProvideAccessReason"), dbReader.Item("SetExpiryDate"),
											dbReader.Item("ShowActiveDirectoryActions"), dbReader.Item("EnablePasswordResetSchedule"), dbReader.Item("PasswordResetSchedule"), dbReader.Item("AddDaysToExpiryDate"),
											dbReader.Item("PasswordResetEnabled"), dbReader.Item("ForcePasswordGenerator"), dbReader.Item("HidePasswords"), dbReader.Item("ShowGuide"))
				End While
			End If
			' The connection itself is released when the Using block ends.
			oleDbCmd.Dispose()
		End Using

		' If no template has this ID, the table comes back empty but keeps its schema.
		Return dt

	End Function

#End Region

#Region "Password List Template Column Settings Functions"

	''' <summary>
	''' Returns every PasswordListTemplateColumnSettings row for the template as 18 String columns,
	''' in the order set up below. An unknown ID gives an empty table with that schema.
	''' </summary>
	Public Function QueryPasswordListTemplateColumnSettingsDataTable(PasswordListTemplateID As Int32) As DataTable

		Dim SQL As String = ""
		Dim SQL2 As String = ""
		Dim dt As New DataTable
		Dim dr As DataRow

		' Create the output table
		dt = New DataTable
		dt.Columns.Add("UserName_Settings")
		dt.Columns.Add("Description_Settings")
		dt.Columns.Add("AccountType_Settings")
		dt.Columns.Add("URL_Settings")
		dt.Columns.Add("Password_Settings")
		dt.Columns.Add("PasswordStrength_Settings")
		dt.Columns.Add("ExpiryDate_Settings")
		dt.Columns.Add("Notes_Settings")
		dt.Columns.Add("GenericField1_Settings")
		dt.Columns.Add("GenericField2_Settings")
		dt.Columns.Add("GenericField3_Settings")
		dt.Columns.Add("GenericField4_Settings")
		dt.Columns.Add("GenericField5_Settings")
		dt.Columns.Add("GenericField6_Settings")
		dt.Columns.Add("GenericField7_Settings")
		dt.Columns.Add("GenericField8_Settings")
		dt.Columns.Add("GenericField9_Settings")
		dt.Columns.Add("GenericField10_Settings")

		Using oleDbConn As New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
			oleDbConn.Open()

			' SQL2 starts as an empty string, so the += steps build the statement from scratch.
			SQL2 += "SELECT * "
			SQL2 += "FROM [PasswordListTemplateColumnSettings] "
			SQL2 += "WHERE (PasswordListTemplateID = ?)"
			Dim oleDbCmd2 As New OleDbCommand(SQL2, oleDbConn)
			oleDbCmd2.Parameters.AddWithValue("PasswordListTemplateID", PasswordListTemplateID)
			Dim dbReader2 As OleDbDataReader = oleDbCmd2.ExecuteReader()
			If dbReader2.HasRows Then
				While dbReader2.Read()
					' Fields are copied by name into the same positions as the columns above; a
					' name missing from the query result throws here.
					dt.Rows.Add(dbReader2.Item("UserName_Settings"), dbReader2.Item("Description_Settings"), dbReader2.Item("AccountType_Settings"), dbReader2.Item("URL_Settings"), dbReader2.Item("Password_Settings"), dbReader2.Item("PasswordStrength_Settings"), dbReader2.Item("ExpiryDate_Settings"),
						  dbReader2.Item("Notes_Settings"), dbReader2.Item("GenericField1_Settings"), dbReader2.Item("GenericField2_Settings"), dbReader2.Item("GenericField3_Settings"), dbReader2.Item("GenericField4_Settings"), dbReader2.Item("GenericField5_Settings"), dbReader2.Item("GenericField6_Settings"), dbReader2.Item("GenericField7_Settings"), dbReader2.Item("GenericField8_Settings"), dbReader2.Item("GenericField9_Settings"), dbReader2.Item("GenericField10_Settings"))
				End While
			End If
			dbReader2.Dispose()
			oleDbCmd2.Dispose()
		End Using

		Return dt

	End Function

#End Region

#Region "Password Lists Functions"

	''' <summary>
	''' Saves one password list's 18 column settings. If PasswordListColumnSettings already has rows
	''' for PasswordListID, they are updated; otherwise one row is inserted. Conn2 carries only the
	''' existence check, and the writes use oleDbConn2 or oleDbConn3, so no write runs on the
	''' connection whose reader is still open.
	''' </summary>
	Public Sub UpdatePasswordListColumnsSettings(PasswordListID As Int32, UserName_Settings As String, Description_Settings As String, AccountType_Settings As String, URL_Settings As String, Password_Settings As String, PasswordStrength_Settings As String,
												 ExpiryDate_Settings As String, Notes_Settings As String, GenericField1_Settings As String, GenericField2_Settings As String, GenericField3_Settings As String, GenericField4_Settings As String, GenericField5_Settings As String,
												 GenericField6_Settings As String, GenericField7_Settings As String, GenericField8_Settings As String, GenericField9_Settings As String, GenericField10_Settings As String)

		Dim sReturnVariable As String = ""
		Dim SQL As String = ""
		Dim iRowCount As Int32 = 0

		Dim Conn2 As OleDbConnection = New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
		Dim oleDbConn2 As OleDbConnection = New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
		Dim oleDbConn3 As OleDbConnection = New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)

		' Each command is replaced before it is used. Any command a branch never replaces is the
		' object the Dispose calls at the end release.
		Dim cmd As OleDbCommand = New OleDbCommand(SQL, Conn2)
		Dim oleDbCmd2 As OleDbCommand = New OleDbCommand(SQL, oleDbConn2)
		Dim oleDbCmd3 As OleDbCommand = New OleDbCommand(SQL, oleDbConn3)

		Conn2.Open()

		SQL = "SELECT ColumnSettingsID FROM [PasswordListColumnSettings] WHERE PasswordListID = ?"
		cmd = New OleDbCommand(SQL, Conn2)
		cmd.Parameters.AddWithValue("@PasswordListID", PasswordListID)

		Dim dbReader As OleDbDataReader = cmd.ExecuteReader

		If dbReader.HasRows = True Then
			' The UPDATE filters on PasswordListID, not on the ColumnSettingsID just read, so
			' every loop pass rewrites all settings rows of the list. With two existing rows, it
			' runs twice and each run touches both rows.
			While dbReader.Read
				SQL = "UPDATE [PasswordListColumnSettings] "
				SQL += "SET UserName_Settings = ?, Description_Settings = ?, AccountType_Settings = ?, URL_Settings = ?, Password_Settings = ?, PasswordStrength_Settings = ?, ExpiryDate_Settings = ?, Notes_Settings = ?, "
				SQL += "GenericField1_Settings = ?, GenericField2_Settings = ?, GenericField3_Settings = ?, GenericField4_Settings = ?, GenericField5_Settings = ?, GenericField6_Settings = ?, GenericField7_Settings = ?, GenericField8_Settings = ?, "
				SQL += "GenericField9_Settings = ?, GenericField10_Settings = ? "
				SQL += "WHERE PasswordListID = ?"

				' Parameters must be added in the order of the '?' markers: the 18 settings first,
				' then PasswordListID for the WHERE clause.
				oleDbCmd2 = New OleDbCommand(SQL, oleDbConn2)
				oleDbCmd2.Parameters.AddWithValue("UserName_Settings", UserName_Settings)
				oleDbCmd2.Parameters.AddWithValue("Description_Settings", Description_Settings)
				oleDbCmd2.Parameters.AddWithValue("AccountType_Settings", AccountType_Settings)
				oleDbCmd2.Parameters.AddWithValue("URL_Settings", URL_Settings)
				oleDbCmd2.Parameters.AddWithValue("Password_Settings", Password_Settings)
				oleDbCmd2.Parameters.AddWithValue("PasswordStrength_Settings", PasswordStrength_Settings)
				oleDbCmd2.Parameters.AddWithValue("ExpiryDate_Settings", ExpiryDate_Settings)
				oleDbCmd2.Parameters.AddWithValue("Notes_Settings", Notes_Settings)
				oleDbCmd2.Parameters.AddWithValue("GenericField1_Settings", GenericField1_Settings)
				oleDbCmd2.Parameters.AddWithValue("GenericField2_Settings", GenericField2_Settings)
				oleDbCmd2.Parameters.AddWithValue("GenericField3_Settings", GenericField3_Settings)
				oleDbCmd2.Parameters.AddWithValue("GenericField4_Settings", GenericField4_Settings)
				oleDbCmd2.Parameters.AddWithValue("GenericField5_Settings", GenericField5_Settings)
				oleDbCmd2.Parameters.AddWithValue("GenericField6_Settings", GenericField6_Settings)
				oleDbCmd2.Parameters.AddWithValue("GenericField7_Settings", GenericField7_Settings)
				oleDbCmd2.Parameters.AddWithValue("GenericField8_Settings", GenericField8_Settings)
				oleDbCmd2.Parameters.AddWithValue("GenericField9_Settings", GenericField9_Settings)
				oleDbCmd2.Parameters.AddWithValue("GenericField10_Settings", GenericField10_Settings)
				oleDbCmd2.Parameters.AddWithValue("PasswordListID", PasswordListID)

				' The connection is opened for this one statement, then disposed and replaced by a
				' fresh unopened connection, so the next pass can open it again. The last
				' replacement is what the final Dispose releases.
				oleDbConn2.Open()
				iRowCount = oleDbCmd2.ExecuteNonQuery()
				oleDbConn2.Close()
				oleDbCmd2.Dispose()
				oleDbConn2.Dispose()
				oleDbConn2 = New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)

			End While
		Else
			' With no existing row, one row is inserted. PasswordListID is the 19th value,
			' matching the 19 placeholders.
			SQL = "INSERT INTO [PasswordListColumnSettings] (UserName_Settings, Description_Settings, AccountType_Settings, URL_Settings, Password_Settings, PasswordStrength_Settings, ExpiryDate_Settings, Notes_Settings, GenericField1_Settings, GenericField2_Settings, "
			SQL += "GenericField3_Settings, GenericField4_Settings, GenericField5_Settings, GenericField6_Settings, GenericField7_Settings, GenericField8_Settings, GenericField9_Settings, GenericField10_Settings, PasswordListID) "
			SQL += "VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?)"

			oleDbCmd3 = New OleDbCommand(SQL, oleDbConn3)
			oleDbCmd3.Parameters.AddWithValue("UserName_Settings", UserName_Settings)
			oleDbCmd3.Parameters.AddWithValue("Description_Settings", Description_Settings)
			oleDbCmd3.Parameters.AddWithValue("AccountType_Settings", AccountType_Settings)
			oleDbCmd3.Parameters.AddWithValue("URL_Settings", URL_Settings)
			oleDbCmd3.Parameters.AddWithValue("Password_Settings", Password_Settings)
			oleDbCmd3.Parameters.AddWithValue("PasswordStrength_Settings", PasswordStrength_Settings)
			oleDbCmd3.Parameters.AddWithValue("ExpiryDate_Settings", ExpiryDate_Settings)
			oleDbCmd3.Parameters.AddWithValue("Notes_Settings", Notes_Settings)
			oleDbCmd3.Parameters.AddWithValue("GenericField1_Settings", GenericField1_Settings)
			oleDbCmd3.Parameters.AddWithValue("GenericField2_Settings", GenericField2_Settings)
			oleDbCmd3.Parameters.AddWithValue("GenericField3_Settings", GenericField3_Settings)
			oleDbCmd3.Parameters.AddWithValue("GenericField4_Settings", GenericField4_Settings)
			oleDbCmd3.Parameters.AddWithValue("GenericField5_Settings", GenericField5_Settings)
			oleDbCmd3.Parameters.AddWithValue("GenericField6_Settings", GenericField6_Settings)
			oleDbCmd3.Parameters.AddWithValue("GenericField7_Settings", GenericField7_Settings)
			oleDbCmd3.Parameters.AddWithValue("GenericField8_Settings", GenericField8_Settings)
			oleDbCmd3.Parameters.AddWithValue("GenericField9_Settings", GenericField9_Settings)
			oleDbCmd3.Parameters.AddWithValue("GenericField10_Settings", GenericField10_Settings)
			oleDbCmd3.Parameters.AddWithValue("PasswordListID", PasswordListID)

			' oleDbConn3 is opened only in this branch, and only after all its parameters are
			' bound.
			oleDbConn3.Open()
			iRowCount = oleDbCmd3.ExecuteNonQuery()
			oleDbConn3.Close()

		End If

		' The reader is disposed first, then the write commands and connections, and finally cmd
		' and Conn2, which the reader was reading from.
		dbReader.Dispose()
		oleDbCmd3.Dispose()
		oleDbConn3.Dispose()
		oleDbCmd2.Dispose()
		oleDbConn2.Dispose()
		cmd.Dispose()
		Conn2.Dispose()

	End Sub

#End Region

End Class
