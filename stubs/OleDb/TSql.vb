' Stand-in for SQL Server over SQLite, part 2 (part 1 is OleDb.vb): the T-SQL to SQLite translator.
' It splits a command into statements (at ';' and where a new statement's keyword begins), and
' rewrites: TOP n -> LIMIT n; GETDATE() -> local time now; ISNULL -> IFNULL; LEFT/RIGHT(...) and
' DATEADD/DATEDIFF/DATEPART/CONVERT/LEN/CHARINDEX/DB_NAME -> functions registered below with SQL
' Server's meaning (0 as a date is 1900-01-01, DATEDIFF counts boundaries crossed, WEEKDAY 1 is
' Sunday, CONVERT styles 101/103/112/120/121; a styled CONVERT compared with a date column is
' compared as a date); '+' next to text (a literal, a text column or
' variable, a text function) -> '||'; @@IDENTITY -> last_insert_rowid(); N'..' -> '..'; 0x.. -> X'..'; (MAX)
' after a type and OPTION (...) dropped; a UNION's ORDER BY applied to it as a subquery; BACKUP
' DATABASE .. TO DISK = x -> VACUUM INTO x; '?' -> @_p1, @_p2... CREATE TABLE (Schema.sql):
' IDENTITY -> INTEGER PRIMARY KEY AUTOINCREMENT, text columns COLLATE NOCASE (SQL Server's
' case-insensitive comparison). Dates are stored as text
' "yyyy-MM-dd HH:mm:ss.fff" (local time) by parameters, GETDATE() and the date functions alike.

Namespace Global.System.Data.OleDb

    ''' <summary>
    ''' Turns T-SQL into SQLite SQL and supplies, through TSqlFunction, the server functions that
    ''' SQLite lacks. Open holds SchemaLock from the file-existence check through schema creation,
    ''' so two threads of this process cannot both build the file, and it binds one function
    ''' instance for each argument count listed in Functions. ColumnsOfType caches its sets by file
    ''' and kind for the life of the process and leaves out any name that some table declares with
    ''' another type. Callers run Tokenize, then SplitStatements, then Translate on each statement,
    ''' passing paramNo by reference so that '?' numbering carries across statements and nested
    ''' translations.
    ''' </summary>
    Friend Module TSql

        Friend Const DateFormat As String = "yyyy-MM-dd HH:mm:ss.fff"
        Private Const NowSql As String = "(strftime('%Y-%m-%d %H:%M:%f','now','localtime'))"
        Private ReadOnly SchemaLock As New Object
        Private ReadOnly ColumnsByFile As New Dictionary(Of String, HashSet(Of String))
        Private ReadOnly Functions As New Dictionary(Of String, Integer()) From {
            {"DATEADD", {3}}, {"DATEDIFF", {3}}, {"DATEPART", {2}}, {"CONVERT", {2, 3}}, {"LEN", {1}},
            {"CHARINDEX", {2, 3}}, {"TSQL_LEFT", {2}}, {"TSQL_RIGHT", {2}}, {"DB_NAME", {0}}}

        ' Opens the file (made from Schema.sql when missing) with WAL, a 30 s busy timeout and the
        ' T-SQL functions.
        Friend Function Open(ByVal path As String) As SQLiteConnection
            SyncLock SchemaLock
                Dim schema As String = Nothing
                If Not IO.File.Exists(path) Then schema = IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Schema.sql"))
                Dim conn As New SQLiteConnection("Data Source=" & path & ";Journal Mode=Wal;BusyTimeout=30000;Default Timeout=30")
                conn.Open()
                For Each f As KeyValuePair(Of String, Integer()) In Functions
                    For Each argc As Integer In f.Value
                        conn.BindFunction(New SQLiteFunctionAttribute(f.Key, argc, FunctionType.Scalar), New TSqlFunction(f.Key))
                    Next
                Next
                If schema IsNot Nothing Then
                    Dim none As Integer = 0
                    For Each st As List(Of String) In SplitStatements(Tokenize(schema))
                        Using cmd As New SQLiteCommand(If(st(0).ToUpperInvariant() = "CREATE" AndAlso st(1).ToUpperInvariant() = "TABLE", CreateTable(st), Translate(st, none, Function(n) False)), conn)
                            cmd.ExecuteNonQuery()
                        End Using
                    Next
                End If
                Return conn
            End SyncLock
        End Function

        ' Names of columns declared with a text type (kind "TEXT", for '+') or as BIT (kind "BIT", for
        ' a UNION's columns, which SQLite reads back without their declared type) in every table
        ' that has them.
        Friend Function ColumnsOfType(ByVal conn As SQLiteConnection, ByVal kind As String) As HashSet(Of String)
            SyncLock SchemaLock
                Dim key As String = conn.FileName & "|" & kind
                If ColumnsByFile.ContainsKey(key) Then Return ColumnsByFile(key)
                Dim named As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                Dim other As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                Using cmd As New SQLiteCommand("SELECT p.name, p.type FROM sqlite_master m, pragma_table_info(m.name) p WHERE m.type = 'table'", conn)
                    Using r As SQLiteDataReader = cmd.ExecuteReader()
                        While r.Read()
                            Dim type As String = r.GetString(1).ToUpperInvariant()
                            If If(kind = "BIT", type = "BIT", type.Contains("CHAR") OrElse type.Contains("TEXT")) Then named.Add(r.GetString(0)) Else other.Add(r.GetString(0))
                        End While
                    End Using
                End Using
                named.ExceptWith(other)
                ColumnsByFile(key) = named
                Return named
            End SyncLock
        End Function

        ' Tokens: 'string' (N prefix dropped), [name], words (with @, @@, #), numbers, ?, operators.
        ' Blanks and comments are dropped; tokens are joined again with single spaces.
        Friend Function Tokenize(ByVal sql As String) As List(Of String)
            Dim tokens As New List(Of String)
            Dim i As Integer = 0
            While i < sql.Length
                Dim c As Char = sql(i)
                Dim j As Integer = i + 1
                If Char.IsWhiteSpace(c) Then
                ElseIf c = "-"c AndAlso j < sql.Length AndAlso sql(j) = "-"c Then
                    j = sql.IndexOf(ControlChars.Lf, i) : If j < 0 Then j = sql.Length
                ElseIf c = "/"c AndAlso j < sql.Length AndAlso sql(j) = "*"c Then
                    j = sql.IndexOf("*/", i + 2) + 2 : If j < 2 Then j = sql.Length
                ElseIf c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso j < sql.Length AndAlso sql(j) = "'"c) Then
                    If c <> "'"c Then i += 1 : j += 1
                    While j < sql.Length AndAlso Not (sql(j) = "'"c AndAlso (j + 1 >= sql.Length OrElse sql(j + 1) <> "'"c))
                        j += If(sql(j) = "'"c, 2, 1)
                    End While
                    j += 1
                    tokens.Add(sql.Substring(i, Math.Min(j, sql.Length) - i))
                ElseIf c = "["c Then
                    j = sql.IndexOf("]"c, i) + 1
                    tokens.Add(sql.Substring(i, j - i))
                ElseIf Char.IsLetterOrDigit(c) OrElse c = "_"c OrElse c = "@"c OrElse c = "#"c Then
                    While j < sql.Length AndAlso (Char.IsLetterOrDigit(sql(j)) OrElse sql(j) = "_"c OrElse sql(j) = "@"c OrElse sql(j) = "#"c OrElse sql(j) = "$"c OrElse (sql(j) = "."c AndAlso Char.IsDigit(c)))
                        j += 1
                    End While
                    tokens.Add(sql.Substring(i, j - i))
                Else
                    If j < sql.Length AndAlso {"<>", "<=", ">=", "!=", "||"}.Contains(sql.Substring(i, 2)) Then j += 1
                    tokens.Add(sql.Substring(i, j - i))
                End If
                i = j
            End While
            Return tokens
        End Function

        ' Statements end at ';' and before a keyword that starts one. SELECT continues a statement
        ' after UNION/ALL/EXCEPT/INTERSECT, in a WITH, and in an INSERT that has no VALUES.
        Friend Function SplitStatements(ByVal tokens As List(Of String)) As List(Of List(Of String))
            Dim result As New List(Of List(Of String))
            Dim cur As New List(Of String)
            Dim depth As Integer = 0
            For Each tok As String In tokens
                Dim up As String = tok.ToUpperInvariant()
                Dim head As String = If(cur.Count > 0, cur(0).ToUpperInvariant(), "")
                Dim starts As Boolean = depth = 0 AndAlso cur.Count > 0 AndAlso (
                    {"INSERT", "DELETE", "DECLARE", "BACKUP", "CREATE"}.Contains(up) OrElse
                    (up = "UPDATE" AndAlso head <> "WITH") OrElse
                    (up = "SET" AndAlso head <> "UPDATE") OrElse
                    (up = "SELECT" AndAlso Not {"UNION", "ALL", "EXCEPT", "INTERSECT"}.Contains(cur(cur.Count - 1).ToUpperInvariant()) AndAlso head <> "WITH" AndAlso
                        Not (head = "INSERT" AndAlso Not cur.Exists(Function(t) t.ToUpperInvariant() = "VALUES"))))
                If tok = ";" OrElse starts Then
                    If cur.Count > 0 Then result.Add(cur)
                    cur = New List(Of String)
                End If
                If tok = "(" Then depth += 1
                If tok = ")" Then depth -= 1
                If tok <> ";" Then cur.Add(tok)
            Next
            If cur.Count > 0 Then result.Add(cur)
            Return result
        End Function

        Friend Function SplitTopLevel(ByVal tokens As List(Of String), ByVal separator As String) As List(Of List(Of String))
            Dim parts As New List(Of List(Of String)) From {New List(Of String)}
            Dim depth As Integer = 0
            For Each tok As String In tokens
                If tok = "(" Then depth += 1
                If tok = ")" Then depth -= 1
                If tok = separator AndAlso depth = 0 Then parts.Add(New List(Of String)) Else parts(parts.Count - 1).Add(tok)
            Next
            Return parts
        End Function

        Private Function Close(ByVal t As List(Of String), ByVal open As Integer) As Integer
            Dim depth As Integer = 0
            For k As Integer = open To t.Count - 1
                If t(k) = "(" Then depth += 1
                If t(k) = ")" Then depth -= 1
                If depth = 0 Then Return k
            Next
            Return t.Count - 1
        End Function

        ' Translates one statement (or expression) to SQLite's SQL.
        Friend Function Translate(ByVal t As List(Of String), ByRef paramNo As Integer, ByVal isText As Func(Of String, Boolean)) As String
            t = New List(Of String)(t)
            For k As Integer = t.Count - 2 To 0 Step -1
                If t(k + 1) = "." AndAlso (t(k).ToUpperInvariant() = "DBO" OrElse t(k).ToUpperInvariant() = "[DBO]") Then t.RemoveRange(k, 2)
            Next
            If t(0).ToUpperInvariant() = "BACKUP" Then
                Dim disk As Integer = t.FindIndex(Function(x) x.ToUpperInvariant() = "DISK")
                Return "VACUUM INTO " & Translate(t.GetRange(disk + 2, 1), paramNo, isText)
            End If
            ' SQL Server sorts a UNION by the first SELECT's column names; SQLite fails on a name
            ' that more than one joined table has, so the UNION is sorted as a subquery.
            Dim depth As Integer = 0, union As Boolean = False
            For k As Integer = 0 To t.Count - 2
                If t(k) = "(" Then depth += 1
                If t(k) = ")" Then depth -= 1
                Dim up As String = t(k).ToUpperInvariant()
                union = union OrElse (depth = 0 AndAlso (up = "UNION" OrElse up = "EXCEPT" OrElse up = "INTERSECT"))
                If union AndAlso depth = 0 AndAlso up = "ORDER" AndAlso t(k + 1).ToUpperInvariant() = "BY" AndAlso t(0).ToUpperInvariant() = "SELECT" Then
                    Dim terms As List(Of String) = t.GetRange(k + 2, t.Count - k - 2)
                    terms = terms.Where(Function(x, n) x <> "." AndAlso (n + 1 >= terms.Count OrElse terms(n + 1) <> ".")).ToList()
                    t = New List(Of String) From {"SELECT", "*", "FROM", "("}.Concat(t.GetRange(0, k)).Concat({")", "ORDER", "BY"}).Concat(terms).ToList()
                    Exit For
                End If
            Next
            Dim out As New List(Of String)
            Dim limits As New Dictionary(Of Integer, String)
            depth = 0
            Dim i As Integer = 0
            While i < t.Count
                Dim tok As String = t(i)
                Dim up As String = tok.ToUpperInvariant()
                Dim nxt As String = If(i + 1 < t.Count, t(i + 1), "")
                Dim prev As String = If(i > 0, t(i - 1).ToUpperInvariant(), "")
                If tok = "(" AndAlso nxt.ToUpperInvariant() = "MAX" AndAlso (prev.Contains("CHAR") OrElse prev.Contains("BINARY")) Then
                    i += 2
                ElseIf tok = "(" Then
                    depth += 1 : out.Add(tok)
                ElseIf tok = ")" Then
                    If limits.ContainsKey(depth) Then out.Add("LIMIT " & limits(depth)) : limits.Remove(depth)
                    depth -= 1 : out.Add(tok)
                ElseIf up = "TOP" AndAlso (prev = "SELECT" OrElse prev = "DISTINCT") Then
                    Dim last As Integer = If(nxt = "(", Close(t, i + 1), i + 1)
                    limits(depth) = Translate(t.GetRange(i + 1, last - i), paramNo, isText)
                    i = last
                ElseIf up = "OPTION" AndAlso nxt = "(" Then
                    i = Close(t, i + 1)
                ElseIf {"=", "<>", "<", ">", "<=", ">="}.Contains(tok) AndAlso nxt.ToUpperInvariant() = "CONVERT" AndAlso Not IsTextOperand(t, i - 1, -1, isText) AndAlso
                        SplitTopLevel(t.GetRange(i + 3, Close(t, i + 2) - i - 3), ",").Count = 3 Then
                    ' A date styled as text, compared with a column that is not text (a date),
                    ' is compared as a date, as SQL Server converts it to the column's type.
                    t.Insert(Close(t, i + 2) + 1, ")")
                    t.InsertRange(i + 1, {"CONVERT", "(", "DATETIME", ","})
                    out.Add(tok)
                ElseIf tok = "?" Then
                    paramNo += 1 : out.Add("@_p" & paramNo)
                ElseIf up.StartsWith("0X") AndAlso up.Length > 2 Then
                    out.Add("X'" & tok.Substring(2) & "'")
                ElseIf up = "@@IDENTITY" Then
                    out.Add("last_insert_rowid()")
                ElseIf up = "ISNULL" AndAlso nxt = "(" Then
                    out.Add("IFNULL")
                ElseIf (up = "LEFT" OrElse up = "RIGHT") AndAlso nxt = "(" Then
                    out.Add("TSQL_" & up)
                ElseIf up = "GETDATE" AndAlso nxt = "(" Then
                    out.Add(NowSql) : i += 2
                ElseIf (up = "DATEADD" OrElse up = "DATEDIFF" OrElse up = "DATEPART") AndAlso nxt = "(" Then
                    out.Add(up) : out.Add("(") : out.Add("'" & t(i + 2) & "'") : depth += 1 : i += 2
                ElseIf up = "CONVERT" AndAlso nxt = "(" Then
                    Dim comma As Integer = t.IndexOf(",", i)
                    out.Add(up) : out.Add("(") : out.Add("'" & String.Concat(t.GetRange(i + 2, comma - i - 2)) & "'") : depth += 1 : i = comma - 1
                ElseIf tok = "+" AndAlso (IsTextOperand(t, i - 1, -1, isText) OrElse IsTextOperand(t, i + 1, 1, isText)) Then
                    out.Add("||")
                Else
                    out.Add(tok)
                End If
                i += 1
            End While
            If limits.ContainsKey(0) Then out.Add("LIMIT " & limits(0))
            Return String.Join(" ", out)
        End Function

        ' Whether the operand that ends (dir -1) or starts (dir 1) at k is text.
        Private Function IsTextOperand(ByVal t As List(Of String), ByVal k As Integer, ByVal dir As Integer, ByVal isText As Func(Of String, Boolean)) As Boolean
            If k < 0 OrElse k >= t.Count Then Return False
            If t(k).StartsWith("'") Then Return True
            Dim name As String = Nothing, open As Integer = -1
            If dir < 0 AndAlso t(k) = ")" Then
                Dim depth As Integer = 0
                For open = k To 0 Step -1
                    If t(open) = ")" Then depth += 1
                    If t(open) = "(" Then depth -= 1
                    If depth = 0 Then Exit For
                Next
                If open > 0 Then name = t(open - 1).ToUpperInvariant()
            ElseIf dir > 0 AndAlso k + 1 < t.Count AndAlso t(k + 1) = "(" Then
                name = t(k).ToUpperInvariant() : open = k + 1
            Else
                While dir > 0 AndAlso k + 2 < t.Count AndAlso t(k + 1) = "."
                    k += 2
                End While
                Return isText(t(k).Trim("["c, "]"c))
            End If
            If name Is Nothing Then Return False
            Dim args As List(Of String) = t.GetRange(open + 1, Close(t, open) - open - 1)
            Select Case name
                Case "LEFT", "RIGHT", "SUBSTRING", "UPPER", "LOWER", "LTRIM", "RTRIM", "REPLACE" : Return True
                Case "CONVERT" : Return args(0).ToUpperInvariant().Contains("CHAR")
                Case "CAST" : Return args(args.Count - 1).ToUpperInvariant().Contains("CHAR") OrElse (args.Count > 3 AndAlso args(args.Count - 4).ToUpperInvariant().Contains("CHAR"))
                Case "COALESCE", "ISNULL" : Return args.Exists(Function(a) a.StartsWith("'") OrElse isText(a.Trim("["c, "]"c)))
            End Select
            Return False
        End Function

        ' CREATE TABLE from Schema.sql: IDENTITY columns become SQLite's rowid alias (a table
        ' PRIMARY KEY constraint is then dropped), text columns compare without case.
        Private Function CreateTable(ByVal t As List(Of String)) As String
            Dim open As Integer = t.IndexOf("(")
            Dim defs As List(Of List(Of String)) = SplitTopLevel(t.GetRange(open + 1, Close(t, open) - open - 1), ",")
            Dim identity As Boolean = defs.Exists(Function(d) d.Exists(Function(x) x.ToUpperInvariant() = "IDENTITY"))
            Dim cols As New List(Of String)
            Dim none As Integer = 0
            For Each d As List(Of String) In defs
                d = d.Where(Function(x) x.ToUpperInvariant() <> "CLUSTERED" AndAlso x.ToUpperInvariant() <> "NONCLUSTERED").ToList()
                Dim first As String = d(0).ToUpperInvariant()
                If d.Exists(Function(x) x.ToUpperInvariant() = "IDENTITY") Then
                    ' Any seed and increment given to IDENTITY, such as IDENTITY(1000,5), are
                    ' dropped here, so numbering follows SQLite's AUTOINCREMENT; SQL Server
                    ' honours both values.
                    cols.Add(d(0) & " INTEGER PRIMARY KEY AUTOINCREMENT")
                ElseIf (first = "CONSTRAINT" OrElse first = "PRIMARY") AndAlso identity AndAlso d.Exists(Function(x) x.ToUpperInvariant() = "PRIMARY") Then
                ElseIf d.Count > 1 AndAlso (d(1).ToUpperInvariant().Contains("CHAR") OrElse d(1).ToUpperInvariant().Contains("TEXT")) Then
                    Dim k As Integer = If(d.Count > 2 AndAlso d(2) = "(", Close(d, 2) + 1, 2)
                    ' SQLite's NOCASE folds only the ASCII letters A to Z, while SQL Server's
                    ' case-insensitive collations also treat accented and other non-ASCII letters
                    ' alike regardless of case.
                    d.Insert(k, "COLLATE NOCASE")
                    cols.Add(Translate(d, none, Function(n) False))
                Else
                    cols.Add(Translate(d, none, Function(n) False))
                End If
            Next
            Return Translate(t.GetRange(0, open), none, Function(n) False) & " (" & String.Join(", ", cols) & ")"
        End Function

        Friend Function ParameterNames(ByVal sql As String) As IEnumerable(Of String)
            Return Regex.Matches(sql, "'(?:[^']|'')*'|(@\w+)").Cast(Of Match)().
                Where(Function(m) m.Groups(1).Success).Select(Function(m) m.Value).Distinct(StringComparer.OrdinalIgnoreCase)
        End Function

        ' A bound value as SQLite should store it: NULL, dates as text, 'True'/'False' as bits.
        Friend Function ToSqlite(ByVal value As Object) As Object
            If value Is Nothing Then Return DBNull.Value
            If TypeOf value Is DateTime Then Return CDate(value).ToString(DateFormat, CultureInfo.InvariantCulture)
            If TypeOf value Is Boolean Then Return If(CBool(value), 1, 0)
            ' A string parameter reading "True" or "false" (in any case) is stored as 1 or 0 even
            ' when it goes to a text column; SQL Server would keep the text in a character column.
            If TypeOf value Is String AndAlso (String.Equals(value, "True", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(value, "False", StringComparison.OrdinalIgnoreCase)) Then Return If(CStr(value).Length = 4, 1, 0)
            Return value
        End Function

        Friend Function LooksLikeDate(ByVal value As String) As Boolean
            Return value.Length = DateFormat.Length AndAlso Regex.IsMatch(value, "^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d\.\d{3}$")
        End Function

        ' A T-SQL date argument: a date, text holding one, or a number of days after 1900-01-01.
        Friend Function ToDate(ByVal value As Object) As DateTime
            If TypeOf value Is DateTime Then Return CDate(value)
            If TypeOf value Is String Then Return DateTime.Parse(CStr(value), CultureInfo.InvariantCulture)
            Return New DateTime(1900, 1, 1).AddDays(Convert.ToDouble(value))
        End Function

        Private Class TSqlFunction
            Inherits SQLiteFunction

            Private ReadOnly name As String

            Public Sub New(ByVal name As String)
                Me.name = name
            End Sub

            Public Overrides Function Invoke(ByVal args As Object()) As Object
                ' Always gives "main", SQLite's name for the open file, whatever database the
                ' connection string names; SQL Server gives the current database's name.
                If name = "DB_NAME" Then Return "main"
                If args.Any(Function(a) a Is Nothing OrElse TypeOf a Is DBNull) AndAlso name <> "CONVERT" Then Return DBNull.Value
                Select Case name
                    Case "DATEADD" : Return DateAdd(CStr(args(0)), Convert.ToDouble(args(1)), ToDate(args(2))).ToString(DateFormat, CultureInfo.InvariantCulture)
                    Case "DATEDIFF" : Return DateDiff(CStr(args(0)), ToDate(args(1)), ToDate(args(2)))
                    Case "DATEPART" : Return DatePart(CStr(args(0)), ToDate(args(1)))
                    Case "CONVERT" : Return ConvertTo(CStr(args(0)).ToUpperInvariant(), args(1), If(args.Length > 2, Convert.ToInt32(args(2)), 0))
                    Case "LEN" : Return CLng(Convert.ToString(args(0), CultureInfo.InvariantCulture).TrimEnd(" "c).Length)
                    Case "CHARINDEX"
                        Dim start As Integer = If(args.Length > 2, Math.Max(Convert.ToInt32(args(2)) - 1, 0), 0)
                        Dim s As String = CStr(args(1))
                        Return CLng(If(start > s.Length, 0, s.IndexOf(CStr(args(0)), start, StringComparison.OrdinalIgnoreCase) + 1))
                    Case "TSQL_LEFT" : Return Strings.Left(CStr(args(0)), Convert.ToInt32(args(1)))
                    Case Else : Return Strings.Right(CStr(args(0)), Convert.ToInt32(args(1)))
                End Select
            End Function

            Private Shared Function Part(ByVal p As String) As String
                Select Case p.ToLowerInvariant()
                    Case "year", "yy", "yyyy" : Return "year"
                    Case "quarter", "qq", "q" : Return "quarter"
                    Case "month", "mm", "m" : Return "month"
                    Case "dayofyear", "dy", "y" : Return "dayofyear"
                    Case "day", "dd", "d" : Return "day"
                    Case "week", "wk", "ww" : Return "week"
                    Case "weekday", "dw", "w" : Return "weekday"
                    Case "hour", "hh" : Return "hour"
                    Case "minute", "mi", "n" : Return "minute"
                    Case "second", "ss", "s" : Return "second"
                    Case "millisecond", "ms" : Return "millisecond"
                End Select
                Throw New ArgumentException("Unsupported date part " & p)
            End Function

            Private Shared Function DateAdd(ByVal p As String, ByVal n As Double, ByVal d As DateTime) As DateTime
                Dim k As Integer = CInt(Math.Truncate(n))
                Select Case Part(p)
                    Case "year" : Return d.AddYears(k)
                    Case "quarter" : Return d.AddMonths(3 * k)
                    Case "month" : Return d.AddMonths(k)
                    Case "week" : Return d.AddDays(7 * k)
                    Case "hour" : Return d.AddHours(k)
                    Case "minute" : Return d.AddMinutes(k)
                    Case "second" : Return d.AddSeconds(k)
                    Case "millisecond" : Return d.AddMilliseconds(k)
                    Case Else : Return d.AddDays(k)
                End Select
            End Function

            ' The number of part boundaries crossed from a to b.
            Private Shared Function DateDiff(ByVal p As String, ByVal a As DateTime, ByVal b As DateTime) As Long
                Select Case Part(p)
                    Case "year" : Return b.Year - a.Year
                    Case "quarter" : Return (b.Year - a.Year) * 4 + (b.Month - 1) \ 3 - (a.Month - 1) \ 3
                    Case "month" : Return (b.Year - a.Year) * 12 + b.Month - a.Month
                    Case "week" : Return CLng((b.Date.AddDays(-b.DayOfWeek) - a.Date.AddDays(-a.DayOfWeek)).TotalDays) \ 7
                    Case "hour" : Return CLng(Math.Floor((b - a.Date).TotalHours)) - a.Hour
                    Case "minute" : Return CLng(Math.Floor((b - a.Date).TotalMinutes)) - (a.Hour * 60 + a.Minute)
                    Case "second" : Return CLng(Math.Floor((b - a.Date).TotalSeconds)) - CLng(Math.Floor(a.TimeOfDay.TotalSeconds))
                    Case "millisecond" : Return CLng((b - a).TotalMilliseconds)
                    Case Else : Return CLng((b.Date - a.Date).TotalDays)
                End Select
            End Function

            Private Shared Function DatePart(ByVal p As String, ByVal d As DateTime) As Long
                Select Case Part(p)
                    Case "year" : Return d.Year
                    Case "quarter" : Return (d.Month + 2) \ 3
                    Case "month" : Return d.Month
                    Case "dayofyear" : Return d.DayOfYear
                    Case "week" : Return (d.DayOfYear + CInt(New DateTime(d.Year, 1, 1).DayOfWeek) - 1) \ 7 + 1
                    ' Sunday is always 1 here; in SQL Server the value moves with SET DATEFIRST.
                    Case "weekday" : Return CInt(d.DayOfWeek) + 1
                    Case "hour" : Return d.Hour
                    Case "minute" : Return d.Minute
                    Case "second" : Return d.Second
                    Case "millisecond" : Return d.Millisecond
                    Case Else : Return d.Day
                End Select
            End Function

            ' CONVERT(type[(n)], value[, style]): dates to text by style, text cut to n.
            Private Shared Function ConvertTo(ByVal type As String, ByVal value As Object, ByVal style As Integer) As Object
                If value Is Nothing OrElse TypeOf value Is DBNull Then Return DBNull.Value
                If type.StartsWith("DATE") Then Return ToDate(value).ToString(DateFormat, CultureInfo.InvariantCulture)
                ' A REAL such as 3.7 gives 4 here, because Convert rounds to the nearest integer
                ' and sends halves to the even one, while SQL Server's CONVERT to an integer type
                ' truncates 3.7 to 3.
                If type.Contains("INT") Then Return Convert.ToInt64(value, CultureInfo.InvariantCulture)
                ' Convert.ToBoolean accepts only "True" or "False" as text and throws on '1' or
                ' '0', which SQL Server converts to BIT without complaint.
                If type = "BIT" Then Return If(Convert.ToBoolean(value, CultureInfo.InvariantCulture), 1L, 0L)
                Dim text As String = Convert.ToString(value, CultureInfo.InvariantCulture)
                If style <> 0 AndAlso TypeOf value Is String AndAlso LooksLikeDate(text) Then
                    Dim formats As New Dictionary(Of Integer, String) From {{101, "MM/dd/yyyy"}, {103, "dd/MM/yyyy"}, {112, "yyyyMMdd"}, {120, "yyyy-MM-dd HH:mm:ss"}, {121, DateFormat}}
                    ' Only styles 101, 103, 112, 120 and 121 are known, and any other nonzero
                    ' style throws KeyNotFoundException here; SQL Server accepts many more styles.
                    text = ToDate(text).ToString(formats(style), CultureInfo.InvariantCulture)
                End If
                Dim size As Integer = If(type.Contains("("), CInt(Val(type.Substring(type.IndexOf("("c) + 1))), 30)
                Return If(text.Length > size, text.Substring(0, size), text)
            End Function
        End Class

    End Module

End Namespace
