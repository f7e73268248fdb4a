Imports System.ComponentModel
Imports System.Runtime.Serialization
Imports PropertyTools.Wpf

<DataContract(), Description("Appends entries to an event log."), DisplayName("Event Log"), Category("System")> _
Public Class EventLogAction
    Inherits TriggerAction

    ''' <summary>
    ''' Name has no backing field. It reads and writes the Log of the EventLog instance, so it
    ''' depends on that instance existing.
    ''' </summary>
    <DataMember()> _
    <Description("The name of the log to which entries will be appended (for example, Application)."), Category("Log"), SortOrder(2000)> _
    Public Property Name As String
        Get
            Return EventLog.Log
        End Get
        Set(value As String)
            EventLog.Log = value
            Me.RaisePropertyChanged("Name")
        End Set
    End Property

    <DataMember()> _
    <Description("The source for the event log entries."), Category("Entries"), SortOrder(3000)> _
    Public Property Source As String
        Get
            Return _Source
        End Get
        Set(value As String)
            _Source = value
            Me.RaisePropertyChanged("Source")
        End Set
    End Property
    ''' <summary>
    ''' Field initialisers do not run during data contract deserialisation. A Source absent from
    ''' the stored data therefore stays Nothing rather than taking this default.
    ''' </summary>
    Private _Source As String = "Alert Monitor"

    <DataMember()> _
    <Description("The type of the event log entries."), Category("Entries"), SortOrder(3001)> _
    Public Property EntryType As EventLogEntryType
        Get
            Return _EntryType
        End Get
        Set(value As EventLogEntryType)
            _EntryType = value
            Me.RaisePropertyChanged("EntryType")
        End Set
    End Property
    Private _EntryType As EventLogEntryType = EventLogEntryType.Error

    ''' <summary>
    ''' Recreated in OnDeserializing because the initialiser is skipped during deserialisation.
    ''' Without it, setting Name while loading would fail.
    ''' </summary>
    Private EventLog As New EventLog

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Runs before any member is assigned, so the Name setter already has an EventLog to write
    ''' into.
    ''' </summary>
    <OnDeserializing()> _
    Private Sub DeserialisationConstructor(Context As StreamingContext)
        EventLog = New EventLog
    End Sub

    Protected Overrides Sub ExecuteHook(Subject As String, Message As String)
        ' Subject and message are joined with a colon. For example, "Disk" and "Low" become
        ' "Disk: Low".
        ' Written through the instance, so the entry goes to the log in Name.
        EventLog.Source = Source
        EventLog.WriteEntry(String.Format("{0}: {1}", Subject, Message), EntryType)
    End Sub

#Region "UI"
    ''' <summary>
    ''' Returns a description of the configuration of the agent.
    ''' </summary>
    Protected Overrides ReadOnly Property GeneratedDescription As String
        Get
            ' Only the log name is shown, which matches the single name reported below.
            Return Name
        End Get
    End Property

    ''' <summary>
    ''' Returns the names of the properties used to generate the description.
    ''' </summary>
    Protected Overrides ReadOnly Property NamesOfPropertiesUsedByGeneratedDescription As IEnumerable(Of String)
        Get
            Return New String() {"Name"}
        End Get
    End Property

#End Region

End Class
