Imports System.ComponentModel
Imports System.Runtime.Serialization

''' <summary>
''' A common base class for groups and machines.
''' </summary>
<DataContract()> Public MustInherit Class AlertingComposite
    Inherits AlertingComponent

    ''' <summary>
    ''' Parent, not this field, is the data member, so deserialisation runs the private setter and
    ''' re-subscribes to the parent.
    ''' </summary>
    Private _Parent As AlertingComposite
    Public Event GroupAdded(Sender As AlertingComposite, Group As MonitoringGroup)
    Public Event GroupRemoved(Sender As AlertingComposite, Group As MonitoringGroup)
    Public Event MonitorAdded(Sender As AlertingComposite, Monitor As Monitor)
    Public Event MonitorRemoved(Sender As AlertingComposite, Monitor As Monitor)

    ''' <summary>
    ''' Read and written only under GroupsLock. Readers get copies through GetCurrentGroups.
    ''' </summary>
    <DataMember()> Private Groups As New List(Of MonitoringGroup)
    <DataMember()> Private Monitors As New List(Of Monitor)
    ''' <summary>
    ''' The locks are not serialised. Deserialisation skips constructors and field initialisers, so
    ''' the OnDeserializing callback must create them.
    ''' </summary>
    Private GroupsLock As New System.Threading.ReaderWriterLock
    Private MonitorsLock As New System.Threading.ReaderWriterLock

    ''' <summary>
    ''' A constructor for creating instances when deserialising.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        MyBase.New()

        'No code is needed in here.
    End Sub

    ''' <summary>
    ''' A constructor for creating new instances programmatically.
    ''' </summary>
    ''' <param name="Parent"></param>
    ''' <remarks></remarks>
    Public Sub New(Parent As AlertingComposite)
        MyBase.New()

        ' Assigning through the property subscribes to the parent's PropertyChanged and raises the
        ' enabled notifications.
        Me.Parent = Parent
    End Sub

    ''' <summary>
    ''' We need to recreate the lock fields when deserialising.
    ''' </summary>
    ''' <param name="Context"></param>
    ''' <remarks></remarks>
    <OnDeserializing()> Private Sub DeserialisationConstructor(Context As StreamingContext)
        GroupsLock = New System.Threading.ReaderWriterLock
        MonitorsLock = New System.Threading.ReaderWriterLock
    End Sub

    <OnDeserialized()> Private Sub OnDeserialised(Context As StreamingContext)
        ' Event subscriptions are not serialised, so each child is rewired exactly as AddGroup and
        ' AddMonitor wire it.
        For Each Group As MonitoringGroup In Groups
            AddHandler Group.AlertRaised, AddressOf HandleAlertRaised
            AddHandler Group.AlertLowered, AddressOf HandleAlertLowered
            AddHandler Group.PropertyChanged, AddressOf HandleChildPropertyChanged
        Next

        For Each Monitor As Monitor In Monitors
            AddHandler Monitor.AlertRaised, AddressOf HandleAlertRaised
            AddHandler Monitor.AlertLowered, AddressOf HandleAlertLowered
            AddHandler Monitor.PropertyChanged, AddressOf HandleChildPropertyChanged
        Next
    End Sub

    Public Overrides ReadOnly Property AlertLevel As AlertState
        Get
            Dim Result As AlertState = AlertState.Acceptable
            ' A disabled composite reports Acceptable whatever its children say.
            If Enabled Then
                Dim GroupAlertState As AlertState
                Dim MonitorAlertState As AlertState = AlertState.Acceptable

                ' Copies taken under the reader locks, so a monitor or group added meanwhile does
                ' not break the enumeration.
                Dim CurrentMonitors As List(Of Monitor) = GetCurrentMonitors()
                If CurrentMonitors.Any Then
                    ' The maximum is taken over the enum's numeric values. An empty list leaves
                    ' Acceptable.
                    MonitorAlertState = CurrentMonitors.Max(Function(Monitor) Monitor.AlertLevel)
                End If

                GroupAlertState = AlertState.Acceptable
                Dim CurrentGroups As List(Of MonitoringGroup) = GetCurrentGroups()
                If CurrentGroups.Any Then
                    GroupAlertState = CurrentGroups.Max(Function(Group) Group.AlertLevel)
                End If

                ' For example, a monitor maximum with value 2 and a group maximum with value 1
                ' yield 2.
                Result = CType(Math.Max(CInt(MonitorAlertState), CInt(GroupAlertState)), AlertState)
            End If

            Return Result
        End Get
    End Property

    Protected Overrides Sub OnEnabledChanged(Enabled As Boolean)
        If Enabled = False Then
            LowerAlert() 'Do not raise a cleared message because we are representing it as being cleared, not as a process having occured.
        End If
    End Sub

    <Browsable(False), DataMember()> Public Property Parent As AlertingComposite
        Get
            Return _Parent
        End Get
        Private Set(value As AlertingComposite)
            ' Unsubscribing from the old parent stops it from driving this object's enabled
            ' notifications.
            If Not _Parent Is Nothing Then
                RemoveHandler _Parent.PropertyChanged, AddressOf ParentPropertyChanged
            End If

            _Parent = value
            If Not _Parent Is Nothing Then
                AddHandler _Parent.PropertyChanged, AddressOf ParentPropertyChanged
            End If

            RaisePropertyChanged("Parent")
            RaiseEnabledChanged()
        End Set
    End Property

    Private Sub ParentPropertyChanged(Sender As Object, Args As PropertyChangedEventArgs)
        ' The change cascades down the tree. RaiseEnabledChanged raises this object's own
        ' "Enabled" PropertyChanged, which each child hears through the same handler, and
        ' OnEnabledChanged lowers alerts when the result is disabled.
        If Args.PropertyName = "Enabled" Then
            RaiseEnabledChanged()
        End If
    End Sub

    Public Sub AssignParent(Parent As AlertingComposite)
        'If you are auditing code, only AddGroupAndAssignParent/AddMonitorAndAssignParent should call this.
        If Not Me.Parent Is Nothing Then
            Throw New Exception("Cannot reassign the parent of a composite.")
        Else
            Me.Parent = Parent
        End If
    End Sub

    <Browsable(False)> Public ReadOnly Property Machine As Machine
        Get
            Dim Result As Machine = Nothing

            'Wherever we are in the tree, find the machine that is our root.
            If Not Parent Is Nothing Then
                Result = Parent.Machine
            Else
                Result = DirectCast(Me, Machine)
            End If

            Return Result
        End Get
    End Property

    Public Sub AddGroup(Group As MonitoringGroup)
        ' Only the list mutation is under the writer lock. Subscriptions and events run after it
        ' is released.
        GroupsLock.AcquireWriterLock(System.Threading.Timeout.Infinite)
        Try
            ' There is no duplicate check. Adding the same group twice stores two entries and
            ' subscribes its handlers twice.
            Groups.Add(Group)
        Finally
            GroupsLock.ReleaseWriterLock()
        End Try
        AddHandler Group.AlertRaised, AddressOf HandleAlertRaised
        AddHandler Group.AlertLowered, AddressOf HandleAlertLowered
        AddHandler Group.PropertyChanged, AddressOf HandleChildPropertyChanged
        RaiseGroupAdded(Group)
        RaisePropertyChanged("AlertLevel")
    End Sub

    Public Sub AddGroupAndAssignParent(Group As MonitoringGroup)
        ' The parent is assigned first, so a group that already has a parent throws before it
        ' enters the list.
        Group.AssignParent(Me)
        AddGroup(Group)
    End Sub

    Public Sub RemoveGroup(Group As MonitoringGroup)
        GroupsLock.AcquireWriterLock(System.Threading.Timeout.Infinite)
        Try
            ' List.Remove drops only the first match. For an absent group the list is unchanged,
            ' but the handlers are still removed and GroupRemoved is still raised.
            Groups.Remove(Group)
        Finally
            GroupsLock.ReleaseWriterLock()
        End Try
        RemoveHandler Group.AlertRaised, AddressOf HandleAlertRaised
        RemoveHandler Group.AlertLowered, AddressOf HandleAlertLowered
        RemoveHandler Group.PropertyChanged, AddressOf HandleChildPropertyChanged
        RaiseGroupRemoved(Group)
        RaisePropertyChanged("AlertLevel")
    End Sub

    Public Function GetCurrentGroups() As List(Of MonitoringGroup)
        GroupsLock.AcquireReaderLock(System.Threading.Timeout.Infinite)
        Try
            ' The snapshot lets callers enumerate without holding the lock. Later additions do not
            ' appear in it.
            Return New List(Of MonitoringGroup)(Groups)
        Finally
            GroupsLock.ReleaseReaderLock()
        End Try
    End Function

    Public Sub AddMonitor(Monitor As Monitor)
        MonitorsLock.AcquireWriterLock(System.Threading.Timeout.Infinite)
        Try
            Monitors.Add(Monitor)
        Finally
            MonitorsLock.ReleaseWriterLock()
        End Try
        AddHandler Monitor.AlertRaised, AddressOf HandleAlertRaised
        AddHandler Monitor.AlertLowered, AddressOf HandleAlertLowered
        AddHandler Monitor.PropertyChanged, AddressOf HandleChildPropertyChanged
        RaiseMonitorAdded(Monitor)
        RaisePropertyChanged("AlertLevel")
    End Sub

    Public Sub AddMonitorAndAssignParent(Monitor As Monitor)
        Monitor.AssignParent(Me)
        AddMonitor(Monitor)
    End Sub

    Public Sub RemoveMonitor(Monitor As Monitor)
        MonitorsLock.AcquireWriterLock(System.Threading.Timeout.Infinite)
        Try
            Monitors.Remove(Monitor)
        Finally
            MonitorsLock.ReleaseWriterLock()
        End Try
        ' This is called while the handlers are still attached, so any events the monitor raises
        ' during it still reach this composite.
        Monitor.PrepareForRemoval()
        RemoveHandler Monitor.AlertRaised, AddressOf HandleAlertRaised
        RemoveHandler Monitor.AlertLowered, AddressOf HandleAlertLowered
        RemoveHandler Monitor.PropertyChanged, AddressOf HandleChildPropertyChanged
        RaiseMonitorRemoved(Monitor)
        RaisePropertyChanged("AlertLevel")
    End Sub

    Public Function GetCurrentMonitors() As List(Of Monitor)
        MonitorsLock.AcquireReaderLock(System.Threading.Timeout.Infinite)
        Try
            Return New List(Of Monitor)(Monitors)
        Finally
            MonitorsLock.ReleaseReaderLock()
        End Try
    End Function

    Protected Sub RaiseGroupAdded(Group As MonitoringGroup)
        RaiseEvent GroupAdded(Me, Group)
    End Sub

    Protected Sub RaiseGroupRemoved(Group As MonitoringGroup)
        RaiseEvent GroupRemoved(Me, Group)
    End Sub

    Protected Sub RaiseMonitorAdded(Monitor As Monitor)
        RaiseEvent MonitorAdded(Me, Monitor)
    End Sub

    Protected Sub RaiseMonitorRemoved(Monitor As Monitor)
        RaiseEvent MonitorRemoved(Me, Monitor)
    End Sub

    Private Sub HandleAlertRaised(Source As AlertingComponent, Alert As AlertEventArgs)
        ' The original source is kept, and the alert is dropped if this composite is disabled.
        RaiseAlert(Source, Alert)
    End Sub

    Private Sub HandleAlertLowered(Source As AlertingComponent)
        LowerAlert(Source)
    End Sub

    Private Sub HandleChildPropertyChanged(Source As Object, Args As ComponentModel.PropertyChangedEventArgs)
        ' Only AlertLevel bubbles upward. Other child property changes stay local.
        If Args.PropertyName = "AlertLevel" Then
            RaisePropertyChanged(Args.PropertyName)
        End If
    End Sub

End Class
