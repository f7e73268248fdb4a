Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports Microsoft.Win32
Imports Xunit

''' <summary>
''' Each monitor type, polling under a machine with the address localhost.
''' </summary>
Public Class MonitorTests

    ''' <summary>
    ''' The root triggers the recording action, so any alert raised below the root lands in
    ''' Action.Executed. A range of 5 to 6 lies inside the band of four to eight named by the test,
    ''' so the first poll must be Acceptable.
    ''' </summary>
    <Fact>
    Public Sub RandomIntegersStayInTheirRangeAndAlertOutsideFourToEight()
        Dim Root As New AlertingRootComponent
        Dim Machine As New Machine
        Root.AddMachine(Machine)
        Dim Action As New RecordingAction
        Action.AddTrigger(Root)
        Dim Monitor As New RandomIntegerMonitor With {.Minimum = 5, .Maximum = 6}
        Machine.AddMonitorAndAssignParent(Monitor)
        ' WaitUntil checks every 50 ms for up to 15 seconds. Value stays Nothing until the first
        ' poll finishes, so the range check must come after this wait.
        Assert.True(WaitUntil(Function() Monitor.Value IsNot Nothing))
        Assert.InRange(CInt(Monitor.Value), 5, 6)
        Assert.Equal(AlertState.Acceptable, Monitor.AlertLevel)

        ' With both bounds at 9, every later poll yields 9, which is above 8. The alert subject
        ' then carries the bounds as configured: "Random Integer (9 - 9)".
        Monitor.Minimum = 9
        Monitor.Maximum = 9
        ' Single() also shows that only one alert had been executed when it was checked, although
        ' polling goes on.
        Assert.True(WaitUntil(Function() Action.Executed.Any))
        Assert.Equal(9, Monitor.Value)
        Assert.Equal("Random Integer (9 - 9)", Action.Executed.Single()(0))
        ' Each test ends by disabling the machine it created. The tests run one at a time, because
        ' TestSupport turns off parallelisation for the assembly.
        Machine.Enabled = False
    End Sub

    ''' <summary>
    ''' The format string gives one decimal place, so a reading of 12.345 is shown as "12.3 %".
    ''' Under a culture with a decimal comma it is "12,3 %", which the pattern also allows.
    ''' </summary>
    <Fact>
    Public Sub PerformanceCountersGiveFormattedSinglesAndNeedCategoryAndName()
        Dim Monitor As PerformanceCounterMonitor = OnNewMachine(New PerformanceCounterMonitor With {
            .Category = "Processor", .Name = "% Processor Time", .Instance = "_Total", .ValuePresentationFormat = "{0:F1} %"})
        Assert.True(WaitUntil(Function() Monitor.Value IsNot Nothing))
        Assert.IsType(Of Single)(Monitor.Value)
        Assert.Matches("^\d+[.,]\d %$", Monitor.ValuePresentation)

        ' Category and Name are left out. The monitor then reports the missing required properties
        ' in ValuePresentation, in the order Category, Name. The wait is therefore on the
        ' presentation, not on Value. The level stays Acceptable, so missing configuration is not
        ' treated as a violation.
        Dim Unconfigured As PerformanceCounterMonitor = OnNewMachine(New PerformanceCounterMonitor With {.Instance = "_Total"})
        Assert.True(WaitUntil(Function() Unconfigured.ValuePresentation <> ""))
        Assert.Equal("The following required properties are unconfigured: Category, Name", Unconfigured.ValuePresentation)
        Assert.Equal(AlertState.Acceptable, Unconfigured.AlertLevel)
        ' Parent is the machine that OnNewMachine created for each monitor.
        Monitor.Parent.Enabled = False
        Unconfigured.Parent.Enabled = False
    End Sub

    <Fact>
    Public Sub RegistryIntegersArePolledAndTheKeySurvivesSaving()
        ' A GUID-named subkey keeps repeated runs apart. "Count" is a DWORD and "Text" a string,
        ' which gives the monitor one value of each kind.
        Dim Key As RegistryKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\AlerterTests\" & Guid.NewGuid.ToString)
        Key.SetValue("Count", 7, RegistryValueKind.DWord)
        Key.SetValue("Text", "seven", RegistryValueKind.String)
        Dim Monitor As New RegistryIntegerMonitor With {.Key = Key, .ValueName = "Count"}
        ' Naming a value that holds a string throws. The next assertion shows the rejected name is
        ' not kept.
        Assert.ThrowsAny(Of Exception)(Sub() Monitor.ValueName = "Text")
        Assert.Equal("Count", Monitor.ValueName)

        Dim Root As New AlertingRootComponent
        Dim Machine As New Machine
        Root.AddMachine(Machine)
        Machine.AddMonitorAndAssignParent(Monitor)
        ' The shared Equals(Object, Object) is used because Value is an Object. Only a boxed
        ' Integer 7 passes; a Long or a string "7" would not.
        Assert.True(WaitUntil(Function() Equals(Monitor.Value, 7)))
        Dim Stream As New IO.MemoryStream
        ' Serialise writes the whole tree from the root, including the monitor and its key. The
        ' machine is disabled only after it has been saved.
        Call New Configuration With {.RootComponent = Root}.Serialise(Stream)
        Machine.Enabled = False
        ' Serialise leaves the MemoryStream positioned at its end, so it must be rewound before
        ' Deserialise can read it.
        Stream.Position = 0
        ' Each Single throws unless the loaded tree has exactly one machine with exactly one
        ' monitor. DirectCast then requires that monitor to be the registry type.
        Dim Loaded = DirectCast(Configuration.Deserialise(Stream).RootComponent.GetCurrentMachines.Single.GetCurrentMonitors.Single, RegistryIntegerMonitor)
        ' RegistryKey.ToString gives the full key path, so this compares which key was restored,
        ' not object identity.
        Assert.Equal(Key.ToString, Loaded.Key.ToString)
        ' The restored monitor reaches 7 by polling on its own, without being added to a machine
        ' again.
        Assert.True(WaitUntil(Function() Equals(Loaded.Value, 7)))
        Loaded.Parent.Enabled = False
    End Sub

    <Fact>
    Public Sub EventLogMonitorsReportTheNewestRecentErrorAndAlertOnIt()
        ' Marker makes the entries from this run distinct from anything else in the shared
        ' Application log.
        Dim Marker As String = Guid.NewGuid.ToString
        Dim Root As New AlertingRootComponent
        Dim Machine As New Machine
        Root.AddMachine(Machine)
        Dim Action As New RecordingAction
        Action.AddTrigger(Root)
        Dim Monitor As New EventLogMonitor With {.Name = "Application"}
        Machine.AddMonitorAndAssignParent(Monitor)
        Monitor.PollInterval = TimeSpan.FromSeconds(1)
        ' The information entry is written after the error, so it is the newest entry in the log.
        ' The monitor is still expected to report the error text.
        EventLog.WriteEntry("AlerterTests", "Failure " & Marker, EventLogEntryType.Error)
        EventLog.WriteEntry("AlerterTests", "Information " & Marker, EventLogEntryType.Information)

        Assert.True(WaitUntil(Function() Equals(Monitor.Value, "Failure " & Marker)))
        Assert.True(WaitUntil(Function() Action.Executed.Any))
        ' The alert subject is the log name, and the message contains the entry text.
        Assert.Equal("Application", Action.Executed.Single()(0))
        Assert.Contains("Failure " & Marker, Action.Executed.Single()(1))
        Machine.Enabled = False
    End Sub

    <Fact>
    Public Sub EventLogMonitorsFilterByTypeAndMessageAndForgetOldEntries()
        Dim Marker As String = Guid.NewGuid.ToString
        ' Trace for marker M and pattern "disk (\d+) of M": by default the pattern is compared as
        ' plain text and ignoring case. That matches only the error entry "Disk (\d+) of M". The
        ' warning "Disk 1 of M" lacks the literal "(\d+)", and "Other M" matches nothing.
        Dim Monitor As EventLogMonitor = OnNewMachine(New EventLogMonitor With {.Name = "Application", .UseMessageFilter = True})
        Monitor.MessageFilter.Pattern = "disk (\d+) of " & Marker
        EventLog.WriteEntry("AlerterTests", "Disk 1 of " & Marker, EventLogEntryType.Warning)
        EventLog.WriteEntry("AlerterTests", "Disk (\d+) of " & Marker, EventLogEntryType.Error)
        EventLog.WriteEntry("AlerterTests", "Other " & Marker, EventLogEntryType.Error)
        Assert.True(WaitUntil(Function() Equals(Monitor.Value, "Disk (\d+) of " & Marker)))

        ' The type filter is turned off and regular expressions are turned on. "(\d+)" now needs
        ' digits, so the literal entry stops matching and the warning "Disk 1 of M" becomes the
        ' match.
        Monitor.UseTypeFilter = False
        Monitor.MessageFilter.UseRegularExpressions = True
        Assert.True(WaitUntil(Function() Equals(Monitor.Value, "Disk 1 of " & Marker)))

        ' Case sensitivity makes "disk" miss "Disk", so nothing matches. The monitor then reports
        ' an empty value, presented as "No Recent Entries".
        Monitor.MessageFilter.CaseSensitive = True
        Assert.True(WaitUntil(Function() Equals(Monitor.Value, "")))
        Assert.Equal("No Recent Entries", Monitor.ValuePresentation)

        Monitor.MessageFilter.CaseSensitive = False
        Assert.True(WaitUntil(Function() Equals(Monitor.Value, "Disk 1 of " & Marker)))
        ' The entries were written well over a second ago. With a one-second EntryTimeout they are
        ' forgotten, and the value goes back to empty.
        Monitor.EntryTimeout = TimeSpan.FromSeconds(1)
        Assert.True(WaitUntil(Function() Equals(Monitor.Value, "")))

        ' With regular expressions on, the setter refuses an unbalanced group with an
        ' ArgumentException, and reading Regex throws one too.
        Assert.ThrowsAny(Of ArgumentException)(Sub() Monitor.MessageFilter.Pattern = "disk (")
        Assert.ThrowsAny(Of ArgumentException)(Function() Monitor.MessageFilter.Regex)
        Monitor.Parent.Enabled = False
    End Sub

    ''' <summary>
    ''' A server on loopback that answers every connection's first read with the reply, five times
    ''' a second for four seconds.
    ''' </summary>
    Private Shared Function StartServer(Reply As String) As TcpListener
        ' Port 0 lets the system choose a free port; callers read it back from LocalEndpoint.
        Dim Listener As New TcpListener(IPAddress.Loopback, 0)
        Listener.Start()
        Dim Server As New System.Threading.Thread(
            Sub()
                ' Stopping the listener makes AcceptTcpClient throw, which ends the loop. The
                ' thread is a background thread, so it does not keep the process alive.
                Try
                    Do
                        ' Clients are served one after another on this single thread. The first
                        ' Read waits for the client's script (at most 256 bytes) but ignores what
                        ' it contains.
                        Using Client As TcpClient = Listener.AcceptTcpClient(), Stream As NetworkStream = Client.GetStream()
                            Dim Buffer(255) As Byte
                            Stream.Read(Buffer, 0, Buffer.Length)
                            Dim Bytes As Byte() = Encoding.ASCII.GetBytes(Reply)
                            ' Twenty writes 200 ms apart keep data arriving for four seconds,
                            ' which outlasts the one-second timeout of ResponsivenessMonitor.
                            For Count As Integer = 1 To 20
                                Stream.Write(Bytes, 0, Bytes.Length)
                                System.Threading.Thread.Sleep(200)
                            Next
                        End Using
                    Loop
                Catch Ex As Exception
                    ' The listener was stopped.
                End Try
            End Sub) With {.IsBackground = True}
        Server.Start()
        Return Listener
    End Function

    ''' <summary>
    ''' A server on loopback that takes one connection, reads the script and answers with the reply,
    ''' then tells whether the client closed the connection within five seconds.
    ''' </summary>
    Private Shared Function ServeOnce(Listener As TcpListener, Reply As String) As System.Threading.Tasks.Task(Of Boolean)
        ' Task.Run lets the blocking accept wait on the thread pool while the test builds the
        ' monitor. Reading Result later blocks until the outcome is known.
        Return System.Threading.Tasks.Task.Run(
            Function()
                Using Client As TcpClient = Listener.AcceptTcpClient(), Stream As NetworkStream = Client.GetStream()
                    Dim Buffer(255) As Byte
                    Stream.Read(Buffer, 0, Buffer.Length)
                    ' Reply.Length works as a byte count because ASCII encodes each character as
                    ' one byte.
                    Stream.Write(Encoding.ASCII.GetBytes(Reply), 0, Reply.Length)
                    ' A Read that returns 0 means the client closed its side. The timeout turns a
                    ' client that stays connected into an IOException, which is reported as False.
                    Stream.ReadTimeout = 5000
                    Try
                        Return Stream.Read(Buffer, 0, Buffer.Length) = 0
                    Catch Ex As IO.IOException
                        Return False
                    End Try
                End Using
            End Function)
    End Function

    ''' <summary>
    ''' The monitor sends "PING" and a CRLF, expects "PONG" and gives up after one second.
    ''' OnNewMachine then makes it poll every second.
    ''' </summary>
    Private Shared Function ResponsivenessMonitor(Port As Integer) As ServiceResponsiveMonitor
        Dim Monitor As New ServiceResponsiveMonitor With {.Port = Port, .Script = "PING" & vbCrLf, .UseExpectedResponse = True, .ConnectionTimeout = TimeSpan.FromSeconds(1)}
        Monitor.ExpectedResponse.Pattern = "PONG"
        Return OnNewMachine(Monitor)
    End Function

    <Fact>
    Public Sub ServiceResponsivenessIsTheTimeToTheExpectedReply()
        Dim Listener As New TcpListener(IPAddress.Loopback, 0)
        Listener.Start()
        Dim Closed = ServeOnce(Listener, "PONG" & vbCrLf)
        Dim Monitor As ServiceResponsiveMonitor = ResponsivenessMonitor(CType(Listener.LocalEndpoint, IPEndPoint).Port)
        Assert.True(WaitUntil(Function() Monitor.Value IsNot Nothing))
        Assert.IsType(Of TimeSpan)(Monitor.Value)
        ' The response time is shown in ms or s, with an optional fraction, such as "12 ms" or
        ' "1.5 s".
        Assert.Matches("^\d+(\.\d+)? (ms|s)$", Monitor.ValuePresentation)
        ' True means the monitor closed the connection within five seconds of receiving the
        ' expected reply.
        Assert.True(Closed.Result)
        Monitor.Parent.Enabled = False
        Listener.Stop()
    End Sub

    <Fact>
    Public Sub ServiceResponsivenessReportsAClosedPortAndAWrongReplyAsErrors()
        ' Starting and then stopping a listener yields a port with nothing listening, so the
        ' connection attempt is refused.
        Dim Closed As New TcpListener(IPAddress.Loopback, 0)
        Closed.Start()
        Dim ClosedPort As Integer = CType(Closed.LocalEndpoint, IPEndPoint).Port
        Closed.Stop()
        Dim Refused As ServiceResponsiveMonitor = ResponsivenessMonitor(ClosedPort)
        Assert.True(WaitUntil(Function() Refused.ValuePresentation <> ""))
        Assert.Contains("refused", Refused.ValuePresentation)

        ' The BUSY server never sends "PONG", so the timeout expires with data received. The
        ' presentation quotes that data, and Value stays Nothing because no response time was
        ' measured.
        Dim Listener As TcpListener = StartServer("BUSY" & vbCrLf)
        Dim Busy As ServiceResponsiveMonitor = ResponsivenessMonitor(CType(Listener.LocalEndpoint, IPEndPoint).Port)
        Assert.True(WaitUntil(Function() Busy.ValuePresentation <> ""))
        Assert.StartsWith("Timed out waiting for expected response; received:" & Environment.NewLine & "BUSY", Busy.ValuePresentation)
        Assert.Null(Busy.Value)
        Refused.Parent.Enabled = False
        Busy.Parent.Enabled = False
        Listener.Stop()
    End Sub

End Class
