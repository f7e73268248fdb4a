Imports System.Threading
Imports System.Runtime.Serialization
Imports System.ComponentModel
Imports log4net
Imports PropertyTools.Wpf

''' <summary>
''' Base class for thresholds which are monitored for violation which may
''' cause an alert.
''' </summary>
<DataContract()>
Public MustInherit Class TriggerThresholds
    Inherits DescribableObject

    ''' <summary>
    ''' Backing field for Monitor. The setter moves the event subscriptions from the old monitor
    ''' to the new one.
    ''' </summary>
    Private _Monitor As Monitor

    ''' <summary>
    ''' The monitor being watched by these thresholds.
    ''' </summary>
    <DataMember(), Browsable(False)>
    Public Property Monitor As Monitor
        Set(value As Monitor)
            ' Detach from the old monitor first. Otherwise it would keep calling into this
            ' instance and keep it alive. Assigning the same monitor again removes and re-adds
            ' the handlers, so it is never subscribed twice.
            If _Monitor IsNot Nothing Then
                RemoveHandler _Monitor.ValueChanged, AddressOf HandleValueChange
                RemoveHandler _Monitor.PropertyChanged, AddressOf HandlePropertyChange
            End If

            _Monitor = value

            If _Monitor IsNot Nothing Then
                ' Handlers are attached before Poll, so the value that the poll raises is
                ' checked too.
                AddHandler _Monitor.ValueChanged, AddressOf HandleValueChange
                AddHandler _Monitor.PropertyChanged, AddressOf HandlePropertyChange
                _Monitor.Poll()
            End If
        End Set
        Get
            Return _Monitor
        End Get
    End Property

    Private _AlertLevel As AlertState = AlertState.Warning

    ''' <summary>
    ''' The level of the alert which these thresholds will cause to
    ''' be raised.
    ''' </summary>
    <DataMember(), Category("General"), DisplayName("Alert Level")>
    <Description("The level of alert which violation of this threshold will raise.")>
    <SortOrder(1001)>
    Public Property AlertLevel As AlertState
        Set(value As AlertState)
            _AlertLevel = value
            RaisePropertyChanged("AlertLevel")
        End Set
        Get
            Return _AlertLevel
        End Get
    End Property

    ''' <summary>
    ''' Defaults to TimeSpan.Zero. With no delay the timer fires straight away, on a thread-pool
    ''' thread.
    ''' </summary>
    Private _Delay As TimeSpan

    ''' <summary>
    ''' A delay between which these thresholds are violated and the alert
    ''' is raised.
    ''' </summary>
    ''' <remarks>Any state changes which occur during this period of time and 
    ''' which do not self-resolve will be ignored - the alert will only
    ''' be raised if the thresholds are violated consistently for the full
    ''' Delay period.</remarks>
    <DataMember(), Category("General")>
    <Description("A grace period for violation of the threshold. A value must be invalid for " & _
                 "this length of time before it will be considered to have violated the thresholds.")>
    <SortOrder(1002)>
    Public Property Delay As TimeSpan
        Set(value As TimeSpan)
            _Delay = value
            RaisePropertyChanged("Delay")
        End Set
        Get
            Return _Delay
        End Get
    End Property

    ''' <summary>
    ''' Event raised when these thresholds become violated.
    ''' </summary>
    ''' <param name="Thresholds">The thresholds which have been violated.</param>
    ''' <param name="Args">Arguments describing the values which violated the monitor.</param>
    Public Event ThresholdsViolated(Thresholds As TriggerThresholds, Args As ThresholdsStateChangeEventArgs)

    ''' <summary>
    ''' Event raised when these thresholds become satisfied.
    ''' </summary>
    ''' <param name="Thresholds">The thresholds which have been satisfied.</param>
    ''' <param name="Args">Arguments describing the new value of the monitor.</param>
    Public Event ThresholdsSatisfied(Thresholds As TriggerThresholds, Args As ThresholdsStateChangeEventArgs)

    Private Sub RaiseThresholdsViolated(Value As Object, ValuePresentation As String, Message As String)
        RaiseEvent ThresholdsViolated(Me, New ThresholdsStateChangeEventArgs(Value, ValuePresentation, Message))
    End Sub

    Private Sub RaiseThresholdsSatisfied(Value As Object, ValuePresentation As String)
        RaiseEvent ThresholdsSatisfied(Me, New ThresholdsStateChangeEventArgs(Value, ValuePresentation, ""))
    End Sub

    Private Sub HandleValueChange(Monitor As Monitor, Args As MonitorValueChangedEventArgs)
        If Args.ValueError IsNot Nothing Then
            ' This is an exact type comparison, so subclasses of UnconfiguredException take
            ' the error branch. An ignored error leaves any pending delay and the Satisfied
            ' state as they were.
            If Args.ValueError.GetType Is GetType(UnconfiguredException) Then
                'If The monitor is valid, but some information needed to calculate its value
                '  is missing, the monitor is ignored
                Return
            Else
                'If there is some other error in determining the monitor's value
                '  then the monitored value will raise an alert
                CurrentValue = Nothing
                ' The parameter Monitor shadows the property here. A read error counts as a
                ' violation and goes through the same grace period as a bad value.
                LastMessage = String.Format("{0}: Encountered an error: {1}", Monitor.Description, Args.ValueError.Message.Trim)
                StartDelayPeriod()
            End If
        Else
            CheckValue(Args.Value, Args.ValuePresentation)
        End If
    End Sub

    Private Sub HandlePropertyChange(Sender As Object, Args As PropertyChangedEventArgs)
        ' Disabling the monitor cancels any pending delay and forces the satisfied state.
        ' ThresholdsSatisfied is raised only if the thresholds were violated.
        If Args.PropertyName = "Enabled" And Not Monitor.Enabled Then
            SyncLock DelayLock
                StopDelayPeriod()
                Satisfied = True
            End SyncLock
        End If
    End Sub

    ''' <summary>
    ''' Checks the given value to determine whether it violates these thresholds.
    ''' </summary>
    ''' <param name="Value">The value to check against the thresholds.</param>
    ''' <param name="ValuePresentation">The presentation version of the value.</param>
    ''' <returns>True if the given value is within the acceptable range, False if it violates the thresholds.</returns>
    Public Function CheckValue(Value As Object, ValuePresentation As String) As Boolean
        ' Store the value before checking it. Any event raised later reports these fields.
        CurrentValue = Value
        CurrentValuePresentation = ValuePresentation
        Dim Message As String = String.Empty

        ' A satisfying value that leaves the message empty keeps the previous LastMessage.
        Dim ValueSatisfiesThresholds As Boolean = CheckValue(Value, ValuePresentation, Message)
        If Not ValueSatisfiesThresholds Or Not String.IsNullOrEmpty(Message) Then LastMessage = Message

        ' A violation only starts the grace period. A satisfying value cancels it and, if one
        ' was started, restores the satisfied state.
        If Not ValueSatisfiesThresholds Then
            StartDelayPeriod()
        Else
            StopDelayPeriod()
        End If

        Return ValueSatisfiesThresholds
    End Function

    ''' <summary>
    ''' The check to evaluate whether the thresholds are violated. This will
    ''' be invoked whenever the value of the monitor changes.
    ''' </summary>
    ''' <param name="Value">The current value to check for violations of these thresholds.</param>
    ''' <param name="ValuePresentation">The presentation version of the value.</param>
    ''' <param name="Message">An output parameter which can set to any message about the reason for the current threshold state.
    ''' This may be provided whether the thresholds are violated or not, and becomes the LastMessage property. Note that
    ''' if the thresholds equate to an acceptable state, leaving this string as Nothing or String.Empty will result in the
    ''' previous message being retained as the LastMessage for the duration of the acceptable period. This prevents null
    ''' messages being reported for every acceptable state change after a bad state change until the delay period has been
    ''' exceeded.</param>
    ''' <returns>True if the given value is within the acceptable range, False if it violates the thresholds.</returns>
    Protected MustOverride Function CheckValue(Value As Object, ValuePresentation As String, ByRef Message As String) As Boolean

    ''' <summary>
    ''' Starts True. The setter raises an event only on a real change, so repeated assignments
    ''' of the same state stay silent.
    ''' </summary>
    Private _Satisfied As Boolean = True
    <Browsable(False)>
    Public Property Satisfied As Boolean
        Private Set(value As Boolean)
            If _Satisfied <> value Then
                _Satisfied = value
                If _Satisfied Then
                    RaiseThresholdsSatisfied(CurrentValue, CurrentValuePresentation)
                Else
                    ' When the delay expires this runs on the timer's thread-pool thread, so
                    ' ThresholdsViolated handlers run there too.
                    RaiseThresholdsViolated(CurrentValue, CurrentValuePresentation, LastMessage)
                End If
            End If
        End Set
        Get
            Return _Satisfied
        End Get
    End Property

    ''' <summary>
    ''' These hold the most recent value, not the one that started the delay. If the value was
    ''' 50 when the delay began and 55 when it expired, the violation reports 55.
    ''' </summary>
    Private CurrentValue As Object
    Private CurrentValuePresentation As String
    Private LastMessage As String

    ''' <summary>
    ''' Clone this threshold
    ''' </summary>
    ''' <returns>A copy of this instance.</returns>
    Public MustOverride Function Clone() As TriggerThresholds

    ''' <summary>
    ''' Copies all common properties from the source into this threshold. This should be placed into the clone
    ''' implementation of any subtypes of TriggerThresholds.
    ''' </summary>
    Protected Sub CloneFrom(Source As TriggerThresholds)
        ' Delay and AlertLevel are copied here. Monitor is not set by this method.
        Delay = Source.Delay
        AlertLevel = Source.AlertLevel
    End Sub

    ''' <summary>
    ''' While this is not Nothing, a delay is either pending or has already fired and left the
    ''' thresholds violated. The field also holds a reference to the Timer so it is not
    ''' collected before it fires.
    ''' </summary>
    Private DelayTimer As Timer

    ''' <summary>
    ''' Held while the delay is started, stopped or expires, so the timer's thread and the
    ''' monitor's thread change the satisfied state one at a time.
    ''' </summary>
    Private DelayLock As New Object

    Private Sub StartDelayPeriod()
        SyncLock DelayLock
            ' The timer is kept after it fires, so later violations do not restart the grace
            ' period. ThresholdsViolated is raised once per episode.
            If DelayTimer Is Nothing Then
                ' An infinite period means the timer fires once, after Delay. A negative Delay
                ' other than the infinite one makes the Timer constructor throw. A callback
                ' whose timer was stopped meanwhile changes nothing.
                Dim NewTimer As Timer = Nothing
                NewTimer = New Timer(Sub()
                                         SyncLock DelayLock
                                             If DelayTimer Is NewTimer Then Satisfied = False
                                         End SyncLock
                                     End Sub, Nothing, Delay, Timeout.InfiniteTimeSpan)
                DelayTimer = NewTimer
            End If
        End SyncLock
    End Sub

    Private Sub StopDelayPeriod()
        SyncLock DelayLock
            If DelayTimer IsNot Nothing Then
                ' An infinite due time and period stop any further scheduled callbacks before the
                ' timer is released.
                DelayTimer.Change(Timeout.InfiniteTimeSpan, Timeout.InfiniteTimeSpan)
                DelayTimer = Nothing

                ' This is reached only when a delay was started. A satisfying value with nothing
                ' pending raises no event.
                Satisfied = True
            End If
        End SyncLock
    End Sub

    <OnDeserializing()>
    Private Sub DeserialisationConstructor(Context As StreamingContext)
        ' DataContract deserialization runs no constructors or field initialisers. _Satisfied
        ' is not a DataMember, so it would otherwise be False.
        _Satisfied = True
        DelayLock = New Object
    End Sub

End Class
