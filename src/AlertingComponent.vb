Imports System.ComponentModel
Imports System.Runtime.Serialization
Imports PropertyTools.Wpf

''' <summary>
''' An enabled/disabled element of the alerting model.
''' </summary>
''' <remarks>This includes root components and sub-components.</remarks>
<DataContract()> Public MustInherit Class AlertingComponent
    Inherits DescribableObject

    ''' <summary>
    ''' The stored flag, serialised. Enabled combines it with EnabledModifier, and EnabledSetting
    ''' exposes it unchanged.
    ''' </summary>
    <DataMember()> Private _Enabled As Boolean = True

    <Browsable(False)> Public MustOverride ReadOnly Property AlertLevel As AlertState

    <Browsable(False)> Public Property Enabled As Boolean
        Get
            ' VB's And evaluates both operands, so EnabledModifier is called even when the flag is
            ' False. For example, flag True and modifier False gives False.
            Return _Enabled And EnabledModifier()
        End Get
        Set(value As Boolean)
            _Enabled = value
            RaiseEnabledChanged(value)
        End Set
    End Property

    ''' <summary>
    ''' This shares its field and setter logic with Enabled. Only the getter differs: the property
    ''' grid shows the raw flag, not the effective state.
    ''' </summary>
    <DisplayName("Enabled"), Category("General")>
    <SortOrder(1001), Description("Enable or disable this monitor.")>
    Public Property EnabledSetting As Boolean
        Get
            Return _Enabled
        End Get
        Set(value As Boolean)
            _Enabled = value
            RaiseEnabledChanged(value)
        End Set
    End Property
    ''' <summary>
    ''' The hook runs before notification, so subclasses react first. AlertLevel is notified because
    ''' composites report Acceptable while disabled.
    ''' </summary>
    Protected Sub RaiseEnabledChanged(Enabled As Boolean)
        OnEnabledChanged(Enabled)
        RaisePropertyChanged("Enabled")
        RaisePropertyChanged("EnabledSetting")
        RaisePropertyChanged("AlertLevel")
    End Sub
    ''' <summary>
    ''' Re-announces the effective state after something other than this object's own flag may have
    ''' changed it.
    ''' </summary>
    Protected Sub RaiseEnabledChanged()
        RaiseEnabledChanged(Enabled)
    End Sub
    Protected Overridable Function EnabledModifier() As Boolean
        Return True
    End Function
    Protected Overridable Sub OnEnabledChanged(Enabled As Boolean)

    End Sub

    Public Event AlertRaised(Source As AlertingComponent, Alert As AlertEventArgs)
    Public Event AlertLowered(Source As AlertingComponent)

    ''' <summary>
    ''' Alerts are suppressed while the effective state is disabled. AlertLevel is notified before
    ''' listeners receive the event.
    ''' </summary>
    Protected Sub RaiseAlert(Thresholds As TriggerThresholds, Value As Object, AlertLevel As AlertState,
                            Optional ValuePresentation As String = "", Optional Message As String = "")
        If Enabled Then
            RaisePropertyChanged("AlertLevel")
            RaiseEvent AlertRaised(Me, New AlertEventArgs(Me, Thresholds, Value, AlertLevel, ValuePresentation, Message))
        End If
    End Sub

    ''' <summary>
    ''' Forwards a descendant's alert with its original source, so ancestors learn which component
    ''' raised it.
    ''' </summary>
    Protected Sub RaiseAlert(Source As AlertingComponent, Alert As AlertEventArgs)
        If Enabled Then
            RaiseEvent AlertRaised(Source, Alert)
        End If
    End Sub

    ''' <summary>
    ''' This is not gated by Enabled, so disabling can still clear alerts.
    ''' </summary>
    Protected Sub LowerAlert()
        RaisePropertyChanged("AlertLevel")
        RaiseEvent AlertLowered(Me)
    End Sub

    Protected Sub LowerAlert(Source As AlertingComponent)
        RaiseEvent AlertLowered(Source)
    End Sub

End Class
