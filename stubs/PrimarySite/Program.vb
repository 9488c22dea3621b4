' Stand-in for the primary Passwordstate web site's API that a passive High Availability node calls
' (HATimer1, SiteURL in SystemSettings), on 127.0.0.1:<port>:
'   GET  api/highavailability/GetPrimaryStatus answers <string>True</string> (the site is up);
'   POST api/Auditing and api/QueuedEmail take one JSON object and store it as a row of that table
'   in the primary's database, through the SQL Server stand-in (stubs/OleDb); audit rows from the
'   passive node are marked HAInstance = 1.
' Usage: PrimarySite.exe <port> <connection string of the primary's database>
Module Program
    Sub Main(args As String())
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & args(0) & "/")
        listener.Start()
        Console.WriteLine("Primary site API listening on 127.0.0.1:" & args(0))
        Do
            Dim context As HttpListenerContext = listener.GetContext()
            Dim path As String = context.Request.HttpMethod & " " & context.Request.Url.AbsolutePath.ToLowerInvariant()
            Dim answer As String = ""
            Try
                If path = "GET /api/highavailability/getprimarystatus" Then
                    answer = "<?xml version=""1.0"" encoding=""utf-8""?><string>True</string>"
                ElseIf path = "POST /api/auditing" OrElse path = "POST /api/queuedemail" Then
                    Store(If(path.EndsWith("auditing"), "Auditing", "QueuedEmail"), New IO.StreamReader(context.Request.InputStream).ReadToEnd(), args(1))
                Else
                    context.Response.StatusCode = 404
                End If
            Catch ex As Exception
                context.Response.StatusCode = 500
                answer = ex.Message
            End Try
            Dim bytes As Byte() = Text.Encoding.UTF8.GetBytes(answer)
            context.Response.OutputStream.Write(bytes, 0, bytes.Length)
            context.Response.Close()
        Loop
    End Sub

    Sub Store(table As String, json As String, connectionString As String)
        Dim row As Dictionary(Of String, Object) = New Web.Script.Serialization.JavaScriptSerializer().Deserialize(Of Dictionary(Of String, Object))(json)
        If table = "Auditing" Then row("HAInstance") = True
        Using connection As New Data.OleDb.OleDbConnection("Provider=SQLOLEDB;" & connectionString)
            connection.Open()
            Dim command As New Data.OleDb.OleDbCommand("INSERT INTO [" & table & "] ([" & String.Join("], [", row.Keys) & "]) VALUES (" & String.Join(", ", row.Keys.Select(Function(key) "?")) & ")", connection)
            For Each pair As KeyValuePair(Of String, Object) In row
                command.Parameters.AddWithValue(pair.Key, Value(pair.Key, pair.Value))
            Next
            command.ExecuteNonQuery()
        End Using
    End Sub

    ' Audit fields come as text ("" for NULL, dates in the node's culture); a mail keeps its types:
    ' NULL as {} or null, and dates as UTC.
    Function Value(name As String, posted As Object) As Object
        If posted Is Nothing OrElse TypeOf posted Is Dictionary(Of String, Object) OrElse "".Equals(posted) Then Return DBNull.Value
        If TypeOf posted Is Date Then Return CDate(posted).ToLocalTime()
        If name.EndsWith("Date") AndAlso TypeOf posted Is String Then Return Date.Parse(CStr(posted))
        Return posted
    End Function
End Module
