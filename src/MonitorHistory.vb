Imports log4net
Imports System.Data.SqlServerCe
Imports System.IO
Imports System.Text
Imports System.Threading
Imports System.Xml.Serialization
Imports PriraTo.Threading

''' <summary>
''' Stores the change history for a monitor
''' </summary>
''' <remarks>
''' This is intended as a way of storing the value change history for a monitor.
''' While the actual implementation of storage is up to the class, all access to the event must take place through this interface.
''' </remarks>
Public Class MonitorHistory
    ''' <summary>
    ''' Maximum retention period permitted for this history
    ''' </summary>
    Private Shared MaximumRetentionPeriod As New TimeSpan(28, 0, 0, 0) ' 4 weeks

    ''' <summary>
    ''' Log for logging things
    ''' </summary>
    Private Shared ReadOnly Log As ILog = LogManager.GetLogger(GetType(MonitorHistory))

    ''' <summary>
    ''' Events are loaded before the timer exists, so the timer never repeats values while the
    ''' loaded history is still being filled in.
    ''' </summary>
    Public Sub New(Monitor As Monitor)
        Me.Monitor = Monitor
        LoadEvents()

        ' Insert repeated events every hour
        GranularityTimer = New System.Threading.Timer(Sub() InsertRepeatedValueEvents(DateTime.UtcNow, True, Monitor.Value), Nothing, HistoryGranularity, HistoryGranularity)
    End Sub

#Region "Storage"
    ''' <summary> 
    ''' The monitor with which this history is associated.
    ''' </summary>
    Public Property Monitor As Monitor
        Get
            Return _Monitor
        End Get
        Private Set(value As Monitor)
            ' Handlers come off the old monitor before going onto the new one, so one history
            ' never records events from two monitors. Setting Nothing only detaches.
            If _Monitor IsNot Nothing Then
                RemoveHandler _Monitor.ValueChanged, AddressOf RecordValueChange
                RemoveHandler _Monitor.AlertRaised, AddressOf RecordRaisedAlert
                RemoveHandler _Monitor.AlertLowered, AddressOf RecordLoweredAlert
            End If
            _Monitor = value
            If _Monitor IsNot Nothing Then
                AddHandler _Monitor.ValueChanged, AddressOf RecordValueChange
                AddHandler _Monitor.AlertRaised, AddressOf RecordRaisedAlert
                AddHandler _Monitor.AlertLowered, AddressOf RecordLoweredAlert
            End If
        End Set
    End Property
    ''' <summary>
    ''' Monitor
    ''' </summary>
    Private _Monitor As Monitor

    ''' <summary>
    ''' History for this monitor
    ''' </summary>
    Private History As New List(Of MonitorHistoryEvent)

    ''' <summary>
    ''' Reader / writer lock for History
    ''' </summary>
    Private Lock As New ReaderWriterLock

    ''' <summary>
    ''' Time of the earliest recorded numeric value event
    ''' </summary>
    Public ReadOnly Property EarliestRecordedNumericValueEventTime As DateTime
        Get
            ' Returns the current time when the monitor has no numeric values or no value change
            ' has been recorded yet.
            Dim EarliestTime As DateTime = DateTime.UtcNow
            If Monitor.SupportsNumericalValues Then
                Using ReaderLock As New ReaderWriterLockAcquirer(Lock, AcquisitionMode.Reading)
                    ' The first match is the earliest only because History is kept in time order:
                    ' appended as events occur and loaded ORDER BY Time.
                    Dim EarliestHistoryEvent = History.FirstOrDefault(Function(e) e.Type = MonitorHistoryEvent.EventType.ValueChange)
                    If EarliestHistoryEvent IsNot Nothing Then
                        EarliestTime = EarliestHistoryEvent.Time
                    End If
                End Using
            End If
            Return EarliestTime
        End Get
    End Property

    ''' <summary>
    ''' Gets the current set of events that represent numerical values
    ''' </summary>
    Private Function GetNumericValueHistory() As IEnumerable(Of MonitorHistoryEvent)
        If Monitor.SupportsNumericalValues Then
            Using ReaderLock As New ReaderWriterLockAcquirer(Lock, AcquisitionMode.Reading)
                Return History.Where(Function(e) e.Type = MonitorHistoryEvent.EventType.ValueChange)
            End Using
        Else
            Return New List(Of MonitorHistoryEvent)
        End If
    End Function

    ''' <summary>
    ''' Gets the mean and standard deviation of the recorded values
    ''' </summary>
    Public Function GetMeanAndStandardDeviation(ByRef Mean As Double, ByRef StandardDeviation As Double) As Boolean
        ' Mean and StandardDeviation are left untouched when this returns False. That happens for
        ' a non-numeric monitor or when no value change is held.
        Dim Retval As Boolean = False
        If Monitor.SupportsNumericalValues Then
            Using LockToken As New ReaderWriterLockAcquirer(Lock, AcquisitionMode.Reading)
                ' The sequence is evaluated lazily, so it is read while this outer reader lock is
                ' still held.
                Dim NumericValues = GetNumericValueHistory()

                If NumericValues.Any Then
                    ' Events whose value is Nothing count as zero here, because NumericalValue
                    ' returns zero for them.
                    Mean = NumericValues.Average(Function(e) e.NumericalValue)
                    Dim MeanValue As Double = Mean
                    ' Standard deviation is based on the mean square deviation of the samples from the averge value
                    Dim SquaredDeviations = From e In NumericValues
                                            Select Math.Pow(e.NumericalValue - MeanValue, 2)
                    ' Population deviation, dividing by the count. Values 2,4,4,4,5,5,7,9 give
                    ' mean 5, squared deviations averaging 4, and deviation 2.
                    StandardDeviation = Math.Sqrt(SquaredDeviations.Average())
                    Retval = True
                End If
            End Using
        End If
        Return Retval
    End Function

    ''' <summary>
    ''' Gets the current history
    ''' </summary>
    Public Function GetCurrentHistory() As List(Of MonitorHistoryEvent)
        Dim Retval As List(Of MonitorHistoryEvent) = Nothing
        Using LockToken As New ReaderWriterLockAcquirer(Lock, AcquisitionMode.Reading)
            ' A copy, so callers can enumerate without the lock. The event objects themselves are
            ' still shared with History.
            Retval = New List(Of MonitorHistoryEvent)(History)
        End Using
        Return Retval
    End Function
#End Region

#Region "History Events"
    ''' <summary>
    ''' Indicates that a history event was recorded
    ''' </summary>
    Public Event HistoryEventRecorded(Source As MonitorHistory, HistoryEvent As MonitorHistoryEvent)

    ''' <summary>
    ''' Raises the HistoryEventRecorded event
    ''' </summary>
    ''' <param name="HistoryEvent">History event recorded</param>
    Protected Sub RaiseHistoryEventRecorded(HistoryEvent As MonitorHistoryEvent)
        RaiseEvent HistoryEventRecorded(Me, HistoryEvent)
    End Sub

    ''' <summary>
    ''' Indicates a history event was purged
    ''' </summary>
    ''' <param name="Source">Monitor history</param>
    ''' <param name="HistoryEvent">Event</param>
    Public Event HistoryEventPurged(Source As MonitorHistory, HistoryEvent As MonitorHistoryEvent)

    ''' <summary>
    ''' Raises the HistoryEventPurged event
    ''' </summary>
    ''' <param name="HistoryEvent">History event purged</param>
    Protected Sub RaiseHistoryEventPurged(HistoryEvent As MonitorHistoryEvent)
        RaiseEvent HistoryEventPurged(Me, HistoryEvent)
    End Sub
#End Region

#Region "History Management"
    ''' <summary>
    ''' Period of time for which history should be retrained
    ''' </summary>
    Public Property HistoryRetentionPeriod As TimeSpan
        Get
            Return _HistoryRetentionPeriod
        End Get
        Set(value As TimeSpan)
            _HistoryRetentionPeriod = value
            ' The maximum is shared by every history and only ever grows. Setting 35 days here
            ' makes the database sweep keep 35 days of every monitor's rows.
            If value > MaximumRetentionPeriod Then
                MaximumRetentionPeriod = value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Retention period
    ''' </summary>
    Private _HistoryRetentionPeriod As New TimeSpan(28, 0, 0, 0) ' 4 weeks

    ''' <summary>
    ''' Minimum period for which a single event will be recorded
    ''' </summary>
    Public Property HistoryGranularity As New TimeSpan(1, 0, 0)

    ''' <summary>
    ''' Time at which history was last purged
    ''' </summary>
    Private LastPurgeTime As DateTime = DateTime.UtcNow - HistoryRetentionPeriod

    ''' <summary>
    ''' Gets the connection string for the Alerter database
    ''' </summary>
    Private Shared ReadOnly Property DatabaseConnectionString As String
        Get
            ' One database file holds all monitors' history. Rows are told apart by MonitorId.
            Return String.Format("Data Source={0};", DatabasePath)
        End Get
    End Property

    Private Shared ReadOnly Property DatabasePath As String
        Get
            Return Path.Combine(AlertingAgent.ConfigurationDirectory.FullName, "Alerter.sdf")
        End Get
    End Property

    ''' <summary>
    ''' Creates the Alerter database with its MonitorHistory table, unless the database exists.
    ''' </summary>
    Public Shared Sub CreateDatabaseIfMissing()
        If File.Exists(DatabasePath) Then Return
        Call New SqlCeEngine(DatabaseConnectionString).CreateDatabase()
        Using Connection As New SqlCeConnection(DatabaseConnectionString)
            Connection.Open()
            Using Command As New SqlCeCommand("CREATE TABLE MonitorHistory (Time DATETIME NOT NULL, MonitorId NVARCHAR(36) NOT NULL, EventType INT NOT NULL, Value NTEXT, Message NVARCHAR(100), AlertLevel INT)", Connection)
                Command.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Handler for when a value is changed
    ''' </summary>
    ''' <param name="Monitor">Monitor</param>
    ''' <param name="Args">Value change arguments</param>
    Private Sub RecordValueChange(Monitor As Monitor, Args As MonitorValueChangedEventArgs)
        Dim Now As DateTime = DateTime.UtcNow
        Dim ShouldStoreEvent As Boolean = True

        ' StoreEvent runs inside this write lock, so HistoryEventRecorded handlers and the
        ' database insert run while it is held.
        Using LockToken As New ReaderWriterLockAcquirer(Lock, AcquisitionMode.Writing)
            ' See if we need to store an event
            Dim LastHistoryEvent = History.LastOrDefault(Function(x) x.Type = MonitorHistoryEvent.EventType.ValueChange)
            If LastHistoryEvent IsNot Nothing Then
                Dim TimeSinceLastChange As TimeSpan = Now - LastHistoryEvent.Time
                ' Strictly greater. With a 1 hour granularity, a change exactly 1 hour after the
                ' last stored value is dropped, and so are all earlier ones.
                ShouldStoreEvent = (TimeSinceLastChange > HistoryGranularity) ' Only store if it is time to store
            End If

            If ShouldStoreEvent Then
                Dim NewEvent As MonitorHistoryEvent = Nothing

                If Args.ValueError Is Nothing Then
                    NewEvent = New MonitorHistoryEvent(Monitor, Now, MonitorHistoryEvent.EventType.ValueChange, Args.Value)
                Else
                    ' A String argument selects the message-only constructor, so Value stays
                    ' Nothing.
                    NewEvent = New MonitorHistoryEvent(Monitor, Now, MonitorHistoryEvent.EventType.ValueError, Args.ValueError.Message)
                End If

                ' Need to raise value changed
                StoreEvent(NewEvent)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Records an alert raised event
    ''' </summary>
    ''' <param name="Source">Alerting component raising alert</param>
    ''' <param name="Alert">Alert</param>
    Private Sub RecordRaisedAlert(Source As AlertingComponent, Alert As AlertEventArgs)
        Dim Now As DateTime = DateTime.UtcNow
        ' Alert events are never throttled. Every raise and lower is stored.
        Dim HistoryEvent As New MonitorHistoryEvent(Monitor, Now, MonitorHistoryEvent.EventType.AlertRaised, Alert.Value, Alert.AlertLevel, Alert.Message)
        StoreEvent(HistoryEvent)
    End Sub

    ''' <summary>
    ''' Records an alert loweted event
    ''' </summary>
    ''' <param name="Source">Alerting component reporting end of alert</param>
    Private Sub RecordLoweredAlert(Source As AlertingComponent)
        Dim Now As DateTime = DateTime.UtcNow
        ' CObj forces the value constructor. A bare Nothing would bind to the message-only
        ' overload, and the alert level would not be set.
        Dim HistoryEvent As New MonitorHistoryEvent(Monitor, Now, MonitorHistoryEvent.EventType.AlertLowered, CObj(Nothing), AlertState.Acceptable)
        StoreEvent(HistoryEvent)
    End Sub

    ''' <summary>
    ''' Performs common storage tasks
    ''' </summary>
    ''' <param name="HistoryEvent">Event to store</param>
    Private Sub StoreEvent(HistoryEvent As MonitorHistoryEvent)
        Using LockToken As New ReaderWriterLockAcquirer(Lock, AcquisitionMode.Writing)
            ' History and subscribers are updated even when GenerateActivity is off. Only the
            ' database write depends on it.
            History.Add(HistoryEvent)
            If HistoryEvent.Type = MonitorHistoryEvent.EventType.ValueChange Then
                ' The timer repeats this event's time and value.
                LastValueEvent = HistoryEvent
            End If
        End Using
        RaiseHistoryEventRecorded(HistoryEvent)

        If AlertingAgent.GenerateActivity Then
            Try
                Using Connection As New SqlCeConnection(DatabaseConnectionString)
                    Connection.Open()
                    Using Command As New SqlCeCommand("INSERT INTO MonitorHistory (Time, MonitorId, EventType, Value, Message, AlertLevel) VALUES (@Time, @MonitorId, @EventType, @Value, @Message, @AlertLevel)", Connection)
                        ' Set values
                        Command.Parameters.AddWithValue("@Time", HistoryEvent.Time)
                        Command.Parameters.AddWithValue("@MonitorId", Monitor.Id)
                        Command.Parameters.AddWithValue("@EventType", HistoryEvent.Type)

                        ' Convert value to XML if it is supplied (and serialise it)
                        Dim Serialisation As String = Nothing
                        If HistoryEvent.Value IsNot Nothing Then
                            Serialisation = SerialiseValue(HistoryEvent.Value)
                        End If
                        ' A value of Nothing is stored as NULL and loads back as Nothing.
                        Command.Parameters.AddWithValue("@Value", IIf(HistoryEvent.Value Is Nothing, DBNull.Value, Serialisation))

                        ' Set message content (short, if supplied)
                        Dim Message As String = Nothing
                        If Not String.IsNullOrEmpty(HistoryEvent.Message) Then
                            Message = HistoryEvent.Message
                            Const MaximumLength As Integer = 100
                            ' Messages are cut to 100 characters in the database only. The
                            ' in-memory event keeps the full text.
                            If Message.Length > MaximumLength Then
                                Message = Message.Substring(0, MaximumLength)
                            End If
                        End If
                        Command.Parameters.AddWithValue("@Message", IIf(Message Is Nothing, DBNull.Value, Message))

                        ' Enter the alert level if we have set it
                        Dim AlertLevelNeeded As Boolean = (HistoryEvent.Type = MonitorHistoryEvent.EventType.AlertLowered) Or (HistoryEvent.Type = MonitorHistoryEvent.EventType.AlertRaised)
                        ' Only alert events store a level. For other events NULL is written, and
                        ' it loads back as Acceptable.
                        Command.Parameters.AddWithValue("@AlertLevel", IIf(AlertLevelNeeded, HistoryEvent.AlertLevel, DBNull.Value))

                        ' Execute
                        Command.ExecuteNonQuery()
                    End Using
                End Using
            Catch ex As Exception
                ' Failures are only logged, so memory and database can differ until the next load.
                Log.ErrorFormat("Error storing event: {0}", ex.Message)
            End Try
        End If

        ' Called after every store. It limits itself to one run per granularity.
        PurgeOldHistory()
    End Sub

    ''' <summary>
    ''' Purges old history
    ''' </summary>
    Private Sub PurgeOldHistory()
        ' Only run this every granularity period
        Dim Now As DateTime = DateTime.UtcNow
        Dim TimeSinceLastPurge As TimeSpan = Now - LastPurgeTime
        ' With a 1 hour granularity and 28 day retention, at most one purge runs per hour, and it
        ' drops events older than now minus 28 days.
        If TimeSinceLastPurge > HistoryGranularity Then
            LastPurgeTime = DateTime.UtcNow
            Dim EarliestRetainedTime As DateTime = DateTime.UtcNow - HistoryRetentionPeriod
            Dim PurgedEventCondition = Function(e As MonitorHistoryEvent) e.Time < EarliestRetainedTime
            Using LockToken As New ReaderWriterLockAcquirer(Lock, AcquisitionMode.Writing)
                ' If the first event is not too old, just exit
                If History.FirstOrDefault(PurgedEventCondition) IsNot Nothing Then
                    ' We are definitely purging at least one item
                    Dim PurgedEvents As New List(Of MonitorHistoryEvent)(History.TakeWhile(PurgedEventCondition))
                    History = New List(Of MonitorHistoryEvent)(History.SkipWhile(PurgedEventCondition))

                    ' Indicate that events were purged
                    PurgedEvents.ForEach(AddressOf RaiseHistoryEventPurged)
                End If
            End Using

            ' Only do this if necessary
            PurgeOldStoredHistory(EarliestRetainedTime)
        End If
    End Sub

    ''' <summary>
    ''' Purges old stored history
    ''' </summary>
    ''' <param name="RetentionPeriodStart">Earliest time to retain history for</param>
    Private Sub PurgeOldStoredHistory(RetentionPeriodStart As DateTime)
        ' Gated like the insert, so nothing is deleted from the database when activity generation
        ' is off.
        If AlertingAgent.GenerateActivity Then
            Try
                Using Connection As New SqlCeConnection(DatabaseConnectionString)
                    Connection.Open()
                    ' This deletes this monitor's rows before its own retention start. It also
                    ' deletes every monitor's rows older than the shared maximum, 28 days unless a
                    ' history raised it.
                    Using Command As New SqlCeCommand("DELETE FROM MonitorHistory WHERE (MonitorId=@MonitorId AND Time < @RetentionPeriodStart) OR Time < @EarliestRetentionPeriodStart", Connection)
                        Command.Parameters.AddWithValue("@MonitorId", Monitor.Id)
                        Command.Parameters.AddWithValue("@RetentionPeriodStart", RetentionPeriodStart)

                        ' Don't store anything older than this
                        Dim EarliestPossiblePurgeTime As DateTime = DateTime.UtcNow - MaximumRetentionPeriod
                        Command.Parameters.AddWithValue("@EarliestRetentionPeriodStart", EarliestPossiblePurgeTime)

                        ' Execute
                        Command.ExecuteNonQuery()
                    End Using
                End Using
            Catch ex As Exception
                Log.ErrorFormat("Error purging old stored events: {0}", ex.Message)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Clears the history
    ''' </summary>
    Public Sub Clear()
        Using LockToken As New ReaderWriterLockAcquirer(Lock, AcquisitionMode.Writing)
            History.Clear()
        End Using
        ' In-memory history is cleared regardless. The database is cleared only when
        ' GenerateActivity is set.
        ClearStoredHistory()
    End Sub

    ''' <summary>
    ''' Clears storage
    ''' </summary>
    Private Sub ClearStoredHistory()
        ' A start one day ahead covers every row of this monitor timed before tomorrow.
        PurgeOldStoredHistory(DateTime.UtcNow + TimeSpan.FromDays(1)) ' ... if the retention period started tomorrow
    End Sub
#End Region

#Region "Database Loading"
    ''' <summary>
    ''' Loads the events
    ''' </summary>
    Private Sub LoadEvents()
        Dim EarliestRetainedTime As DateTime = DateTime.UtcNow - HistoryRetentionPeriod
        ' Rows past retention are deleted first, so only retained rows are read back.
        PurgeOldStoredHistory(EarliestRetainedTime)
        ' The write lock is held for the whole load. InsertRepeatedValueEvents takes it again
        ' inside.
        Using LockToken As New ReaderWriterLockAcquirer(Lock, AcquisitionMode.Writing)
            History.Clear()
            Try
                Using Connection As New SqlCeConnection(DatabaseConnectionString)
                    Connection.Open()
                    Using Command As New SqlCeCommand("SELECT * FROM MonitorHistory WHERE MonitorId=@MonitorId ORDER BY Time", Connection)
                        Command.Parameters.AddWithValue("@MonitorId", Monitor.Id)
                        ' Execute
                        Using Reader As SqlCeDataReader = Command.ExecuteReader()
                            Do While Reader.Read()
                                Dim HistoryEvent As MonitorHistoryEvent = Nothing

                                ' Read back fields
                                Dim Time As DateTime = Reader.GetDateTime(Reader.GetOrdinal("Time"))
                                Dim MonitorId As String = Reader.GetString(Reader.GetOrdinal("MonitorId"))
                                ' Event type and alert level are stored as enum integers, so the enum
                                ' order must stay fixed.
                                Dim EventType As MonitorHistoryEvent.EventType = CType(Reader.GetInt32(Reader.GetOrdinal("EventType")), MonitorHistoryEvent.EventType)
                                Dim Value As Object = Nothing
                                If Not IsDBNull(Reader("Value")) Then
                                    ' Values are read back as Monitor.ValueType. A row that fails to
                                    ' deserialise ends the load, and the events read before it are
                                    ' kept.
                                    Value = DeserialiseValue(Reader.GetString(Reader.GetOrdinal("Value")))
                                End If
                                Dim Message As String = Nothing
                                If Not IsDBNull(Reader("Message")) Then
                                    Message = Reader.GetString(Reader.GetOrdinal("Message"))
                                End If
                                Dim AlertLevel As AlertState = AlertState.Acceptable
                                If Not IsDBNull(Reader("AlertLevel")) Then
                                    AlertLevel = CType(Reader.GetInt32(Reader.GetOrdinal("AlertLevel")), AlertState)
                                End If

                                ' Insert repeated events up to this point
                                InsertRepeatedValueEvents(Time, False)

                                ' Build history event
                                Select Case EventType
                                    Case MonitorHistoryEvent.EventType.ValueChange
                                        HistoryEvent = New MonitorHistoryEvent(Monitor, Time, EventType, Value)
                                        LastValueEvent = HistoryEvent
                                    Case MonitorHistoryEvent.EventType.ValueError
                                        HistoryEvent = New MonitorHistoryEvent(Monitor, Time, EventType, Message)
                                    Case MonitorHistoryEvent.EventType.AlertRaised
                                        HistoryEvent = New MonitorHistoryEvent(Monitor, Time, EventType, Value, AlertLevel, Message)
                                    Case MonitorHistoryEvent.EventType.AlertLowered
                                        ' CObj selects the value constructor, as when the event was
                                        ' recorded.
                                        HistoryEvent = New MonitorHistoryEvent(Monitor, Time, EventType, CObj(Nothing), AlertState.Acceptable)
                                End Select

                                ' Store event
                                History.Add(HistoryEvent)
                            Loop
                        End Using
                    End Using
                End Using

                ' Ensure that repeated events are inserted until now ...
                InsertRepeatedValueEvents(DateTime.UtcNow, False)
            Catch ex As Exception
                ' A failure leaves History holding the events read before it.
                Log.ErrorFormat("Error storing event: {0}", ex.Message)
            End Try
        End Using
    End Sub
#End Region

#Region "Value Streaming"
    ''' <summary>
    ''' The last event that indicated the value
    ''' </summary>
    Private LastValueEvent As MonitorHistoryEvent = Nothing

    ''' <summary>
    ''' Timer that inserts repeated value events
    ''' </summary>
    Private GranularityTimer As System.Threading.Timer

    ''' <summary>
    ''' Inserts a series of events (of type ValueChange) with the appropriate time granularity from the last 
    ''' recorded time up to the present time
    ''' </summary>
    ''' <param name="TargetTime">Target time</param>
    Private Sub InsertRepeatedValueEvents(TargetTime As DateTime, Optional RaiseRecordedEvent As Boolean = True, Optional Value As Object = Nothing)
        ' LastValueEvent is read and written under the write lock, as when a change is stored.
        Using New ReaderWriterLockAcquirer(Lock, AcquisitionMode.Writing)
            ' Nothing is repeated until a value change has been recorded or loaded.
            If LastValueEvent Is Nothing Then
                Return
            End If

            Dim TimeSinceLastEvent As TimeSpan = TargetTime - LastValueEvent.Time
            ' The loop steps from the last value event by the granularity. Last value at 10:00,
            ' granularity 1 hour, target 13:30: it inserts 11:00, 12:00 and 13:00, then stops because
            ' 30 minutes is not greater.
            Do While TimeSinceLastEvent > HistoryGranularity
                ' Insert last event
                If Value Is Nothing Then
                    ' Once Value is set, every inserted event carries that same value. The timer
                    ' passes the monitor's current value, so later ones do not reuse the old one.
                    Value = LastValueEvent.Value
                End If
                LastValueEvent = New MonitorHistoryEvent(Monitor, LastValueEvent.Time + HistoryGranularity, MonitorHistoryEvent.EventType.ValueChange, Value)
                Using LockToken As New ReaderWriterLockAcquirer(Lock, AcquisitionMode.Writing)
                    ' Repeated events go to memory only and are never written to the database, so a
                    ' reload rebuilds them from stored rows.
                    History.Add(LastValueEvent)
                End Using
                If RaiseRecordedEvent Then
                    RaiseHistoryEventRecorded(LastValueEvent)
                End If

                ' Move on
                TimeSinceLastEvent = TargetTime - LastValueEvent.Time
            Loop
        End Using
    End Sub
#End Region

#Region "Serialisation"
    ''' <summary>
    ''' Serialises the value
    ''' </summary>
    ''' <param name="Value">Value to serialise</param>
    ''' <returns>Serialised form of value</returns>
    Private Function SerialiseValue(Value As Object) As String
        ' Get serialiser
        Dim Serialiser As New XmlSerializer(Monitor.ValueType)

        ' Serialise
        Dim Stream As New MemoryStream(1000)
        Serialiser.Serialize(Stream, Value)

        ' Read back in as a string ...
        Stream.Flush()
        Stream.Seek(0, SeekOrigin.Begin)
        Dim Reader As New StreamReader(Stream)
        Dim Retval As String = Reader.ReadToEnd()
        ' Closing the reader also closes the memory stream.
        Reader.Close()

        Return Retval
    End Function

    ''' <summary>
    ''' Deserialises a value
    ''' </summary>
    ''' <param name="ValueSerialisation">Value serialisation</param>
    ''' <returns>Value deserialised</returns>
    Private Function DeserialiseValue(ValueSerialisation As String) As Object
        ' Get serialiser
        Dim Serialiser As New XmlSerializer(Monitor.ValueType)

        ' Create memory stream
        ' UTF-8, the encoding that the serialised XML declares.
        Dim Bytes As Byte() = Encoding.UTF8.GetBytes(ValueSerialisation)
        Dim Stream As New MemoryStream(Bytes)

        ' Deserialise
        Dim Retval As Object = Serialiser.Deserialize(Stream)
        Stream.Close()

        Return Retval
    End Function
#End Region
End Class
