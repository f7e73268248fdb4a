Imports System.Windows.Controls
Imports System.ComponentModel
Imports PriraTo.Threading
Imports log4net
Imports PropertyTools
Imports System.Runtime.Serialization
Imports PropertyTools.Wpf

''' <summary>
''' A monitor represents the basic unit of alerting functionality within the application. It manages
''' polling of the value it monitors, performs threshold checking on that value, and provides users
''' with a set of presentations of the underlying value.
''' </summary>
<DataContract()> _
Public MustInherit Class Monitor
    Inherits AlertingComponent

#Region "Constructors"

    ''' <summary>
    ''' Initializes a new, unparented monitor, generating a persistent unique identifier for it.
    ''' </summary>
    Sub New()

        ' If this constructor is called, then no further initialisation is required, since
        ' this monitor is being created for the purpose of tempoarily persisting thresholds or 
        ' copying them between monitors.
        Id = Guid.NewGuid.ToString
        ' Only Id and History are set up here. With no parent, no default thresholds are added
        ' and Poll is never scheduled.
        History = New MonitorHistory(Me)

    End Sub

    ''' <summary>
    ''' Initializes a new monitor, copying the properties of its parent.
    ''' </summary>
    ''' <param name="Parent">The composite to which this monitor will belong.</param>
    Sub New(ByVal Parent As AlertingComposite)

        ' The Parent setter already adds default thresholds and schedules a poll. Poll only
        ' arms the timer with a 0.2 second delay, so Id and History below are assigned before
        ' the first PollImplementation runs.
        Me.Parent = Parent

        ' Initialize the value attribute
        Poll()

        ' Assign  a new ID
        Id = Guid.NewGuid.ToString
        History = New MonitorHistory(Me)

    End Sub
#End Region

#Region "Persistence"

    ''' <summary>
    ''' DataContract deserialization skips constructors and field initialisers, so Lock,
    ''' PollLock and PollTimer would otherwise be Nothing. They must exist before any DataMember
    ''' setter runs, because the Parent setter takes Lock and calls Poll.
    ''' </summary>
    <OnDeserializing()> _
    Private Sub DeserialisationConstructor(ByVal Context As StreamingContext)
        Lock = New System.Threading.ReaderWriterLock
        PollLock = New Object
        PollTimer = New System.Threading.Timer(AddressOf PollImplementation)
    End Sub

    ''' <summary>
    ''' The link from each threshold back to its monitor and the event handlers are not
    ''' persisted, so they are rebuilt here once the Thresholds list has been populated.
    ''' </summary>
    <OnDeserialized()> _
    Private Sub OnDeserialised(ByVal Context As StreamingContext)

        ' Notify threshold objects of their parent monitor
        For Each T In Me.Thresholds
            ' Without this relink, violations on loaded thresholds would never reach
            ' RaiseAlert.
            T.Monitor = Me
            AddHandler T.ThresholdsViolated, AddressOf Me.HandleThresholdsViolation
            AddHandler T.ThresholdsSatisfied, AddressOf Me.HandleThresholdsSatisfaction
        Next

        ' Add default thresholds if necessary
        AddDefaultThresholdsIfNone()

        ' Properly initialise history object
        History = New MonitorHistory(Me)
        ' History is not a DataMember, so a loaded monitor starts with an empty history.
        ' Polling resumes only when the restored state is enabled.
        If Enabled Then Poll()

    End Sub

#End Region

#Region "Identification"

    ''' <summary>
    ''' The persisted field keeps a monitor's identity across save and load, while each
    ''' constructor generates a fresh GUID.
    ''' </summary>
    <DataMember()> _
    Private _Id As String

    <Browsable(False)> _
    Public Property Id As String
        Get
            Return _Id
        End Get
        Private Set(ByVal value As String)
            _Id = value
        End Set
    End Property

#End Region

#Region "Presentation"

    <Category("General")> _
    <DisplayName("Alert Information")> _
    <Description("Optional information to be included in the message of an alert raised by this monitor.")> _
    <SortOrder(1002)> _
    <DataMember()> _
    Public Property AlertInformation As String
        Get
            Return _AlertInformation
        End Get
        Set(value As String)
            _AlertInformation = value
            RaisePropertyChanged("AlertInformation")
        End Set
    End Property
    Private _AlertInformation As String

#End Region

#Region "Relational Properties"

    ' Aggregation
    Private _Parent As AlertingComposite

    <Browsable(False)> _
    <DataMember()>
    Public Property Parent As AlertingComposite
        Get
            Return _Parent
        End Get
        Private Set(ByVal value As AlertingComposite)

            ' The handler is detached from the old parent before the switch and attached to
            ' the new one, so Enabled changes from a former parent are no longer propagated.
            If Parent IsNot Nothing Then RemoveHandler Parent.PropertyChanged, AddressOf Me.ParentPropertyChanged
            _Parent = value
            If Parent IsNot Nothing Then AddHandler Parent.PropertyChanged, AddressOf Me.ParentPropertyChanged

            ' The order matters. Derived classes react first, defaults need a non-null Parent,
            ' and the poll and EnabledChanged depend on the new parent's Enabled state.
            OnParentChanged()
            AddDefaultThresholdsIfNone()
            If Enabled Then Poll()
            RaiseEnabledChanged()

        End Set
    End Property

    Private Sub AddDefaultThresholdsIfNone()
        ' AddThresholds takes the writer lock again inside this block. This relies on
        ' ReaderWriterLock letting the thread that holds the writer lock re-enter it.
        Using New ReaderWriterLockAcquirer(Lock, AcquisitionMode.Writing, System.Threading.Timeout.Infinite)
            ' Thresholds can be Nothing when the Parent setter runs during deserialization,
            ' because the field initializer did not run. OnDeserialised calls this method
            ' again once the list exists.
            If Thresholds IsNot Nothing AndAlso Parent IsNot Nothing Then
                If Not Thresholds.Any Then
                    AddThresholds(CreateDefaultTrigger)
                End If
            End If
        End Using
    End Sub

    Private Sub ParentPropertyChanged(ByVal Sender As Object, ByVal Args As PropertyChangedEventArgs)
        ' Propagate changes in enabledness of the parent
        If Args.PropertyName = "Enabled" Then RaiseEnabledChanged()
    End Sub

    ''' <summary>
    ''' An unparented monitor contributes False, so the parent's Enabled state is the only input
    ''' here.
    ''' </summary>
    Protected Overrides Function EnabledModifier() As Boolean
        Dim ParentEnabled As Boolean = False
        If Parent IsNot Nothing Then ParentEnabled = Parent.Enabled
        Return ParentEnabled
    End Function

    Protected Overridable Sub OnParentChanged()
    End Sub

    ''' <summary>
    ''' The parent can be set only once. This is for monitors built with the parameterless
    ''' constructor.
    ''' </summary>
    Public Sub AssignParent(ByVal Parent As AlertingComposite)
        If Me.Parent IsNot Nothing Then
            Throw New Exception("Cannot reassign the parent of a monitor.")
        End If
        Me.Parent = Parent
    End Sub

#End Region

#Region "Values and Value Notification"

    ''' <summary>
    ''' Returns the type of value provided by the monitor.
    ''' </summary>
    ''' <value>The type of value provided by the monitor.</value>
    <Browsable(False)> _
    Public MustOverride ReadOnly Property ValueType As Type

    ''' <summary>
    ''' Gets the last polled value from this monitor. This value is only updated once a poll is complete.
    ''' </summary>
    ''' <value>The most recently polled value of this monitor's underlying triggerable.</value>
    ''' <remarks>This is the <em>polled value</em>. This is not necessarily the current underlying value - for this value,
    ''' use <see cref="NumericalValue"></see>.</remarks>
    <Browsable(False)> _
    Public Property Value As Object
        Get
            Return _Value
        End Get
        Protected Set(value As Object)
            Me._Value = value
            RaiseValueChanged(Me._Value)
        End Set
    End Property
    Private _Value As Object

    ''' <summary>
    ''' Returns a presentable summary of the most recently polled value of this monitor (see <see cref="Value"/>), or
    ''' if unavailable, <see cref="String.Empty">an empty string</see>. If the underlying value is numeric, consider
    ''' using <see cref="NumericalValue"></see> for more direct control over the content of the result.
    ''' </summary>
    ''' <value>A string summarising the pecentage value of the most recent poll, or <see cref="String.Empty">an empty string</see>
    ''' if unavailable.</value>
    ''' <remarks>The returned result represents the current value of triggerable as of the most recent poll,
    ''' although it may not exactly represent a summary of the triggerable under certain circumstances (notably, when
    ''' a textual representation (as generated by the <see cref="GetValuePresentation">GetValuePresentaion</see> 
    ''' method) needs to be additionally provided). The value may lag somewhat behind the triggerable because of polling
    ''' intervals. If the underlying value simply represents a numerical value, consider using the
    ''' <see cref="NumericalValue"></see> method.</remarks>
    <Browsable(False)> _
    Public ReadOnly Property ValuePresentation As String
        Get
            Dim Result As String = String.Empty
            Dim ValueError As Exception = Nothing
            ' LastError takes precedence over Value. A blank error message after trimming
            ' falls back to the value's presentation, and with neither present the result is
            ' an empty string.
            Lock.AcquireReaderLock(System.Threading.Timeout.Infinite)
            Try
                ValueError = LastError
            Finally
                Lock.ReleaseReaderLock()
            End Try
            If ValueError IsNot Nothing Then Result = ValueError.Message.Trim
            If String.IsNullOrEmpty(Result) And Value IsNot Nothing Then Result = GetValuePresentation(Value)
            Return Result
        End Get
    End Property

    ''' <summary>
    ''' Returns the most recent numerical value polled for this monitor. The monitor represents this by returning a
    ''' proportion between 0 and 1. This number represents how far the underlying value (represented as a range across
    ''' the <see cref="PossibleValues"></see> respectively) is through that range. The monitor may only store a value
    ''' correct as of the most recent poll, and thus an unpolled update to the underlying value may result in this number
    ''' misrepresenting the current underlying value.
    ''' </summary>
    ''' <value>A double precision floating point value between 0 and 1 inclusive, providing an indication of how far between
    ''' its minimum and maximum possible values the current value of this monitor's associated triggerable is.</value>
    ''' <remarks>The method may only store a value correct as of the most recent poll, and thus an unpolled update to the 
    ''' underlying value may result in the reported number lagging behind the current underlying value where polling is necessary.
    ''' The underlying numerical value represent its proportion of the range between the minimum and maximum possible values.</remarks>
    <Browsable(False)> _
    Public ReadOnly Property NumericalValue As Double
        Get
            ' A Double cannot hold Nothing, so this branch returns 0.0. An unsupported or
            ' errored monitor therefore reads the same as the minimum value.
            If SupportsNumericalValues And Not HasValueError Then
                Return GetNumericalValue(Me.Value)
            Else : Return Nothing
            End If
        End Get
    End Property

#Region "Thresholds"

    ''' <summary>
    ''' Defines the current list of thresholds associated with this monitor.
    ''' </summary>
    <DataMember()> _
    Private Thresholds As New List(Of TriggerThresholds)

    ''' <summary>
    ''' Adds a new set of thresholds to the list of thresholds associated with this trigger
    ''' </summary>
    ''' <param name="Thresholds">The new thresholds to add.</param>
    Public Sub AddThresholds(ByVal Thresholds As TriggerThresholds)

        ' Check value type compatibility
        Dim ThresholdsValueTypeAttribute As Attribute = Attribute.GetCustomAttribute(Thresholds.GetType, GetType(ValueTypeAttribute))
        ' Threshold types without a ValueTypeAttribute are accepted without any compatibility
        ' check.
        If ThresholdsValueTypeAttribute IsNot Nothing Then

            Dim ThresholdsValueTypeAttributeValue As ValueTypeAttribute = CType(ThresholdsValueTypeAttribute, ValueTypeAttribute)
            Dim ThresholdsValueType As Type = ThresholdsValueTypeAttributeValue.Type

            ' Either the monitor's ValueType converts to the thresholds' type, or the monitor
            ' is numeric and the thresholds accept Double. This throws before the list is
            ' touched, so a rejected set leaves no trace.
            If Not ThresholdsValueType.IsConvertableFrom(ValueType) And Not (SupportsNumericalValues And ThresholdsValueType.IsConvertableFrom(GetType(Double))) Then
                Throw New Exception(String.Format("Cannot add thresholds of type {0} to monitor of type {1}, because their value types are not convertable ({2} cannot be converted to {3})", Thresholds.GetType.ToString, Me.GetType.ToString, ValueType.ToString, ThresholdsValueTypeAttributeValue.Type.ToString))
            End If

        End If

        ' Aquire a write lock for modifying the list of thresholds
        Using New ReaderWriterLockAcquirer(Lock, AcquisitionMode.Writing, System.Threading.Timeout.Infinite)

            ' Register the thresholds and link their parent to this monitor
            Me.Thresholds.Add(Thresholds)
            ' ThresholdsAdded handlers below run while the writer lock is held. They must not
            ' wait on another thread that needs Lock.
            Thresholds.Monitor = Me

            ' Register a violation handler with the new thresholds
            AddHandler Thresholds.ThresholdsViolated, AddressOf Me.HandleThresholdsViolation
            AddHandler Thresholds.ThresholdsSatisfied, AddressOf Me.HandleThresholdsSatisfaction

            ' Notify consumers
            RaiseThresholdsAdded(Thresholds)

        End Using

    End Sub

    ''' <summary>
    ''' Removes the specified thresholds from the list of thresholds associated with this trigger.
    ''' </summary>
    ''' <param name="Thresholds">The thresholds to remove.</param>
    Public Sub RemoveThresholds(ByVal Thresholds As TriggerThresholds)

        ' Aquire a write lock for modifying the list of thresholds
        Using New ReaderWriterLockAcquirer(Lock, AcquisitionMode.Writing, System.Threading.Timeout.Infinite)

            ' Unregister the thresholds and sever its link to this monitor
            Me.Thresholds.Remove(Thresholds)
            ' This runs even when the thresholds were not in the list, so Monitor is still
            ' cleared and ThresholdsRemoved is still raised.
            Thresholds.Monitor = Nothing

            ' Deregister the violation handler from the thresholds
            RemoveHandler Thresholds.ThresholdsViolated, AddressOf Me.HandleThresholdsViolation
            RemoveHandler Thresholds.ThresholdsSatisfied, AddressOf Me.HandleThresholdsSatisfaction

            ' Notify consumers
            RaiseThresholdsRemoved(Thresholds)

        End Using

    End Sub

    ''' <summary>
    ''' Removes all thresholds associated with this trigger.
    ''' </summary>
    Public Sub ClearThresholds()

        ' Aquire a write lock
        Using New ReaderWriterLockAcquirer(Lock, AcquisitionMode.Writing, System.Threading.Timeout.Infinite)

            ' Enumerate and unlink the triggers
            Dim CurrentThresholds As List(Of TriggerThresholds) = GetCurrentThresholds()
            ' This iterates a copy, because RemoveThresholds changes Me.Thresholds and
            ' enumerating the live list would throw.
            For Each T In CurrentThresholds
                RemoveThresholds(T)
            Next

        End Using

    End Sub

    ''' <summary>
    ''' Returns the list of <see cref="TriggerThresholds">trigger thresholds</see> associated with this trigger.
    ''' </summary>
    ''' <returns>The trigger thresholds contained within this trigger.</returns>
    Public Function GetCurrentThresholds() As List(Of TriggerThresholds)
        Dim Result As List(Of TriggerThresholds)

        ' Aquire a read lock while copying the sets of thresholds
        Using New ReaderWriterLockAcquirer(Lock, AcquisitionMode.Reading, System.Threading.Timeout.Infinite)
            ' The copy is taken under the read lock, so callers can enumerate the result
            ' without holding Lock.
            Result = New List(Of TriggerThresholds)(Me.Thresholds)
        End Using

        Return Result
    End Function

    ''' <summary>
    ''' Notifies the addition of new thresholds to this trigger.
    ''' </summary>
    ''' <param name="Thresholds">The thresholds added.</param>
    Event ThresholdsAdded(ByVal Sender As Monitor, ByVal Thresholds As TriggerThresholds)

    ''' <summary>
    ''' Raises the <see cref="ThresholdsAdded"></see> event.
    ''' </summary>
    ''' <param name="Thresholds">The thresholds added.</param>
    Protected Sub RaiseThresholdsAdded(ByVal Thresholds As TriggerThresholds)
        RaiseEvent ThresholdsAdded(Me, Thresholds)
    End Sub

    ''' <summary>
    ''' Notifies the removal of thresholds from this trigger.
    ''' </summary>
    ''' <param name="Thresholds">The thresholds removed.</param>
    Event ThresholdsRemoved(ByVal Sender As Monitor, ByVal Thresholds As TriggerThresholds)

    ''' <summary>
    ''' Raises the <see cref="ThresholdsRemoved"></see> event.
    ''' </summary>
    ''' <param name="Thresholds">The thresholds removed.</param>
    Protected Sub RaiseThresholdsRemoved(ByVal Thresholds As TriggerThresholds)
        RaiseEvent ThresholdsRemoved(Me, Thresholds)
    End Sub

    Private Sub HandleThresholdsViolation(ByVal Sender As TriggerThresholds, ByVal Args As ThresholdsStateChangeEventArgs)

        ' Construct the alert-based message (if necessary) to accompany the alert
        Dim Message As String = Args.Message
        ' Example: AlertInformation "Disk check" and message "95% exceeds 90%" give "Disk
        ' check", a blank line, then "95% exceeds 90%".
        If Not String.IsNullOrEmpty(AlertInformation) Then Message = String.Format("{0}" & vbCrLf & vbCrLf & "{1}", AlertInformation, Args.Message)

        ' Raise the alert
        RaiseAlert(Sender, Args.Value, Sender.AlertLevel, Args.ValuePresentation, Message)

    End Sub

    ''' <summary>
    ''' Any single set of thresholds reporting satisfaction calls LowerAlert, whatever the state
    ''' of the other sets.
    ''' </summary>
    Private Sub HandleThresholdsSatisfaction(ByVal Sender As TriggerThresholds, ByVal Args As ThresholdsStateChangeEventArgs)

        ' If the thresholds now report that thresholds are satisfied, clear the alert
        LowerAlert()

    End Sub

    ''' <summary>
    ''' A disabled monitor, or one with every threshold satisfied, reports Acceptable. Otherwise
    ''' it reports the highest AlertLevel among the unsatisfied sets, as ordered by AlertState.
    ''' </summary>
    Public Overrides ReadOnly Property AlertLevel As AlertState
        Get

            ' Zero on disabled
            Dim Level As AlertState = AlertState.Acceptable
            If Enabled Then

                ' Fetch a list of violated thresholds
                Dim UnsatisfiedThresholds As List(Of TriggerThresholds)
                Using New ReaderWriterLockAcquirer(Lock, AcquisitionMode.Reading, System.Threading.Timeout.Infinite)
                    ' Where is lazy, so the list is built inside the lock. Enumerating after
                    ' release could race with writers changing Thresholds.
                    UnsatisfiedThresholds = New List(Of TriggerThresholds)(Thresholds.Where(Function(t) Not t.Satisfied))
                End Using

                If UnsatisfiedThresholds.Any Then Level = UnsatisfiedThresholds.Max(Function(t) t.AlertLevel)

            End If
            Return Level

        End Get
    End Property

#End Region

#End Region

#Region "Polling"

    ''' <summary>
    ''' Disabling stops the timer with Infinite due time and period. Enabling schedules a poll
    ''' only when there is a parent.
    ''' </summary>
    Protected Overrides Sub OnEnabledChanged(ByVal Enabled As Boolean)
        If Enabled And Parent IsNot Nothing Then
            Poll()
        Else : PollTimer.Change(System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite)
        End If
    End Sub

    ''' <summary>
    ''' Represents the lock which must be attained in order to poll the monitor.
    ''' </summary>
    Private PollLock As New Object

    ''' <summary>
    ''' That the monitor is currently performing a poll.
    ''' </summary>
    ''' <value>True if a poll is currently taking place, else false.</value>
    <Browsable(False)> _
    Public Property Polling As Boolean
        Get
            Return _Polling
        End Get
        Private Set(ByVal value As Boolean)
            _Polling = value
            RaisePropertyChanged("Polling")
        End Set
    End Property
    Private _Polling As Boolean = False

    ''' <summary>
    ''' Represents the lock (where required) which must be attained in order to
    ''' perform the system-dependent polling action of the monitor.
    ''' </summary>
    Protected Lock As New System.Threading.ReaderWriterLock

    ''' <summary>
    ''' Defines the action performed by the timer callback. The default implementation checks for
    ''' a valid lock on entry to the monitor before yielding polling responsibility to the derived
    ''' class and assigning the polled value to the <see cref="Value"></see> accessor.
    ''' </summary>
    Private Sub PollImplementation()

        ' Only aquire lock & poll if the polling isn't disabled
        If AlertingAgent.MonitorPollingEnabled OrElse AlertingAgent.GenerateActivity Then
            ' Event-driven monitors never poll, even if the timer fires.
            If Not ValueChangesAreEventDriven Then

                ' Aquire poll lock
                If System.Threading.Monitor.TryEnter(PollLock, 0) Then

                    ' Enter polling routine
                    Polling = True
                    ' The reader lock is held for the whole poll, so threshold changes wait
                    ' until PollValue returns. Several readers can still run at once.
                    Lock.AcquireReaderLock(System.Threading.Timeout.Infinite)
                    Try

                        ' Perform polling
                        Dim PolledValue As Object = Nothing
                        Dim UnconfiguredReasons As New List(Of String)
                        ' Missing configuration is turned into an exception so that the Catch
                        ' below reports it as a value error.
                        If Not IsConfigurationValid(UnconfiguredReasons) Then
                            Throw New UnconfiguredException(UnconfiguredReasons)
                        End If

                        ' A Nothing result leaves Value and LastError untouched.
                        PolledValue = PollValue()

                        ' Assign value if a value was polled
                        If PolledValue IsNot Nothing Then SetPolledValue(PolledValue)

                    Catch ex As Exception
                        ' ex is typed Exception, so the error overload of RaiseValueChanged is
                        ' chosen. It also catches exceptions from GetValuePresentationHook
                        ' raised while setting the value.
                        Log.Warn(String.Format("Encountered exception during poll: {0}", ex.Message))
                        RaiseValueChanged(ex)
                    Finally

                        ' Release the lock regardless
                        Lock.ReleaseReaderLock()
                        ' Exit is reached only after TryEnter succeeded, so the monitor lock
                        ' is always owned here.
                        System.Threading.Monitor.Exit(PollLock)

                    End Try

                End If

            End If
        End If

    End Sub

    ''' <summary>
    ''' Polling is cleared even when the value is unchanged. A value equal to the previous one
    ''' is still assigned after an error, so the Value setter raises ValueChanged and clears
    ''' LastError.
    ''' </summary>
    Protected Sub SetPolledValue(ByVal PolledValue As Object)

        ' Set polling status
        Polling = False

        ' Assign value if the value has changed, there is no existing value, or the last poll produced an error
        If PolledValue <> Value Or Value Is Nothing Or LastError IsNot Nothing Then
            ' The Value setter raises ValueChanged.
            Value = PolledValue
        End If

    End Sub

    ''' <summary>
    ''' Directs the trigger to poll the value of the underlying triggerable for changes. That action
    ''' is ordinarily performed at a predetermined pace set by the trigger, however before the first
    ''' poll has been performed, and in exceptional circumstances, this may not be the case. It is
    ''' generally not be necessary to call this method.
    ''' </summary>
    Public Sub Poll()

        ' Don't schedule a poll if this monitor is event driven or not enabled
        If Not ValueChangesAreEventDriven AndAlso Enabled Then

            ' Queue a poll so long as there isn't already one polling
            PollTimer.Change(TimeSpan.FromSeconds(0.2), PollInterval)

        End If

    End Sub

    ''' <summary>
    ''' Represents the timer which controls the poll cycle of the triggerable.
    ''' </summary>
    Private PollTimer As New System.Threading.Timer(AddressOf PollImplementation)

    ''' <summary>
    ''' Represents how often the monitor should poll its underlying triggerable.
    ''' </summary>
    ''' <value>A period specifying the time between each poll.</value>
    ''' <remarks>This property is intended to be persisted by derived types by the exposure of 
    ''' <see cref="DataContractAttribute">DataMember</see> in the derived class.</remarks>
    <DataMember()> _
    <Category("General")> _
    <DisplayName("Poll Interval")> _
    <Description("The interval at which the monitor will poll its subject (if polling is necessary).")> _
    <SortOrder(1003)> _
    Public Property PollInterval As TimeSpan
        Get
            Return _PollInterval
        End Get
        Set(value As TimeSpan)
            ' Zero and negative intervals are ignored silently. An accepted change restarts
            ' the cycle through Poll.
            If value > TimeSpan.Zero Then
                _PollInterval = value
                ' React to poll rate change if necessary
                If Not ValueChangesAreEventDriven Then Poll()
            End If
        End Set
    End Property
    ''' <summary>
    ''' This initializer calls an overridable property during construction, before the derived
    ''' class's fields are set. An override must not depend on instance state. After
    ''' deserialization, the persisted value is used instead.
    ''' </summary>
    Private _PollInterval As TimeSpan = DefaultPollInterval

    ''' <summary>
    ''' Provides a hook by which triggers may alter the period of the interval at which the triggerable
    ''' underlying is polled (if polling is necessary).
    ''' </summary>
    ''' <value>The default period of the poll interval an instance of the trigger's type of triggerable.</value>
    ''' <remarks>One minute is suggested as a default.</remarks>
    Protected Overridable ReadOnly Property DefaultPollInterval As TimeSpan
        Get
            ' The base default is one minute.
            Return TimeSpan.FromMinutes(1)
        End Get
    End Property

    ''' <summary>
    ''' Whether or not the underlying triggerable takes the responsibility of notifying its
    ''' values changes (i.e., is event driven).
    ''' </summary>
    Protected MustOverride ReadOnly Property ValueChangesAreEventDriven As Boolean

    ''' <summary>
    ''' Implements the polling logic to extract the latest value of the triggerable.
    ''' </summary>
    ''' <returns>The polled value.</returns>
    ''' <remarks>Implementors should be wary of throwing exceptions. Under situations where
    ''' there is insufficient configuration information to poll the underlying triggerable, the
    ''' default poll implementation catches exceptions and assigns their text the generated error
    ''' presentation of the value, provided it cannot be produced by a poll. The method must alternatively, 
    ''' when an exception is thrown, provide as assessment of the error condition not necessarily based on the
    ''' underlying triggerable. The precedence of the value and the thrown exception is not currently supported.</remarks>
    Protected MustOverride Function PollValue() As Object

#End Region

#Region "Trigger Configuraition"

    ''' <summary>
    ''' Creates a default set of thresholds for a specific instance of the trigger.
    ''' </summary>
    ''' <returns>The default trigger.</returns>
    Public Function CreateDefaultTrigger() As TriggerThresholds
        ' A clone is returned, so the DefaultTrigger instance itself is never added to a
        ' monitor through this path.
        Return DefaultTrigger.Clone
    End Function

    ''' <summary>
    ''' Provides a hook for implementors of the <see cref="CreateDefaultTrigger"></see> hook to allow
    ''' creation of default triggers to be performed, by the popultating of the value to an instance
    ''' of the customised trigger and returning the product.
    ''' </summary>
    ''' <value>An appropriate instance of the trigger.</value>
    <Browsable(False)> _
    <DataMember()> _
    Public MustOverride Property DefaultTrigger As TriggerThresholds

#End Region

#Region "Value Presentation"

    ''' <summary>
    ''' Occurs when the underlying triggerable's value changes, or the last poll returns an error.
    ''' </summary>
    ''' <param name="Sender">The monitor which has changed. This may not be the current monitor, as in
    ''' the case of a temporary monitor.</param>
    ''' <param name="Args">Supplementary information about the current value of the monitor.</param>
    Event ValueChanged(ByVal Sender As Monitor, ByVal Args As MonitorValueChangedEventArgs)

    ''' <summary>
    ''' Raises the the <see cref="ValueChanged"></see> event.
    ''' </summary>
    ''' <param name="NewValue">The new value of the triggerable underlying the monitor.</param>
    Protected Sub RaiseValueChanged(ByVal NewValue As Object)
        ' Every notification ends the polling state, even when the monitor is disabled and
        ' nothing is raised.
        Polling = False
        If Enabled Then
            Log.InfoFormat("{0}: Value changed to {1}", Description, NewValue)
            ' A successful value clears the error, so ValuePresentation switches back to the
            ' value.
            LastError = Nothing
            RaiseEvent ValueChanged(Me, New MonitorValueChangedEventArgs(NewValue, GetValuePresentationHook(NewValue)))
        End If
    End Sub

    Private LastError As Exception

    ''' <summary>
    ''' Repeated errors with the same message raise ValueChanged only once. For example, two
    ''' consecutive "Timed out" failures produce a single event, although LastError still holds
    ''' the newer exception.
    ''' </summary>
    Protected Sub RaiseValueChanged(ByVal ValueError As Exception)
        Polling = False
        If Enabled Then
            Dim ErrorChanged As Boolean = True
            If LastError IsNot Nothing Then ErrorChanged = (LastError.Message <> ValueError.Message)
            LastError = ValueError
            If ErrorChanged Then RaiseEvent ValueChanged(Me, New MonitorValueChangedEventArgs(ValueError))
        End If
    End Sub

    ''' <summary>
    ''' Provides a textual representation of the specified numerical value, for use by the 
    ''' <see cref="ValuePresentation"></see> method and other builtin methods of presenting
    ''' number-based values.
    ''' </summary>
    ''' <param name="Value">A valid number value, as of the <see cref="ValueType">ValueType</see> declared
    ''' for this monitor.</param>
    ''' <returns>A string representing the value.</returns>
    Protected Overridable Function GetValuePresentationHook(ByVal Value As Object) As String
        ' Nothing would throw here. ValuePresentation guards against Nothing, and
        ' GetValuePresentation catches, but RaiseValueChanged calls this hook directly.
        Return Value.ToString
    End Function

    ''' <summary>
    ''' Returns the textual presentation of the specified value, or the equivalent textual
    ''' representation of the exception that occured when presenting that value.
    ''' </summary>
    ''' <param name="Value">The object to be presented.</param>
    ''' <returns>A string yielding the textual presentation of the object, or the equivalent
    ''' presentation of the exception that occured in deriving the appropriate presentation of
    ''' that object.</returns>
    Public Function GetValuePresentation(ByVal Value As Object) As String
        ' An exception while presenting becomes the presentation text, so this method does not
        ' throw because of the hook.
        Dim ValuePresentation As String = String.Empty
        Try
            ValuePresentation = GetValuePresentationHook(Value)
        Catch ex As Exception
            ValuePresentation = ex.Message.Trim
        End Try
        Return ValuePresentation
    End Function

#End Region

#Region "Numerical Presentation"

    ''' <summary>
    ''' Whether or not this monitor allows its polled value to be viewed numerically (as further partitioned
    ''' by the implementation of <see cref="PossibleValues"></see> and <see cref="Value"></see>. This value
    ''' may change in response to a change in the underling triggerable, but it cannot otherwise be changed
    ''' by way of the monitor's instance methods.
    ''' </summary>
    ''' <value>True if however the monitor supports a numerical presentation of its polled value, else false.
    ''' Implementing monitors are, by default, considered not to support numerical presentation.</value>
    <Browsable(False)> _
    Public Overridable ReadOnly Property SupportsNumericalValues As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Assuming <see cref="SupportsNumericalValues">SupportsNumericalValues</see>, yield
    ''' a double precision floating point representation of value of the implementing instance
    ''' of <see cref="Monitor"></see> for the specified paramater <paramref name="Value">Value</paramref>,
    ''' where 0 represents the least possible value and 1 represents the greatest.
    ''' </summary>
    ''' <returns>A double precision floating point number between 0 and 1 inclusive.</returns>
    ''' <remarks>This method will never invoked by the toolkit if <see cref="SupportsNumericalValues">SupportsNumericalValues</see>
    ''' is False with respect to the relevant monitor, and thus monitors are encouraged to throw appropriate 
    ''' exceptions if this value is false.</remarks>
    Public Overridable Function GetNumericalValue(ByVal Value As Object) As Double
        ' The default passes the value through CDbl without scaling. Values that are not
        ' already proportions between 0 and 1 need an override, and values that cannot be
        ' converted throw InvalidCastException.
        Return CDbl(Value)
    End Function

#End Region

#Region "Value History"

    ''' <summary>
    ''' Tracks the recent history of values obtained from the underlying monitorable.
    ''' </summary>
    <Browsable(False)> _
    Public Property History As MonitorHistory
        Get
            Return _History
        End Get
        Private Set(value As MonitorHistory)
            Me._History = value
        End Set
    End Property
    Private _History As MonitorHistory

    ''' <summary>
    ''' Prepares the monitor for removal by purging the accumulated history of
    ''' polled values. This occurs because the history is not persisted.
    ''' </summary>
    Public Sub PrepareForRemoval()
        ' The history is not persisted, so clearing it loses nothing that would be saved.
        History.Clear()
    End Sub

#End Region

    ''' <summary>
    ''' LastError is read under the reader lock.
    ''' </summary>
    Protected ReadOnly Property HasValueError As Boolean
        Get

            ' Check for a last error
            Dim LastPollGeneratedError As Boolean = False
            Using New ReaderWriterLockAcquirer(Lock, AcquisitionMode.Reading, System.Threading.Timeout.Infinite)
                LastPollGeneratedError = LastError IsNot Nothing
            End Using
            Return LastPollGeneratedError

        End Get
    End Property

End Class
