''' <summary>
''' Drives the service's outage handling by calling its private timerElapsed through reflection,
''' once per Tick, with the timer that the service's timers dictionary holds for the named entry. In
''' the restart test, the entry's path is a shell command that creates a marker file. The first tick
''' runs it and sets restartTried, and the second tick must not run it again. In the mail test,
''' SmtpListener takes the SMTP port from the program's config, answers each command with 250 until
''' DATA, and stores lines up to a lone "." as one mail. Three ticks with restart give two mails,
''' and two ticks without restart add one plain mail.
''' </summary>
Public Class OutageTests

    Private Function TimerOf(ByVal service As MonitorService, ByVal name As String) As Timers.Timer
        Return ServiceTimers(service).First(Function(timer) timer.Value.name = name).Key
    End Function

    ''' <summary>
    ''' Raises the entry's timer as often as given, as the elapsed timer does.
    ''' </summary>
    Private Sub Tick(ByVal service As MonitorService, ByVal name As String, ByVal times As Integer)
        For count As Integer = 1 To times
            CallService(service, "timerElapsed", TimerOf(service, name), EventArgs.Empty)
        Next
    End Sub

    <Fact>
    Public Sub RestartStartsTheProcessPathOnceAndSetsRestartTried()
        Dim marker As String = Path.Combine(Path.GetTempPath(), "montest-restarted")
        File.Delete(marker)
        Dim settings As DataSet = EmptySettings()
        Entry(settings, "montest-down", "touch " & marker)(ConfigManager.fieldRestartProcess) = True
        Dim explorer As Process = Process.Start(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "explorer"))
        Dim service As MonitorService = StartService(settings)
        Try
            Tick(service, "montest-down", 1)
            Assert.True(SpinWait.SpinUntil(Function() File.Exists(marker), 5000))
            Assert.True(ServiceTimers(service)(TimerOf(service, "montest-down")).restartTried)
            Assert.Contains("Der Prozess 'montest-down' wird neugestartet", EventMessages())

            File.Delete(marker)
            Tick(service, "montest-down", 1)
            Thread.Sleep(1000)
            Assert.False(File.Exists(marker))
        Finally
            CallService(service, "OnStop")
            explorer.Kill()
        End Try
    End Sub

    <Fact>
    Public Sub MailsFollowTheOutageWithAndWithoutRestart()
        Dim settings As DataSet = EmptySettings()
        For Each name As String In {"montest-restart", "montest-norestart"}
            Dim row As DataRow = Entry(settings, name, "true")
            row(ConfigManager.fieldMailNotification) = True
            row(ConfigManager.fieldRecipientMail) = "admin@localhost"
            row(ConfigManager.fieldRestartProcess) = (name = "montest-restart")
        Next
        Dim port As Integer = CType(ConfigurationManager.GetSection("system.net/mailSettings/smtp"), SmtpSection).Network.Port
        Using smtp As New SmtpListener(port)
            Dim service As MonitorService = StartService(settings)
            Try
                Tick(service, "montest-restart", 3)
                Assert.Equal(2, smtp.Mails.Count)
                Assert.Contains("To: admin@localhost", smtp.Mails(0))
                Assert.Contains("Es wird versucht, den Prozess neuzustarten.", smtp.Mails(0))
                Assert.Contains("Der Prozess 'montest-restart' konnte nicht neugestartet werden.", smtp.Mails(1))

                Tick(service, "montest-norestart", 2)
                Assert.Equal(3, smtp.Mails.Count)
                Assert.DoesNotContain("neuzustarten", smtp.Mails(2))
                Assert.DoesNotContain("konnte nicht", smtp.Mails(2))
            Finally
                CallService(service, "OnStop")
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' A small SMTP server on localhost that keeps the text of each mail it receives.
    ''' </summary>
    Private Class SmtpListener
        Implements IDisposable

        Public ReadOnly Mails As New List(Of String)
        Private ReadOnly listener As TcpListener

        Public Sub New(ByVal port As Integer)
            listener = New TcpListener(IPAddress.Loopback, port)
            listener.Start()
            Task.Run(AddressOf Serve)
        End Sub

        Private Sub Serve()
            Try
                Do
                    Using client As TcpClient = listener.AcceptTcpClient()
                        Dim reader As New StreamReader(client.GetStream())
                        Dim writer As New StreamWriter(client.GetStream()) With {.AutoFlush = True, .NewLine = vbCrLf}
                        Dim text As StringBuilder = Nothing
                        writer.WriteLine("220 localhost")
                        Dim line As String = reader.ReadLine()
                        Do Until IsNothing(line) OrElse (IsNothing(text) AndAlso line.StartsWith("QUIT"))
                            If IsNothing(text) Then
                                If line.StartsWith("DATA") Then text = New StringBuilder()
                                writer.WriteLine(If(IsNothing(text), "250 OK", "354 End with ."))
                            ElseIf line = "." Then
                                SyncLock Mails
                                    Mails.Add(text.ToString())
                                End SyncLock
                                text = Nothing
                                writer.WriteLine("250 OK")
                            Else
                                text.AppendLine(line)
                            End If
                            line = reader.ReadLine()
                        Loop
                        writer.WriteLine("221 Bye")
                    End Using
                Loop
            Catch ex As Exception
                ' Dispose stops the listener, and AcceptTcpClient throws.
            End Try
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            listener.Stop()
        End Sub
    End Class
End Class
