' Polls a single integer registry value, identified by an open RegistryKey plus a value name, and
' reports it as the monitored reading. Key and ValueName are stored under the base Lock. Whichever
' of the two is set second checks that the value's registry type is DWord or QWord, and rejects
' the assignment otherwise. Key itself is not a data member; the key is persisted through a
' private KeyString member, which holds the key's path and reparses it through the Key setter when
' loaded.
Imports System.Threading
Imports System.Runtime.Serialization
Imports PriraTo.Registry
Imports Microsoft.Win32
Imports System.ComponentModel
Imports PropertyTools.Wpf

<DataContract(), _
Category("System"), _
DisplayName("Registry Integer"), _
Description("Monitors an integral registry value.")> _
Public Class RegistryIntegerMonitor
    Inherits Monitor
    Public Sub New()
    End Sub
    Public Sub New(ByVal Parent As AlertingComposite)
        MyBase.New(Parent)
    End Sub
    ''' <summary>
    ''' Key is assigned before ValueName, so the type check runs once, in ValueName's setter, when
    ''' both parts are known.
    ''' </summary>
    Public Sub New(ByVal Parent As AlertingComposite, ByVal Key As RegistryKey, ByVal ValueName As String)
        MyBase.New(Parent)
        Me.Key = Key
        Me.ValueName = ValueName
    End Sub
#Region "Sample & Trigger Configuration"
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
            Return GetType(Integer)
        End Get
    End Property
    Public Overrides ReadOnly Property SupportsNumericalValues() As Boolean
        Get
            Return True
        End Get
    End Property
    Protected Overrides ReadOnly Property GeneratedDescription() As String
        Get
            ' RegistryKey.ToString gives the key's full path. For example,
            ' "HKEY_CURRENT_USER\Software\Demo" with ValueName "Count" becomes
            ' "HKEY_CURRENT_USER\Software\Demo\Count".
            Return String.Format("{0}\{1}", Key, ValueName)
        End Get
    End Property
    Protected Overrides ReadOnly Property NamesOfPropertiesUsedByGeneratedDescription() As System.Collections.Generic.IEnumerable(Of String)
        Get
            Return New String() {"Key", "ValueName"}
        End Get
    End Property
    Protected Overrides Function PollValue() As Object
        ' GetValue returns the stored data boxed, as Integer for DWord and Long for QWord, or
        ' Nothing when no value of that name exists. With no Key set this call cannot run, and
        ' GetUnconfiguredProperties reports that case as "Key".
        Return Key.GetValue(ValueName)
    End Function
    Protected Overrides ReadOnly Property ValueChangesAreEventDriven() As Boolean
        Get
            Return False
        End Get
    End Property
#End Region
#Region "Key"
    <Description("The key containing the monitored value."), _
    Category("Registry Value"), _
    SortOrder(2000)> _
     Public Property [Key]() As RegistryKey
        Get
            Dim RegistryKey As RegistryKey = Nothing
            Lock.AcquireReaderLock(Timeout.Infinite)
            Try
                RegistryKey = _Key
            Finally
                Lock.ReleaseReaderLock()
            End Try
            Return RegistryKey
        End Get
        Set(ByVal value As RegistryKey)
            Lock.AcquireWriterLock(Timeout.Infinite)
            Try
                ' The check runs before the field is replaced, so a key whose named value has the
                ' wrong type throws and leaves the previous key in place.
                If Not String.IsNullOrEmpty(ValueName) Then ValidateValueKind(value, ValueName)
                _Key = value
            Finally
                Lock.ReleaseWriterLock()
            End Try
            RaisePropertyChanged("Key")
        End Set
    End Property
    Private _Key As RegistryKey
    <DataMember()>
    Private Property KeyString() As String
        Get
            Dim KeyName As String = String.Empty
            Dim MonitoredKey = [Key]
            ' A key that is not set serializes as an empty string.
            If MonitoredKey IsNot Nothing Then KeyName = MonitoredKey.ToString()
            Return KeyName
        End Get
        Set(ByVal value As String)
            ' Going through Key rather than _Key reapplies the type check whenever ValueName is
            ' already set. Data members are restored alphabetically by default, so KeyString comes
            ' before ValueName and the check then happens in ValueName's setter.
            [Key] = RegistryExtensions.ParseKey(value, False)
        End Set
    End Property
#End Region
#Region "ValueName"
    <Description("The name of the registry value to monitor (must be an integer value)."), _
    DataMember(), _
    SortOrder(2000), _
    Category("Registry Value"), _
    DisplayName("Value Name")> _
     Public Property ValueName() As String
        Get
            Dim RegistryValueName As String = String.Empty
            Lock.AcquireReaderLock(Timeout.Infinite)
            Try
                RegistryValueName = _ValueName
            Finally
                Lock.ReleaseReaderLock()
            End Try
            Return RegistryValueName
        End Get
        Set(ByVal value As String)
            Lock.AcquireReaderLock(Timeout.Infinite)
            Try
                ' Validates against the current key before storing, so a name that refers to, for
                ' example, a string or binary value is refused and the old name is kept.
                If [Key] IsNot Nothing Then ValidateValueKind([Key], value)
                _ValueName = value
            Finally
                Lock.ReleaseReaderLock()
            End Try
            RaisePropertyChanged("ValueName")
        End Set
    End Property
    Private _ValueName As String
    ''' <summary>
    ''' Accepts only DWord and QWord values. Any other kind raises an Exception naming the key, the
    ''' value and its actual kind; a string value, for instance, ends with "(its type is String)".
    ''' </summary>
    Private Sub ValidateValueKind(ByVal [Key] As RegistryKey, ByVal ValueName As String)
        ' An IOException carrying the "key does not exist" message is swallowed, so a value name
        ' that is not yet present still passes validation. Any other IOException propagates.
        Try
            Dim ValueKind As RegistryValueKind = [Key].GetValueKind(ValueName)
            Select Case ValueKind
                Case RegistryValueKind.DWord, RegistryValueKind.QWord
                    'The value type is acceptable: do nothing
                Case Else
                    Throw New Exception(String.Format("Registry value {0}\{1} is not of an integer type (its type is {2})", [Key], ValueName, ValueKind))
            End Select
        Catch ex As IO.IOException
            'Invalid value name, valid key
            If ex.Message = "The specified registry key does not exist." Then
                'Don't worry about the value name
            Else
                'Not due to missing key
                Throw ex
            End If
        End Try
    End Sub
#End Region
    Protected Overrides Sub GetUnconfiguredProperties(ByRef UnconfiguredPropertyNames As System.Collections.Generic.List(Of String))
        If [Key] Is Nothing Then UnconfiguredPropertyNames.Add("Key")
        ' Adds the display text "Value Name", matching the DisplayName attribute, rather than the
        ' property name.
        If String.IsNullOrEmpty(ValueName) Then UnconfiguredPropertyNames.Add("Value Name")
    End Sub
End Class
