' Polls a Windows event log on the local computer or on a parent machine. It reports the message
' of the newest entry that passes the optional type and message filters and was written within
' EntryTimeout. The log name drives both configuration and the generated description, so an
' instance without one shows as unconfigured. The target machine comes from the base class's
' parent lookup, and OnTargetMachineChanged points the EventLog at it. An empty result is shown as
' "No Recent Entries". By default only Error entries match, message filtering is off and the
' timeout is one minute.
Imports System.Runtime.Serialization
Imports System.ComponentModel
Imports System.Diagnostics

<DataContract()> _
<DisplayName("Event Log")> _
<Description("Monitors the event log")> _
<Category("System")> _
Public Class EventLogMonitor : Inherits MachineTargettableMonitor

#Region " Constructors"

    Public Sub New()
    End Sub

    Public Sub New(ByVal Parent As AlertingComposite)
        MyBase.New(Parent)
    End Sub

    ''' <summary>
    ''' Deserialisation skips field initialisers. Creating the EventLog here matters because the
    ''' Name data member is restored through its setter, which writes to EventLog.Log.
    ''' </summary>
    <OnDeserializing()> _
    Private Sub DeserialisationConstructor(ByVal Context As System.Runtime.Serialization.StreamingContext)
        EventLog = New EventLog
        _MessageFilter = New FilterSettings
    End Sub

#End Region

    Dim _DefaultTrigger As TriggerThresholds

    Public Overrides Property DefaultTrigger() As TriggerThresholds
        Get
            ' Built on first read, so a deserialised instance with no stored trigger still gets
            ' one.
            If _DefaultTrigger Is Nothing Then
                _DefaultTrigger = New StringEmptyTriggerThresholds(True)
            End If
            Return _DefaultTrigger
        End Get
        Set(ByVal value As TriggerThresholds)
            _DefaultTrigger = value
        End Set
    End Property

    Protected Overrides ReadOnly Property GeneratedDescription() As String
        Get
            Return Name
        End Get
    End Property

    Protected Overrides ReadOnly Property NamesOfPropertiesUsedByGeneratedDescription() As System.Collections.Generic.IEnumerable(Of String)
        Get
            ' Lets the base class raise a Description change when Name changes while no user
            ' description is set.
            Return New String() {"Name"}
        End Get
    End Property

    Public Overrides ReadOnly Property ValueType() As System.Type
        Get
            Return GetType(String)
        End Get
    End Property

    Protected Overrides Function PollValue() As Object
        Dim myLastMessage As String = String.Empty
        Dim myEntry As Object
        ' The entries are copied into a typed list so LastOrDefault can pick the last matching
        ' entry in collection order.
        Dim myAllEntries As New List(Of EventLogEntry)
        For Each myEntry In EventLog.Entries
            myAllEntries.Add(myEntry)
        Next
        Dim myMatchingEntry As EventLogEntry = myAllEntries.LastOrDefault( _
            Function(Entry As EventLogEntry)
                ' With the type filter off, every entry passes this step. The message regex is
                ' tried only on entries that passed it.
                Dim myIsMatch As Boolean = Not UseTypeFilter Or Entry.EntryType = TypeFilter
                If myIsMatch And UseMessageFilter Then myIsMatch = MessageFilter.Regex.IsMatch(Entry.Message)
                Return myIsMatch
            End Function)
        If myMatchingEntry IsNot Nothing Then
            ' Example: with the default one-minute EntryTimeout, a match written 90 seconds ago
            ' yields an empty string, which is presented as "No Recent Entries".
            Dim myTimeElapsed As TimeSpan = DateTime.Now - myMatchingEntry.TimeWritten
            If myTimeElapsed < EntryTimeout Then myLastMessage = myMatchingEntry.Message
        End If
        Return myLastMessage
    End Function

    Protected Overrides Function GetValuePresentationHook(ByVal Value As Object) As String
        ' Empty and Nothing both map to the placeholder text; any other message is returned
        ' unchanged.
        Return IIf(String.IsNullOrEmpty(Value), "No Recent Entries", Value)
    End Function

    Protected Overrides ReadOnly Property ValueChangesAreEventDriven() As Boolean
        Get
            ' Changes are found only by calling PollValue, not through event-log notifications.
            Return False
        End Get
    End Property

    Protected Overrides Sub GetUnconfiguredProperties(ByRef UnconfiguredPropertyNames As System.Collections.Generic.List(Of String))
        If String.IsNullOrEmpty(Name) Then UnconfiguredPropertyNames.Add("Name")
    End Sub

    Protected Overrides Sub OnTargetMachineChanged()
        ' EventLog uses "." for the local computer, so Machine's default "localhost" address is
        ' translated here.
        If TargetMachine.Address = "localhost" Then
            EventLog.MachineName = "."
        Else
            EventLog.MachineName = TargetMachine.Address
        End If
    End Sub

    <DataMember()> _
    <PropertyTools.Wpf.SortOrder(2000)> _
    <Category("Log")> _
    <Description("The name of the log to be monitored (for example, Application).")> Property Name() As String
        Get
            Return EventLog.Log
        End Get
        Set(ByVal value As String)
            ' The log name is kept only in the EventLog object, not in a separate field.
            EventLog.Log = value
            RaisePropertyChanged("Name")
            ' Passes an empty string, the same value PollValue returns when nothing matches, so no
            ' message from the previous log stays shown.
            RaiseValueChanged(String.Empty)
        End Set
    End Property

    <DataMember()> _
    <PropertyTools.Wpf.SortOrder(3000)> _
    <PropertyTools.Wpf.Optional()> _
    <Description("If filtering by type, only entries of this type will be monitored.")> _
    <DisplayName("Type Filter")> _
    <Category("Filtering")> Property TypeFilter() As EventLogEntryType
        Get
            Return _TypeFilter
        End Get
        Set(ByVal Value As EventLogEntryType)
            _TypeFilter = Value
            RaisePropertyChanged("TypeFilter")
        End Set
    End Property

    <DataMember()> _
    <PropertyTools.Wpf.SortOrder(3001)> _
    <PropertyTools.Wpf.Optional()> _
    <Description("Filters log entries by their message.")> _
    <DisplayName("Message Filter")> _
    <Category("Filtering")> Property MessageFilter() As FilterSettings
        Get
            Return _MessageFilter
        End Get
        Set(ByVal value As FilterSettings)
            _MessageFilter = value
            RaisePropertyChanged("MessageFilter")
        End Set
    End Property

    <DataMember()> _
    <Browsable(False)> _
    Property UseMessageFilter() As Boolean
        Get
            Return _UseMessageFilter
        End Get
        Set(ByVal value As Boolean)
            _UseMessageFilter = value
            RaisePropertyChanged("UseMessageFilter")
        End Set
    End Property

    <DataMember()> _
    <Description("Enables filtering by log entry type.")> _
    <DisplayName("Filter By Type")> _
    <Browsable(False)> _
    <Category("Filtering")> Property UseTypeFilter() As Boolean
        Get
            Return _UseTypeFilter
        End Get
        Set(ByVal value As Boolean)
            _UseTypeFilter = value
            RaisePropertyChanged("UseTypeFilter")
        End Set
    End Property

    <DataMember()> _
    <PropertyTools.Wpf.SortOrder(1000000)> _
    <DisplayName("Entry Timeout")> _
    <Description("The time span for relevancy of a log entry.")> _
    <Category("Advanced")> Public Property EntryTimeout() As TimeSpan
        Get
            Return _EntryTimeout
        End Get
        Set(ByVal value As TimeSpan)
            _EntryTimeout = value
            RaisePropertyChanged("EntryTimeout")
        End Set
    End Property
    ''' <summary>
    ''' Only entries newer than this span count in PollValue.
    ''' </summary>
    Dim _EntryTimeout As TimeSpan = TimeSpan.FromMinutes(1.0)

    Dim _EventLog As New EventLog
    Private Property EventLog() As EventLog
        Get
            ' Re-created on demand if the field has been set to Nothing.
            If _EventLog Is Nothing Then _EventLog = New EventLog
            Return _EventLog
        End Get
        Set(ByVal value As EventLog)
            _EventLog = value
        End Set
    End Property
    ''' <summary>
    ''' Because UseTypeFilter starts as True, a new monitor matches only Error entries.
    ''' </summary>
    Dim _TypeFilter As EventLogEntryType = EventLogEntryType.Error
    Dim _MessageFilter As New FilterSettings
    Dim _UseMessageFilter As Boolean = False
    Dim _UseTypeFilter As Boolean = True
End Class
