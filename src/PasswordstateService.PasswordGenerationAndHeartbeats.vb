Imports System.Data.OleDb
Imports System.Security.Cryptography

Partial Public Class PasswordstateService
    Inherits System.ServiceProcess.ServiceBase


#Region " Password Generation Functions "

    ''' <summary>
    ''' Builds a password from up to two parts, a random character string and a run of dictionary
    ''' words. It then joins them by PrefixAppend ("P" puts the words first, "A" puts them last, "I"
    ''' inserts them at a random cut) and trims '-' and spaces from both ends. It returns Nothing
    ''' only when the character part is requested with a bad length range. Any PrefixAppend other
    ''' than these three letters leaves the result empty.
    ''' </summary>
    Public Function GeneratePassword(IncludeAlphaSpecial As Boolean, IncludeWordPhrases As Boolean, minLength As Integer, maxLength As Integer, lowerCaseChars As Boolean, upperCaseChars As Boolean, numericChars As Boolean, higherAlphaRatio As Boolean, ambiguousChars As Boolean, specialChars As Boolean, specialCharsText As String, bracketChars As Boolean, bracketCharsText As String, NumberOfWords As Integer, MaxWordLength As Integer, PrefixAppend As String, SeparateWords As String, WordDictionaryDataTable As DataTable) As String
        Dim strAvailableChars As String = ""
        Dim strAlphaSpecialPassword As String = ""
        Dim strWordPhrasesPassword As String = ""
        Dim strPassword As String = ""

        '
        ' Setup a string that includes the crazy alpha/special characters we want to inlude
        '
        If IncludeAlphaSpecial = True Then
            '
            ' Validate our parameters
            '
            If minLength <= 0 Or maxLength <= 0 Or minLength > maxLength Then
                ' This check runs only when the character part is wanted, so a words-only call
                ' ignores minLength and maxLength.
                Return Nothing
            End If

            ' The pool is one flat string that each enabled class adds to. A character that
            ' appears twice in the pool is twice as likely to be drawn.
            If lowerCaseChars = True Then : strAvailableChars &= PASSWORD_CHARS_LCASE : End If
            If upperCaseChars = True Then : strAvailableChars &= PASSWORD_CHARS_UCASE : End If
            If numericChars = True Then : strAvailableChars &= PASSWORD_CHARS_NUMERIC : End If
            ' Ambiguous characters are added only alongside their own class, so ambiguousChars
            ' with only numericChars set adds just the numeric ambiguous set.
            If ambiguousChars = True Then
                If lowerCaseChars = True Then : strAvailableChars &= PASSWORD_CHARS_AMBIGUOUS_LCASE : End If
                If upperCaseChars = True Then : strAvailableChars &= PASSWORD_CHARS_AMBIGUOUS_UCASE : End If
                If numericChars = True Then : strAvailableChars &= PASSWORD_CHARS_AMBIGUOUS_NUMERIC : End If
            End If
            ' Caller-supplied texts are appended as given, and any duplicates in them raise those
            ' characters' odds the same way.
            If specialChars = True Then : strAvailableChars &= specialCharsText : End If
            If bracketChars = True Then : strAvailableChars &= bracketCharsText : End If
            ' Appending letters and digits a second time doubles their weight against special and
            ' bracket characters. For example, with 26 lowercase and 10 specials, the lowercase
            ' share rises from 26/36 to 52/62.
            If higherAlphaRatio = True Then
                If lowerCaseChars = True Then : strAvailableChars &= PASSWORD_CHARS_LCASE : End If
                If upperCaseChars = True Then : strAvailableChars &= PASSWORD_CHARS_UCASE : End If
                If numericChars = True Then : strAvailableChars &= PASSWORD_CHARS_NUMERIC : End If
            End If

            ' Now lets loop through the available chars for our password, and randomly select each one
            Dim oPasswordChars As Char()() = New Char()() {(strAvailableChars.ToCharArray())}
            ' oPasswordChars holds a single group (the whole pool), so this array and oRandomArray
            ' each have one element. oPasswordCharsLength(0) counts how many pool characters are
            ' still unused in the current pass.
            Dim oPasswordCharsLength As Integer() = New Integer(oPasswordChars.Length - 1) {}
            For y As Integer = 0 To oPasswordCharsLength.Length - 1 Step 1
                oPasswordCharsLength(y) = oPasswordChars(y).Length
            Next

            ' oRandomArray orders the groups. With one group it is {0}, and every pick below
            ' resolves to group 0.
            Dim oRandomArray As Integer() = New Integer(oPasswordChars.Length - 1) {}
            For y As Integer = 0 To oRandomArray.Length - 1 Step 1
                oRandomArray(y) = y
            Next

            ' Every random index comes from this cryptographic generator through CryptoNext, which
            ' returns values in [min, max).
            Dim gen As New RNGCryptoServiceProvider()

            Dim oResult As Char()

            ' CryptoNext returns minLength-1 to maxLength-1, and New Char(n) makes n+1 slots, so
            ' the length lands in [minLength, maxLength]. For example, bounds of 8 and 12 give a
            ' draw of 7..11 and a length of 8..12 characters.
            If minLength < maxLength Then
                oResult = New Char(CryptoNext(gen, minLength - 1, maxLength)) {}
            Else
                ' Equal bounds give a fixed length, and this branch avoids asking CryptoNext for
                ' an empty range.
                oResult = New Char(minLength - 1) {}
            End If

            ' This starts at 0 for one group, so nPos is 0 on every pass and the reset at the
            ' bottom of the loop keeps it there.
            Dim nRandomSeedA As Integer = oRandomArray.Length - 1
            Dim nRandomSeedB As Integer

            Dim nPos As Integer
            Dim nIdx As Integer
            Dim nRetryCount As Integer

            ' Characters are drawn without replacement from the pool. Each pick comes from the
            ' unused front part, is swapped to the end of that part, and the part shrinks by one.
            ' No pool entry repeats until all have been used, after which the pass restarts.
            For nLoop As Integer = 0 To oResult.Length - 1
                If nRandomSeedA = 0 Then
                    nPos = 0
                Else
                    nPos = CryptoNext(gen, 0, nRandomSeedA)
                End If

                nIdx = oRandomArray(nPos)
                ' nRetryCount is the last index of the unused part. The pool must be non-empty:
                ' with no class enabled and empty texts, nRetryCount is -1, CryptoNext returns 0,
                ' and indexing the empty array throws.
                nRetryCount = oPasswordCharsLength(nIdx) - 1
                If nRetryCount = 0 Then
                    nRandomSeedB = 0
                Else
                    ' This is a uniform pick among the unused indices 0..nRetryCount.
                    nRandomSeedB = CryptoNext(gen, 0, nRetryCount + 1)
                End If

                oResult(nLoop) = oPasswordChars(nIdx)(nRandomSeedB)

                ' When only one character was left, it has just been used, so the unused count
                ' resets to the full pool. The next pick can then reach any character again.
                If nRetryCount = 0 Then
                    oPasswordCharsLength(nIdx) = oPasswordChars(nIdx).Length
                Else
                    ' Worked example with pool "abc": nRetryCount is 2, and a draw of 0 takes 'a'
                    ' and swaps it to the end, giving "cba" with a count of 2. The next draw is
                    ' from "cb". Once one character remains it is taken and the count resets to 3.
                    If nRetryCount <> nRandomSeedB Then
                        Dim tmp As Char = oPasswordChars(nIdx)(nRetryCount)
                        oPasswordChars(nIdx)(nRetryCount) = oPasswordChars(nIdx)(nRandomSeedB)
                        oPasswordChars(nIdx)(nRandomSeedB) = tmp
                    End If
                    oPasswordCharsLength(nIdx) -= 1
                End If

                ' The same shrink-and-reset scheme applies to the group order. With one group this
                ' branch always runs and simply keeps nRandomSeedA at 0.
                If nRandomSeedA = 0 Then
                    nRandomSeedA = oRandomArray.Length - 1
                Else
                    If nRandomSeedA <> nPos Then
                        Dim tmp As Integer = oRandomArray(nRandomSeedA)
                        oRandomArray(nRandomSeedA) = oRandomArray(nPos)
                        oRandomArray(nPos) = tmp
                    End If
                    nRandomSeedA -= 1
                End If
            Next
            ' Only this part is bounded by minLength and maxLength; words and separators are added
            ' on top of it.
            strAlphaSpecialPassword = New String(oResult)
        End If

        '
        ' If we should return word phrases, do that now
        '
        If IncludeWordPhrases = True Then

            ' When words are appended after the character part, a leading separator keeps the two
            ' apart. For "P" and "I" the word string starts empty, and "I" adds its own separator
            ' later.
            If PrefixAppend = "A" And IncludeAlphaSpecial = True Then
                '
                ' Get separate words by character
                '
                If SeparateWords = "D" Then
                    strWordPhrasesPassword = "-"
                ElseIf SeparateWords = "S" Then
                    strWordPhrasesPassword = " "
                Else
                    strWordPhrasesPassword = ""
                End If
            End If

            ' This counts the words taken so far, starting at 1 so the Exit For fires right after
            ' the NumberOfWords-th word.
            Dim CurrentWordNumber As Integer = 1

            ' Ordering by a fresh Guid per row shuffles the dictionary, and only the first column
            ' of each row is used as the word. The loop also ends when the rows run out, which
            ' gives fewer words than asked.
            For Each wordrow As DataRow In (From r In WordDictionaryDataTable Order By Guid.NewGuid())
                strWordPhrasesPassword &= wordrow(0).ToString()

                ' Each word carries a trailing separator ("D" for a dash, "S" for a space,
                ' otherwise none). The last one is removed by the final trim.
                If SeparateWords = "D" Then
                    strWordPhrasesPassword &= "-"
                ElseIf SeparateWords = "S" Then
                    strWordPhrasesPassword &= " "
                Else
                    strWordPhrasesPassword &= "" ' Must be adding characters
                End If

                ' A NumberOfWords of 0 or less never matches, so every dictionary row is used.
                If CurrentWordNumber = NumberOfWords Then : Exit For : End If

                CurrentWordNumber += 1
            Next
        End If

        ' Append the words to our alphanumeric password
        Select Case PrefixAppend
            Case "P"
                strPassword = strWordPhrasesPassword & strAlphaSpecialPassword
            Case "A"
                strPassword = strAlphaSpecialPassword & strWordPhrasesPassword
            ' This case splits the character part at a random cut and places the words between the
            ' two halves.
            Case "I"
                '
                ' Get a random position to prefix word phrases to alphanumeric password
                '
                Dim intWordPhrasesPosition As Integer = 0
                Dim intRandomPasswordLength As Integer = 0
                Dim strPasswordPre As String = ""
                Dim strPasswordPost As String = ""


                ' The length of the character part bounds the cut. With no character part (zero
                ' length), the words are the whole password.
                intWordPhrasesPosition = Len(strAlphaSpecialPassword)

                If intWordPhrasesPosition > 0 Then
                    Dim numList = Enumerable.Range(1, intWordPhrasesPosition)

                    ' The cut is picked from 1 to the length, so at least one character always
                    ' comes before the words and the tail may be empty.
                    intRandomPasswordLength = (From g In numList Order By Guid.NewGuid()).First()

                    ' Example: "abcdef" cut at 4 gives "abcd" and "ef". With SeparateWords "D" and
                    ' words "red-fox-", the result is "abcd-red-fox-ef".
                    strPasswordPre = Left(strAlphaSpecialPassword, intRandomPasswordLength)
                    strPasswordPost = Mid(strAlphaSpecialPassword, intRandomPasswordLength + 1, intWordPhrasesPosition - intRandomPasswordLength)

                    ' Only "N" means no separator here, and any value other than "S" is treated as
                    ' a dash. The word loop, by contrast, adds no separator for values other than
                    ' "D" and "S".
                    If SeparateWords <> "N" Then
                        If SeparateWords = "S" Then
                            strPassword = strPasswordPre & " " & strWordPhrasesPassword & strPasswordPost
                        Else
                            strPassword = strPasswordPre & "-" & strWordPhrasesPassword & strPasswordPost
                        End If
                    Else
                        strPassword = strPasswordPre & strWordPhrasesPassword & strPasswordPost
                    End If

                Else
                    strPassword = strWordPhrasesPassword
                End If

        End Select

        '
        ' Trim any trailing '-' or space chars off the start/end of the password
        '
        Dim Chars As Char() = New Char() {"-"c, " "c}
        ' This removes the separator left after the last word and any leading one. It also strips
        ' a '-' or space drawn at either end of the character part, so the result can be shorter
        ' than minLength.
        strPassword = strPassword.TrimStart(Chars)
        strPassword = strPassword.TrimEnd(Chars)

        '
        ' Return the password to the UI
        '
        Return strPassword
    End Function
    ''' <summary>
    ''' Returns a single random character from the class named by PatternType. The comparisons are
    ''' case-sensitive, and an unrecognised type leaves the pool empty, which makes the pick throw.
    ''' </summary>
    Public Shared Function GeneratePasswordFromPattern(PatternType As String) As String
        ' PatternType can be - l (lowercase)  u (uppercase)  n (numeric)  s (special)
        Dim strAvailableChars As String = ""
        Dim strPassword As String = ""

        If PatternType = "l" Then : strAvailableChars = PASSWORD_CHARS_LCASE : End If
        If PatternType = "u" Then : strAvailableChars = PASSWORD_CHARS_UCASE : End If
        If PatternType = "n" Then : strAvailableChars = PASSWORD_CHARS_NUMERIC : End If
        If PatternType = "s" Then : strAvailableChars = PASSWORD_CHARS_SPECIALCHARS : End If

        ' This has the same structure as in GeneratePassword, reduced to one group and one output
        ' slot.
        Dim oPasswordChars As Char()() = New Char()() {(strAvailableChars.ToCharArray())}
        Dim oPasswordCharsLength As Integer() = New Integer(oPasswordChars.Length - 1) {}
        For y As Integer = 0 To oPasswordCharsLength.Length - 1 Step 1
            oPasswordCharsLength(y) = oPasswordChars(y).Length
        Next

        Dim oRandomArray As Integer() = New Integer(oPasswordChars.Length - 1) {}
        For y As Integer = 0 To oRandomArray.Length - 1 Step 1
            oRandomArray(y) = y
        Next

        Dim gen As New RNGCryptoServiceProvider()

        Dim oResult As Char()

        ' New Char(0) has one element, so the loop below runs exactly once.
        oResult = New Char(0) {}

        Dim nRandomSeedA As Integer = oRandomArray.Length - 1
        Dim nRandomSeedB As Integer

        Dim nPos As Integer
        Dim nIdx As Integer
        Dim nRetryCount As Integer

        For nLoop As Integer = 0 To oResult.Length - 1
            If nRandomSeedA = 0 Then
                nPos = 0
            Else
                ' With one group nRandomSeedA is 0, so this draw is not reached.
                nPos = CryptoNext(gen, 0, nRandomSeedA)
            End If

            nIdx = oRandomArray(nPos)
            nRetryCount = oPasswordCharsLength(nIdx) - 1
            If nRetryCount = 0 Then
                nRandomSeedB = 0
            Else
                ' This is a single uniform draw over the whole class; the swap and count
                ' bookkeeping below has no later pass to affect.
                nRandomSeedB = CryptoNext(gen, 0, nRetryCount + 1)
            End If

            oResult(nLoop) = oPasswordChars(nIdx)(nRandomSeedB)

            If nRetryCount = 0 Then
                oPasswordCharsLength(nIdx) = oPasswordChars(nIdx).Length
            Else
                If nRetryCount <> nRandomSeedB Then
                    Dim tmp As Char = oPasswordChars(nIdx)(nRetryCount)
                    oPasswordChars(nIdx)(nRetryCount) = oPasswordChars(nIdx)(nRandomSeedB)
                    oPasswordChars(nIdx)(nRandomSeedB) = tmp
                End If
                oPasswordCharsLength(nIdx) -= 1
            End If

            If nRandomSeedA = 0 Then
                nRandomSeedA = oRandomArray.Length - 1
            Else
                If nRandomSeedA <> nPos Then
                    Dim tmp As Integer = oRandomArray(nRandomSeedA)
                    oRandomArray(nRandomSeedA) = oRandomArray(nPos)
                    oRandomArray(nPos) = tmp
                End If
                nRandomSeedA -= 1
            End If
        Next

        strPassword = New String(oResult)

        '
        ' Return the password to the UI
        '
        Return strPassword
    End Function

#End Region


    ''' <summary>
    ''' Each timer handler does nothing while the maintenance flag is set. Work skipped during that
    ''' time is not queued or repeated later.
    ''' </summary>
    Private Sub DiscoveryTimer_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs) Handles DiscoveryTimer.Elapsed
        '
        ' First check if Maintenance Mode is enabled
        '
        If MainenanceModeEnabled = True Then Exit Sub

        ProcessDiscoveryJobs()

    End Sub

    Private Sub HostHeartbeatTimer_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs) Handles HostHeartbeatTimer.Elapsed
        '
        ' First check if Maintenance Mode is enabled
        '
        If MainenanceModeEnabled = True Then Exit Sub

        ProcessHostHeartbeat()
    End Sub

    Private Sub AccountHeartbeatTimer_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs) Handles AccountHeartbeatTimer.Elapsed
        '
        ' First check if Maintenance Mode is enabled
        '
        If MainenanceModeEnabled = True Then Exit Sub

        ProcessAccountHeartbeat()
    End Sub

    ''' <summary>
    ''' Checks reachability of every host whose stored heartbeat hour and minute equal the database
    ''' server's current time, and reports each result. Any exception is written to the event log
    ''' rather than raised to the caller.
    ''' </summary>
    Public Sub ProcessHostHeartbeat()
        Dim strSQL As String = ""

        Try
            Dim strSQLServer As String = ""


            ' The Using block closes the connection when it exits, including after an exception
            ' that jumps to the Catch.
            Using sqlConnection As New OleDbConnection("Provider=SQLOLEDB;" + strDBConnectionString)
                sqlConnection.Open()

                ' GETDATE runs on the database server, so schedules are compared against the
                ' server's clock. A host is selected only during its one matching minute, once per
                ' call made within that minute.
                strSQL = "DECLARE @CurrentDateTime DATETIME "
                strSQL = strSQL & "SET @CurrentDateTime = GETDATE() "
                strSQL = strSQL & "SELECT * "
                strSQL = strSQL & "FROM [Hosts] "
                strSQL = strSQL & "WHERE (DATEPART(HOUR, @CurrentDateTime) = HeartbeatHour) AND (DATEPART(MINUTE, @CurrentDateTime) = HeartbeatMinute)"

                Dim sqlCommand As New OleDbCommand(strSQL, sqlConnection)

                Dim sqlDataReader As OleDbDataReader = sqlCommand.ExecuteReader()

                Dim currentDateTime As DateTime = Now

                If sqlDataReader.HasRows Then

                    While sqlDataReader.Read

                        ' HostOnline receives the host name and remote connection port as text.
                        ' Its Boolean result decides which report call records the outcome by
                        ' HostID.
                        Dim isOnline As Boolean = HostOnline(sqlDataReader.Item("HostName").ToString(), sqlDataReader.Item("RemoteConnectionPortNumber").ToString())

                        If isOnline Then
                            ReportSuccessfulHeartbeat(sqlDataReader.Item("HostID").ToString())
                        Else
                            ReportFailedHeartbeat(sqlDataReader.Item("HostID").ToString())
                        End If

                    End While

                    sqlDataReader.Dispose()
                    sqlCommand.Dispose()

                End If

            End Using


        Catch ex As Exception
            ' The message and stack trace are joined into a single error entry.
            EventLog.WriteEntry("An error has occurred executing the call 'ProcessHostHeartbeat' - " & ex.Message & "&stacktrace=" & ex.StackTrace, _
                EventLogEntryType.Error)
        End Try

    End Sub

    ''' <summary>
    ''' Validates stored credentials for accounts whose heartbeat schedule equals the current hour
    ''' and minute. For each row it decrypts the password and script, fills the script's bracketed
    ''' placeholders, runs it through PowerShell and records the outcome. Active Directory accounts
    ''' take their own branch with domain-qualified login names, while every other type also gets
    ''' host, port and generic field values. There is no Try block here, so an exception on one row
    ''' ends the run for the rows after it.
    ''' </summary>
    Public Sub ProcessAccountHeartbeat()
        Dim strSQL As String = ""
        Dim strSuccessMessage As String = ""
        Dim strPassword As String = ""
        Dim strScript As String = ""
        Dim strErrorMessage As String = ""
        Dim strLoginName As String = ""
        Dim strDiscoveryHistory As String = ""
        Dim strPasswordstateBinFolderPath As String = ""
        Dim strHistoricDiscoverySummary As String = ""
        Dim currentDateTime As DateTime = Now

        ' This collapses doubled backslashes before appending "\bin"; for example, "C:\\Web\\App"
        ' becomes "C:\Web\App\bin".
        strPasswordstateBinFolderPath = strPasswordstatePath.Replace("\\", "\") + "\bin"

        Using sqlConnection As New OleDbConnection("Provider=SQLOLEDB;" + strDBConnectionString)
            sqlConnection.Open()

            ' Must keep in mind that for MSSQL target databases where the service account specified for the Script is your MSSQL SysAdmin account, you will
            ' also need to configure the Account Heartbeat Schedule for root sa account and any other default ServiceAccount Scripts (the other two default ones being Mail account and Sql Reporting Service Account)

            strSQL = "DECLARE @CurrentDateTime DATETIME "
            strSQL = strSQL & "DECLARE @CurrentTime VARCHAR(5) "
            strSQL = strSQL & "SET @CurrentDateTime = GETDATE() "
            ' This formats the server time as zero-padded "HH:MM". At 9:05 the two RIGHT('00'+...)
            ' pieces give "09" and "05", so @CurrentTime is "09:05".
            strSQL = strSQL & "SET @CurrentTime = RIGHT('00' + CONVERT(NVARCHAR(2), DATEPART(HOUR, @CurrentDateTime)), 2) + ':' + RIGHT('00' + CONVERT(NVARCHAR(2), DATEPART(MINUTE, @CurrentDateTime)), 2) "
            strSQL = strSQL & "SELECT DISTINCT Passwords.*, PasswordListColumnSettings.*, AccountTypes.AccountType, PasswordLists.PasswordList, PasswordLists.TreePath, ValidationScripts.ScriptName, ValidationScripts.Script, ADDomains.ADDomainNetBIOS, ADDomains.FQDN, "
            strSQL = strSQL & "Hosts.HostID, Hosts.HostName, Hosts.HostType, Hosts.SQLInstanceName, Hosts.DatabasePortNumber, Hosts.RemoteConnectionPortNumber "
            strSQL = strSQL & "FROM [Passwords] "
            strSQL = strSQL & "FULL OUTER JOIN [AccountTypes] ON AccountTypes.AccountTypeID = Passwords.AccountTypeID "
            strSQL = strSQL & "FULL OUTER JOIN [PasswordListColumnSettings] ON Passwords.PasswordListID = PasswordListColumnSettings.PasswordListID "
            strSQL = strSQL & "INNER JOIN [ValidationScripts] ON ValidationScripts.ScriptID = Passwords.ValidationScriptID "
            strSQL = strSQL & "INNER JOIN [PasswordLists] ON PasswordLists.PasswordListID = Passwords.PasswordListID "
            strSQL = strSQL & "LEFT OUTER JOIN [ADDomains] ON ADDomains.ADDomainID = Passwords.ADDomainID "
            strSQL = strSQL & "LEFT OUTER JOIN [Hosts] ON Hosts.HostID = Passwords.HostID "
            ' HeartbeatSchedule is left-padded with zeros to five characters before comparing, so
            ' a stored "9:05" becomes "09:05" and matches as well as "09:05" itself. Only rows
            ' that are not deleted, have a validation script and have heartbeat enabled qualify.
            ' The INNER JOINs also drop rows whose script or list record is missing.
            strSQL = strSQL & "WHERE (@CurrentTime = RIGHT('00000'+CAST(Passwords.HeartbeatSchedule AS VARCHAR(5)),5)) AND ((Passwords.Deleted = 0) AND (Passwords.ValidationScriptID <> '0') AND (Passwords.HeartbeatEnabled = 1)) "
            strSQL = strSQL & "ORDER BY AccountTypes.AccountType "

            Dim sqlCommand As New OleDbCommand(strSQL, sqlConnection)
            Dim sqlDataReader As OleDbDataReader = sqlCommand.ExecuteReader()

            If sqlDataReader.HasRows Then

                While sqlDataReader.Read
                    ' These prefilled arrays are replaced by the Split results below, so their
                    ' defaults never reach the script.
                    Dim arrGenericFieldSettings1 As String() = New String(7) {"", "", "", "", "", "", "", ""}
                    Dim arrGenericFieldSettings2 As String() = New String(7) {"", "", "", "", "", "", "", ""}
                    Dim arrGenericFieldSettings3 As String() = New String(7) {"", "", "", "", "", "", "", ""}
                    Dim arrGenericFieldSettings4 As String() = New String(7) {"", "", "", "", "", "", "", ""}
                    Dim arrGenericFieldSettings5 As String() = New String(7) {"", "", "", "", "", "", "", ""}
                    Dim arrGenericFieldSettings6 As String() = New String(7) {"", "", "", "", "", "", "", ""}
                    Dim arrGenericFieldSettings7 As String() = New String(7) {"", "", "", "", "", "", "", ""}
                    Dim arrGenericFieldSettings8 As String() = New String(7) {"", "", "", "", "", "", "", ""}
                    Dim arrGenericFieldSettings9 As String() = New String(7) {"", "", "", "", "", "", "", ""}
                    Dim arrGenericFieldSettings10 As String() = New String(7) {"", "", "", "", "", "", "", ""}

                    ' Element 7 of each split is read later, so each settings value must contain
                    ' at least eight ';'-separated parts. A NULL or shorter value yields too few
                    ' parts and the index throws. Only the non-AD branch reads them, but the split
                    ' runs for every row.
                    arrGenericFieldSettings1 = sqlDataReader.Item("GenericField1_Settings").ToString.Split(";")
                    arrGenericFieldSettings2 = sqlDataReader.Item("GenericField2_Settings").ToString.Split(";")
                    arrGenericFieldSettings3 = sqlDataReader.Item("GenericField3_Settings").ToString.Split(";")
                    arrGenericFieldSettings4 = sqlDataReader.Item("GenericField4_Settings").ToString.Split(";")
                    arrGenericFieldSettings5 = sqlDataReader.Item("GenericField5_Settings").ToString.Split(";")
                    arrGenericFieldSettings6 = sqlDataReader.Item("GenericField6_Settings").ToString.Split(";")
                    arrGenericFieldSettings7 = sqlDataReader.Item("GenericField7_Settings").ToString.Split(";")
                    arrGenericFieldSettings8 = sqlDataReader.Item("GenericField8_Settings").ToString.Split(";")
                    arrGenericFieldSettings9 = sqlDataReader.Item("GenericField9_Settings").ToString.Split(";")
                    arrGenericFieldSettings10 = sqlDataReader.Item("GenericField10_Settings").ToString.Split(";")

                    Dim strFQPTreePath As String = ""
                    ' This builds the full list path. A root TreePath of "\" gives "\Finance",
                    ' while "\IT\Servers" gives "\IT\Servers\Finance".
                    If sqlDataReader.Item("TreePath").ToString = "\" Then
                        strFQPTreePath = sqlDataReader.Item("TreePath").ToString + sqlDataReader.Item("PasswordList").ToString
                    Else
                        strFQPTreePath = sqlDataReader.Item("TreePath").ToString + "\" + sqlDataReader.Item("PasswordList").ToString
                    End If

                    ' AD accounts are identified by this exact, case-sensitive account type name.
                    If sqlDataReader.Item("AccountType").ToString = "Active Directory" Then
                        Dim strCurrentPassword As String = ""

                        ' ExtractPasswordValue receives the decrypted stored password along with
                        ' the table, key column and row ID. Its result is the password the script
                        ' sees.
                        strCurrentPassword = ExtractPasswordValue("Passwords", "PasswordID", sqlDataReader.Item("PasswordID"), "Password", AES_Decrypt(CheckNullByte(sqlDataReader.Item("Password"))))
                        strScript = AES_Decrypt(sqlDataReader.Item("Script"))

                        ' The Replace calls run in sequence, so text inserted by one call is
                        ' scanned by the later ones. A value that itself contains a later
                        ' placeholder token is rewritten too.
                        strScript = Replace(strScript, "[PasswordstateBinFolderPath]", strPasswordstateBinFolderPath)

                        If sqlDataReader.Item("UserName").ToString.Contains("@") Then
                            strLoginName = sqlDataReader.Item("UserName").ToString
                        Else
                            strLoginName = sqlDataReader.Item("ADDomainNetBIOS").ToString + "\" + sqlDataReader.Item("UserName").ToString
                        End If

                        ' Values from the record pass through EscapePowerShellLiteral so they can
                        ' sit inside single-quoted strings in the script. Service settings such as
                        ' the timeouts are inserted unescaped.
                        strScript = Replace(strScript, "[UserName]", EscapePowerShellLiteral(strLoginName))
                        strScript = Replace(strScript, "[CurrentPassword]", EscapePowerShellLiteral(strCurrentPassword))

                        strScript = Replace(strScript, "[ChilkatLicenseKey]", "YOUR_CHILKAT_LICENSE_KEY")
                        strScript = Replace(strScript, "[OpenTimeout]", OpenTimeout)
                        strScript = Replace(strScript, "[OperationTimeout]", OperationTimeout)

                        strScript = Replace(strScript, "[FQDN]", EscapePowerShellLiteral(sqlDataReader.Item("FQDN").ToString))

                        strSuccessMessage = RunPowerShellScript(strScript)

                        ' Exactly "success", in any letter case, counts as a pass. Anything else
                        ' is a failure, split by whether it reports a wrong credential.
                        If strSuccessMessage.ToLower = "success" Then
                            UpdateHeartbeatStatusForAccount(sqlDataReader.Item("PasswordID").ToString, sqlDataReader.Item("PasswordListID").ToString, strLoginName, strFQPTreePath, "True", "", "", sqlDataReader.Item("AccountType").ToString, False)
                        Else
                            ' A wrong-credential message passes False as the last argument, while
                            ' every other failure passes True, so the two cases are recorded
                            ' differently. AD results pass no host name, and on success they pass
                            ' no message.
                            If strSuccessMessage.ToLower.Contains("username or password is incorrect") Then
                                UpdateHeartbeatStatusForAccount(sqlDataReader.Item("PasswordID").ToString, sqlDataReader.Item("PasswordListID").ToString, strLoginName, strFQPTreePath, "False", strSuccessMessage, "", sqlDataReader.Item("AccountType").ToString, False)
                            Else
                                UpdateHeartbeatStatusForAccount(sqlDataReader.Item("PasswordID").ToString, sqlDataReader.Item("PasswordListID").ToString, strLoginName, strFQPTreePath, "False", strSuccessMessage, "", sqlDataReader.Item("AccountType").ToString, True)
                            End If
                        End If

                    Else  ' All other account types (not AD)

                        Dim strCurrentPassword As String = ""

                        strCurrentPassword = ExtractPasswordValue("Passwords", "PasswordID", sqlDataReader.Item("PasswordID"), "Password", AES_Decrypt(CheckNullByte(sqlDataReader.Item("Password"))))
                        strScript = AES_Decrypt(sqlDataReader.Item("Script"))

                        strScript = Replace(strScript, "[PasswordstateBinFolderPath]", strPasswordstateBinFolderPath)

                        ' This branch has no domain prefix, so the raw user name is substituted
                        ' and also recorded.
                        strScript = Replace(strScript, "[UserName]", EscapePowerShellLiteral(sqlDataReader.Item("UserName").ToString))
                        strScript = Replace(strScript, "[CurrentPassword]", EscapePowerShellLiteral(strCurrentPassword))

                        strScript = Replace(strScript, "[HostName]", EscapePowerShellLiteral(sqlDataReader.Item("HostName").ToString))
                        strScript = Replace(strScript, "[SQLInstanceName]", EscapePowerShellLiteral(sqlDataReader.Item("SQLInstanceName").ToString))
                        ' [ServiceName] is filled from the same SQLInstanceName column as
                        ' [SQLInstanceName].
                        strScript = Replace(strScript, "[ServiceName]", EscapePowerShellLiteral(sqlDataReader.Item("SQLInstanceName").ToString))
                        strScript = Replace(strScript, "[DatabasePort]", EscapePowerShellLiteral(sqlDataReader.Item("DatabasePortNumber").ToString))
                        strScript = Replace(strScript, "[RemoteConnectionPort]", EscapePowerShellLiteral(sqlDataReader.Item("RemoteConnectionPortNumber").ToString))

                        strScript = Replace(strScript, "[ChilkatLicenseKey]", "YOUR_CHILKAT_LICENSE_KEY")
                        strScript = Replace(strScript, "[OpenTimeout]", OpenTimeout)
                        strScript = Replace(strScript, "[OperationTimeout]", OperationTimeout)
                        strScript = Replace(strScript, "[ODPNETFolder]", ODPNETFolder)

                        ' Get Script Array values
                        strScript = Replace(strScript, "[Title]", EscapePowerShellLiteral(sqlDataReader.Item("Title").ToString))

                        strScript = Replace(strScript, "[URL]", EscapePowerShellLiteral(sqlDataReader.Item("URL").ToString))

                        ' Each generic field value goes through ExtractGenericFieldValue with the
                        ' row ID, the raw column text, a display label and setting element 7, and
                        ' is escaped afterwards.
                        strScript = Replace(strScript, "[GenericField1]", EscapePowerShellLiteral(ExtractGenericFieldValue(sqlDataReader.Item("PasswordID"), sqlDataReader.Item("GenericField1").ToString, "Generic Field 1", arrGenericFieldSettings1(7))))
                        strScript = Replace(strScript, "[GenericField2]", EscapePowerShellLiteral(ExtractGenericFieldValue(sqlDataReader.Item("PasswordID"), sqlDataReader.Item("GenericField2").ToString, "Generic Field 2", arrGenericFieldSettings2(7))))
                        strScript = Replace(strScript, "[GenericField3]", EscapePowerShellLiteral(ExtractGenericFieldValue(sqlDataReader.Item("PasswordID"), sqlDataReader.Item("GenericField3").ToString, "Generic Field 3", arrGenericFieldSettings3(7))))
                        strScript = Replace(strScript, "[GenericField4]", EscapePowerShellLiteral(ExtractGenericFieldValue(sqlDataReader.Item("PasswordID"), sqlDataReader.Item("GenericField4").ToString, "Generic Field 4", arrGenericFieldSettings4(7))))
                        strScript = Replace(strScript, "[GenericField5]", EscapePowerShellLiteral(ExtractGenericFieldValue(sqlDataReader.Item("PasswordID"), sqlDataReader.Item("GenericField5").ToString, "Generic Field 5", arrGenericFieldSettings5(7))))

                        strScript = Replace(strScript, "[GenericField6]", EscapePowerShellLiteral(ExtractGenericFieldValue(sqlDataReader.Item("PasswordID"), sqlDataReader.Item("GenericField6").ToString, "Generic Field 6", arrGenericFieldSettings6(7))))
                        strScript = Replace(strScript, "[GenericField7]", EscapePowerShellLiteral(ExtractGenericFieldValue(sqlDataReader.Item("PasswordID"), sqlDataReader.Item("GenericField7").ToString, "Generic Field 7", arrGenericFieldSettings7(7))))
                        strScript = Replace(strScript, "[GenericField8]", EscapePowerShellLiteral(ExtractGenericFieldValue(sqlDataReader.Item("PasswordID"), sqlDataReader.Item("GenericField8").ToString, "Generic Field 8", arrGenericFieldSettings8(7))))
                        strScript = Replace(strScript, "[GenericField9]", EscapePowerShellLiteral(ExtractGenericFieldValue(sqlDataReader.Item("PasswordID"), sqlDataReader.Item("GenericField9").ToString, "Generic Field 9", arrGenericFieldSettings9(7))))
                        strScript = Replace(strScript, "[GenericField10]", EscapePowerShellLiteral(ExtractGenericFieldValue(sqlDataReader.Item("PasswordID"), sqlDataReader.Item("GenericField10").ToString, "Generic Field 10", arrGenericFieldSettings10(7))))

                        strSuccessMessage = RunPowerShellScript(strScript)

                        If strSuccessMessage.ToLower = "success" Then
                            ' Unlike the AD branch, success here records the script's message, and
                            ' every outcome records the host name.
                            UpdateHeartbeatStatusForAccount(sqlDataReader.Item("PasswordID").ToString, sqlDataReader.Item("PasswordListID").ToString, sqlDataReader.Item("UserName").ToString, strFQPTreePath, "True", strSuccessMessage, sqlDataReader.Item("HostName").ToString, sqlDataReader.Item("AccountType").ToString, False)
                        Else
                            If strSuccessMessage.ToLower.Contains("username or password is incorrect") Then
                                UpdateHeartbeatStatusForAccount(sqlDataReader.Item("PasswordID").ToString, sqlDataReader.Item("PasswordListID").ToString, sqlDataReader.Item("UserName").ToString, strFQPTreePath, "False", strSuccessMessage, sqlDataReader.Item("HostName").ToString, sqlDataReader.Item("AccountType").ToString, False)
                            Else
                                UpdateHeartbeatStatusForAccount(sqlDataReader.Item("PasswordID").ToString, sqlDataReader.Item("PasswordListID").ToString, sqlDataReader.Item("UserName").ToString, strFQPTreePath, "False", strSuccessMessage, sqlDataReader.Item("HostName").ToString, sqlDataReader.Item("AccountType").ToString, True)
                            End If
                        End If

                    End If
                End While

                sqlDataReader.Dispose()
                sqlCommand.Dispose()

            End If

        End Using
    End Sub

    ''' <summary>
    ''' Returns a uniform integer in [minValue, maxValue) from four random bytes. Values in the top
    ''' partial block are redrawn so that every result is equally likely. An empty or reversed range
    ''' returns minValue without drawing.
    ''' </summary>
    Private Shared Function CryptoNext(gen As RandomNumberGenerator, minValue As Integer, maxValue As Integer) As Integer
        If maxValue <= minValue Then Return minValue
        ' Long arithmetic keeps the range exact even for the widest Integer bounds.
        Dim range As Long = CLng(maxValue) - CLng(minValue)
        Dim total As Long = 4294967296L
        ' limit is the largest multiple of range not above 2^32. For a range of 10, 2^32 mod 10 is
        ' 6, so limit is 4294967290 and the six highest draws are rejected.
        Dim limit As Long = total - (total Mod range)
        Dim buffer As Byte() = New Byte(3) {}
        Dim value As Long
        Do
            gen.GetBytes(buffer)
            value = CLng(BitConverter.ToUInt32(buffer, 0))
        Loop While value >= limit
        ' value mod range is below range, so adding minValue stays within Integer and below
        ' maxValue.
        Return CInt(CLng(minValue) + (value Mod range))
    End Function

    ''' <summary>
    ''' Doubles each single-quote character so the value can be placed inside a single-quoted
    ''' PowerShell string. Nothing becomes "".
    ''' </summary>
    Private Shared Function EscapePowerShellLiteral(value As String) As String
        If value Is Nothing Then Return ""
        Dim sb As New System.Text.StringBuilder(value.Length)
        For Each c As Char In value
            Select Case c
                ' PowerShell accepts the curly and low single quotes U+2018 to U+201B as
                ' single-quote delimiters, so they are doubled too; for example, "it's" becomes
                ' "it''s".
                Case "'"c, ChrW(&H2018), ChrW(&H2019), ChrW(&H201A), ChrW(&H201B)
                    sb.Append(c)
            End Select
            ' Every character is appended once here, and quote characters already got an extra
            ' copy above.
            sb.Append(c)
        Next
        Return sb.ToString()
    End Function

End Class
