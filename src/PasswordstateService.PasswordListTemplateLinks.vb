' Applies a password list template to an existing password list, and reads a template's general
' settings for that purpose. LinkPasswordListToTemplate can record the link, copies the template's
' general settings through UpdatePasswordListFromTemplate, and then handles columns. If the
' template has no column settings, it clears the list's column setup. Otherwise it copies the
' template's column visibility and settings strings onto the list. Before those strings are
' overwritten, each generic field name in the template is compared with the list's current name,
' and fields whose name changed have their stored values reset. QueryPasswordListTemplate supplies
' the general settings as a DataTable filled by position from one SELECT.
Imports System.Runtime.InteropServices
Imports System.ServiceProcess
Imports System.Data.OleDb
Imports System.DirectoryServices
Imports System.Security.Cryptography
Imports System.Text.RegularExpressions
Imports System.Text.Encoding
Imports Newtonsoft.Json

Partial Public Class PasswordstateService
    Inherits ServiceBase

#Region "Global Variables"
#End Region

	''' <summary>
	''' Each database statement here opens its own connection and no transaction spans them, so
	''' writes already made, such as the link row, remain if a later step throws.
	''' PasswordListTemplateID is handed to QueryPasswordListTemplate, which takes an Integer, so it
	''' must hold a numeric string or the implicit conversion throws. IsPrivate comes from the
	''' caller rather than from the template's PrivatePasswordList column.
	''' </summary>
	Public Sub LinkPasswordListToTemplate(ByVal PasswordListTemplateID As String, ByVal PasswordListID As String, ByVal PasswordList As String, ByVal AddLinkedRecord As Boolean, ByVal IsPrivate As Boolean)

		Dim TransactionText As String = ""
		Dim LogText As String = ""
		Dim rowsAffected As Integer = 0

		' Passing False skips the insert and only reapplies settings; nothing here checks for an
		' existing link row before inserting one.
		If AddLinkedRecord = True Then
			Dim conn As OleDbConnection = New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
			TransactionText = "INSERT INTO [LinkedPasswordLists] (PasswordListTemplateID, PasswordListID) "
			' OleDb placeholders are positional, so the parameters below must be added in the same
			' order as the columns listed here; the names given to AddWithValue are not matched to
			' the text.
			TransactionText += "VALUES (?, ?) "

			Dim updateCMD As OleDbCommand = New OleDbCommand(TransactionText, conn)
			updateCMD.Parameters.AddWithValue("PasswordListTemplateID", PasswordListTemplateID)
			updateCMD.Parameters.AddWithValue("PasswordListID", PasswordListID)

			conn.Open()

			rowsAffected = updateCMD.ExecuteNonQuery()

			conn.Close()
		End If


        Dim dt As DataTable = New DataTable

        ' The empty DataTable created above is replaced here. Its AuthenticationPassword value has
        ' already been run through CheckNullByte, AES_Decrypt and ExtractPasswordValue rather than
        ' being the stored column.
        dt = QueryPasswordListTemplate(PasswordListTemplateID)

        ' If the template ID matches no row, the general settings step is skipped silently and the
        ' column handling below still runs. Arguments go by position, so their order must match
        ' UpdatePasswordListFromTemplate's parameter list; IDs and text values are converted with
        ' ToString while the remaining fields are passed as stored.
        If dt.Rows.Count <> 0 Then
            For Each dr As DataRow In dt.Rows
                UpdatePasswordListFromTemplate(PasswordListID, PasswordList, dr("AllowExport"), dr("TimeBasedAccessRequired"), dr("HandshakeApprovalRequired"), IsPrivate, dr("PasswordStrengthPolicyID"), dr("PasswordGeneratorID").ToString(), dr("CodePage").ToString(), dr("PreventPasswordReuse").ToString(), dr("AuthenticationType").ToString(), dr("AuthenticationPerSession"), dr("AuthenticationPassword").ToString(), dr("PreventExpiryDateModification"), dr("SetExpiryDate"), dr("ResetExpiryDate"), dr("PreventDragDrop"), dr("PreventBadPasswordUse"), dr("ProvideAccessReason"), dr("ShowActiveDirectoryActions"), dr("EnablePasswordResetSchedule"), dr("PasswordResetSchedule"), dr("AddDaysToExpiryDate"), dr("ImageFileName").ToString(), dr("PasswordResetEnabled"), dr("ForcePasswordGenerator"), dr("HidePasswords"), dr("ShowGuide"))
            Next
        End If
        dt.Dispose()


        ' dt is reused for the template's column settings, where each row carries one
        ' semicolon-delimited settings string per column.
        dt = QueryPasswordListTemplateColumnSettings(PasswordListTemplateID)

        ' A template without column settings leaves the list with none either. The list's
        ' PasswordListColumnSettings rows are deleted first, then its PasswordListColumns rows,
        ' and the method returns without the per-row copy below.
        If dt.Rows.Count = 0 Then
            Dim conn As OleDbConnection = New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
            TransactionText = "DELETE FROM [PasswordListColumnSettings] WHERE PasswordListID = ?"

            Dim updateCMD As OleDbCommand = New OleDbCommand(TransactionText, conn)
            updateCMD.Parameters.AddWithValue("PasswordListID", PasswordListID)

            conn.Open()

            rowsAffected = updateCMD.ExecuteNonQuery()

            conn.Close()

            Dim conn2 As OleDbConnection = New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
            TransactionText = "DELETE FROM [PasswordListColumns] WHERE PasswordListID = ?"

            Dim updateCMD2 As OleDbCommand = New OleDbCommand(TransactionText, conn2)
            updateCMD2.Parameters.AddWithValue("PasswordListID", PasswordListID)

            conn2.Open()

            rowsAffected = updateCMD2.ExecuteNonQuery()

            conn2.Close()

            updateCMD2.Dispose()
            conn2.Dispose()

            Dim dtTemp As DataTable = New DataTable

            ' The list's column settings are re-read after the deletes; when none remain, every
            ' generic field value stored for the list is reset.
            dtTemp = QueryPasswordListColumnSettings(PasswordListID)

            If dtTemp.Rows.Count = 0 Then
                ResetAllGenericFieldValues(PasswordListID)
            End If

            dtTemp = Nothing

			Return
		End If

		' For each template settings row, visibility flags are pushed to PasswordListColumns,
		' generic field names are compared with the list's, and finally the full settings strings
		' are copied over. With several rows, the whole sequence repeats and the last row's values
		' remain.
		For Each dr As DataRow In dt.Rows

			' Every settings string is split on ';'. Segment 0 serves as the column's visible flag
			' and, for generic fields, segment 3 as the field name; "v;a;b;Host" gives Visible "v"
			' and Name "Host". Index 0 always exists because Split returns at least one element,
			' but fewer than four segments makes an index 3 lookup throw IndexOutOfRangeException.
			' The values are read as Object and Split is bound at run time, so each column must
			' hold a string.
			Dim UserName_Array As String() = dr("UserName_Settings").Split(";"c)
			Dim UserName_Visible As String = UserName_Array(0)
			Dim Description_Array As String() = dr("Description_Settings").Split(";"c)
			Dim Description_Visible As String = Description_Array(0)
			Dim AccountType_Array As String() = dr("AccountType_Settings").Split(";"c)
			Dim AccountType_Visible As String = AccountType_Array(0)
			Dim URL_Array As String() = dr("URL_Settings").Split(";"c)
			Dim URL_Visible As String = URL_Array(0)
			Dim Password_Array As String() = dr("Password_Settings").Split(";"c)
			Dim Password_Visible As String = Password_Array(0)
			Dim PasswordStrength_Array As String() = dr("PasswordStrength_Settings").Split(";"c)
			Dim PasswordStrength_Visible As String = PasswordStrength_Array(0)
			Dim ExpiryDate_Array As String() = dr("ExpiryDate_Settings").Split(";"c)
			Dim ExpiryDate_Visible As String = ExpiryDate_Array(0)
			Dim Notes_Array As String() = dr("Notes_Settings").Split(";"c)
			Dim Notes_Visible As String = Notes_Array(0)
			Dim GenericField1_Array As String() = dr("GenericField1_Settings").Split(";"c)
			Dim GenericField1_Visible As String = GenericField1_Array(0)
            ' Only the generic fields take a name segment; the standard columns above use just
            ' segment 0.
            Dim GenericField1_Name As String = GenericField1_Array(3)
			Dim GenericField2_Array As String() = dr("GenericField2_Settings").Split(";"c)
			Dim GenericField2_Visible As String = GenericField2_Array(0)
            Dim GenericField2_Name As String = GenericField2_Array(3)
            Dim GenericField3_Array As String() = dr("GenericField3_Settings").Split(";"c)
            Dim GenericField3_Visible As String = GenericField3_Array(0)
            Dim GenericField3_Name As String = GenericField3_Array(3)
            Dim GenericField4_Array As String() = dr("GenericField4_Settings").Split(";"c)
            Dim GenericField4_Visible As String = GenericField4_Array(0)
            Dim GenericField4_Name As String = GenericField4_Array(3)
            Dim GenericField5_Array As String() = dr("GenericField5_Settings").Split(";"c)
            Dim GenericField5_Visible As String = GenericField5_Array(0)
            Dim GenericField5_Name As String = GenericField5_Array(3)
            Dim GenericField6_Array As String() = dr("GenericField6_Settings").Split(";"c)
            Dim GenericField6_Visible As String = GenericField6_Array(0)
            Dim GenericField6_Name As String = GenericField6_Array(3)
            Dim GenericField7_Array As String() = dr("GenericField7_Settings").Split(";"c)
            Dim GenericField7_Visible As String = GenericField7_Array(0)
            Dim GenericField7_Name As String = GenericField7_Array(3)
            Dim GenericField8_Array As String() = dr("GenericField8_Settings").Split(";"c)
            Dim GenericField8_Visible As String = GenericField8_Array(0)
            Dim GenericField8_Name As String = GenericField8_Array(3)
            Dim GenericField9_Array As String() = dr("GenericField9_Settings").Split(";"c)
            Dim GenericField9_Visible As String = GenericField9_Array(0)
            Dim GenericField9_Name As String = GenericField9_Array(3)
            Dim GenericField10_Array As String() = dr("GenericField10_Settings").Split(";"c)
            Dim GenericField10_Visible As String = GenericField10_Array(0)
            Dim GenericField10_Name As String = GenericField10_Array(3)

			Dim conn As OleDbConnection = New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
			' The UPDATE sets seven standard and ten generic visibility columns. Notes settings
			' reach the list only through the full settings copy at the end of the loop.
			TransactionText = "UPDATE [PasswordListColumns] SET UserName_Visible = ?, Description_Visible = ?, AccountType_Visible = ?, URL_Visible = ?, Password_Visible = ?, PasswordStrength_Visible = ?, ExpiryDate_Visible = ?, "
            TransactionText += "GenericField1_Visible = ?, GenericField2_Visible = ?, GenericField3_Visible = ?, GenericField4_Visible = ?, GenericField5_Visible = ?, GenericField6_Visible = ?, GenericField7_Visible = ?, GenericField8_Visible = ?, GenericField9_Visible = ?, GenericField10_Visible = ? "
            TransactionText += "WHERE PasswordListID = ?"

			Dim updateCMD As OleDbCommand = New OleDbCommand(TransactionText, conn)
			updateCMD.Parameters.AddWithValue("UserName_Visible", UserName_Visible)
			updateCMD.Parameters.AddWithValue("Description_Visible", Description_Visible)
			updateCMD.Parameters.AddWithValue("AccountType_Visible", AccountType_Visible)
			updateCMD.Parameters.AddWithValue("URL_Visible", URL_Visible)
			updateCMD.Parameters.AddWithValue("Password_Visible", Password_Visible)
			updateCMD.Parameters.AddWithValue("PasswordStrength_Visible", PasswordStrength_Visible)
			updateCMD.Parameters.AddWithValue("ExpiryDate_Visible", ExpiryDate_Visible)
			updateCMD.Parameters.AddWithValue("GenericField1_Visible", GenericField1_Visible)
            updateCMD.Parameters.AddWithValue("GenericField2_Visible", GenericField2_Visible)
            updateCMD.Parameters.AddWithValue("GenericField3_Visible", GenericField3_Visible)
            updateCMD.Parameters.AddWithValue("GenericField4_Visible", GenericField4_Visible)
            updateCMD.Parameters.AddWithValue("GenericField5_Visible", GenericField5_Visible)
            updateCMD.Parameters.AddWithValue("GenericField6_Visible", GenericField6_Visible)
            updateCMD.Parameters.AddWithValue("GenericField7_Visible", GenericField7_Visible)
            updateCMD.Parameters.AddWithValue("GenericField8_Visible", GenericField8_Visible)
            updateCMD.Parameters.AddWithValue("GenericField9_Visible", GenericField9_Visible)
            updateCMD.Parameters.AddWithValue("GenericField10_Visible", GenericField10_Visible)

            ' PasswordListID goes last because its placeholder is the WHERE clause, the eighteenth
            ' ? in the text.
            updateCMD.Parameters.AddWithValue("PasswordListID", PasswordListID)

			conn.Open()

			' If the list has no PasswordListColumns row, this UPDATE changes nothing and no row
			' is inserted.
			rowsAffected = updateCMD.ExecuteNonQuery()

			conn.Close()

			Dim dt2 As DataTable = New DataTable

            ' The list's settings are read before UpdatePasswordListColumnsSettings runs, so the
            ' names compared below are still the list's old ones. Reversing that order would make
            ' every comparison equal, and no values would be reset.
            dt2 = QueryPasswordListColumnSettings(PasswordListID)

            ' Without a settings row for the list there are no old names to compare, so all
            ' generic field values are reset.
            If dt2.Rows.Count = 0 Then
                ResetAllGenericFieldValues(PasswordListID)
            Else
                For Each dr2 As DataRow In dt2.Rows
                    ' This uses the same split as the template: segment 3 is the list's current
                    ' name for the field, with the same four-segment requirement.
                    Dim passwordList_GenericField1_Array As String() = dr2("GenericField1_Settings").Split(";"c)
                    Dim passwordList_GenericField1_Name As String = passwordList_GenericField1_Array(3)
                    Dim passwordList_GenericField2_Array As String() = dr2("GenericField2_Settings").Split(";"c)
                    Dim passwordList_GenericField2_Name As String = passwordList_GenericField2_Array(3)
                    Dim passwordList_GenericField3_Array As String() = dr2("GenericField3_Settings").Split(";"c)
                    Dim passwordList_GenericField3_Name As String = passwordList_GenericField3_Array(3)
                    Dim passwordList_GenericField4_Array As String() = dr2("GenericField4_Settings").Split(";"c)
                    Dim passwordList_GenericField4_Name As String = passwordList_GenericField4_Array(3)
                    Dim passwordList_GenericField5_Array As String() = dr2("GenericField5_Settings").Split(";"c)
                    Dim passwordList_GenericField5_Name As String = passwordList_GenericField5_Array(3)
                    Dim passwordList_GenericField6_Array As String() = dr2("GenericField6_Settings").Split(";"c)
                    Dim passwordList_GenericField6_Name As String = passwordList_GenericField6_Array(3)
                    Dim passwordList_GenericField7_Array As String() = dr2("GenericField7_Settings").Split(";"c)
                    Dim passwordList_GenericField7_Name As String = passwordList_GenericField7_Array(3)
                    Dim passwordList_GenericField8_Array As String() = dr2("GenericField8_Settings").Split(";"c)
                    Dim passwordList_GenericField8_Name As String = passwordList_GenericField8_Array(3)
                    Dim passwordList_GenericField9_Array As String() = dr2("GenericField9_Settings").Split(";"c)
                    Dim passwordList_GenericField9_Name As String = passwordList_GenericField9_Array(3)
                    Dim passwordList_GenericField10_Array As String() = dr2("GenericField10_Settings").Split(";"c)
                    Dim passwordList_GenericField10_Name As String = passwordList_GenericField10_Array(3)

                    ' A generic field is reset only when its name differs. For example, template
                    ' "Host" against list "Server" resets GenericField1's values, while equal
                    ' names keep the existing values. Each of the ten fields is checked
                    ' independently.
                    If GenericField1_Name <> passwordList_GenericField1_Name Then
                        ResetGenericFieldValues(PasswordListID, "GenericField1")
                    End If

                    If GenericField2_Name <> passwordList_GenericField2_Name Then
                        ResetGenericFieldValues(PasswordListID, "GenericField2")
                    End If

                    If GenericField3_Name <> passwordList_GenericField3_Name Then
                        ResetGenericFieldValues(PasswordListID, "GenericField3")
                    End If

                    If GenericField4_Name <> passwordList_GenericField4_Name Then
                        ResetGenericFieldValues(PasswordListID, "GenericField4")
                    End If

                    If GenericField5_Name <> passwordList_GenericField5_Name Then
                        ResetGenericFieldValues(PasswordListID, "GenericField5")
                    End If

                    If GenericField6_Name <> passwordList_GenericField6_Name Then
                        ResetGenericFieldValues(PasswordListID, "GenericField6")
                    End If

                    If GenericField7_Name <> passwordList_GenericField7_Name Then
                        ResetGenericFieldValues(PasswordListID, "GenericField7")
                    End If

                    If GenericField8_Name <> passwordList_GenericField8_Name Then
                        ResetGenericFieldValues(PasswordListID, "GenericField8")
                    End If

                    If GenericField9_Name <> passwordList_GenericField9_Name Then
                        ResetGenericFieldValues(PasswordListID, "GenericField9")
                    End If

                    If GenericField10_Name <> passwordList_GenericField10_Name Then
                        ResetGenericFieldValues(PasswordListID, "GenericField10")
                    End If

                Next
            End If

            dt2 = Nothing

			' Copies all eighteen of the template's raw settings strings onto the list, in the
			' fixed order UpdatePasswordListColumnsSettings takes. This is the step that makes the
			' list's names match the template's, so an immediate second call with the same
			' template resets nothing.
			UpdatePasswordListColumnsSettings(PasswordListID, dr("UserName_Settings"), dr("Description_Settings"), dr("AccountType_Settings"), dr("URL_Settings"), dr("Password_Settings"), dr("PasswordStrength_Settings"), dr("ExpiryDate_Settings"), dr("Notes_Settings"), dr("GenericField1_Settings"), dr("GenericField2_Settings"), dr("GenericField3_Settings"), dr("GenericField4_Settings"), dr("GenericField5_Settings"), dr("GenericField6_Settings"), dr("GenericField7_Settings"), dr("GenericField8_Settings"), dr("GenericField9_Settings"), dr("GenericField10_Settings"))
		Next

	End Sub

    ''' <summary>
    ''' Returns the template's general settings plus a count of lists linked to it, as a DataTable
    ''' with a fixed schema. When no template matches, the table comes back empty but with all
    ''' columns defined. The parameter binds to the single ? in the WHERE clause.
    ''' </summary>
    Public Function QueryPasswordListTemplate(ByVal PasswordListTemplateID As Integer) As DataTable

		Dim TransactionText As String = ""
		Dim LogText As String = ""

        Dim table As DataTable = New DataTable()
        ' Column order here must match the argument order of Rows.Add below, because rows are
        ' added by position. Columns without a DataType default to String. Typed columns convert
        ' incoming values, so LinkedPasswordLists, read as a string, is stored as an Integer.
        table.Columns.Add("PasswordListTemplateID").DataType = GetType(Integer)
        table.Columns.Add("PasswordList")
        table.Columns.Add("Description")
        table.Columns.Add("ImageFileName")
        table.Columns.Add("Guide")
        table.Columns.Add("AllowExport").DataType = GetType(Boolean)
        table.Columns.Add("PrivatePasswordList").DataType = GetType(Boolean)
        table.Columns.Add("TimeBasedAccessRequired").DataType = GetType(Boolean)
        table.Columns.Add("HandshakeApprovalRequired").DataType = GetType(Boolean)
        table.Columns.Add("PasswordStrengthPolicyID").DataType = GetType(Integer)
        table.Columns.Add("PasswordGeneratorID").DataType = GetType(Integer)
        table.Columns.Add("CodePage")
        table.Columns.Add("PreventPasswordReuse")
        table.Columns.Add("AuthenticationType").DataType = GetType(Integer)
        table.Columns.Add("AuthenticationPassword")
        table.Columns.Add("AuthenticationPerSession").DataType = GetType(Boolean)
        table.Columns.Add("PreventExpiryDateModification").DataType = GetType(Boolean)
        table.Columns.Add("ResetExpiryDate").DataType = GetType(Integer)
        table.Columns.Add("PreventDragDrop").DataType = GetType(Boolean)
        table.Columns.Add("PreventBadPasswordUse").DataType = GetType(Boolean)
        table.Columns.Add("ProvideAccessReason").DataType = GetType(Boolean)
        table.Columns.Add("SetExpiryDate")
        table.Columns.Add("ShowActiveDirectoryActions").DataType = GetType(Boolean)
        table.Columns.Add("EnablePasswordResetSchedule").DataType = GetType(Boolean)
        table.Columns.Add("PasswordResetSchedule")
        table.Columns.Add("AddDaysToExpiryDate")
        table.Columns.Add("PasswordResetEnabled").DataType = GetType(Boolean)
        table.Columns.Add("ForcePasswordGenerator").DataType = GetType(Boolean)
        table.Columns.Add("HidePasswords").DataType = GetType(Boolean)
        table.Columns.Add("ShowGuide").DataType = GetType(Boolean)
        table.Columns.Add("LinkedPasswordLists").DataType = GetType(Integer)


		' Using closes the connection even if the query or a row conversion throws.
		Using conn As OleDbConnection = New OleDbConnection("Provider=SQLOLEDB;" & strDBConnectionString)
            conn.Open()

            TransactionText = "SELECT PasswordListTemplates.PasswordListTemplateID, PasswordListTemplates.PasswordList, PasswordListTemplates.Description, PasswordListTemplates.ImageFileName, PasswordListTemplates.Guide, PasswordListTemplates.AllowExport, PasswordListTemplates.PrivatePasswordList, PasswordListTemplates.TimeBasedAccessRequired, PasswordListTemplates.HandshakeApprovalRequired, "
            TransactionText += "PasswordListTemplates.PasswordStrengthPolicyID, PasswordListTemplates.PasswordGeneratorID, PasswordListTemplates.CodePage, PasswordListTemplates.PreventPasswordReuse, PasswordListTemplates.AuthenticationType, PasswordListTemplates.AuthenticationPassword, PasswordListTemplates.AuthenticationPerSession, PasswordListTemplates.PreventExpiryDateModification, "
            TransactionText += "PasswordListTemplates.ResetExpiryDate, PasswordListTemplates.PreventDragDrop, PasswordListTemplates.PreventBadPasswordUse, PasswordListTemplates.ProvideAccessReason, PasswordListTemplates.SetExpiryDate, PasswordListTemplates.ShowActiveDirectoryActions, PasswordListTemplates.EnablePasswordResetSchedule, PasswordListTemplates.PasswordResetSchedule, "
            TransactionText += "PasswordListTemplates.AddDaysToExpiryDate, PasswordListTemplates.PasswordResetEnabled, PasswordListTemplates.ForcePasswordGenerator, PasswordListTemplates.HidePasswords, PasswordListTemplates.ShowGuide, "
            ' The correlated subquery counts link rows for this template: three
            ' LinkedPasswordLists rows with its ID give 3, and none gives 0, since COUNT over no
            ' rows is 0.
            TransactionText += "(SELECT COUNT(LinkID) AS TotalPasswordLists FROM [LinkedPasswordLists] WHERE (LinkedPasswordLists.PasswordListTemplateID = PasswordListTemplates.PasswordListTemplateID)) As LinkedPasswordLists "
            TransactionText += "FROM [PasswordListTemplates] "
            TransactionText += "WHERE (PasswordListTemplates.PasswordListTemplateID = ?) "
            ' GROUP BY names every selected template column; a column added to the SELECT without
            ' also being added here makes SQL Server reject the statement.
            TransactionText += "GROUP BY PasswordListTemplates.PasswordListTemplateID, PasswordListTemplates.PasswordList, PasswordListTemplates.Description, PasswordListTemplates.ImageFileName, PasswordListTemplates.Guide, PasswordListTemplates.AllowExport, PasswordListTemplates.PrivatePasswordList, PasswordListTemplates.TimeBasedAccessRequired, PasswordListTemplates.HandshakeApprovalRequired, "
            TransactionText += "PasswordListTemplates.PasswordStrengthPolicyID, PasswordListTemplates.PasswordGeneratorID, PasswordListTemplates.CodePage, PasswordListTemplates.PreventPasswordReuse, PasswordListTemplates.AuthenticationType, PasswordListTemplates.AuthenticationPassword, PasswordListTemplates.AuthenticationPerSession, PasswordListTemplates.PreventExpiryDateModification, "
            TransactionText += "PasswordListTemplates.ResetExpiryDate, PasswordListTemplates.PreventDragDrop, PasswordListTemplates.PreventBadPasswordUse, PasswordListTemplates.ProvideAccessReason, PasswordListTemplates.SetExpiryDate, PasswordListTemplates.ShowActiveDirectoryActions, PasswordListTemplates.EnablePasswordResetSchedule, PasswordListTemplates.PasswordResetSchedule, "
            TransactionText += "PasswordListTemplates.AddDaysToExpiryDate, PasswordListTemplates.PasswordResetEnabled, PasswordListTemplates.ForcePasswordGenerator, PasswordListTemplates.HidePasswords, PasswordListTemplates.ShowGuide "
            ' Ordering by PasswordList only matters if the ID filter ever returns more than one
            ' row.
            TransactionText += "ORDER BY PasswordListTemplates.PasswordList"

            Dim command As OleDbCommand = New OleDbCommand(TransactionText, conn)
			command.Parameters.AddWithValue("PasswordListTemplateID", PasswordListTemplateID)

			Dim reader As OleDbDataReader = command.ExecuteReader()

			' With no rows the loop is skipped and the empty, fully shaped table is returned.
			If reader.HasRows Then
				While reader.Read()
                    ' AuthenticationPassword is not stored as read. The raw value passes through
                    ' CheckNullByte, then AES_Decrypt, then ExtractPasswordValue together with the
                    ' template table name, key column, this row's ID and the column name, and the
                    ' result fills the fifteenth position. ImageFileName is converted with
                    ' ToString, so a database null arrives as a string.
                    table.Rows.Add(
                        reader("PasswordListTemplateID"),
                        reader("PasswordList"),
                        reader("Description"),
                        reader("ImageFileName").ToString(),
                        reader("Guide"),
                        reader("AllowExport"),
                        reader("PrivatePasswordList"),
                        reader("TimeBasedAccessRequired"),
                        reader("HandshakeApprovalRequired"),
                        reader("PasswordStrengthPolicyID"),
                        reader("PasswordGeneratorID"),
                        reader("CodePage"),
                        reader("PreventPasswordReuse"),
                        reader("AuthenticationType"),
                        ExtractPasswordValue("PasswordListTemplates", "PasswordListTemplateID", reader("PasswordListTemplateID"), "AuthenticationPassword", AES_Decrypt(CheckNullByte(reader("AuthenticationPassword")))),
                        reader("AuthenticationPerSession"),
                        reader("PreventExpiryDateModification"),
                        reader("ResetExpiryDate"),
                        reader("PreventDragDrop"),
                        reader("PreventBadPasswordUse"),
                        reader("ProvideAccessReason"),
                        reader("SetExpiryDate"),
                        reader("ShowActiveDirectoryActions"),
                        reader("EnablePasswordResetSchedule"),
                        reader("PasswordResetSchedule"),
                        reader("AddDaysToExpiryDate"),
                        reader("PasswordResetEnabled"),
                        reader("ForcePasswordGenerator"),
                        reader("HidePasswords"),
                        reader("ShowGuide"),
                        reader("LinkedPasswordLists").ToString()
                    )
				End While
			End If

            ' The reader is disposed before the command and before Using closes the connection,
            ' releasing it while the connection is still open.
            reader.Dispose()
            command.Dispose()

        End Using

        Return table

    End Function

End Class
