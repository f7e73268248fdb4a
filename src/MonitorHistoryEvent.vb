''' <summary>
''' An event in monitor history
''' </summary>
Public Class MonitorHistoryEvent
    Public Enum EventType
        ''' <summary>
        ''' Stored in the database as its integer. Inserting or reordering members changes the
        ''' meaning of existing rows.
        ''' </summary>
        ValueChange ' Value has been changed
        ValueError ' Indicates failure in attempting to determine value
        AlertRaised
        AlertLowered
    End Enum

    ''' <summary>
    ''' The monitor for which this event was obtained
    ''' </summary>
    Private Monitor As Monitor

    Public Sub New(Monitor As Monitor, Time As DateTime, Type As EventType, Value As Object, Optional AlertLevel As AlertState = AlertState.Acceptable, Optional Message As String = Nothing)
        Me.Monitor = Monitor
        Me.Time = Time
        Me.Type = Type
        Me.Value = Value
        Me.AlertLevel = AlertLevel
        Me.Message = Message
    End Sub

    ''' <summary>
    ''' Used for value errors. Value stays Nothing and the alert level stays Acceptable.
    ''' </summary>
    Public Sub New(Monitor As Monitor, Time As DateTime, Type As EventType, Message As String)
        Me.Monitor = Monitor
        Me.Time = Time
        Me.Type = Type
        Me.Message = Message
    End Sub

    ''' <summary>
    ''' Time at which the event occurred
    ''' </summary>
    Public Property Time As DateTime

    ''' <summary>
    ''' Type of event
    ''' </summary>
    Public Property Type As EventType

    ''' <summary>
    ''' Value for the event (if possible)
    ''' </summary>
    Public Property Value As Object

    ''' <summary>
    ''' If value is a number, this gets the value as a number, otherwise this is set to zero
    ''' </summary>
    Public ReadOnly Property NumericalValue As Double
        Get
            If Not Value Is Nothing And Monitor.SupportsNumericalValues Then
                Return Monitor.GetNumericalValue(Value)
            Else
                ' Nothing converts to 0.0 for a Double, so missing or non-numeric values read as
                ' zero.
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Value presentation string
    ''' </summary>
    Public ReadOnly Property ValuePresentation As String
        Get
            Dim Retval As String = String.Empty
            If Value IsNot Nothing Then
                ' An empty string is returned when there is no value, without asking the monitor.
                Retval = Monitor.GetValuePresentation(Value)
            End If
            Return Retval
        End Get
    End Property

    ''' <summary>
    ''' Message associated with the event, as necessary
    ''' </summary>
    Public Property Message As String

    ''' <summary>
    ''' Alert level
    ''' </summary>
    Public Property AlertLevel As AlertState = AlertState.Acceptable
End Class
