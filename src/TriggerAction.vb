' Base class for actions that respond to alerts. It keeps a list of alerting components,
' subscribes to each one's AlertRaised event, and runs the subclass's ExecuteHook when an alert of
' exactly the configured level arrives. A reader-writer lock guards the trigger list, which is
' serialised with the action, and the event subscriptions are restored after deserialisation.
' Execute runs only when the agent allows activity and the configuration is valid, and it logs
' failures instead of propagating them. The self-test skips those checks and throws when the
' configuration is incomplete.
Imports System.ComponentModel
Imports System.Runtime.Serialization
Imports PropertyTools.Wpf

''' <summary>
''' Handles the propagation of alerts to the handling functionality.
''' </summary>
<DataContract()> _
Public MustInherit Class TriggerAction
    Inherits DescribableObject
    ' Fields
    Private _AlertLevel As AlertState = AlertState.Warning
    <DisplayName("Alert Level"), Category("General"), Description("The level of alert which will trigger this action."), DataMember(), SortOrder(1001)> _
    Public Property AlertLevel As AlertState
        Get
            Return Me._AlertLevel
        End Get
        Set(ByVal value As AlertState)
            Me._AlertLevel = value
            Me.RaisePropertyChanged("AlertLevel")
        End Set
    End Property
    Public Event TriggerAdded(ByVal Sender As TriggerAction, ByVal Trigger As AlertingComponent)
    Public Event TriggerRemoved(ByVal Sender As TriggerAction, ByVal Trigger As AlertingComponent)
    <DataMember()> Private Triggers As New List(Of AlertingComponent)
    Private Lock As New System.Threading.ReaderWriterLock()

    ' Methods
    Protected Sub New()
        MyBase.New()
    End Sub
    <OnDeserializing()> _
    Private Sub DeserialisationConstructor(Context As StreamingContext)
        ' The serialiser skips constructors and field initialisers, so the lock and an empty list
        ' are created here before the stored triggers are read in.
        Me.Lock = New System.Threading.ReaderWriterLock
        Me.Triggers = New List(Of AlertingComponent)
    End Sub
    <OnDeserialized()> _
        Private Sub OnDeserialised(Context As StreamingContext)
        ' Event subscriptions are not serialised, so each restored trigger is wired back to this
        ' action here.
        For Each Trigger As AlertingComponent In Me.Triggers
            AddHandler Trigger.AlertRaised, AddressOf Me.HandleAlertRaised
        Next
    End Sub
    Public Sub Execute(ByVal Subject As String, ByVal Message As String)
        ' Does nothing while the Alerter service is running or when IsConfigurationValid is False.
        If (AlertingAgent.GenerateActivity AndAlso IsConfigurationValid) Then
            Log.InfoFormat("Executing {0} ({1}: {2})", Me.Description, Subject, Message)
            Try
                Me.ExecuteHook(Subject, Message)
            Catch exception As Exception
                Log.ErrorFormat("Failed to execute {0}: {1}", Me.Description, exception.Message)
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Generates a self-test trigger
    ''' </summary>
    Public Sub GenerateSelfTestTrigger()
        Dim UnconfiguredPropertyNames As New List(Of String)
        If Not Me.IsConfigurationValid(UnconfiguredPropertyNames) Then
            Throw New UnconfiguredException(UnconfiguredPropertyNames)
        Else
            ' Calls ExecuteHook directly, so the self-test runs even when GenerateActivity is
            ' False.
            Me.ExecuteHook(Subject:="Trigger Action Self Test", Message:="Testing the trigger action")
        End If

    End Sub

    Public Sub AddTrigger(Trigger As AlertingComponent)
        Me.Lock.AcquireWriterLock(System.Threading.Timeout.Infinite)
        Try
            Me.Triggers.Add(Trigger)
            Me.RaiseTriggerAdded(Trigger)
        Finally
            Me.Lock.ReleaseWriterLock()
        End Try
        ' The handler is attached after the lock is released. Adding the same trigger twice stores
        ' and subscribes it twice, so a single alert then executes the action twice.
        AddHandler Trigger.AlertRaised, AddressOf Me.HandleAlertRaised
    End Sub
    Public Sub RemoveTrigger(Trigger As AlertingComponent)
        Me.Lock.AcquireWriterLock(System.Threading.Timeout.Infinite)
        Try
            Me.Triggers.Remove(Trigger)
            Me.RaiseTriggerRemoved(Trigger)
        Finally
            Me.Lock.ReleaseWriterLock()
        End Try
        RemoveHandler Trigger.AlertRaised, AddressOf Me.HandleAlertRaised
    End Sub
    Public Function HasTrigger(Trigger As AlertingComponent) As Boolean
        Dim HasElement = False
        Me.Lock.AcquireWriterLock(System.Threading.Timeout.Infinite)
        Try
            HasElement = Me.Triggers.Contains(Trigger)
        Finally
            Me.Lock.ReleaseWriterLock()
        End Try
        Return HasElement
    End Function
    Public Sub ClearTriggers()
        Me.Lock.AcquireWriterLock(System.Threading.Timeout.Infinite)
        Try
            For Each Trigger As AlertingComponent In Me.Triggers
                RemoveHandler Trigger.AlertRaised, AddressOf Me.HandleAlertRaised
                Me.RaiseTriggerRemoved(Trigger)
            Next
            Me.Triggers.Clear()
        Finally
            Me.Lock.ReleaseWriterLock()
        End Try
    End Sub
    Public Function GetCurrentTriggers() As List(Of AlertingComponent)
        Me.Lock.AcquireReaderLock(System.Threading.Timeout.Infinite)
        Try
            Return New List(Of AlertingComponent)(Me.Triggers)
        Finally
            Me.Lock.ReleaseReaderLock()
        End Try
    End Function
    Protected Sub RaiseTriggerAdded(Trigger As AlertingComponent)
        RaiseEvent TriggerAdded(Me, Trigger)
    End Sub
    Protected Sub RaiseTriggerRemoved(Trigger As AlertingComponent)
        RaiseEvent TriggerRemoved(Me, Trigger)
    End Sub

    Private Sub HandleAlertRaised(Trigger As AlertingComponent, Alert As AlertEventArgs)
        ' Only an exact match triggers the action: one set to Warning ignores alerts of any other
        ' level.
        If Alert.AlertLevel = Me.AlertLevel Then
            Me.Execute(Trigger.Description, Alert.Message)
        End If
    End Sub

    Protected MustOverride Sub ExecuteHook(Subject As String, Message As String)
End Class
