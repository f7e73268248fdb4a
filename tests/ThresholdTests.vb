Imports Xunit

''' <summary>
''' The rules of the threshold types, and how their violations become alerts.
''' </summary>
Public Class ThresholdTests

    <Fact>
    Public Sub BooleanRangeAndStringEmptyThresholdsJudgeValues()
        ' CheckValue returns True for an acceptable value. A Boolean threshold accepts only its
        ' desired value. The range includes both bounds, so 4 and 8 pass while 3 and 9 fail.
        ' Without the minimum check, only 9 fails.
        Dim Desired As New BooleanTriggerThresholds(True)
        Assert.Equal({True, False}, {Desired.CheckValue(True, ""), Desired.CheckValue(False, "")})

        Dim Range As New RangeTriggerThresholds(Of Integer)(4, 8)
        Assert.Equal({True, True, False, False}, {Range.CheckValue(4, ""), Range.CheckValue(8, ""), Range.CheckValue(3, ""), Range.CheckValue(9, "")})
        Range.UseMinimumValueThreshold = False
        Assert.Equal({True, False}, {Range.CheckValue(3, ""), Range.CheckValue(9, "")})

        ' Constructed with True, the threshold accepts "" and Nothing; constructed with False, it
        ' accepts only non-empty text.
        Dim Empty As New StringEmptyTriggerThresholds(True)
        Assert.Equal({True, True, False}, {Empty.CheckValue("", ""), Empty.CheckValue(Nothing, ""), Empty.CheckValue("x", "")})
        Dim NotEmpty As New StringEmptyTriggerThresholds(False)
        Assert.Equal({False, True}, {NotEmpty.CheckValue("", ""), NotEmpty.CheckValue("x", "")})
    End Sub

    <Fact>
    Public Sub VarianceThresholdsJudgeByTheMeanAndStandardDeviationOfTheHistory()
        ' Variance judges values against stored history, so a fresh directory with an empty
        ' database is used. Zero granularity keeps each report as its own entry.
        UseNewConfigurationDirectory()
        Dim Monitor As TestMonitor = OnNewMachine(New TestMonitor)
        Monitor.History.HistoryGranularity = TimeSpan.Zero
        ' These eight values have mean 5 and a standard deviation near 2 (2 over the population,
        ' 2.14 as a sample). One deviation either side therefore spans about 3 to 7: 3 and 7 pass,
        ' and 2 and 8 fail.
        ReportEach(Monitor, 2, 4, 4, 4, 5, 5, 7, 9)
        Dim Variance As New VarianceTriggerThresholds With {.AcceptableVariance = 1}
        Monitor.AddThresholds(Variance)
        ' While the history is shorter than MinimumHistoricalDataSampleSize, even 2 is accepted.
        Assert.True(Variance.CheckValue(2, ""))

        Variance.MinimumHistoricalDataSampleSize = TimeSpan.Zero
        Assert.Equal({False, True, True, False}, {Variance.CheckValue(2, ""), Variance.CheckValue(3, ""), Variance.CheckValue(7, ""), Variance.CheckValue(8, "")})
        ' Turning off one side stops that side from being judged: without the maximum, 8 passes;
        ' without the minimum, 2 passes.
        Variance.UseMaximumThreshold = False
        Assert.Equal({False, True}, {Variance.CheckValue(2, ""), Variance.CheckValue(8, "")})
        Variance.UseMinimumThreshold = False
        Variance.UseMaximumThreshold = True
        Assert.Equal({True, False}, {Variance.CheckValue(2, ""), Variance.CheckValue(8, "")})
        Monitor.Parent.Enabled = False
    End Sub

    <Fact>
    Public Sub AViolationAlertsOnlyWhenItLastsTheWholeDelay()
        Dim Monitor As TestMonitor = OnNewMachine(New TestMonitor)
        ' A 600 ms delay means a violation must last that long before an alert is raised.
        Monitor.GetCurrentThresholds.Single.Delay = TimeSpan.FromMilliseconds(600)
        Dim Raised As New Concurrent.ConcurrentQueue(Of DateTime)
        AddHandler Monitor.AlertRaised, Sub(Source, Alert) Raised.Enqueue(DateTime.UtcNow)

        Monitor.Report(20)
        System.Threading.Thread.Sleep(100)
        ' Returning to 5 after 100 ms ends the violation before the delay runs out, so no alert
        ' follows in the next second.
        Monitor.Report(5)
        System.Threading.Thread.Sleep(1000)
        Assert.Empty(Raised)

        Dim Violated As DateTime = DateTime.UtcNow
        Monitor.Report(20)
        Assert.True(WaitUntil(Function() Raised.Any))
        ' The alert comes no sooner than the delay; 50 ms is allowed for timer and clock
        ' granularity.
        Assert.True(Raised.Single - Violated >= TimeSpan.FromMilliseconds(550))
    End Sub

    <Fact>
    Public Sub ViolationRaisesAnAlertAtTheThresholdsLevelAndSatisfactionLowersIt()
        ' AlertInformation opens the message, followed by a blank line and the parameters. The
        ' alert level comes from the threshold's AlertLevel.
        Dim Monitor As New TestMonitor With {.AlertInformation = "Disk check"}
        Monitor.DefaultTrigger.AlertLevel = AlertState.Critical
        OnNewMachine(Monitor)
        Dim Alerts As New Concurrent.ConcurrentQueue(Of AlertEventArgs)
        Dim Lowered As Integer = 0
        AddHandler Monitor.AlertRaised, Sub(Source, Alert) Alerts.Enqueue(Alert)
        AddHandler Monitor.AlertLowered, Sub(Source) Lowered += 1

        Monitor.Report(20)
        Assert.True(WaitUntil(Function() Alerts.Any))
        Assert.Equal(AlertState.Critical, Alerts.Single.AlertLevel)
        Assert.Equal(AlertState.Critical, Monitor.AlertLevel)
        Assert.StartsWith("Disk check" & vbCrLf & vbCrLf & "Parameters", Alerts.Single.Message)
        Assert.Contains("Value: 20 (20)", Alerts.Single.Message)

        ' No wait comes before these checks, so the alert must already be lowered when Report
        ' returns.
        Monitor.Report(5)
        Assert.Equal(1, Lowered)
        Assert.Equal(AlertState.Acceptable, Monitor.AlertLevel)
    End Sub

    <Fact>
    Public Sub ValueErrorsAreViolationsUnlessTheMonitorIsUnconfigured()
        Dim Monitor As TestMonitor = OnNewMachine(New TestMonitor)
        Dim Alerts As New Concurrent.ConcurrentQueue(Of AlertEventArgs)
        AddHandler Monitor.AlertRaised, Sub(Source, Alert) Alerts.Enqueue(Alert)

        ' An UnconfiguredException raises no alert within half a second. Any other error is a
        ' violation, worded as "<description>: Encountered an error: <message>".
        Monitor.ReportError(New UnconfiguredException(New List(Of String) From {"Port"}))
        System.Threading.Thread.Sleep(500)
        Assert.Empty(Alerts)

        Monitor.ReportError(New Exception("cannot read"))
        Assert.True(WaitUntil(Function() Alerts.Any))
        Assert.Equal("Test Monitor: Encountered an error: cannot read", Alerts.Single.Message)
    End Sub

    <Fact>
    Public Sub ThresholdsWhoseValueTypeDoesNotFitAreRefused()
        Dim Monitor As TestMonitor = OnNewMachine(New TestMonitor)
        ' TestMonitor's values are Integers, so a Boolean threshold is refused. Variance and
        ' string-empty thresholds are accepted, and the count of 3 includes the default trigger.
        Assert.ThrowsAny(Of Exception)(Sub() Monitor.AddThresholds(New BooleanTriggerThresholds(True)))
        Monitor.AddThresholds(New VarianceTriggerThresholds)
        Monitor.AddThresholds(New StringEmptyTriggerThresholds)
        Assert.Equal(3, Monitor.GetCurrentThresholds.Count)

        Dim Service As ServiceActiveMonitor = OnNewMachine(New ServiceActiveMonitor)
        ' A service monitor refuses variance thresholds and keeps only its default one.
        Assert.ThrowsAny(Of Exception)(Sub() Service.AddThresholds(New VarianceTriggerThresholds))
        Assert.Single(Service.GetCurrentThresholds)
        Service.Parent.Enabled = False
    End Sub

End Class
