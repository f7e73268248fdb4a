Imports System.IO
Imports System.Runtime.Serialization
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A monitor whose values the test reports itself; it never polls. Its default thresholds alert
''' outside 4 to 8.
''' </summary>
<DataContract()> Public Class TestMonitor
    Inherits Monitor

    Public Sub Report(NewValue As Object)
        Value = NewValue
    End Sub

    Public Sub ReportError(ValueError As Exception)
        RaiseValueChanged(ValueError)
    End Sub

    Public Overrides ReadOnly Property ValueType As Type
        Get
            Return GetType(Integer)
        End Get
    End Property

    Public Overrides ReadOnly Property SupportsNumericalValues As Boolean
        Get
            Return True
        End Get
    End Property

    Protected Overrides ReadOnly Property ValueChangesAreEventDriven As Boolean
        Get
            Return True
        End Get
    End Property

    Protected Overrides Function PollValue() As Object
        Return Nothing
    End Function

    Public Overrides Property DefaultTrigger As TriggerThresholds = New RangeTriggerThresholds(Of Integer)(4, 8)

    Protected Overrides ReadOnly Property GeneratedDescription As String
        Get
            Return "Test Monitor"
        End Get
    End Property
End Class

''' <summary>
''' An action that keeps what it is asked to execute.
''' </summary>
Public Class RecordingAction
    Inherits TriggerAction

    Public ReadOnly Executed As New Concurrent.ConcurrentQueue(Of String())

    Protected Overrides Sub ExecuteHook(Subject As String, Message As String)
        Executed.Enqueue({Subject, Message})
    End Sub

    Protected Overrides ReadOnly Property GeneratedDescription As String
        Get
            Return "Recording"
        End Get
    End Property
End Class

Public Module TestSupport

    Public Function NewDirectory() As DirectoryInfo
        Return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "alerter-tests", Guid.NewGuid.ToString))
    End Function

    ''' <summary>
    ''' Points the agent at a new configuration directory holding an empty history database.
    ''' </summary>
    Public Function UseNewConfigurationDirectory() As DirectoryInfo
        Dim Result As DirectoryInfo = NewDirectory()
        AlertingAgent.ConfigurationDirectory = Result
        MonitorHistory.CreateDatabaseIfMissing()
        Return Result
    End Function

    ''' <summary>
    ''' Places the monitor under a new machine (address localhost) and sets it polling every second.
    ''' </summary>
    Public Function OnNewMachine(Of T As Monitor)(Monitor As T) As T
        Dim Machine As New Machine
        Machine.AddMonitorAndAssignParent(Monitor)
        Monitor.PollInterval = TimeSpan.FromSeconds(1)
        Return Monitor
    End Function

    ''' <summary>
    ''' Reports the values one after another, a moment apart, so that each has its own time.
    ''' </summary>
    Public Sub ReportEach(Monitor As TestMonitor, ParamArray Values As Integer())
        For Each Value In Values
            System.Threading.Thread.Sleep(2)
            Monitor.Report(Value)
        Next
    End Sub

    Public Function WaitUntil(Condition As Func(Of Boolean), Optional Seconds As Double = 15) As Boolean
        Dim Deadline As DateTime = DateTime.UtcNow.AddSeconds(Seconds)
        Do Until Condition()
            If DateTime.UtcNow > Deadline Then Return False
            System.Threading.Thread.Sleep(50)
        Loop
        Return True
    End Function

    ''' <summary>
    ''' Runs the action with console output captured, and returns what it printed.
    ''' </summary>
    Public Function CaptureConsole(Action As Action) As String
        Dim Original As TextWriter = Console.Out
        Dim Captured As New StringWriter
        Console.SetOut(TextWriter.Synchronized(Captured))
        Try
            Action()
        Finally
            Console.SetOut(Original)
        End Try
        Return Captured.ToString
    End Function

    Public Function RunCommand(FileName As String, Arguments As String) As Integer
        Using Command As Process = Process.Start(New ProcessStartInfo(FileName, Arguments) With {.UseShellExecute = False})
            Command.WaitForExit()
            Return Command.ExitCode
        End Using
    End Function

End Module
