' Stand-in for the mail server and the syslog server that the service sends to (SystemSettings
' MailServer/MailServerPort and SyslogServer/Port), for runs and tests on loopback.
'   Receivers smtp <port> <folder> : SMTP receiver on 127.0.0.1:<port>. Each message is written to
'     <folder> as <yyyyMMdd-HHmmss-fff>-<counter>.eml (sorting by name = arrival order): an
'     X-Envelope-From line, one X-Envelope-To line per recipient, then the message as received
'     (dot-unstuffed). AUTH LOGIN/PLAIN is accepted without checking; STARTTLS gets 454.
'   Receivers syslog <port> <file> : UDP receiver on 127.0.0.1:<port>; each datagram's text is
'     appended to <file> as one line.
Module Program
    Dim Latin1 As Encoding = Encoding.Latin1
    Dim Counter As Integer = 0
    Dim Folder As String

    Function Main(args As String()) As Integer
        If args.Length <> 3 OrElse (args(0) <> "smtp" AndAlso args(0) <> "syslog") Then
            Console.Error.WriteLine("Usage: Receivers smtp <port> <folder> | Receivers syslog <port> <file>")
            Return 2
        End If
        Dim port As Integer = CInt(args(1))
        If args(0) = "smtp" Then
            Folder = args(2)
            Directory.CreateDirectory(Folder)
            Dim listener As New TcpListener(IPAddress.Loopback, port)
            listener.Start()
            Console.WriteLine("SMTP receiver listening on 127.0.0.1:" & port)
            Do
                Dim client As TcpClient = listener.AcceptTcpClient()
                Task.Run(Sub() Serve(client))
            Loop
        Else
            Dim udp As New UdpClient(New IPEndPoint(IPAddress.Loopback, port))
            Console.WriteLine("Syslog receiver listening on 127.0.0.1:" & port)
            Dim from As IPEndPoint = Nothing
            Do
                ' Each datagram's text is kept as received, with its priority prefix and header
                ' unparsed; only CR or LF inside it become spaces, so one datagram is always one
                ' line of the file.
                Dim text As String = Latin1.GetString(udp.Receive(from)).TrimEnd(ControlChars.Cr, ControlChars.Lf)
                File.AppendAllText(args(2), text.Replace(vbCr, " ").Replace(vbLf, " ") & vbLf, Latin1)
            Loop
        End If
    End Function

    ' One SMTP session. Commands are read as Latin-1 so the message bytes are kept as sent.
    Sub Serve(client As TcpClient)
        Try
            Using client
                Dim stream As NetworkStream = client.GetStream()
                Dim reader As New StreamReader(stream, Latin1)
                Dim writer As New StreamWriter(stream, Latin1) With {.NewLine = vbCrLf, .AutoFlush = True}
                Dim sender As String = Nothing
                Dim recipients As New List(Of String)
                writer.WriteLine("220 localhost SMTP stand-in ready")
                Do
                    Dim line As String = reader.ReadLine()
                    If line Is Nothing Then Exit Do
                    Dim verb As String = line.Split(" "c)(0).ToUpperInvariant()
                    Select Case verb
                        Case "EHLO"
                            sender = Nothing : recipients.Clear()
                            ' The EHLO reply advertises AUTH and nothing else, none of the other
                            ' extensions a mail server usually lists.
                            writer.WriteLine("250-localhost")
                            writer.WriteLine("250 AUTH LOGIN PLAIN")
                        Case "HELO"
                            sender = Nothing : recipients.Clear()
                            writer.WriteLine("250 localhost")
                        Case "AUTH"
                            Dim parts As String() = line.Split(" "c)
                            Dim mechanism As String = If(parts.Length > 1, parts(1).ToUpperInvariant(), "")
                            If mechanism = "LOGIN" Then
                                ' User name (unless sent with the command), then password.
                                If parts.Length < 3 Then writer.WriteLine("334 VXNlcm5hbWU6") : reader.ReadLine()
                                writer.WriteLine("334 UGFzc3dvcmQ6") : reader.ReadLine()
                                writer.WriteLine("235 2.7.0 Authentication successful")
                            ElseIf mechanism = "PLAIN" Then
                                If parts.Length < 3 Then writer.WriteLine("334 ") : reader.ReadLine()
                                writer.WriteLine("235 2.7.0 Authentication successful")
                            Else
                                writer.WriteLine("504 5.5.4 Unrecognized authentication type")
                            End If
                        Case "MAIL"
                            sender = Address(line) : recipients.Clear()
                            writer.WriteLine("250 2.1.0 OK")
                        Case "RCPT"
                            If sender Is Nothing Then
                                writer.WriteLine("503 5.5.1 MAIL first")
                            Else
                                recipients.Add(Address(line))
                                writer.WriteLine("250 2.1.5 OK")
                            End If
                        Case "DATA"
                            If recipients.Count = 0 Then
                                writer.WriteLine("503 5.5.1 RCPT first")
                            Else
                                writer.WriteLine("354 End data with <CR><LF>.<CR><LF>")
                                Dim message As New StringBuilder()
                                message.Append("X-Envelope-From: ").Append(sender).Append(vbCrLf)
                                For Each recipient As String In recipients
                                    message.Append("X-Envelope-To: ").Append(recipient).Append(vbCrLf)
                                Next
                                Do
                                    Dim dataLine As String = reader.ReadLine()
                                    If dataLine Is Nothing Then Return
                                    If dataLine = "." Then Exit Do
                                    If dataLine.StartsWith(".") Then dataLine = dataLine.Substring(1)
                                    message.Append(dataLine).Append(vbCrLf)
                                Loop
                                Save(message.ToString())
                                sender = Nothing : recipients.Clear()
                                writer.WriteLine("250 2.0.0 OK queued")
                            End If
                        Case "RSET"
                            sender = Nothing : recipients.Clear()
                            writer.WriteLine("250 2.0.0 OK")
                        Case "NOOP"
                            writer.WriteLine("250 2.0.0 OK")
                        Case "STARTTLS"
                            writer.WriteLine("454 4.7.0 TLS not available")
                        Case "QUIT"
                            writer.WriteLine("221 2.0.0 Bye")
                            Exit Do
                        Case Else
                            writer.WriteLine("502 5.5.2 Command not recognized")
                    End Select
                Loop
            End Using
        Catch ex As Exception
            Console.Error.WriteLine("SMTP session ended: " & ex.Message)
        End Try
    End Sub

    ' The address in "MAIL FROM:<a@b> ..." or "RCPT TO:<a@b>"; the text after the colon if no brackets.
    Function Address(line As String) As String
        Dim open As Integer = line.IndexOf("<"c)
        Dim close As Integer = line.IndexOf(">"c, open + 1)
        If open >= 0 AndAlso close > open Then Return line.Substring(open + 1, close - open - 1)
        Return line.Substring(line.IndexOf(":"c) + 1).Trim().Split(" "c)(0)
    End Function

    ' Written under a temporary name first, so a reader of the folder never sees half a message.
    Sub Save(text As String)
        Dim name As String = DateTime.Now.ToString("yyyyMMdd-HHmmss-fff") & "-" & Threading.Interlocked.Increment(Counter).ToString("D6")
        Dim path As String = IO.Path.Combine(Folder, name)
        File.WriteAllText(path & ".tmp", text, Latin1)
        File.Move(path & ".tmp", path & ".eml")
    End Sub
End Module
