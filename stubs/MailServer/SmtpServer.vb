' Small working replacement of the SMTP server that the error report (shared_Error.SendMail) sends its mail through.
' Listens on 127.0.0.1:<port>: EHLO, STARTTLS (certificate mailserver.pfx, for localhost and 127.0.0.1),
' AUTH LOGIN/PLAIN (any credentials: a sign-in stand-in), MAIL, RCPT, DATA, QUIT.
' Each message received is stored as a file <date>-<time>-<n>.eml in the folder given.
' Start: mono MailServer.exe <port> <folder>   (tests: SmtpServer.Start(port, folder) / SmtpServer.Stop())

Public Class SmtpServer
    Private Shared listener As TcpListener
    Private Shared folder As String
    Private Shared certificate As X509Certificate2
    Private Shared count As Integer

    Public Shared Sub Main(ByVal args() As String)
        If args.Length < 2 Then
            Console.WriteLine("usage: MailServer.exe <port> <folder>")
            Environment.Exit(1)
        End If
        Dim port = Start(CInt(args(0)), args(1))
        Console.WriteLine("Mail server on 127.0.0.1:" & port & ", storing messages in " & Path.GetFullPath(args(1)))
        Thread.Sleep(Timeout.Infinite)
    End Sub

    ''' <summary>
    ''' Starts listening on 127.0.0.1 (port 0: any free port) and returns the port.
    ''' </summary>
    Public Shared Function Start(ByVal port As Integer, ByVal messageFolder As String) As Integer
        folder = messageFolder
        Directory.CreateDirectory(folder)
        If certificate Is Nothing Then
            Using s = GetType(SmtpServer).Assembly.GetManifestResourceStream("mailserver.pfx")
                Dim ms As New MemoryStream
                s.CopyTo(ms)
                certificate = New X509Certificate2(ms.ToArray(), "mailserver")
            End Using
        End If
        listener = New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Dim l = listener
        Dim t As New Thread(Sub() AcceptLoop(l)) With {.IsBackground = True}
        t.Start()
        Return CType(listener.LocalEndpoint, IPEndPoint).Port
    End Function

    Public Shared Sub [Stop]()
        If listener IsNot Nothing Then listener.Stop()
        listener = Nothing
    End Sub

    Private Shared Sub AcceptLoop(ByVal l As TcpListener)
        Try
            Do
                Dim client = l.AcceptTcpClient()
                Dim t As New Thread(Sub() Serve(client)) With {.IsBackground = True}
                t.Start()
            Loop
        Catch ex As Exception
            ' the listener was stopped
        End Try
    End Sub

    Private Shared Sub Serve(ByVal client As TcpClient)
        Dim stream As Stream = client.GetStream()
        Dim authenticated As Boolean = False
        Dim sender As String = Nothing
        Dim recipients As New List(Of String)
        Try
            Reply(stream, "220 localhost ESMTP mail server replacement ready")
            Do
                Dim line = ReadLine(stream)
                If line Is Nothing Then Exit Do
                Dim parts = line.Split(" "c)
                Select Case parts(0).ToUpperInvariant()
                    Case "EHLO"
                        ' STARTTLS before the secure channel, AUTH on it (as public mail servers do).
                        If TypeOf stream Is SslStream Then
                            Reply(stream, "250-localhost" & vbCrLf & "250-AUTH LOGIN PLAIN" & vbCrLf & "250 8BITMIME")
                        Else
                            Reply(stream, "250-localhost" & vbCrLf & "250-STARTTLS" & vbCrLf & "250 8BITMIME")
                        End If
                    Case "STARTTLS"
                        Reply(stream, "220 2.0.0 Ready to start TLS")
                        Dim ssl As New SslStream(stream, False)
                        ssl.AuthenticateAsServer(certificate, False, SslProtocols.Tls Or SslProtocols.Tls11 Or SslProtocols.Tls12, False)
                        stream = ssl
                        authenticated = False
                        sender = Nothing
                        recipients.Clear()
                    Case "AUTH"
                        ' Any user name and password sign in; they only have to be sent.
                        Dim mech = If(parts.Length > 1, parts(1).ToUpperInvariant(), "")
                        If mech = "LOGIN" Then
                            If parts.Length < 3 Then Ask(stream, "334 VXNlcm5hbWU6")
                            Ask(stream, "334 UGFzc3dvcmQ6")
                        ElseIf mech = "PLAIN" Then
                            If parts.Length < 3 Then Ask(stream, "334 ")
                        Else
                            Reply(stream, "504 5.5.4 Unrecognized authentication type")
                            Continue Do
                        End If
                        authenticated = True
                        Reply(stream, "235 2.7.0 Authentication successful")
                    Case "MAIL"
                        If Not authenticated Then
                            Reply(stream, "530 5.7.0 Authentication required")
                        Else
                            sender = Address(line)
                            recipients.Clear()
                            Reply(stream, "250 2.1.0 OK")
                        End If
                    Case "RCPT"
                        If sender Is Nothing Then
                            Reply(stream, "503 5.5.1 MAIL first")
                        Else
                            recipients.Add(Address(line))
                            Reply(stream, "250 2.1.5 OK")
                        End If
                    Case "DATA"
                        If recipients.Count = 0 Then
                            Reply(stream, "503 5.5.1 RCPT first")
                        Else
                            Reply(stream, "354 End data with <CR><LF>.<CR><LF>")
                            ' The message is only written to the folder and is never relayed to
                            ' the recipients given with RCPT, unlike a real mail server.
                            Dim name = SaveMessage(stream)
                            sender = Nothing
                            recipients.Clear()
                            Reply(stream, "250 2.0.0 OK stored as " & name)
                        End If
                    Case "QUIT"
                        Reply(stream, "221 2.0.0 Bye")
                        Exit Do
                    ' HELO, RSET and NOOP also land here with 502, whereas a standard SMTP server
                    ' accepts them, so a client must open with EHLO and cannot reset a started
                    ' transaction.
                    Case Else
                        Reply(stream, "502 5.5.2 Command not implemented")
                End Select
            Loop
        Catch ex As Exception
            Console.WriteLine("Mail server: " & ex.Message)
        Finally
            stream.Close()
            client.Close()
        End Try
    End Sub

    ' Reads the message up to the line holding a single dot, undoes the dot-stuffing and stores it.
    Private Shared Function SaveMessage(ByVal stream As Stream) As String
        Dim data As New StringBuilder
        Do
            Dim line = ReadLine(stream)
            If line Is Nothing Then Throw New IOException("connection closed during DATA")
            If line = "." Then Exit Do
            If line.StartsWith(".") Then line = line.Substring(1)
            data.Append(line).Append(vbCrLf)
        Loop
        Dim name = Now.ToString("yyyyMMdd-HHmmss") & "-" & Interlocked.Increment(count).ToString("D4") & ".eml"
        File.WriteAllText(Path.Combine(folder, name), data.ToString(), New UTF8Encoding(False))
        Return name
    End Function

    ' The address between < and > of "MAIL FROM:<a@b>" / "RCPT TO:<a@b>".
    Private Shared Function Address(ByVal line As String) As String
        Dim a = line.IndexOf("<"c)
        Dim b = line.IndexOf(">"c)
        If a < 0 OrElse b < a Then Return line.Substring(line.IndexOf(":"c) + 1).Trim()
        Return line.Substring(a + 1, b - a - 1)
    End Function

    ' Sends a 334 challenge and reads the client's answer.
    Private Shared Sub Ask(ByVal stream As Stream, ByVal challenge As String)
        Reply(stream, challenge)
        Dim answer = ReadLine(stream)
        If answer Is Nothing Then Throw New IOException("connection closed during AUTH")
    End Sub

    Private Shared Sub Reply(ByVal stream As Stream, ByVal text As String)
        Dim bytes = Encoding.UTF8.GetBytes(text & vbCrLf)
        stream.Write(bytes, 0, bytes.Length)
        stream.Flush()
    End Sub

    ' One line without its CR LF, read byte by byte so nothing is buffered past STARTTLS; Nothing at the end.
    Private Shared Function ReadLine(ByVal stream As Stream) As String
        Dim ms As New MemoryStream
        Do
            Dim b = stream.ReadByte()
            If b < 0 Then
                If ms.Length = 0 Then Return Nothing
                Exit Do
            End If
            If b = 10 Then Exit Do
            ms.WriteByte(CByte(b))
        Loop
        Return Encoding.UTF8.GetString(ms.ToArray()).TrimEnd(ChrW(13))
    End Function
End Class
