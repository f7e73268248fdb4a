Imports System.ComponentModel
Imports System.Runtime.Serialization

''' <summary>
''' A component that has various machines in it. Unlike a composite, a root component cannot be added to anything else.
''' </summary>
''' <remarks>Monitors are grouped beneath machines which represent physical hosts.</remarks>
<DataContract()> Public Class AlertingRootComponent
    Inherits AlertingComponent

    Public Event MachineAdded(Sender As AlertingRootComponent, Machine As Machine)
    Public Event MachineRemoved(Sender As AlertingRootComponent, Machine As Machine)

    ''' <summary>
    ''' Read and written only under MachinesLock. Readers get copies through GetCurrentMachines.
    ''' </summary>
    <DataMember()> Private MonitoredMachines As New List(Of Machine)
    Private MachinesLock As New System.Threading.ReaderWriterLock

    ''' <summary>
    ''' We need to recreate the lock fields when deserialising.
    ''' </summary>
    ''' <param name="Context"></param>
    ''' <remarks></remarks>
    <OnDeserializing()> Private Sub DeserialisationConstructor(Context As StreamingContext)
        ' The lock is not serialised and field initialisers do not run during deserialisation, so
        ' it is created here before members are read.
        MachinesLock = New System.Threading.ReaderWriterLock
    End Sub

    <OnDeserialized()> Private Sub OnDeserialised(Context As StreamingContext)
        ' Event subscriptions are not serialised, so each machine is rewired exactly as AddMachine
        ' wires it.
        For Each Machine As Machine In MonitoredMachines
            AddHandler Machine.AlertRaised, AddressOf HandleAlertRaised
            AddHandler Machine.AlertLowered, AddressOf HandleAlertLowered
            AddHandler Machine.PropertyChanged, AddressOf HandleChildPropertyChanged
        Next
    End Sub

    Protected Overrides ReadOnly Property GeneratedDescription As String
        Get
            Return "Monitored Machines"
        End Get
    End Property

    ''' <summary>
    ''' Unlike a composite, the maximum is computed even when disabled and discarded afterwards. IIf
    ''' evaluates both arguments and returns Object, hence the CType. For example, machines at 2 and
    ''' 0 give 2 when enabled and Acceptable when disabled.
    ''' </summary>
    Public Overrides ReadOnly Property AlertLevel As AlertState
        Get
            Dim Result As AlertState = AlertState.Acceptable

            ' A copy taken under the reader lock, so a machine added meanwhile does not break the
            ' enumeration.
            Dim CurrentMachines As List(Of Machine) = GetCurrentMachines()
            If CurrentMachines.Any Then
                Result = CurrentMachines.Max(Function(Machine) Machine.AlertLevel)
            End If
            Return CType(IIf(Enabled, Result, AlertState.Acceptable), AlertState)
        End Get
    End Property

    ''' <summary>
    ''' Disabling the root only re-notifies AlertLevel. Unlike a composite, it raises no
    ''' AlertLowered.
    ''' </summary>
    Protected Overrides Sub OnEnabledChanged(Enabled As Boolean)
        RaisePropertyChanged("AlertLevel")
    End Sub

    Public Sub AddMachine(Machine As Machine)
        MachinesLock.AcquireWriterLock(System.Threading.Timeout.Infinite)
        Try
            ' There is no duplicate check. A machine added twice is stored twice and its handlers
            ' fire twice.
            MonitoredMachines.Add(Machine)
        Finally
            MachinesLock.ReleaseWriterLock()
        End Try

        AddHandler Machine.AlertRaised, AddressOf HandleAlertRaised
        AddHandler Machine.AlertLowered, AddressOf HandleAlertLowered
        AddHandler Machine.PropertyChanged, AddressOf HandleChildPropertyChanged
        RaiseMachineAdded(Machine)
        RaisePropertyChanged("AlertLevel")
    End Sub

    Public Sub RemoveMachine(Machine As Machine)
        MachinesLock.AcquireWriterLock(System.Threading.Timeout.Infinite)
        Try
            ' Removing an absent machine changes nothing, yet the handlers are detached and
            ' MachineRemoved still fires.
            MonitoredMachines.Remove(Machine)
        Finally
            MachinesLock.ReleaseWriterLock()
        End Try

        RemoveHandler Machine.AlertRaised, AddressOf HandleAlertRaised
        RemoveHandler Machine.AlertLowered, AddressOf HandleAlertLowered
        RemoveHandler Machine.PropertyChanged, AddressOf HandleChildPropertyChanged
        RaiseMachineRemoved(Machine)
        RaisePropertyChanged("AlertLevel")
    End Sub

    Public Function GetCurrentMachines() As List(Of Machine)
        MachinesLock.AcquireReaderLock(System.Threading.Timeout.Infinite)
        Try
            Return New List(Of Machine)(MonitoredMachines)
        Finally
            MachinesLock.ReleaseReaderLock()
        End Try
    End Function

    ''' <summary>
    ''' Public, unlike the composite's protected raisers, so outside code can announce machines.
    ''' </summary>
    Public Sub RaiseMachineAdded(Machine As Machine)
        RaiseEvent MachineAdded(Me, Machine)
    End Sub

    Public Sub RaiseMachineRemoved(Machine As Machine)
        RaiseEvent MachineRemoved(Me, Machine)
    End Sub

    ''' <summary>
    ''' The root has no parent, so re-raised alerts go only to subscribers of the root, and only
    ''' while it is enabled.
    ''' </summary>
    Private Sub HandleAlertRaised(Source As AlertingComponent, Alert As AlertEventArgs)
        RaiseAlert(Source, Alert)
    End Sub

    Private Sub HandleAlertLowered(Source As AlertingComponent)
        LowerAlert(Source)
    End Sub

    Private Sub HandleChildPropertyChanged(Source As Object, Args As ComponentModel.PropertyChangedEventArgs)
        ' Only AlertLevel bubbles upward. Other machine property changes stay local.
        If Args.PropertyName = "AlertLevel" Then
            RaisePropertyChanged(Args.PropertyName)
        End If
    End Sub

End Class
