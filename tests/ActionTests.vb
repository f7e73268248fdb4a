Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports Xunit

''' <summary>
''' The action types, and which alerts run them.
''' </summary>
Public Class ActionTests

    <Fact>
    Public Sub ActionsRunOnlyForAlertsOfTheirLevelFromTheirTriggers()
        Dim Root As New AlertingRootComponent
        Dim Machine As New Machine
        Root.AddMachine(Machine)
        Dim Monitor As New TestMonitor
        Machine.AddMonitorAndAssignParent(Monitor)
        ' The Critical action is triggered by the machine, so alerts from the monitor below it
        ' should reach it only when their level is Critical.
        Dim Critical As New RecordingAction With {.AlertLevel = AlertState.Critical}
        Critical.AddTrigger(Machine)
        ' Untriggered has no trigger at all, so even a Critical alert from this machine must leave
        ' it untouched.
        Dim Untriggered As New RecordingAction With {.AlertLevel = AlertState.Critical}

        Monitor.Report(20)
        Assert.True(WaitUntil(Function() Monitor.AlertLevel = AlertState.Warning))
        Monitor.Report(5)
        ' The Warning raised by the report of 20 must not reach an action whose level is Critical.
        Assert.Empty(Critical.Executed)

        ' Raising the single threshold's level to Critical makes the same value of 20 give a
        ' Critical alert this time.
        Monitor.GetCurrentThresholds.Single.AlertLevel = AlertState.Critical
        Monitor.Report(20)
        Assert.True(WaitUntil(Function() Critical.Executed.Any))
        ' Each entry of Executed holds the arguments of one Execute call; the first, the subject,
        ' must be the monitor's name.
        Assert.Equal("Test Monitor", Critical.Executed.Single()(0))
        Assert.Empty(Untriggered.Executed)
    End Sub

    <Fact>
    Public Sub TheConsoleAlertPrintsSubjectAndMessage()
        Dim Output As String = CaptureConsole(Sub() Call New ConsoleAlert().Execute("Disk", "Low"))
        ' The subject and message lines must follow each other directly, separated by the
        ' platform's line break.
        Assert.Contains("Subject: Disk" & Environment.NewLine & "Message: Low", Output)
    End Sub

    ''' <summary>
    ''' Receives one mail on loopback and returns the commands and data that arrived, with the
    ''' credentials of an AUTH PLAIN or AUTH LOGIN decoded.
    ''' </summary>
    Private Shared Function ReceiveMail(Listener As TcpListener) As System.Threading.Tasks.Task(Of String)
        ' The server side runs on a pool task alongside the sending test thread; it returns its
        ' log once the client sends QUIT or closes the connection.
        Return System.Threading.Tasks.Task.Run(
            Function()
                Dim Received As New StringBuilder
                Using Client As TcpClient = Listener.AcceptTcpClient(), Stream As NetworkStream = Client.GetStream(),
                      Reader As New StreamReader(Stream, Encoding.ASCII), Writer As New StreamWriter(Stream, Encoding.ASCII) With {.AutoFlush = True, .NewLine = vbCrLf}
                    ' An SMTP client waits for this 220 greeting before it sends EHLO.
                    Writer.WriteLine("220 localhost ready")
                    Do
                        Dim Line As String = Reader.ReadLine()
                        If Line Is Nothing Then Exit Do
                        ' Commands are matched on their first word only and in any letter case;
                        ' their arguments stay in Line.
                        Dim Command As String = Line.Split(" "c)(0).ToUpperInvariant
                        Select Case Command
                            Case "EHLO"
                                Writer.WriteLine("250-localhost" & vbCrLf & "250 AUTH LOGIN PLAIN")
                            Case "AUTH"
                                Dim Parts As String() = Line.Split(" "c)
                                If Parts(1).ToUpperInvariant = "PLAIN" Then
                                    ' Each NUL between the fields of the decoded PLAIN response
                                    ' becomes a space, so the user name and password are logged
                                    ' space-separated after AUTH, as in the LOGIN branch.
                                    Received.AppendLine("AUTH " & Encoding.ASCII.GetString(Convert.FromBase64String(Parts(2))).Replace(ChrW(0), " "))
                                Else
                                    ' Each 334 reply makes the client send its next base64 line:
                                    ' the first is taken as the user name, the second as the
                                    ' password.
                                    Writer.WriteLine("334 VXNlcm5hbWU6")
                                    Dim User As String = Encoding.ASCII.GetString(Convert.FromBase64String(Reader.ReadLine()))
                                    Writer.WriteLine("334 UGFzc3dvcmQ6")
                                    Received.AppendLine(String.Format("AUTH {0} {1}", User, Encoding.ASCII.GetString(Convert.FromBase64String(Reader.ReadLine()))))
                                End If
                                ' Both branches end with 235, which the client takes as a
                                ' successful login.
                                Writer.WriteLine("235 accepted")
                            Case "DATA"
                                Writer.WriteLine("354 go ahead")
                                ' After 354, every line up to a lone dot is the message's headers
                                ' and body; they are logged, the closing dot is not.
                                Dim DataLine As String = Reader.ReadLine()
                                Do Until DataLine = "."
                                    Received.AppendLine(DataLine)
                                    DataLine = Reader.ReadLine()
                                Loop
                                Writer.WriteLine("250 queued")
                            Case "QUIT"
                                Writer.WriteLine("221 bye")
                                Exit Do
                            ' MAIL FROM, RCPT TO and any other command are logged verbatim and
                            ' accepted with 250, which is where the test finds the envelope
                            ' addresses.
                            Case Else
                                Received.AppendLine(Line)
                                Writer.WriteLine("250 ok")
                        End Select
                    Loop
                End Using
                Return Received.ToString
            End Function)
    End Function

    <Fact>
    Public Sub TheEmailAlertSendsTheMailWithItsCredentials()
        ' Port 0 lets the system choose a free port, which is read back from LocalEndpoint and
        ' given to the alert.
        Dim Listener As New TcpListener(IPAddress.Loopback, 0)
        Listener.Start()
        ' The receiving task must run alongside Execute, since the client waits for the server's
        ' greeting and replies.
        Dim Mail = ReceiveMail(Listener)
        Dim Alert As New SMTPAlert("alerter@example.test", "ops@example.test") With {
            .Host = "127.0.0.1", .Port = CType(Listener.LocalEndpoint, IPEndPoint).Port, .Username = "watch", .Password = "secret"}
        Alert.Execute("Disk", "Low")
        ' The wait is bounded so that a mail that never completes fails the test instead of
        ' hanging it; Result is read only after the wait has succeeded.
        Assert.True(Mail.Wait(TimeSpan.FromSeconds(15)))
        Listener.Stop()

        Assert.Contains("AUTH watch secret", Mail.Result)
        Assert.Contains("MAIL FROM:<alerter@example.test>", Mail.Result)
        Assert.Contains("RCPT TO:<ops@example.test>", Mail.Result)
        Assert.Contains("Subject: Disk", Mail.Result)
        ' The data must end with a blank line after the headers, the subject, a blank line and the
        ' message, each line ended by a line break.
        Assert.EndsWith(String.Join(Environment.NewLine, {"", "", "Disk", "", "Low", ""}), Mail.Result)
    End Sub

    <Fact>
    Public Sub TheEventLogActionWritesAnEntry()
        ' A fresh GUID in the message lets the newest entry be recognised as this run's.
        Dim Marker As String = Guid.NewGuid.ToString
        Dim Action As New EventLogAction With {.Name = "Application", .Source = "AlerterTests", .EntryType = EventLogEntryType.Warning}
        Action.Execute("Disk", Marker)
        ' The newest entry is the last in Entries; its message must be the subject and the message
        ' joined by a colon and a space.
        Dim Entry As EventLogEntry = New EventLog("Application").Entries.Cast(Of EventLogEntry).Last
        Assert.Equal("Disk: " & Marker, Entry.Message)
        Assert.Equal("AlerterTests", Entry.Source)
        Assert.Equal(EventLogEntryType.Warning, Entry.EntryType)

        ' The second action writes to a log other than Application with a source unique to this
        ' run and leaves EntryType unset; its entry must still carry the same message.
        Dim Other As New EventLogAction With {.Name = "Alerter Tests", .Source = "AlerterTests " & Marker}
        Other.Execute("Disk", Marker)
        Assert.Equal("Disk: " & Marker, New EventLog("Alerter Tests").Entries.Cast(Of EventLogEntry).Last.Message)
    End Sub

    <Fact>
    Public Sub TheSelfTestRunsTheActionOrNamesWhatIsUnconfigured()
        Dim Action As New RecordingAction
        ' The self test is expected to call Execute once with a fixed subject and message.
        Action.GenerateSelfTestTrigger()
        Assert.Equal({"Trigger Action Self Test", "Testing the trigger action"}, Action.Executed.Single)

        Dim Mail As New SMTPAlert
        ' All missing required properties are named in one message, comma-separated, Sender before
        ' Recipients.
        Assert.Equal("The following required properties are unconfigured: Sender, Recipients",
                     Assert.Throws(Of UnconfiguredException)(Sub() Mail.GenerateSelfTestTrigger()).Message)
        Mail.Sender = "alerter@example.test"
        Mail.Recipients = "ops@example.test"
        ' A user name without a password counts as an unconfigured Password; the next case checks
        ' the reverse, which must name Username.
        Mail.Username = "watch"
        Assert.Equal("The following required properties are unconfigured: Password",
                     Assert.Throws(Of UnconfiguredException)(Sub() Mail.GenerateSelfTestTrigger()).Message)
        Mail.Username = Nothing
        Mail.Password = "secret"
        Assert.EndsWith(": Username", Assert.Throws(Of UnconfiguredException)(Sub() Mail.GenerateSelfTestTrigger()).Message)
    End Sub

    <Fact>
    Public Sub DescriptionsPreferTheUsersThenTheGeneratedOne()
        ' Description falls back to a generated text, marked Unconfigured until sender and
        ' recipients are set and naming the recipients after; a description the user sets replaces
        ' both.
        Dim Mail As New SMTPAlert
        Assert.Equal("Email (Unconfigured)", Mail.Description)
        Mail.Sender = "alerter@example.test"
        Mail.Recipients = "ops@example.test"
        Assert.Equal("Email: ops@example.test", Mail.Description)
        Mail.Description = "Pager"
        Assert.Equal("Pager", Mail.Description)
    End Sub

End Class
