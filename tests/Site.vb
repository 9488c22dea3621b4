' Test helper: lays out a site as the service is installed (<site>/bin holds the build, so the
' service finds <site>\web.config from its own exe path) and runs test code inside an AppDomain
' whose entry assembly is the service's Passwordstate.exe. The database is a new one, made from
' the schema by the SQL Server stand-in on first use.
' Sites run one at a time: Mono's test host crashed now and then while sites were made and unloaded
' side by side.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

Public NotInheritable Class Site
    Implements IDisposable

    Public Const Secret1 As String = "1-c24794d399b4a599c56b18741fad59bec90eea9add1d59095a1f9cbd460c2c3ac8e544c514416be6ba501dd11250d57778bb9449fc08f817a89aaa12aff1bd00"
    Public Const Secret2 As String = "2-13eba89aa83976a532c79586018df456fec2fb43e3d77778335a7286e1974855e833ab7da577e25f51a3af170983fc99f377f4e7ed1be6a8c5665c83728b19b3"
    Public Const Secret3 As String = "3-37bbc5027cab30d626d95aec4b2427152460e977b64f296b8e41d5aca87ebc288154a69254b1db5fbf824d00f434a051e8bec3197774774b2b7f8ffa26c4166e"
    Public Const Secret4 As String = "4-706e17851d274908383062b149585600b83cb4dc84feb1bbc5e44bb47593c5f69133eea5feb28aedfefee37d5955b573b6be5676896f8eedcb87e455bd576235"

    ' The keys that the shares above join into.
    Public Const EncryptionKeyHex As String = "5916f6b392985dff29fae4a8005815d3a05c49375954abbd042a4629de5fffe7"
    Public Const HMACKeyHex As String = "2a4f23c74c1b97cd5a767959a0eadb3463a5e4314ab1982690ca877b69487608"

    Public ReadOnly Folder As String
    Public ReadOnly Domain As AppDomain

    Public Sub New(Optional passiveNode As String = "false")
        Folder = IO.Path.Combine(IO.Path.GetTempPath(), "site" & Guid.NewGuid().ToString("N").Substring(0, 8)).ToLower()
        Dim bin As String = IO.Path.Combine(Folder, "bin")
        IO.Directory.CreateDirectory(bin)
        IO.Directory.CreateDirectory(IO.Path.Combine(Folder, "App_Data"))
        For Each file As String In IO.Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory)
            IO.File.Copy(file, IO.Path.Combine(bin, IO.Path.GetFileName(file)))
        Next
        ' The PowerShell stand-in finds its host in bin/pshost.
        Process.Start("ln", "-s " & IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "pshost") & " " & IO.Path.Combine(bin, "pshost")).WaitForExit()
        IO.File.WriteAllText(IO.Path.Combine(Folder, "web.config"),
            "<configuration><connectionStrings><add name=""PasswordstateConnectionString"" connectionString=""" & ConnectionString & """ /></connectionStrings>" &
            "<appSettings><add key=""PassiveNode"" value=""" & passiveNode & """ /><add key=""EnableADSync"" value=""true"" />" &
            "<add key=""Secret1"" value=""" & Secret1 & """ /><add key=""Secret2"" value=""" & Secret2 & """ /></appSettings></configuration>")
        Domain = AppDomain.CreateDomain(Folder, Nothing, New AppDomainSetup With {.ApplicationBase = bin})
        Domain.SetData("ConnectionString", ConnectionString)
        ' Under mono-service the entry assembly is the service's exe; running its Main here (which
        ' only prints a hint outside a service host) makes it so in this domain.
        Domain.ExecuteAssembly(IO.Path.Combine(bin, "Passwordstate.exe"))
        Run(AddressOf LoadSampleData)
    End Sub

    Private Shared Sub LoadSampleData()
        Sql(IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "sample-data.sql")))
    End Sub

    Public ReadOnly Property ConnectionString As String
        Get
            Return "Data Source=" & IO.Path.Combine(Folder, "App_Data", "passwordstate.db")
        End Get
    End Property

    ''' <summary>Runs a Shared Sub of the tests inside the site's domain.</summary>
    Public Sub Run(code As CrossAppDomainDelegate)
        Domain.DoCallBack(code)
    End Sub

    ''' <summary>
    ''' Runs SQL through the service's own OleDb classes (the stand-in), with '?' values in order;
    ''' returns the first column of the first row. Called from code running in the site's domain.
    ''' </summary>
    Public Shared Function Sql(text As String, ParamArray values() As Object) As Object
        Dim service As Reflection.Assembly = GetType(PasswordstateService.PasswordstateService).Assembly
        Dim connection As Object = Activator.CreateInstance(service.GetType("System.Data.OleDb.OleDbConnection"), "Provider=SQLOLEDB;" & AppDomain.CurrentDomain.GetData("ConnectionString"))
        connection.Open()
        Try
            Dim command As Object = Activator.CreateInstance(service.GetType("System.Data.OleDb.OleDbCommand"), text, connection)
            For i As Integer = 0 To values.Length - 1
                command.Parameters.AddWithValue("@p" & i, values(i))
            Next
            Return command.ExecuteScalar()
        Finally
            connection.Close()
        End Try
    End Function

    ''' <summary>Makes a service whose database settings are read as InitialiseService reads them.</summary>
    Public Shared Function Service() As PasswordstateService.PasswordstateService
        Dim started As New PasswordstateService.PasswordstateService()
        services.Add(started)
        started.InitialiseService()
        Return started
    End Function

    ''' <summary>
    ''' Starts the mail (kind "smtp") or syslog ("syslog") stand-in on a free loopback port, points
    ''' SystemSettings at it and returns where it writes: a folder of .eml files or a log file.
    ''' </summary>
    Public Function Receive(kind As String) As String
        Dim port As Integer = FreePort()
        Dim target As String = IO.Path.Combine(Folder, kind)
        Dim start As New ProcessStartInfo("dotnet", String.Join(" ", IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "receivers", "Receivers.dll"), kind, port, target)) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Dim receiver As Process = Process.Start(start)
        receivers.Add(receiver)
        receiver.StandardOutput.ReadLine()
        Domain.SetData("Port", port)
        Domain.SetData("PortColumn", If(kind = "smtp", "MailServerPort", "SyslogServerPort"))
        Run(AddressOf PointSettingsAtReceiver)
        Return target
    End Function

    Private ReadOnly receivers As New List(Of Process)

    ''' <summary>A message the mail stand-in wrote, with its base64 parts (the HTML body, an attachment) decoded after it.</summary>
    Public Shared Function MailText(file As String) As String
        Dim text As String = IO.File.ReadAllText(file)
        For Each block As Match In Regex.Matches(text, "(?m)^(?:[A-Za-z0-9+/=]+\r?\n)+")
            text &= System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(block.Value))
        Next
        Return text
    End Function

    ''' <summary>Calls one of the service's Private or Protected handlers, with Nothing for each argument.</summary>
    Public Shared Sub Tick(service As PasswordstateService.PasswordstateService, handler As String)
        Dim method As Reflection.MethodInfo = GetType(PasswordstateService.PasswordstateService).GetMethod(handler, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        method.Invoke(service, New Object(method.GetParameters().Length - 1) {})
    End Sub

    Public Shared Function FreePort() As Integer
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        listener.Stop()
        Return port
    End Function

    ''' <summary>
    ''' Starts the directory stand-in (stubs/directory.sh, the sample directory) on a free loopback
    ''' port in the site's folder and points the sample domain at it; returns its host:port.
    ''' </summary>
    Public Function Directory() As String
        Dim server As String = "127.0.0.1:" & FreePort()
        Dim folder As String = IO.Path.Combine(Me.Folder, "directory")
        Process.Start(New ProcessStartInfo("bash", String.Join(" ", IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "directory.sh"), folder, server.Split(":"c)(1))) With {.UseShellExecute = False}).WaitForExit()
        directoryProcess = Process.GetProcessById(CInt(IO.File.ReadAllText(IO.Path.Combine(folder, "slapd.pid"))))
        Domain.SetData("Directory", server)
        Run(AddressOf PointDomainAtDirectory)
        Return server
    End Function

    Private directoryProcess As Process

    Private Shared Sub PointDomainAtDirectory()
        Sql("UPDATE ADDomains SET FQDN = ?", AppDomain.CurrentDomain.GetData("Directory"))
        ' Tests against the directory start from the sample's enabled accounts and no queued mail.
        Sql("DELETE FROM UserAccounts WHERE Enabled = 0; DELETE FROM QueuedEmail")
    End Sub

    Private Shared ReadOnly services As New List(Of PasswordstateService.PasswordstateService)

    Private Shared Sub StopTimers()
        For Each service As PasswordstateService.PasswordstateService In services
            For Each field As Reflection.FieldInfo In service.GetType().GetFields(Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                Dim timer As Timers.Timer = TryCast(field.GetValue(service), Timers.Timer)
                If timer IsNot Nothing Then timer.Stop()
            Next
        Next
    End Sub

    Private Shared Sub PointSettingsAtReceiver()
        Sql("UPDATE SystemSettings SET " & CStr(AppDomain.CurrentDomain.GetData("PortColumn")) & " = ?", AppDomain.CurrentDomain.GetData("Port"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each receiver As Process In receivers
            receiver.Kill()
        Next
        If directoryProcess IsNot Nothing Then directoryProcess.Kill()
        ' The domain is not unloaded: Mono aborts the process when an unload meets the work that the
        ' service's timers and tasks still have queued in it.
        Run(AddressOf StopTimers)
    End Sub
End Class
