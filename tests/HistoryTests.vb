Imports System.Data.SqlServerCe
Imports System.IO
Imports Xunit

''' <summary>
''' MonitorHistory, stored in Alerter.sdf through the SQL Server Compact replacement.
''' </summary>
Public Class HistoryTests

    <Fact>
    Public Sub StoredEventsLoadBackAsWrittenForTheSameMonitor()
        UseNewConfigurationDirectory()
        Dim Monitor As TestMonitor = OnNewMachine(New TestMonitor)
        ' Zero granularity keeps every value change, so each report below leaves its own event.
        Monitor.History.HistoryGranularity = TimeSpan.Zero
        ReportEach(Monitor, 20)
        Assert.True(WaitUntil(Function() Monitor.AlertLevel = AlertState.Warning))
        Monitor.ReportError(New Exception("cannot read"))
        ReportEach(Monitor, 5)
        Assert.True(WaitUntil(Function() Monitor.AlertLevel = AlertState.Acceptable))

        Dim Written = Monitor.History.GetCurrentHistory
        ' A new MonitorHistory for the same monitor reads the stored events back from the
        ' database.
        Dim Loaded = New MonitorHistory(Monitor).GetCurrentHistory
        ' The expected order is the change to 20, the raised alert, the error as ValueError, the
        ' change to 5 and the lowered alert.
        Assert.Equal("ValueChange AlertRaised ValueError ValueChange AlertLowered", String.Join(" ", Written.Select(Function(e) e.Type)))
        Assert.Equal(Written.Count, Loaded.Count)
        For Index As Integer = 0 To Written.Count - 1
            Assert.Equal(Written(Index).Type, Loaded(Index).Type)
            ' Times may differ by up to one millisecond after storage; every other field must
            ' match exactly.
            Assert.InRange((Loaded(Index).Time - Written(Index).Time).TotalMilliseconds, -1, 1)
            Assert.Equal(Written(Index).Value, Loaded(Index).Value)
            Assert.Equal(Written(Index).AlertLevel, Loaded(Index).AlertLevel)
            Assert.Equal(Written(Index).Message, Loaded(Index).Message)
        Next
        ' The raised event carries Warning, and the error event keeps the exception's message.
        Assert.Equal(AlertState.Warning, Loaded(1).AlertLevel)
        Assert.Equal("cannot read", Loaded(2).Message)
    End Sub

    <Fact>
    Public Sub ValueChangesAreKeptOncePerGranularityAndRepeatedWhenLoaded()
        UseNewConfigurationDirectory()
        Dim Monitor As TestMonitor = OnNewMachine(New TestMonitor)
        ' Under the default granularity the 7 reported right after the 6 is not kept.
        ReportEach(Monitor, 6, 7)
        Assert.Equal({6}, Monitor.History.GetCurrentHistory.Select(Function(e) CInt(e.Value)))

        ' A row three and a half hours old is inserted straight into the database, with event type
        ' 0 and its value serialised as XML.
        Dim Earlier As DateTime = DateTime.UtcNow.AddHours(-3.5)
        Using Connection As New SqlCeConnection(String.Format("Data Source={0};", Path.Combine(AlertingAgent.ConfigurationDirectory.FullName, "Alerter.sdf")))
            Connection.Open()
            Using Command As New SqlCeCommand("INSERT INTO MonitorHistory (Time, MonitorId, EventType, Value) VALUES (@Time, @MonitorId, 0, @Value)", Connection)
                Command.Parameters.AddWithValue("@Time", Earlier)
                Command.Parameters.AddWithValue("@MonitorId", Monitor.Id)
                Command.Parameters.AddWithValue("@Value", "<?xml version=""1.0""?><int>3</int>")
                Command.ExecuteNonQuery()
            End Using
        End Using
        Dim Loaded = New MonitorHistory(Monitor).GetCurrentHistory
        ' Loading is expected to repeat the old 3 one, two and three hours after it, the last at
        ' Earlier plus three hours, before the 6 reported now; this implies a default granularity
        ' of one hour.
        Assert.Equal({3, 3, 3, 3, 6}, Loaded.Select(Function(e) CInt(e.Value)))
        Assert.Equal(Earlier.AddHours(3), Loaded(3).Time)
    End Sub

    <Fact>
    Public Sub OldEventsArePurgedAndRemovingTheMonitorClearsItsHistory()
        UseNewConfigurationDirectory()
        Dim Machine As New Machine
        Dim Monitor As New TestMonitor
        Machine.AddMonitorAndAssignParent(Monitor)
        Monitor.History.HistoryGranularity = TimeSpan.Zero
        ' With a 300 ms retention, the 5 is 500 ms old when the 6 arrives, so it must be purged
        ' and reported once through HistoryEventPurged.
        Monitor.History.HistoryRetentionPeriod = TimeSpan.FromMilliseconds(300)
        Dim Purged As New List(Of MonitorHistoryEvent)
        AddHandler Monitor.History.HistoryEventPurged, Sub(Source, HistoryEvent) Purged.Add(HistoryEvent)
        ReportEach(Monitor, 5)
        System.Threading.Thread.Sleep(500)
        ReportEach(Monitor, 6)
        Assert.Equal({5}, Purged.Select(Function(e) CInt(e.Value)))
        Assert.Equal({6}, Monitor.History.GetCurrentHistory.Select(Function(e) CInt(e.Value)))
        ' The purge must reach the stored rows too, as a fresh load shows.
        Assert.Equal({6}, New MonitorHistory(Monitor).GetCurrentHistory.Select(Function(e) CInt(e.Value)))

        ' Removing the monitor from its machine must clear both the in-memory history and the
        ' stored rows.
        Machine.RemoveMonitor(Monitor)
        Assert.Empty(Monitor.History.GetCurrentHistory)
        Assert.Empty(New MonitorHistory(Monitor).GetCurrentHistory)
    End Sub

    <Fact>
    Public Sub MeanAndStandardDeviationComeFromTheStoredValues()
        UseNewConfigurationDirectory()
        Dim Monitor As TestMonitor = OnNewMachine(New TestMonitor)
        Dim Mean, StandardDeviation As Double
        ' With no stored values there are no statistics, and the call returns False.
        Assert.False(Monitor.History.GetMeanAndStandardDeviation(Mean, StandardDeviation))
        Monitor.History.HistoryGranularity = TimeSpan.Zero
        ReportEach(Monitor, 2, 4, 4, 4, 5, 5, 7, 9)
        Assert.True(Monitor.History.GetMeanAndStandardDeviation(Mean, StandardDeviation))
        ' The values 2, 4, 4, 4, 5, 5, 7, 9 have mean 40 / 8 = 5 and squared deviations summing to
        ' 32; 32 / 8 = 4 gives a deviation of 2, so the population form, dividing by the count, is
        ' expected.
        Assert.Equal({5.0, 2.0}, {Mean, StandardDeviation})
    End Sub

End Class
