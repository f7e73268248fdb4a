' Reports, as a Boolean, whether a Windows service is running on the local or a remote machine.
' Setting the service code or name, changing the target machine, or polling only schedules work:
' BeginRefreshService arms a one-shot timer. RefreshService later refreshes the ServiceController
' on a timer thread, copies its resolved code and name back into the fields, and passes the
' outcome to SetPolledValue or RaiseValueChanged. Until that happens, empty code and name fields
' hold the shared "Updating..." placeholder, which the description and the unconfigured check
' treat as empty. Change notifications for the service details come from the refresh, not from the
' setters.
Imports System.Runtime.Serialization
Imports System.ComponentModel
Imports PropertyTools.Wpf
Imports System.ServiceProcess
Imports System.Threading

<DataContract(), _
DisplayName("Service Status"), _
Description("Monitors a service's status in the Service Control Manager."), _
Category("Services")> _
Public Class ServiceActiveMonitor
    Inherits MachineTargettableMonitor
#Region "Constructors"
    Public Sub New()
    End Sub
    Public Sub New(ByVal Parent As AlertingComposite)
        MyBase.New(Parent)
    End Sub
    ''' <summary>
    ''' Only the code is supplied; the display name is filled in by the refresh that the ServiceCode
    ''' setter schedules.
    ''' </summary>
    Public Sub New(ByVal Parent As AlertingComposite, ByVal ServiceCode As String)
        MyBase.New(Parent)
        Me.ServiceCode = ServiceCode
    End Sub
    ''' <summary>
    ''' OnDeserializing runs before data members are restored, and data-contract deserialization
    ''' skips field initializers. The timer and monitor object must therefore exist before the
    ''' ServiceCode setter calls BeginRefreshService during loading.
    ''' </summary>
    <OnDeserializing()>
    Private Sub DeserialisationConstructor(ByVal Context As StreamingContext)
        'Restore non-serializable variables to their freshly instantiated state
        ServiceRefreshTimer = New Timer(AddressOf RefreshService)
        RefreshServiceLock = New Object
    End Sub
#End Region
#Region "Sample & Trigger Configuration"
    Public Overrides Property DefaultTrigger() As TriggerThresholds
        Get
            ' Created lazily on first read, so a trigger assigned beforehand is kept.
            If _DefaultTrigger Is Nothing Then _DefaultTrigger = New BooleanTriggerThresholds(True)
            Return _DefaultTrigger
        End Get
        Set(ByVal value As TriggerThresholds)
            _DefaultTrigger = value
        End Set
    End Property
    Private _DefaultTrigger As TriggerThresholds
    Public Overrides ReadOnly Property ValueType() As Type
        Get
            Return GetType(Boolean)
        End Get
    End Property
#End Region
#Region "Service Details"
    ''' <summary>
    ''' Not a DataMember: only ServiceCode is persisted, and the display name is recovered from the
    ''' Service Control Manager by the refresh.
    ''' </summary>
    <Category("Service"), _
    DisplayName("Service Name"), _
    Description("The full display name of the service, as found in the Service Control Manager."), _
    SortOrder(2001)> _
    Public Property ServiceName() As String
        Get
            Dim DisplayName As String = String.Empty
            Lock.AcquireReaderLock(Timeout.Infinite)
            Try
                DisplayName = _ServiceName
            Finally
                Lock.ReleaseReaderLock()
            End Try
            Return DisplayName
        End Get
        Set(ByVal value As String)
            Lock.AcquireWriterLock(Timeout.Infinite)
            Try
                _ServiceName = value
                ' InitialiseService takes the writer lock again on the same thread, so the base
                ' Lock must allow the writer to re-enter. The controller is pointed at the current
                ' target machine before its name is set.
                InitialiseService()
                ' RefreshService later reads Controller.ServiceName back into _ServiceCode, so the
                ' code follows the chosen display name.
                Service.DisplayName = value
                BeginRefreshService()
            Finally
                Lock.ReleaseWriterLock()
            End Try
            'Don't raise the property changed event: this is handled by the background service refresh thread
        End Set
    End Property
    Private _ServiceName As String = String.Empty
    <DataMember(), _
    Category("Service"), _
    DisplayName("Service Code"), _
    Description("The short code for the service, used to identify it in the Service Control Manager."), _
    SortOrder(2000)> _
    Public Property ServiceCode() As String
        Get
            Dim Code As String = String.Empty
            Lock.AcquireReaderLock(Timeout.Infinite)
            Try
                Code = _ServiceCode
            Finally
                Lock.ReleaseReaderLock()
            End Try
            Return Code
        End Get
        Set(ByVal value As String)
            Lock.AcquireWriterLock(Timeout.Infinite)
            Try
                ' Mirror of the ServiceName setter, and the only one of the two that is
                ' serialized. Loading a saved monitor therefore rebuilds the controller and
                ' schedules a refresh from the code alone.
                _ServiceCode = value
                InitialiseService()
                Service.ServiceName = value
                BeginRefreshService()
            Finally
                Lock.ReleaseWriterLock()
            End Try
            'Don't raise the property changed event: this is handled by the background service refresh thread
        End Set
    End Property
    Private _ServiceCode As String = String.Empty
    Private Sub RaiseServicePropertiesChanged()
        RaisePropertyChanged("ServiceCode")
        RaisePropertyChanged("ServiceName")
    End Sub
#End Region
#Region "GeneratedDescriptionHook"
    Protected Overrides ReadOnly Property GeneratedDescription() As String
        Get
            'Use the service's name, unless this is empty, in which case use the service code
            Dim ServiceDescription As String = ServiceName
            ' While a refresh is pending the name may still be "Updating...", so the code is shown
            ' instead. If both are placeholders, the description reads "Updating...".
            If String.IsNullOrEmpty(ServiceDescription) Or ServiceDescription = UpdatingText Then ServiceDescription = ServiceCode
            Return ServiceDescription
        End Get
    End Property
    Protected Overrides ReadOnly Property NamesOfPropertiesUsedByGeneratedDescription() As System.Collections.Generic.IEnumerable(Of String)
        Get
            ' Both are listed because the description can come from either one.
            Return New String() {"ServiceName", "ServiceCode"}
        End Get
    End Property
#End Region
#Region "GetValuePresentationHook"
    Protected Overrides Function GetValuePresentationHook(ByVal Value As Object) As String
        ' Value is the Boolean from RefreshService, so True shows "Running" and False shows
        ' "Stopped". States such as paused or starting also show "Stopped", since they only fail
        ' the Running test.
        Return IIf(Value, System.ServiceProcess.ServiceControllerStatus.Running.ToString, System.ServiceProcess.ServiceControllerStatus.Stopped.ToString)
    End Function
#End Region
#Region "Polling"
    Protected Overrides Function PollValue() As Object
        ' Schedules an asynchronous refresh. The reading itself arrives later through
        ' SetPolledValue, so the Nothing returned here carries no service state.
        BeginRefreshService()
        Return Nothing
    End Function
    Protected Overrides ReadOnly Property ValueChangesAreEventDriven() As Boolean
        Get
            Return False
        End Get
    End Property
#End Region
#Region "Target Machine Configuration"
    Protected Overrides Sub GetUnconfiguredProperties(ByRef UnconfiguredPropertyNames As System.Collections.Generic.List(Of String))
        ' A placeholder code means no refresh has resolved a service yet, so both fields are
        ' reported as unconfigured together.
        If String.IsNullOrEmpty(ServiceCode) Or ServiceCode = UpdatingText Then
            UnconfiguredPropertyNames.Add("Service Code")
            UnconfiguredPropertyNames.Add("Service Name")
        End If
    End Sub
    Protected Overrides Sub OnTargetMachineChanged()
        TargetService()
    End Sub
    Private Sub TargetService()
        Lock.AcquireWriterLock(Timeout.Infinite)
        Try
            If Not Service Is Nothing And Not TargetMachine Is Nothing Then
                ' Nothing, empty and "localhost" all mean the local machine. Only the remote
                ' branch schedules a refresh here; the ServiceCode and ServiceName setters
                ' schedule their own after calling this.
                If TargetMachine.Address = "localhost" Or String.IsNullOrEmpty(TargetMachine.Address) Then
                    Service.MachineName = "." 'Service controller refers to local machine with dot
                Else
                    Service.MachineName = TargetMachine.Address
                    BeginRefreshService()
                End If
            End If
        Finally
            Lock.ReleaseWriterLock()
        End Try
    End Sub
#End Region
#Region "Current Service Properties"
    Private _Service As ServiceController
    ''' <summary>
    ''' Read under the base Lock so that RefreshService can compare its own copy with this property
    ''' by reference and discard results if they differ.
    ''' </summary>
    Private Property Service() As ServiceController
        Get
            Dim ServiceController As ServiceController = Nothing
            Lock.AcquireReaderLock(Timeout.Infinite)
            Try
                ServiceController = _Service
            Finally
                Lock.ReleaseReaderLock()
            End Try
            Return ServiceController
        End Get
        Set(ByVal value As ServiceController)
            Lock.AcquireWriterLock(Timeout.Infinite)
            Try
                _Service = value
            Finally
                Lock.ReleaseWriterLock()
            End Try
        End Set
    End Property
    ''' <summary>
    ''' Creates the controller only on first use, then retargets it on every call, so the current
    ''' machine is applied before each new code or name.
    ''' </summary>
    Private Sub InitialiseService()
        Lock.AcquireWriterLock(Timeout.Infinite)
        Try
            If Service Is Nothing Then
                Service = New ServiceController
            End If
            TargetService()
        Finally
            Lock.ReleaseWriterLock()
        End Try
    End Sub
#End Region
#Region "Background Service Refresh Thread"
    ''' <summary>
    ''' Shared by all instances and written into the code and name fields themselves, so every
    ''' placeholder comparison must use this same string.
    ''' </summary>
    Private Shared UpdatingText As String = "Updating..."
    ''' <summary>
    ''' Created with no due time, so it stays idle until BeginRefreshService arms it. Its callbacks
    ''' run on thread-pool threads.
    ''' </summary>
    Private ServiceRefreshTimer As New Timer(AddressOf RefreshService)
    ''' <summary>
    ''' Guards RefreshService alone, separately from the base Lock, so overlapping timer callbacks
    ''' never refresh at the same time.
    ''' </summary>
    Private RefreshServiceLock As New Object
    Private Sub BeginRefreshService()
        ' Fills only empty fields, so a code or name that is already configured stays visible
        ' while the refresh is pending.
        If String.IsNullOrEmpty(_ServiceCode) Then _ServiceCode = UpdatingText
        If String.IsNullOrEmpty(_ServiceName) Then _ServiceName = UpdatingText
        ' Fires once after half a second, since an infinite period disables repeats. Calls within
        ' that half second push it back, so a burst of changes yields one refresh.
        ServiceRefreshTimer.Change(TimeSpan.FromSeconds(0.5), Timeout.InfiniteTimeSpan)
    End Sub
    Private Sub RefreshService()
        ' A zero timeout makes an overlapping callback return immediately instead of waiting for
        ' the refresh in progress.
        If System.Threading.Monitor.TryEnter(RefreshServiceLock, 0) Then
            Try
                Dim Controller As ServiceController = Service
                ' Runs outside the base Lock, so a slow call to a remote Service Control Manager
                ' does not hold up the property getters and setters.
                Controller.Refresh()
                ' Starts from the current Value, so if the controller's details are not read, the
                ' value re-posted below is unchanged.
                Dim Running As Boolean = [Value]
                Dim PropertiesChanged As New List(Of String)
                Dim Ex As Exception = Nothing
                Lock.AcquireReaderLock(Timeout.Infinite)
                Try
                    ' If the Service property no longer returns the same controller, its results
                    ' are discarded and the current Value is posted again.
                    If Controller Is Service Then
                        Try
                            If Not Controller.ServiceName = _ServiceCode Then
                                PropertiesChanged.Add("ServiceCode")
                                _ServiceCode = Controller.ServiceName
                            End If
                            If Not Controller.DisplayName = _ServiceName Then
                                PropertiesChanged.Add("ServiceName")
                                _ServiceName = Controller.DisplayName
                            End If
                            ' Any of these reads throws for a service that cannot be found on the
                            ' target machine. The exception lands in the catch below and sends the
                            ' refresh down the error path.
                            Running = Controller.Status = ServiceControllerStatus.Running
                        Catch ex2 As Exception
                            Ex = ex2
                        End Try
                    End If
                Finally
                    Lock.ReleaseReaderLock()
                End Try
                ' On failure, only placeholder text is cleared back to empty, so real names are
                ' kept and the fields do not stay "Updating...". The exception is then passed on
                ' as the value change.
                If Ex IsNot Nothing Then
                    'Get rid of any updating strings, under the lock that the setters take
                    Lock.AcquireWriterLock(Timeout.Infinite)
                    Try
                        If _ServiceCode = UpdatingText Then
                            _ServiceCode = String.Empty
                            PropertiesChanged.Add("ServiceCode")
                        End If
                        If _ServiceName = UpdatingText Then
                            _ServiceName = String.Empty
                            PropertiesChanged.Add("ServiceName")
                        End If
                    Finally
                        Lock.ReleaseWriterLock()
                    End Try
                    RaiseValueChanged(Ex)
                Else
                    ' On success, the Boolean goes through SetPolledValue, which is how
                    ' PollValue's deferred reading reaches the base class.
                    SetPolledValue(Running)
                End If
                'Notify any service detail property changes AFTER updating the polled service value
                For Each PropertyName As String In PropertiesChanged
                    ' Raised outside the base Lock, so handlers can read ServiceCode and
                    ' ServiceName back without blocking.
                    RaisePropertyChanged(PropertyName)
                Next
            Finally
                ' Released in Finally, so an exception from Controller.Refresh, for example for an
                ' unreachable machine, does not leave later callbacks unable to enter.
                System.Threading.Monitor.Exit(RefreshServiceLock)
            End Try
        End If
    End Sub
#End Region
End Class
