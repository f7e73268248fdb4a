' Measures how long a network service takes to accept a connection and, optionally, to take a
' script and reply with text matching a pattern, publishing the elapsed time as the monitor's
' value. PollValue starts one asynchronous attempt at a time and keeps it in ActiveConnection.
' ConnectionStepComplete then drives the attempt through its connect, send and receive steps via
' SendScript, WaitForResponse and ValidateResponse. The attempt ends either when
' CompleteConnectionProcess sets Value or when a failure is published through RaiseValueChanged.
' Changing a connection setting cancels the attempt in flight under the shared Lock, so the next
' poll starts with the new settings.
#Region "Imports"

Imports PriraTo
Imports PriraTo.ExtensionMethodsForTimeSpan
Imports PriraTo.Threading
Imports System.Net.Sockets
Imports System.Text
Imports System.Runtime.Serialization
Imports System.Text.RegularExpressions
Imports PropertyTools.Wpf
Imports System.ComponentModel

#End Region

<Serializable(), DataContract, Description("Monitors a service's responsiveness, by connecting as a client."), DisplayName("Service Responsiveness"), Category("Services")> Public Class ServiceResponsiveMonitor
    Inherits MachineTargettableMonitor

#Region "Constructors"

    Sub New()
    End Sub

    Sub New(ByVal Parent As AlertingComposite)
        MyBase.New(Parent)
    End Sub

    ''' <summary>
    ''' Data contract deserialisation skips field initialisers and constructors. This gives
    ''' _ExpectedResponse a fresh FilterSettings before the stored members are applied, so it is not
    ''' left as Nothing when the stored data has none.
    ''' </summary>
    <OnDeserializing()> _
    Private Sub DeserialisationConstructor(ByVal Context As StreamingContext)
        _ExpectedResponse = New FilterSettings
    End Sub

#End Region

#Region "Overridden properties and overloads"

    Private _DefaultTrigger As TriggerThresholds
    Public Overrides Property DefaultTrigger() As TriggerThresholds
        Get
            ' Created on first read and then kept, so later reads return the same instance until
            ' the setter replaces it.
            If _DefaultTrigger Is Nothing Then
                _DefaultTrigger = New VarianceTriggerThresholds(False, True)
            End If
            Return _DefaultTrigger
        End Get
        Set(ByVal value As TriggerThresholds)
            _DefaultTrigger = value
        End Set
    End Property

    Public Overrides ReadOnly Property ValueType() As System.Type
        Get
            Return GetType(TimeSpan)
        End Get
    End Property

    Public Overrides ReadOnly Property SupportsNumericalValues() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides Function GetNumericalValue(ByVal Value As Object) As Double
        ' Converts the measured time to seconds; for example, an elapsed time of 1 second 250
        ' milliseconds gives 1.25.
        Return CType(Value, TimeSpan).TotalSeconds
    End Function

    Protected Overrides ReadOnly Property GeneratedDescription() As String
        Get
            ' Reads as host and port; for example, a machine described as web01 on port 80 gives
            ' "web01:80". Only Port is listed as an input, so changes to the machine description
            ' are relayed by OnTargetMachineDescriptionChanged instead.
            Return String.Format("{0}:{1}", TargetMachine.Description, Port)
        End Get
    End Property

    Protected Overrides ReadOnly Property NamesOfPropertiesUsedByGeneratedDescription() As System.Collections.Generic.IEnumerable(Of String)
        Get
            Return New String() {"Port"}
        End Get
    End Property

    Protected Overrides Sub OnTargetMachineDescriptionChanged()
        Me.RaisePropertyChanged("Description")
    End Sub

    ''' <summary>
    ''' Always returns Nothing, because the measurement arrives later through the callbacks. With
    ''' the default 80-second timeout, both socket timeouts become 80000 ms. A socket is built on
    ''' every call, but when an attempt is already active the new socket is closed unused and the
    ''' running attempt is left alone, so attempts never overlap.
    ''' </summary>
    Protected Overrides Function PollValue() As Object
        Dim ConnectionTimer As New Stopwatch
        Dim Connection As New Socket(AddressFamily, SocketType.Stream, Protocol)
        Connection.SendTimeout = CInt(ConnectionTimeout.TotalMilliseconds)
        Connection.ReceiveTimeout = Connection.SendTimeout

        ConnectionTimer.Start()
        If ActiveConnection Is Nothing Then
            ActiveConnection = New ConnectionState(ConnectionTimer, Connection)
            Connection.BeginConnect(TargetMachine.Address, Port, AddressOf ConnectionStepComplete, ActiveConnection)
        Else
            Connection.Close()
            ' An asynchronous read ignores ReceiveTimeout, so an attempt still waiting for the
            ' expected response after ConnectionTimeout is ended here.
            Dim Waiting As ConnectionState = ActiveConnection
            If Waiting IsNot Nothing AndAlso Waiting.CurrentStep = ConnectionState.ConnectionStep.Receive AndAlso Waiting.Stopwatch.Elapsed > ConnectionTimeout Then
                ' Cleared before throwing so that the next poll can begin a fresh attempt; the
                ' exception reports whatever text had arrived.
                CancelActiveConnection()
                Throw New Exception(ConstructExpectedResponseTimeoutMessage(Waiting))
            End If
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Closing the socket makes the pending End call fail, and ConnectionStepComplete drops that
    ''' failure without reporting it. This is called from PollValue and also from setters that
    ''' already hold the writer lock.
    ''' </summary>
    Private Sub CancelActiveConnection()
        Lock.AcquireReaderLock(System.Threading.Timeout.Infinite)
        Try

            If ActiveConnection IsNot Nothing Then
                ActiveConnection.Connection.Close()
                ActiveConnection = Nothing
            End If

        Finally
            Lock.ReleaseReaderLock()
        End Try
    End Sub

#End Region

#Region "Polling"

    ''' <summary>
    ''' The single attempt in flight, or Nothing. PollValue only connects when this is Nothing;
    ''' CompleteConnectionProcess, CancelActiveConnection and the reporting error handlers below
    ''' reset it.
    ''' </summary>
    Private ActiveConnection As ConnectionState
    ''' <summary>
    ''' Serves as the one callback for every asynchronous step. CurrentStep, set before each Begin
    ''' call, tells it which End method matches ar. Exceptions thrown by the step helpers, including
    ''' the timeout exceptions from WaitForResponse and ValidateResponse, land in the handlers below
    ''' and are published as the value.
    ''' </summary>
    Private Sub ConnectionStepComplete(ByVal ar As IAsyncResult)
        Dim State As ConnectionState = Nothing

        Try
            State = DirectCast(ar.AsyncState, ConnectionState)

            Select Case State.CurrentStep
                Case ConnectionState.ConnectionStep.Connect
                    State.Connection.EndConnect(ar)
                    SendScript(State)
                Case ConnectionState.ConnectionStep.Send
                    State.Connection.EndSend(ar)
                    WaitForResponse(State)
                Case ConnectionState.ConnectionStep.Receive
                    Dim BytesReceived As Integer = State.Connection.EndReceive(ar)
                    ValidateResponse(State, BytesReceived)
            End Select
        Catch ex As System.ObjectDisposedException
        Catch ex As System.Net.Sockets.SocketException
            ' A closed socket (ObjectDisposedException above) and an aborted connection, matched
            ' either by error code or by message text, are treated as cancellations, so nothing is
            ' reported for them.
            If ex.SocketErrorCode = Net.Sockets.SocketError.ConnectionAborted Or ex.Message = "An established connection was aborted by the software in your host machine" Then
            Else
                Dim ReportedException As Exception = ex
                ' A timeout during the receive step while an expected response is in use is
                ' reworded to show what did arrive, for example "received nothing".
                If ex.SocketErrorCode = Net.Sockets.SocketError.TimedOut And Not State Is Nothing And UseExpectedResponse Then
                    If State.CurrentStep = ConnectionState.ConnectionStep.Receive Then
                        ReportedException = New Exception(ConstructExpectedResponseTimeoutMessage(State))
                    End If
                End If
                ' Closed and cleared so the next poll can start a fresh attempt.
                If State IsNot Nothing Then State.Connection.Close()
                Me.ActiveConnection = Nothing
                Me.RaiseValueChanged(ReportedException)
            End If
        Catch ex As Exception
            ' Any other failure, such as a timeout exception thrown by a step helper, closes the
            ' socket, frees ActiveConnection and publishes the exception.
            If State IsNot Nothing Then State.Connection.Close()
            Me.ActiveConnection = Nothing
            Me.RaiseValueChanged(ex)
        End Try
    End Sub

    Private Sub SendScript(ByVal State As ConnectionState)
        If Not String.IsNullOrEmpty(Script) Then
            ' ASCII encoding sends each character outside the range 0 to 127 as '?'.
            Dim Payload() As Byte = System.Text.Encoding.ASCII.GetBytes(Script)
            State.CurrentStep = ConnectionState.ConnectionStep.Send
            State.Connection.BeginSend(Payload, 0, Payload.Length, SocketFlags.None, AddressOf ConnectionStepComplete, State)
        Else
            ' With no script, the send step is skipped and the attempt goes straight to receiving
            ' or to completion.
            WaitForResponse(State)
        End If
    End Sub

    Private Sub WaitForResponse(ByVal State As ConnectionState)
        If UseExpectedResponse Then
            ' Checked before each read, so a service that keeps sending text that never matches
            ' still fails once ConnectionTimeout has passed since PollValue started the stopwatch.
            If State.Stopwatch.Elapsed > ConnectionTimeout Then
                Throw New Exception(ConstructExpectedResponseTimeoutMessage(State))
            End If

            State.CurrentStep = ConnectionState.ConnectionStep.Receive
            ' Reads up to 8192 bytes into the attempt's buffer. Each read overwrites the buffer,
            ' so ValidateResponse copies the bytes out before another read is queued.
            State.Connection.BeginReceive(State.Buffer, 0, ConnectionState.BufferSize, SocketFlags.None, AddressOf ConnectionStepComplete, State)
        Else
            ' Without an expected response, the time taken to connect, plus the time to send any
            ' script, is the measurement.
            CompleteConnectionProcess(State)
        End If

    End Sub

    Private Sub ValidateResponse(ByVal State As ConnectionState, ByVal BytesReceived As Integer)
        ' A zero-byte read means the peer closed the connection, so it is reported as a timeout
        ' together with whatever was received.
        If BytesReceived > 0 Then
            State.ReceivedData.Append(System.Text.Encoding.ASCII.GetString(State.Buffer, 0, BytesReceived))
        Else
            Throw New Exception(ConstructExpectedResponseTimeoutMessage(State))
        End If

        ' Matched against everything received so far, so a reply split across several reads still
        ' matches once it is complete. Otherwise, another read is queued.
        If Me.ExpectedResponse.Regex.IsMatch(State.ReceivedData.ToString) Then
            CompleteConnectionProcess(State)
        Else
            WaitForResponse(State)
        End If
    End Sub

    Private Function ConstructExpectedResponseTimeoutMessage(ByVal State As ConnectionState) As String
        Dim ExpectedResponseExceptionMessage As String = "Timed out waiting for expected response; received"
        ' With no data, the message is "Timed out waiting for expected response; received
        ' nothing". Otherwise, a colon, a line break and the received text are appended.
        If State.ReceivedData.Length = 0 Then
            ExpectedResponseExceptionMessage &= " nothing"
        Else
            ExpectedResponseExceptionMessage &= String.Format(":{0}{1}", Environment.NewLine, State.ReceivedData.ToString)
        End If
        Return ExpectedResponseExceptionMessage
    End Function

    ''' <summary>
    ''' Clearing ActiveConnection before publishing lets a poll prompted by the new value start a
    ''' new attempt. The connection is closed once it is measured.
    ''' </summary>
    Private Sub CompleteConnectionProcess(ByVal State As ConnectionState)
        ' Stopped before closing, so the time taken to close the socket is not included in the
        ' measurement.
        State.Stopwatch.Stop()
        State.Connection.Close()
        ActiveConnection = Nothing
        Me.Value = State.Stopwatch.Elapsed
    End Sub

    ''' <summary>
    ''' Per-attempt state passed as the AsyncState of every Begin call, so each callback finds its
    ''' socket, stopwatch, current step and accumulated text.
    ''' </summary>
    Private Class ConnectionState
        Public Enum ConnectionStep
            Connect
            Send
            Receive
        End Enum
        Public Stopwatch As Stopwatch
        Public Connection As Socket
        Public CurrentStep As ConnectionStep = ConnectionStep.Connect
        Public ReceivedData As New StringBuilder
        Public Const BufferSize As Integer = 8192
        ''' <summary>
        ''' In VB, BufferSize here is the upper index, so the array holds 8193 bytes while each read
        ''' requests 8192.
        ''' </summary>
        Public Buffer(BufferSize) As Byte

        Public Sub New(ByVal Stopwatch As Stopwatch, ByVal Connection As Socket)
            Me.Stopwatch = Stopwatch
            Me.Connection = Connection
        End Sub
    End Class

#End Region

#Region "Value processing / presentation"

    Protected Overrides ReadOnly Property ValueChangesAreEventDriven() As Boolean
        Get
            Return False
        End Get
    End Property

    Protected Overrides Function GetValuePresentationHook(ByVal Value As Object) As String
        ' Formats the measured TimeSpan through the ToFriendlyString extension.
        Return CType(Value, TimeSpan).ToFriendlyString(3)
    End Function

#End Region

#Region "Configuration"

    Protected Overrides Sub GetUnconfiguredProperties(ByRef UnconfiguredPropertyNames As List(Of String))
        ' A port of zero or below, including the unset default of 0, is reported as unconfigured.
        If Port <= 0 Then
            UnconfiguredPropertyNames.Add("Port")
        End If
    End Sub

#Region "Properties"

#Region "Serialised properties"

    ''' <summary>
    ''' Defaults to 80 seconds. This value is used as both socket timeouts and as the limit checked
    ''' by WaitForResponse between reads.
    ''' </summary>
    Private _ConnectionTimeout As TimeSpan = TimeSpan.FromSeconds(80)
    <Description("The timeout for socket operations."), DisplayName("Connection Timeout"), Category("Advanced"), DataMember(), SortOrder(1000000)> Public Property ConnectionTimeout() As TimeSpan
        Get
            ' The value is read under the reader lock so that a setter running on another thread
            ' cannot change it mid-read. The initial value is replaced inside the Try.
            Dim ConnectionTimeoutSnapshot As TimeSpan = TimeSpan.FromSeconds(80)
            Lock.AcquireReaderLock(System.Threading.Timeout.Infinite)
            Try
                ConnectionTimeoutSnapshot = _ConnectionTimeout
            Finally
                Lock.ReleaseReaderLock()
            End Try
            Return ConnectionTimeoutSnapshot
        End Get
        Set(ByVal value As TimeSpan)
            Lock.AcquireWriterLock(System.Threading.Timeout.Infinite)
            Try
                _ConnectionTimeout = value
                ' Cancels the attempt in flight while the writer lock is still held, so the next
                ' poll uses the new timeout.
                Me.CancelActiveConnection()
            Finally
                Lock.ReleaseWriterLock()
            End Try
            ' The change notification is raised only after the writer lock has been released.
            Me.RaisePropertyChanged("ConnectionTimeout")
        End Set
    End Property

    Private _Port As Integer
    <Description("The port on which to connect."), SortOrder(2000), Category("Connection"), DataMember()> Public Property Port() As Integer
        Get
            Dim PortSnapshot As Integer = 0
            Lock.AcquireReaderLock(System.Threading.Timeout.Infinite)
            Try
                PortSnapshot = _Port
            Finally
                Lock.ReleaseReaderLock()
            End Try
            Return PortSnapshot
        End Get
        Set(ByVal value As Integer)
            Lock.AcquireWriterLock(System.Threading.Timeout.Infinite)
            Try
                _Port = value
                ' A new port takes effect on the next poll, because the current attempt is closed
                ' here.
                Me.CancelActiveConnection()
            Finally
                Lock.ReleaseWriterLock()
            End Try
            Me.RaisePropertyChanged("Port")
        End Set
    End Property

    Private _Script As String
    <Description("A command sequence to send to the service after connection (optional)."), SortOrder(1000001), Category("Advanced"), DataMember(), Height(100)> Public Property Script() As String
        Get
            Dim ScriptSnapshot As String = String.Empty
            Lock.AcquireReaderLock(System.Threading.Timeout.Infinite)
            Try
                ScriptSnapshot = _Script
            Finally
                Lock.ReleaseReaderLock()
            End Try
            Return ScriptSnapshot
        End Get
        Set(ByVal value As String)
            Lock.AcquireWriterLock(System.Threading.Timeout.Infinite)
            Try
                _Script = value
                ' A new script is sent by the next attempt, because the current one is cancelled
                ' here.
                Me.CancelActiveConnection()
            Finally
                Lock.ReleaseWriterLock()
            End Try
            Me.RaisePropertyChanged("Script")
        End Set
    End Property

    Private _ExpectedResponse As New FilterSettings
    <Description("A pattern that the response is expected to match."), SortOrder(1000002), Category("Advanced"), DataMember(), DisplayName("Expected Response ")> Public Property ExpectedResponse() As FilterSettings
        Get
            Dim ExpectedResponseSnapshot As FilterSettings = Nothing
            Lock.AcquireReaderLock(System.Threading.Timeout.Infinite)
            Try
                ExpectedResponseSnapshot = _ExpectedResponse
            Finally
                Lock.ReleaseReaderLock()
            End Try
            Return ExpectedResponseSnapshot
        End Get
        Set(ByVal value As FilterSettings)
            Lock.AcquireWriterLock(System.Threading.Timeout.Infinite)
            Try
                _ExpectedResponse = value
                ' Replacing the pattern cancels the attempt in flight, but edits made inside the
                ' existing FilterSettings object do not pass through this setter.
                Me.CancelActiveConnection()
            Finally
                Lock.ReleaseWriterLock()
            End Try
            Me.RaisePropertyChanged("ExpectedResponse")
        End Set
    End Property

    Private _UseExpectedResponse As Boolean = False
    <DataMember(), Browsable(False)> Public Property UseExpectedResponse() As Boolean
        Get
            Dim UseExpectedResponseSnapshot As Boolean = False
            Using Locker As New ReaderWriterLockAcquirer(Me.Lock, AcquisitionMode.Reading, System.Threading.Timeout.Infinite)
                UseExpectedResponseSnapshot = _UseExpectedResponse
            End Using
            Return UseExpectedResponseSnapshot
        End Get
        Set(ByVal value As Boolean)
            Using Locker As New ReaderWriterLockAcquirer(Me.Lock, AcquisitionMode.Writing, System.Threading.Timeout.Infinite)
                ' Unlike the other settings, changing this does not cancel an attempt in flight.
                ' WaitForResponse and the timeout handler read it when they run.
                _UseExpectedResponse = value
            End Using
            Me.RaisePropertyChanged("UseExpectedResponse")
        End Set
    End Property

    Private _AddressFamily As System.Net.Sockets.AddressFamily = Net.Sockets.AddressFamily.InterNetwork
    <Description("The address family to use for the connection."), SortOrder(2001), DisplayName("Address Family"), Category("Connection"), DataMember()> Public Property AddressFamily() As System.Net.Sockets.AddressFamily
        Get
            Dim AddressFamilySnapshot As Net.Sockets.AddressFamily = Net.Sockets.AddressFamily.InterNetwork
            Lock.AcquireReaderLock(System.Threading.Timeout.Infinite)
            Try
                AddressFamilySnapshot = _AddressFamily
            Finally
                Lock.ReleaseReaderLock()
            End Try
            Return AddressFamilySnapshot
        End Get
        Set(ByVal value As System.Net.Sockets.AddressFamily)
            Lock.AcquireWriterLock(System.Threading.Timeout.Infinite)
            Try
                _AddressFamily = value
                ' Cancelling here means the next poll builds its socket with the new address
                ' family.
                Me.CancelActiveConnection()
            Finally
                Lock.ReleaseWriterLock()
            End Try
            Me.RaisePropertyChanged("AddressFamily")
        End Set
    End Property

    Private _Protocol As System.Net.Sockets.ProtocolType = Net.Sockets.ProtocolType.Tcp
    <Description("The protocol with which to connect."), SortOrder(2002), Category("Connection"), DataMember()> Public Property Protocol() As System.Net.Sockets.ProtocolType
        Get
            Dim ProtocolSnapshot As Net.Sockets.ProtocolType = Net.Sockets.ProtocolType.Tcp
            Lock.AcquireReaderLock(System.Threading.Timeout.Infinite)
            Try
                ProtocolSnapshot = _Protocol
            Finally
                Lock.ReleaseReaderLock()
            End Try
            Return ProtocolSnapshot
        End Get
        Set(ByVal value As System.Net.Sockets.ProtocolType)
            Lock.AcquireWriterLock(System.Threading.Timeout.Infinite)
            Try
                _Protocol = value
                ' The protocol is combined with SocketType.Stream when PollValue builds the next
                ' socket.
                Me.CancelActiveConnection()
            Finally
                Lock.ReleaseWriterLock()
            End Try
            Me.RaisePropertyChanged("Protocol")
        End Set
    End Property

#End Region

#End Region

#End Region

End Class
