Imports System.IO
Imports System.ServiceProcess
Imports Xunit

''' <summary>
''' The jobs that go through the Service Control Manager, run against the cron service.
''' </summary>
Public Class ServiceTests
    Implements IDisposable

    ''' <summary>
    ''' This is the display name the service reports for the code "cron". The tests expect it to be
    ''' read from the service and written back into monitors and actions.
    ''' </summary>
    Private Const CronDisplayName As String = "Regular background program processing daemon"

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test starts with cron running; exit code
    ''' 0 means the start succeeded.
    ''' </summary>
    Public Sub New()
        Assert.Equal(0, RunCommand("service", "cron start"))
    End Sub

    ''' <summary>
    ''' Runs after each test. It clears the AlerterService that one test sets and starts cron again,
    ''' because some tests stop it. The exit code is ignored here.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        AlertingAgent.AlerterService = Nothing
        RunCommand("service", "cron start")
    End Sub

    ''' <summary>
    ''' A changed process id after an action shows that cron was really restarted.
    ''' </summary>
    Private Shared Function CronProcessId() As String
        Return File.ReadAllText("/var/run/crond.pid").Trim
    End Function

    <Fact>
    Public Sub TheServiceStatusMonitorFollowsTheServiceAndAlertsWhenItStops()
        Dim Monitor As ServiceActiveMonitor = OnNewMachine(New ServiceActiveMonitor)
        Dim Action As New RecordingAction
        Action.AddTrigger(Monitor)
        Monitor.ServiceCode = "cron"
        Assert.True(WaitUntil(Function() Equals(Monitor.Value, True)))
        Assert.True(WaitUntil(Function() Monitor.ServiceName = CronDisplayName))
        Assert.Equal(CronDisplayName, Monitor.Description)

        ' When cron is stopped, the value drops to False, which is judged a Warning. The action is
        ' triggered directly by the monitor, so it receives that alert.
        Assert.Equal(0, RunCommand("service", "cron stop"))
        Assert.True(WaitUntil(Function() Equals(Monitor.Value, False)))
        Assert.True(WaitUntil(Function() Action.Executed.Any))
        Assert.Equal(AlertState.Warning, Monitor.AlertLevel)
        Assert.Equal("Stopped", Monitor.ValuePresentation)
        Monitor.Parent.Enabled = False

        ' An unknown service code is reported in the presentation text, not thrown.
        Dim Unknown As ServiceActiveMonitor = OnNewMachine(New ServiceActiveMonitor)
        Unknown.ServiceCode = "no-such-service"
        Assert.True(WaitUntil(Function() Unknown.ValuePresentation.Contains("was not found")))
        Unknown.Parent.Enabled = False
    End Sub

    <Fact>
    Public Sub RestartServiceRestartsTheServiceAndWritesBackItsNames()
        Dim Before As String = CronProcessId()
        Dim Action As New RestartService With {.ServiceCode = "cron"}
        Action.Execute("Subject", "Message")
        Assert.NotEqual(Before, CronProcessId())
        Assert.Equal(CronDisplayName, Action.ServiceName)

        Before = CronProcessId()
        Dim ByName As New RestartService With {.ServiceName = CronDisplayName}
        ' GenerateSelfTestTrigger also restarts the service, which here is chosen by display name,
        ' and fills in ServiceCode.
        ByName.GenerateSelfTestTrigger()
        Assert.NotEqual(Before, CronProcessId())
        Assert.Equal("cron", ByName.ServiceCode)
    End Sub

    <Fact>
    Public Sub ActionsAreSuppressedWhileTheAlerterServiceRuns()
        Dim Action As New RecordingAction
        ' While the service named as AlerterService is running, GenerateActivity is False and
        ' Execute records nothing. Once it stops, the action runs.
        AlertingAgent.AlerterService = New ServiceController With {.ServiceName = "cron"}
        Assert.False(AlertingAgent.GenerateActivity)
        Action.Execute("Subject", "Message")
        Assert.Empty(Action.Executed)

        Assert.Equal(0, RunCommand("service", "cron stop"))
        Assert.True(AlertingAgent.GenerateActivity)
        Action.Execute("Subject", "Message")
        Assert.Single(Action.Executed)
    End Sub

End Class
