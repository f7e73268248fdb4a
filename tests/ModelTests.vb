Imports System.IO
Imports Xunit

''' <summary>
''' The monitoring tree, and saving and loading it as a configuration.
''' </summary>
Public Class ModelTests

    <Fact>
    Public Sub SavedConfigurationLoadsBackAndItsAlertsReachItsActions()
        UseNewConfigurationDirectory()
        Dim Root As New AlertingRootComponent
        Dim Machine As New Machine With {.Address = "server1"}
        Root.AddMachine(Machine)
        Dim Group As New MonitoringGroup
        Machine.AddGroupAndAssignParent(Group)
        ' A range of 20 to 20 makes the monitor always report 20, above the 4 to 8 thresholds
        ' checked below, so the loaded monitor is expected to reach Warning.
        Dim Monitor As New RandomIntegerMonitor With {.Minimum = 20, .Maximum = 20}
        Group.AddMonitorAndAssignParent(Monitor)
        Dim Alert As New ConsoleAlert
        Alert.AddTrigger(Root)
        Dim Saved As New Configuration With {.RootComponent = Root}
        Saved.Actions.Add(Alert)

        Dim Stream As New MemoryStream
        ' Serialise writes to the stream; its position is reset to 0 before each of the two reads
        ' that follow.
        Saved.Serialise(Stream)
        ' Disabling the original machine also disables its monitor, as the next test shows for
        ' groups, leaving the loaded copies to raise the alerts.
        Machine.Enabled = False
        Stream.Position = 0
        ' LoadConfiguration reads the first copy into an agent; Deserialise then reads the copy
        ' that the test inspects.
        Call New AlertingAgent().LoadConfiguration(Stream)
        Stream.Position = 0
        Dim Loaded As Configuration = Nothing
        Dim Output As String = CaptureConsole(
            Sub()
                Loaded = Configuration.Deserialise(Stream)
                ' The AlertInformation set on the loaded monitor becomes the alert's message, so
                ' the captured output proves the alert came from this copy and reached its
                ' ConsoleAlert.
                Loaded.RootComponent.GetCurrentMachines.Single.GetCurrentGroups.Single.GetCurrentMonitors.Single.AlertInformation = "from the loaded tree"
                WaitUntil(Function() Loaded.RootComponent.AlertLevel = AlertState.Warning)
                ' The short sleep gives the action time to print after the level changes, before
                ' the capture ends.
                System.Threading.Thread.Sleep(200)
            End Sub)

        Dim LoadedMachine As Machine = Loaded.RootComponent.GetCurrentMachines.Single
        Assert.Equal("server1", LoadedMachine.Address)
        Dim LoadedMonitor = DirectCast(LoadedMachine.GetCurrentGroups.Single.GetCurrentMonitors.Single, RandomIntegerMonitor)
        ' The monitor's Id survives the round trip, as do the machine's address and the threshold
        ' values.
        Assert.Equal(Monitor.Id, LoadedMonitor.Id)
        Assert.Equal(20, LoadedMonitor.Maximum)
        Dim Thresholds = DirectCast(LoadedMonitor.GetCurrentThresholds.Single, RangeTriggerThresholds(Of Integer))
        Assert.Equal({4, 8}, {Thresholds.MinimumValueThreshold, Thresholds.MaximumValueThreshold})
        ' The loaded action's trigger must be the loaded root itself, not an equal copy, so the
        ' references between actions and tree are restored.
        Assert.Same(Loaded.RootComponent, Assert.IsType(Of ConsoleAlert)(Loaded.Actions.Single).GetCurrentTriggers.Single)
        Assert.Contains("Subject: Random Integer (20 - 20)", Output)
        Assert.Contains("Message: from the loaded tree", Output)
        LoadedMachine.Enabled = False
    End Sub

    <Fact>
    Public Sub AlertLevelsClimbTheTreeAndDisablingLowersThem()
        Dim Root As New AlertingRootComponent
        Dim Machine As New Machine
        Root.AddMachine(Machine)
        Dim Group As New MonitoringGroup
        Machine.AddGroupAndAssignParent(Group)
        Dim Monitor As New TestMonitor
        Group.AddMonitorAndAssignParent(Monitor)
        Dim Lowered As Integer = 0
        AddHandler Root.AlertLowered, Sub(Source) Lowered += 1

        Monitor.Report(20)
        Assert.True(WaitUntil(Function() Root.AlertLevel = AlertState.Warning))
        ' A Warning on the monitor must climb to its group, its machine and the root.
        Assert.Equal({AlertState.Warning, AlertState.Warning, AlertState.Warning}, {Monitor.AlertLevel, Group.AlertLevel, Machine.AlertLevel})

        ' Disabling the group must disable its monitor and drop every level above to Acceptable at
        ' once, with no wait, firing AlertLowered on the root.
        Group.Enabled = False
        Assert.False(Monitor.Enabled)
        Assert.Equal({AlertState.Acceptable, AlertState.Acceptable, AlertState.Acceptable}, {Group.AlertLevel, Machine.AlertLevel, Root.AlertLevel})
        Assert.True(Lowered > 0)

        Group.Enabled = True
        Monitor.Report(20)
        Assert.True(WaitUntil(Function() Root.AlertLevel = AlertState.Warning))
        ' While 3000 machines and groups are added on another thread, every read of the root's
        ' level must stay Warning: adding components must never show a lower level in between.
        Dim Adding = System.Threading.Tasks.Task.Run(
            Sub()
                For Count As Integer = 1 To 3000
                    Root.AddMachine(New Machine)
                    Machine.AddGroup(New MonitoringGroup)
                Next
            End Sub)
        Do Until Adding.IsCompleted
            Assert.Equal(AlertState.Warning, Root.AlertLevel)
        Loop
        Adding.Wait()
        ' Disabling the machine must cascade through its group down to the monitor.
        Machine.Enabled = False
        Assert.False(Group.Enabled)
        Assert.False(Monitor.Enabled)
        Assert.Equal(AlertState.Acceptable, Root.AlertLevel)
    End Sub

    <Fact>
    Public Sub AParentIsAssignedOnceAndChangesRaiseEvents()
        Dim Root As New AlertingRootComponent
        Dim Machine As New Machine
        Dim Group As New MonitoringGroup
        Dim Monitor As New TestMonitor
        Dim Events As New List(Of String)
        AddHandler Root.MachineAdded, Sub(Sender, Added) Events.Add("machine added")
        AddHandler Root.MachineRemoved, Sub(Sender, Removed) Events.Add("machine removed")
        AddHandler Machine.GroupAdded, Sub(Sender, Added) Events.Add("group added")
        AddHandler Machine.GroupRemoved, Sub(Sender, Removed) Events.Add("group removed")
        AddHandler Group.MonitorAdded, Sub(Sender, Added) Events.Add("monitor added")
        AddHandler Group.MonitorRemoved, Sub(Sender, Removed) Events.Add("monitor removed")

        Root.AddMachine(Machine)
        Machine.AddGroupAndAssignParent(Group)
        Group.AddMonitorAndAssignParent(Monitor)
        ' A monitor or group that already has a parent cannot be added to another parent through
        ' the AssignParent methods; both attempts throw.
        Assert.Throws(Of Exception)(Sub() Machine.AddMonitorAndAssignParent(Monitor))
        Assert.Throws(Of Exception)(Sub() Call New Machine().AddGroupAndAssignParent(Group))
        ' The failed attempt leaves the group's machine unchanged.
        Assert.Same(Machine, Group.Machine)
        Group.RemoveMonitor(Monitor)
        Machine.RemoveGroup(Group)
        Root.RemoveMachine(Machine)

        ' Each add and remove must raise its event exactly once, in the order of the calls.
        Assert.Equal({"machine added", "group added", "monitor added", "monitor removed", "group removed", "machine removed"}, Events)
    End Sub

End Class
