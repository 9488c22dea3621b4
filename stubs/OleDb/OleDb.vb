' Stand-in for SQL Server as the service reaches it through System.Data.OleDb ("Provider=SQLOLEDB;"
' & the web.config connection string): Mono has no OleDb. These classes keep only the members the
' service calls and run each command's T-SQL on SQLite (System.Data.SQLite) after TSql.vb has
' translated it. The connection string's Data Source names the SQLite file; a missing file is
' created from Schema.sql beside the exe. '?' placeholders bind by position whatever the
' parameter's name; one whose value is Nothing is refused, as SQL Server's provider refuses it (a
' NULL is DBNull.Value). A command may hold several statements: they run one by
' one, DECLAREd @variables keep their values, and the first SELECT's rows are what the reader gives.

Namespace Global.System.Data.OleDb

    Public Class OleDbConnection
        Implements IDisposable

        Private ReadOnly path As String
        Friend Sqlite As SQLiteConnection

        Public Sub New(ByVal connectionString As String)
            Dim builder As New Common.DbConnectionStringBuilder() With {.ConnectionString = connectionString}
            path = CStr(builder("Data Source"))
        End Sub

        Public Sub Open()
            Sqlite = TSql.Open(path)
        End Sub

        Public Sub Close()
            If Sqlite IsNot Nothing Then Sqlite.Dispose()
            Sqlite = Nothing
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub
    End Class

    Public Class OleDbParameterCollection
        Friend ReadOnly Values As New List(Of Object)

        ' The name is ignored: SQLOLEDB binds '?' placeholders in the order the values are added.
        Public Sub AddWithValue(ByVal name As String, ByVal value As Object)
            Values.Add(value)
        End Sub
    End Class

    Public Class OleDbCommand
        Implements IDisposable

        Private ReadOnly sql As String
        Private ReadOnly connection As OleDbConnection
        Public ReadOnly Property Parameters As New OleDbParameterCollection
        ' Kept for the callers; SQLite waits on locks through the connection's busy timeout.
        Public Property CommandTimeout As Integer = 30

        Public Sub New(ByVal sql As String, ByVal connection As OleDbConnection)
            Me.sql = sql
            Me.connection = connection
        End Sub

        Public Function ExecuteReader() As OleDbDataReader
            Return CType(Run(True), OleDbDataReader)
        End Function

        Public Function ExecuteNonQuery() As Integer
            Return CInt(Run(False))
        End Function

        Public Function ExecuteScalar() As Object
            Using reader As OleDbDataReader = ExecuteReader()
                Return If(reader.Read(), reader(0), Nothing)
            End Using
        End Function

        ' Runs the statements in order. With wantRows the first SELECT's rows come back (none when
        ' there is no SELECT); otherwise the count of rows the statements changed.
        Private Function Run(ByVal wantRows As Boolean) As Object
            Dim vars As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            Dim types As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            Dim textColumns As HashSet(Of String) = TSql.ColumnsOfType(connection.Sqlite, "TEXT")
            Dim isText As Func(Of String, Boolean) = Function(name) If(name.StartsWith("@"), types.ContainsKey(name) AndAlso types(name).Contains("CHAR"), textColumns.Contains(name))
            Dim paramNo As Integer = 0
            Dim rows As OleDbDataReader = Nothing
            Dim changed As Integer = 0
            For Each st As List(Of String) In TSql.SplitStatements(TSql.Tokenize(sql))
                Dim first As String = st(0).ToUpperInvariant()
                If first = "DECLARE" Then
                    ' DECLARE @a TYPE[(n)] [= value] [, @b TYPE ...]
                    For Each part As List(Of String) In TSql.SplitTopLevel(st.GetRange(1, st.Count - 1), ",")
                        types(part(0)) = part(1).ToUpperInvariant()
                        Dim eq As Integer = part.IndexOf("=")
                        vars(part(0)) = If(eq < 0, Nothing, Evaluate(part.GetRange(eq + 1, part.Count - eq - 1), paramNo, vars, isText))
                    Next
                ElseIf first = "SET" AndAlso st(1).StartsWith("@") Then
                    vars(st(1)) = Evaluate(st.GetRange(3, st.Count - 3), paramNo, vars, isText)
                ElseIf first = "SET" Then
                    ' SET NOCOUNT ON/OFF and other session options have no SQLite counterpart.
                Else
                    Using cmd As SQLiteCommand = Bind(TSql.Translate(st, paramNo, isText), vars)
                        If wantRows AndAlso rows Is Nothing AndAlso (first = "SELECT" OrElse first = "WITH") Then
                            rows = New OleDbDataReader(cmd)
                        Else
                            changed += Math.Max(cmd.ExecuteNonQuery(), 0)
                        End If
                    End Using
                End If
            Next
            Return If(wantRows, If(rows, New OleDbDataReader(Nothing)), CObj(changed))
        End Function

        Private Function Evaluate(ByVal expr As List(Of String), ByRef paramNo As Integer, ByVal vars As Dictionary(Of String, Object), ByVal isText As Func(Of String, Boolean)) As Object
            Using cmd As SQLiteCommand = Bind("SELECT " & TSql.Translate(expr, paramNo, isText), vars)
                Return cmd.ExecuteScalar()
            End Using
        End Function

        ' Binds @_pN to the N-th added value and @name to the T-SQL variable of that name.
        Private Function Bind(ByVal text As String, ByVal vars As Dictionary(Of String, Object)) As SQLiteCommand
            Dim cmd As New SQLiteCommand(text, connection.Sqlite)
            For Each name As String In TSql.ParameterNames(text)
                Dim value As Object = If(name.StartsWith("@_p"), Parameters.Values(CInt(name.Substring(3)) - 1), vars(name))
                If value Is Nothing AndAlso name.StartsWith("@_p") Then Throw New InvalidOperationException("Parameter ?_" & name.Substring(3) & " has no default value.")
                cmd.Parameters.AddWithValue(name, TSql.ToSqlite(value))
            Next
            Return cmd
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ' The rows are read in full when the command runs, so no SQLite statement stays open: other
    ' connections, and this one, can write while the caller walks the rows.
    Public Class OleDbDataReader
        Implements IDisposable

        Private ReadOnly names As New List(Of String)
        Private ReadOnly data As New List(Of Object())
        Private row As Integer = -1

        Friend Sub New(ByVal cmd As SQLiteCommand)
            If cmd Is Nothing Then Return
            Using rows As SQLiteDataReader = cmd.ExecuteReader()
                Dim bits As HashSet(Of String) = TSql.ColumnsOfType(cmd.Connection, "BIT")
                For i As Integer = 0 To rows.FieldCount - 1
                    names.Add(rows.GetName(i))
                Next
                While rows.Read()
                    Dim values(rows.FieldCount - 1) As Object
                    For i As Integer = 0 To values.Length - 1
                        values(i) = rows.GetValue(i)
                        ' A computed date (GETDATE, DATEADD...) has no declared column type and
                        ' comes back as text in TSql's format; SQL Server would give a DateTime.
                        Dim text As String = TryCast(values(i), String)
                        If text IsNot Nothing AndAlso String.IsNullOrEmpty(rows.GetDataTypeName(i)) AndAlso TSql.LooksLikeDate(text) Then values(i) = TSql.ToDate(text)
                        ' A UNION's column is declared by one of its SELECTs only; SQL Server makes
                        ' it BIT when any SELECT gives a BIT there, and reads '' as 0.
                        If Not rows.IsDBNull(i) AndAlso (rows.GetDataTypeName(i) = "BIT" OrElse (String.IsNullOrEmpty(rows.GetDataTypeName(i)) AndAlso bits.Contains(names(i)))) Then
                            values(i) = If(rows.GetFieldAffinity(i) = TypeAffinity.Text, TSql.ToSqlite(rows.GetString(i)).Equals(1), Convert.ToDouble(rows.GetValue(i)) <> 0)
                        End If
                    Next
                    data.Add(values)
                End While
            End Using
        End Sub

        Public ReadOnly Property HasRows As Boolean
            Get
                Return data.Count > 0
            End Get
        End Property

        Public Function Read() As Boolean
            row += 1
            Return row < data.Count
        End Function

        Default Public ReadOnly Property Item(ByVal name As String) As Object
            Get
                Dim index As Integer = names.FindIndex(Function(n) String.Equals(n, name, StringComparison.OrdinalIgnoreCase))
                If index < 0 Then Throw New IndexOutOfRangeException(name)
                Return data(row)(index)
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As Object
            Get
                Return data(row)(index)
            End Get
        End Property

        Public Function GetString(ByVal index As Integer) As String
            Return CStr(data(row)(index))
        End Function

        Public Sub Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
