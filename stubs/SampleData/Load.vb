' Start helper (stubs/start.sh): runs a SQL file through the SQL Server stand-in, which makes the
' database from Schema.sql first when it does not exist yet. Usage: SampleData.exe <connection
' string> <file.sql>
Module Load
    Sub Main(args As String())
        Using connection As New System.Data.OleDb.OleDbConnection("Provider=SQLOLEDB;" & args(0))
            connection.Open()
            Dim command As New System.Data.OleDb.OleDbCommand(IO.File.ReadAllText(args(1)), connection)
            command.ExecuteNonQuery()
        End Using
    End Sub
End Module
