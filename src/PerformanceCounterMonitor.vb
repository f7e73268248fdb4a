' Samples one Windows performance counter on each poll and reports it as a Single-valued monitor
' reading. The counter's identity (category, counter name and instance) is stored directly on a
' lazily created System.Diagnostics.PerformanceCounter, not in separate fields. As a result, the
' public properties, their data-contract serialization and the polled value all go through that
' one object. Reads and writes of these settings take the base class's reader/writer Lock, and
' each setter raises its change notification after releasing it. Changing the target machine
' repoints the same counter object.
Imports System.ComponentModel
Imports System.Runtime.Serialization
Imports PropertyTools.Wpf

<Category("General"), _
Description("Monitors a performance counter"), _
DataContract(), _
DisplayName("Performance Counter")> _
Public Class PerformanceCounterMonitor
    Inherits MachineTargettableMonitor
    Public Sub New()
    End Sub
    Public Sub New(ByVal Parent As AlertingComposite)
        MyBase.New(Parent)
    End Sub
#Region "Counter"
    Private _Counter As Diagnostics.PerformanceCounter
    ''' <summary>
    ''' Creates the counter on first access and keeps it for the object's life. All the settings
    ''' below and PollValue depend on this one instance, so replacing it would lose the configured
    ''' category, name, instance and machine.
    ''' </summary>
    Private ReadOnly Property Counter() As Diagnostics.PerformanceCounter
        Get
            If _Counter Is Nothing Then
                _Counter = New Diagnostics.PerformanceCounter
            End If
            Return _Counter
        End Get
    End Property
#End Region
#Region "Sample & Trigger Configuration"
    ''' <summary>
    ''' Created lazily on first read, so a trigger that was assigned earlier is kept, and the
    ''' variance default appears only if none was set.
    ''' </summary>
    Public Overrides Property DefaultTrigger() As TriggerThresholds
        Get
            If _DefaultTrigger Is Nothing Then _DefaultTrigger = New VarianceTriggerThresholds
            Return _DefaultTrigger
        End Get
        Set(ByVal value As TriggerThresholds)
            _DefaultTrigger = value
        End Set
    End Property
    Private _DefaultTrigger As TriggerThresholds
    Public Overrides ReadOnly Property ValueType() As Type
        Get
            Return GetType(Single)
        End Get
    End Property
    Public Overrides ReadOnly Property SupportsNumericalValues() As Boolean
        Get
            Return True
        End Get
    End Property
    Protected Overrides ReadOnly Property GeneratedDescription() As String
        Get
            Dim InstanceString As String = String.Empty
            Dim CounterInstance As String = Instance
            ' The instance part is wrapped in parentheses only when there is one, following the
            ' usual counter-path form.
            If Not String.IsNullOrEmpty(CounterInstance) Then InstanceString = String.Format("({0})", CounterInstance)
            ' For example, Category "Processor", Instance "_Total" and Name "% Processor Time"
            ' give "\Processor(_Total)\% Processor Time". With no instance, "Memory" and
            ' "Available MBytes" give "\Memory\Available MBytes".
            Return String.Format("\{0}{1}\{2}", Category, InstanceString, Name)
        End Get
    End Property
    Protected Overrides ReadOnly Property NamesOfPropertiesUsedByGeneratedDescription() As System.Collections.Generic.IEnumerable(Of String)
        Get
            ' Must list every property that GeneratedDescription reads, using the same strings
            ' that are passed to RaisePropertyChanged.
            Return New String() {"Category", "Instance", "Name"}
        End Get
    End Property
    Protected Overrides Function PollValue() As Object
        ' NextValue returns a Single, which matches ValueType. For rate-type counters it is
        ' computed between two successive calls, so the first reading after configuration is 0.
        Return Counter.NextValue()
    End Function
    Protected Overrides ReadOnly Property ValueChangesAreEventDriven() As Boolean
        Get
            Return False
        End Get
    End Property
    Protected Overrides ReadOnly Property DefaultPollInterval() As System.TimeSpan
        Get
            ' Because each NextValue call measures against the previous one, for rate counters
            ' this interval is also the averaging window.
            Return TimeSpan.FromSeconds(1)
        End Get
    End Property
#End Region
#Region "Counter Name Parameters"
    <Category("Counter"), _
    Description("The category of the counter to monitor"), _
    DataMember(), _
    SortOrder(2000)> _
    Public Property Category() As String
        Get
            Dim CounterCategory As String = String.Empty
            ' There is no backing field: the value lives on the counter object, so the read goes
            ' straight to CategoryName under the reader lock.
            Lock.AcquireReaderLock(System.Threading.Timeout.Infinite)
            Try
                CounterCategory = Counter.CategoryName
            Finally
                Lock.ReleaseReaderLock()
            End Try
            Return CounterCategory
        End Get
        Set(ByVal value As String)
            Lock.AcquireWriterLock(System.Threading.Timeout.Infinite)
            Try
                ' Only the stored name changes here. The counter is not opened or checked, so a
                ' misspelt category is not rejected by this setter and fails only when PollValue
                ' next calls NextValue.
                Counter.CategoryName = value
            Finally
                Lock.ReleaseWriterLock()
            End Try
            ' Raised after the writer lock is released, so handlers that read the property back
            ' can take the reader lock without blocking.
            RaisePropertyChanged("Category")
        End Set
    End Property
    <Description("The name of the counter to monitor"), _
    DataMember(), _
    SortOrder(2001), _
    Category("Counter")> _
     Public Property Name() As String
        Get
            Dim CounterName As String = String.Empty
            Lock.AcquireReaderLock(System.Threading.Timeout.Infinite)
            Try
                CounterName = Counter.CounterName
            Finally
                Lock.ReleaseReaderLock()
            End Try
            Return CounterName
        End Get
        Set(ByVal value As String)
            Lock.AcquireWriterLock(System.Threading.Timeout.Infinite)
            Try
                ' Same pattern as Category: the name is held by the counter itself, and a counter
                ' that does not exist is only detected by the next NextValue call.
                Counter.CounterName = value
            Finally
                Lock.ReleaseWriterLock()
            End Try
            RaisePropertyChanged("Name")
        End Set
    End Property
    <Description("The instance of the counter to monitor"), _
    DataMember(), _
    SortOrder(2002), _
    Category("Counter")> _
    Public Property Instance() As String
        Get
            Dim CounterInstance As String = String.Empty
            Lock.AcquireReaderLock(System.Threading.Timeout.Infinite)
            Try
                CounterInstance = Counter.InstanceName
            Finally
                Lock.ReleaseReaderLock()
            End Try
            Return CounterInstance
        End Get
        Set(ByVal value As String)
            Lock.AcquireWriterLock(System.Threading.Timeout.Infinite)
            Try
                ' An empty instance is accepted; this is what counters without instances need, and
                ' GetUnconfiguredProperties does not require an instance.
                Counter.InstanceName = value
            Finally
                Lock.ReleaseWriterLock()
            End Try
            RaisePropertyChanged("Instance")
        End Set
    End Property
#End Region
#Region "GetValuePresentationHook"
    <DataMember(), _
    Category("Appearance"), _
    Description("Format string used to present the value of the performance counter (uses System.String.Format style composite format definitions)."), _
    DisplayName("Value Presentation Format"), _
    SortOrder(3000)> _
     Public Property ValuePresentationFormat() As String
        Get
            Dim Format As String = String.Empty
            Lock.AcquireReaderLock(System.Threading.Timeout.Infinite)
            Try
                ' Copied under the reader lock so that GetValuePresentationHook works with one
                ' consistent string even while a setter is running.
                Format = _ValuePresentationFormat
            Finally
                Lock.ReleaseReaderLock()
            End Try
            Return Format
        End Get
        Set(ByVal value As String)
            Lock.AcquireWriterLock(System.Threading.Timeout.Infinite)
            Try
                _ValuePresentationFormat = value
            Finally
                Lock.ReleaseWriterLock()
            End Try
            RaisePropertyChanged("ValuePresentationFormat")
        End Set
    End Property
    Private _ValuePresentationFormat As String
    ''' <summary>
    ''' Uses the configured composite format when there is one; otherwise it defers to the base
    ''' presentation.
    ''' </summary>
    Protected Overrides Function GetValuePresentationHook(ByVal Value As Object) As String
        Dim PresentationString As String = String.Empty
        Dim Format As String = ValuePresentationFormat
        If String.IsNullOrEmpty(Format) Then
            PresentationString = MyBase.GetValuePresentationHook(Value)
        Else
            ' Value is the boxed Single from PollValue, so the format "{0:F1} %" turns 12.345 into
            ' "12.3 %". A format that refers to a missing argument, such as "{1}", throws
            ' FormatException here.
            PresentationString = String.Format(Format, Value)
        End If
        Return PresentationString
    End Function
#End Region
#Region "Target Machine Configuration"
    Protected Overrides Sub OnTargetMachineChanged()
        Lock.AcquireWriterLock(System.Threading.Timeout.Infinite)
        Try
            ' Both Nothing and the literal "localhost" are treated as local. Any other address,
            ' for example "server01", is passed through as a remote machine name.
            If TargetMachine.Address Is Nothing Or TargetMachine.Address = "localhost" Then
                Counter.MachineName = "." 'Perf counter refers to local machine with dot
            Else
                Counter.MachineName = TargetMachine.Address
            End If
        Finally
            Lock.ReleaseWriterLock()
        End Try
    End Sub
#End Region
    Protected Overrides Sub GetUnconfiguredProperties(ByRef UnconfiguredPropertyNames As System.Collections.Generic.List(Of String))
        ' Only Category and Name are required; an empty Instance is valid for counters that have
        ' no instances.
        If String.IsNullOrEmpty(Category) Then UnconfiguredPropertyNames.Add("Category")
        If String.IsNullOrEmpty(Name) Then UnconfiguredPropertyNames.Add("Name")
    End Sub
End Class
