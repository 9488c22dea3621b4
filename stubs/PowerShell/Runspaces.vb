' Stand-in for the PowerShell hosting types that RunPowerShellScript uses: PowerShell's
' own assemblies are not in Mono. A pipeline's script goes to the console host beside the service
' (pshost/PsHost.dll, stubs/PowerShell/Host, run with the dotnet command), which runs it with the
' PowerShell SDK; each line the host writes comes back as one PSObject. A script that ends in a
' terminating error throws here with the host's message, as Invoke does.

Namespace Global.System.Management.Automation

    Public Class PSObject
        Private ReadOnly value As Object

        Public Sub New(ByVal value As Object)
            Me.value = value
        End Sub

        Public Overrides Function ToString() As String
            Return value.ToString()
        End Function
    End Class

End Namespace

Namespace Global.System.Management.Automation.Runspaces

    Public NotInheritable Class RunspaceFactory
        Public Shared Function CreateRunspace() As Runspace
            Return New Runspace()
        End Function
    End Class

    Public Class Runspace
        Implements IDisposable

        Public Sub Open()
        End Sub

        Public Sub Close()
        End Sub

        Public Function CreatePipeline() As Pipeline
            Return New Pipeline()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class CommandCollection
        Friend Script As String = ""
        Friend ReadOnly Names As New List(Of String)

        Public Sub AddScript(ByVal scriptContents As String)
            Script = scriptContents
        End Sub

        Public Sub Add(ByVal command As String)
            Names.Add(command)
        End Sub
    End Class

    Public Class Pipeline
        Implements IDisposable

        Public ReadOnly Property Commands As New CommandCollection

        Public Function Invoke() As Collection(Of PSObject)
            Dim host As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "pshost", "PsHost.dll")
            Dim start As New ProcessStartInfo("dotnet", """" & host & """ " & String.Join(" ", Commands.Names)) With {
                .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True, .RedirectStandardError = True}
            Dim output As New Collection(Of PSObject)
            Using process As Process = Process.Start(start)
                process.StandardInput.Write(Commands.Script)
                process.StandardInput.Close()
                Dim errorText = process.StandardError.ReadToEndAsync()
                Dim line As String = process.StandardOutput.ReadLine()
                While line IsNot Nothing
                    output.Add(New PSObject(line))
                    line = process.StandardOutput.ReadLine()
                End While
                process.WaitForExit()
                If process.ExitCode <> 0 Then Throw New Exception(errorText.Result.Trim())
            End Using
            Return output
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
