Imports System.IO
Imports Xunit

''' <summary>
''' The built program, run as a separate process on a configuration directory.
''' </summary>
Public Class StartTests

    ''' <summary>
    ''' A copy of the program in a directory of its own, so that only the configuration directory
    ''' can supply a plug-in.
    ''' </summary>
    Private Shared Function CopyOfProgram() As String
        ' CodeBase is a file URI; LocalPath turns it into a path, whose directory holds the built
        ' program.
        Dim Source As String = Path.GetDirectoryName(New Uri(GetType(AlertingAgent).Assembly.CodeBase).LocalPath)
        Dim Target As DirectoryInfo = NewDirectory()
        ' Only these three files are copied, so the plug-in assembly beside the tests cannot be
        ' found in the program's directory.
        For Each FileName In {"PriraToApplicationsAlerter.exe", "log4net.dll", "Stubs.dll"}
            File.Copy(Path.Combine(Source, FileName), Path.Combine(Target.FullName, FileName))
        Next
        Return Path.Combine(Target.FullName, "PriraToApplicationsAlerter.exe")
    End Function

    ''' <summary>
    ''' Runs the program until it prints an alert or ends, and returns its exit code (Nothing while
    ''' it ran) and output.
    ''' </summary>
    Private Shared Function RunProgram(ConfigurationDirectory As DirectoryInfo, WorkingDirectory As DirectoryInfo, ByRef Output As String) As Integer?
        ' Mono runs the copy with the configuration directory as its only argument, quoted so that
        ' paths with spaces survive.
        Dim Info As New ProcessStartInfo("mono", String.Format("""{0}"" ""{1}""", CopyOfProgram(), ConfigurationDirectory.FullName)) With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True, .WorkingDirectory = WorkingDirectory.FullName}
        Dim Printed As New Text.StringBuilder
        Using Program As Process = Process.Start(Info)
            ' Output and error lines arrive on other threads, so appending locks the builder. The
            ' Nothing Data that ends each stream adds an empty line.
            Dim Append As DataReceivedEventHandler = Sub(Sender, Line)
                                                         SyncLock Printed
                                                             Printed.AppendLine(Line.Data)
                                                         End SyncLock
                                                     End Sub
            AddHandler Program.OutputDataReceived, Append
            AddHandler Program.ErrorDataReceived, Append
            Program.BeginOutputReadLine()
            Program.BeginErrorReadLine()
            ' Waits up to 30 seconds, until the process ends or prints "Message:", which marks a
            ' printed alert. The result is ignored because both outcomes are handled below.
            WaitUntil(Function()
                          SyncLock Printed
                              Return Program.HasExited OrElse Printed.ToString.Contains("Message:")
                          End SyncLock
                      End Function, 30)
            Dim ExitCode As Integer? = Nothing
            ' An ended process gets WaitForExit so the asynchronous readers finish. A process
            ' still running is killed, and its exit code is left as Nothing.
            If Program.HasExited Then
                Program.WaitForExit()
                ExitCode = Program.ExitCode
            Else
                Program.Kill()
                Program.WaitForExit()
            End If
            SyncLock Printed : Output = Printed.ToString : End SyncLock
            Return ExitCode
        End Using
    End Function

    ''' <summary>
    ''' Writes Config.xml for one machine holding the monitor, with a ConsoleAlert triggered by the
    ''' root, then stops the monitor in this process.
    ''' </summary>
    Private Shared Sub WriteConfiguration(Directory As DirectoryInfo, Monitor As RandomIntegerMonitor)
        ' 20 lies above 8, like 9 in MonitorTests, so the program's first poll raises the alert
        ' that RunProgram waits for.
        Monitor.Minimum = 20
        Monitor.Maximum = 20
        Dim Root As New AlertingRootComponent
        Dim Machine As New Machine
        Root.AddMachine(Machine)
        Machine.AddMonitorAndAssignParent(Monitor)
        Dim Alert As New ConsoleAlert
        Alert.AddTrigger(Root)
        Dim Config As New Configuration With {.RootComponent = Root}
        Config.Actions.Add(Alert)
        Using Stream As New FileStream(Path.Combine(Directory.FullName, "Config.xml"), FileMode.Create)
            Config.Serialise(Stream)
        End Using
        ' Disabling comes after serialising, so the saved file holds the machine as it was while
        ' enabled.
        Machine.Enabled = False
    End Sub

    <Fact>
    Public Sub TheProgramRaisesAlertsAndStoresTheirHistory()
        Dim ConfigurationDirectory As DirectoryInfo = NewDirectory()
        Dim Monitor As New RandomIntegerMonitor
        WriteConfiguration(ConfigurationDirectory, Monitor)

        Dim Output As String = Nothing
        ' Nothing means the program was still running when the alert appeared, so it was killed,
        ' not ended.
        Assert.Null(RunProgram(ConfigurationDirectory, ConfigurationDirectory, Output))
        Assert.Contains("Subject: Random Integer (20 - 20)", Output)

        ' Pointing this process at the same directory lets MonitorHistory read the database the
        ' separate program wrote for the serialised monitor.
        AlertingAgent.ConfigurationDirectory = ConfigurationDirectory
        Dim Stored = New MonitorHistory(Monitor).GetCurrentHistory
        Assert.Contains(Stored, Function(e) e.Type = MonitorHistoryEvent.EventType.ValueChange AndAlso CInt(e.Value) = 20)
        Assert.Contains(Stored, Function(e) e.Type = MonitorHistoryEvent.EventType.AlertRaised AndAlso e.AlertLevel = AlertState.Warning)
    End Sub

    <Fact>
    Public Sub WithoutConfigurationTheProgramEndsWithAnError()
        Dim ConfigurationDirectory As DirectoryInfo = NewDirectory()
        Dim Output As String = Nothing
        ' Value throws if the program had to be killed, so this also checks that it ended on its
        ' own with a non-zero code.
        Dim ExitCode As Integer? = RunProgram(ConfigurationDirectory, ConfigurationDirectory, Output)
        Assert.NotEqual(0, ExitCode.Value)
        Assert.Contains("Configuration file not found: " & Path.Combine(ConfigurationDirectory.FullName, "Config.xml"), Output)
    End Sub

    <Fact>
    Public Sub AMonitorTypeFromTheConfigurationDirectoryLoadsAndPolls()
        Dim ConfigurationDirectory As DirectoryInfo = NewDirectory()
        ' The plug-in is copied only into the configuration directory. The working directory is a
        ' separate empty one, so the program must load the monitor type from the configuration
        ' directory.
        WriteConfiguration(ConfigurationDirectory, New Plugin.PluginMonitor)
        Dim Plugin As String = New Uri(GetType(Plugin.PluginMonitor).Assembly.CodeBase).LocalPath
        File.Copy(Plugin, Path.Combine(ConfigurationDirectory.FullName, Path.GetFileName(Plugin)))

        Dim Output As String = Nothing
        Assert.Null(RunProgram(ConfigurationDirectory, NewDirectory(), Output))
        Assert.Contains("Subject: Random Integer (20 - 20)", Output)
    End Sub

End Class
