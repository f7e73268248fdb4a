' Produces a random Integer between a configurable Minimum and Maximum, both inclusive, on every
' poll. It is a test monitor, kept out of property browsing by Browsable(False). Minimum and
' Maximum are serialized data members guarded by the base Lock, and both feed the generated
' description. The Random generator is not serialized, so a deserialization hook recreates it
' before any poll can use it.
Imports PropertyTools.Wpf
Imports System.ComponentModel
Imports System.Runtime.Serialization

<Category("Testing"), _
Browsable(False), _
Description("An example monitor that monitors a subject whose value is a random integer in a specified range."), _
DataContract(), _
DisplayName("Random Integer")> _
Public Class RandomIntegerMonitor
    Inherits Monitor
    Public Sub New()
    End Sub
    Public Sub New(ByVal Parent As AlertingComposite)
        MyBase.New(Parent)
    End Sub
    Protected Overrides ReadOnly Property GeneratedDescription() As String
        Get
            ' With the default bounds this reads "Random Integer (1 - 10)".
            Return String.Format("Random Integer ({0} - {1})", Minimum, Maximum)
        End Get
    End Property
    Protected Overrides ReadOnly Property NamesOfPropertiesUsedByGeneratedDescription() As System.Collections.Generic.IEnumerable(Of String)
        Get
            Return New String() {"Minimum", "Maximum"}
        End Get
    End Property
    Public Overrides ReadOnly Property ValueType() As System.Type
        Get
            Return GetType(Integer)
        End Get
    End Property
    Public Overrides ReadOnly Property SupportsNumericalValues() As Boolean
        Get
            Return True
        End Get
    End Property
    Protected Overrides ReadOnly Property ValueChangesAreEventDriven() As Boolean
        Get
            Return False
        End Get
    End Property
    Protected Overrides ReadOnly Property DefaultPollInterval() As System.TimeSpan
        Get
            Return TimeSpan.FromSeconds(1)
        End Get
    End Property
    Public Overrides Property DefaultTrigger() As TriggerThresholds
        Get
            ' Created only on first read, so a trigger assigned beforehand is kept.
            If _DefaultTrigger Is Nothing Then _DefaultTrigger = New RangeTriggerThresholds(Of Integer)(4, 8)
            Return _DefaultTrigger
        End Get
        Set(ByVal value As TriggerThresholds)
            _DefaultTrigger = value
        End Set
    End Property
    Private _DefaultTrigger As TriggerThresholds
    ''' <summary>
    ''' Not a DataMember, so it is left out of serialization and has to be rebuilt in
    ''' DeserialisationConstructor.
    ''' </summary>
    Private Generator As New Random
    Protected Overrides Function PollValue() As Object
        ' Random.Next excludes its upper bound, so adding 1 makes Maximum reachable: bounds 1 and
        ' 10 give Next(1, 11), which yields 1 to 10. If Minimum is greater than Maximum + 1, Next
        ' throws ArgumentOutOfRangeException. Equal bounds return that value every time. A Maximum
        ' of Integer.MaxValue overflows the addition.
        Return Generator.Next(Minimum, Maximum + 1)
    End Function
    <DataMember(), Category("Range"), Description("The minimum value (inclusive) for the range across which values will be randomly generated."), SortOrder(2000)> _
    Public Property Minimum() As Integer
        Get
            Dim MinValue As Integer = 1
            Lock.AcquireReaderLock(System.Threading.Timeout.Infinite)
            Try
                MinValue = _Minimum
            Finally
                Lock.ReleaseReaderLock()
            End Try
            Return MinValue
        End Get
        Set(ByVal value As Integer)
            Lock.AcquireWriterLock(System.Threading.Timeout.Infinite)
            Try
                _Minimum = value
            Finally
                Lock.ReleaseWriterLock()
            End Try
            ' Raised after the writer lock is released. Minimum is not compared with Maximum here,
            ' so an inverted range only shows up when PollValue calls Random.Next.
            RaisePropertyChanged("Minimum")
        End Set
    End Property
    ''' <summary>
    ''' The initializer applies to newly constructed instances; after deserialization, the
    ''' DataMember value is assigned through the setter instead.
    ''' </summary>
    Dim _Minimum As Integer = 1
    <DataMember(), Category("Range"), Description("The maximum value (inclusive) for the range across which values will be randomly generated."), SortOrder(2001)> _
    Public Property Maximum() As Integer
        Get
            Dim MaxValue As Integer = 10
            Lock.AcquireReaderLock(System.Threading.Timeout.Infinite)
            Try
                MaxValue = _Maximum
            Finally
                Lock.ReleaseReaderLock()
            End Try
            Return MaxValue
        End Get
        Set(ByVal value As Integer)
            Lock.AcquireWriterLock(System.Threading.Timeout.Infinite)
            Try
                _Maximum = value
            Finally
                Lock.ReleaseWriterLock()
            End Try
            RaisePropertyChanged("Maximum")
        End Set
    End Property
    Dim _Maximum As Integer = 10
    ''' <summary>
    ''' OnDeserializing runs before the data members are restored, and data-contract deserialization
    ''' runs neither constructors nor field initializers. Without this hook, Generator would be
    ''' Nothing and PollValue would fail.
    ''' </summary>
    <OnDeserializing()> _
    Private Sub DeserialisationConstructor(ByVal Context As StreamingContext)
        'Restore non-serializable variables to their freshly instantiated state
        Generator = New Random
    End Sub
End Class
