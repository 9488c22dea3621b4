' Console host of the PowerShell stand-in (stubs/PowerShell/Runspaces.vb): reads a script from
' standard input, runs it with the PowerShell SDK, pipes its output through the commands named on
' the command line (such as Out-String), and writes each output object's text to standard output.
' A terminating error goes to standard error with exit code 1.

Module Program
    Function Main(args As String()) As Integer
        Dim script As String = Console.In.ReadToEnd()
        Try
            Using ps As PowerShell = PowerShell.Create()
                ps.AddScript(script)
                For Each command As String In args
                    ps.AddCommand(command)
                Next
                For Each result As PSObject In ps.Invoke()
                    Console.WriteLine(result)
                Next
            End Using
            Return 0
        Catch ex As Exception
            Console.Error.WriteLine(ex.Message)
            Return 1
        End Try
    End Function
End Module
