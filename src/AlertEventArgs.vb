''' <summary>
''' Carries the details of one alert from the component that raised it to its listeners: the source
''' component, its thresholds, the observed value, the alert level, and an optional display text and
''' message. The constructor sets every field. Every property except ValuePresentation can be
''' changed afterwards.
''' </summary>
Public Class AlertEventArgs
    Inherits EventArgs
    ' Fields

    Private _Source As AlertingComponent
    Private _Thresholds As TriggerThresholds
    Private _Value As Object
    Private _ValuePresentation As String = String.Empty
    Private _Message As String
    Private _AlertLevel As AlertState
    ' Methods
    Public Sub New(ByVal Source As AlertingComponent, ByVal Thresholds As TriggerThresholds, ByVal Value As Object, ByVal AlertLevel As AlertState, Optional ValuePresentation As String = "", Optional Message As String = "")
        MyBase.New()
        Me.Source = Source
        Me.Thresholds = Thresholds
        Me.Value = Value
        Me.AlertLevel = AlertLevel
        ' When omitted, ValuePresentation and Message default to an empty string; for
        ' ValuePresentation this makes the getter fall back to the raw value.
        Me.ValuePresentation = ValuePresentation
        Me.Message = Message


    End Sub

    ' Properties
    Public Property Source() As AlertingComponent
        Get
            Return Me._Source
        End Get
        Set(ByVal value As AlertingComponent)
            Me._Source = value
        End Set
    End Property
    Public Property Thresholds() As TriggerThresholds
        Get
            Return Me._Thresholds
        End Get
        Set(ByVal value As TriggerThresholds)
            Me._Thresholds = value
        End Set
    End Property
    Public Property Value() As Object
        Get
            Return Me._Value
        End Get
        Set(ByVal value As Object)
            Me._Value = value
        End Set
    End Property
    Public Property ValuePresentation As String
        Get
            ' An empty or Nothing presentation falls back to Value.ToString, so a value of 42 with
            ' no presentation reads as "42"; Value must not be Nothing in that case.
            If String.IsNullOrEmpty(Me._ValuePresentation) Then
                Return Me.Value.ToString
            Else
                Return Me._ValuePresentation
            End If
        End Get
        Private Set(value As String)
            Me._ValuePresentation = value
        End Set
    End Property
    Public Property AlertLevel As AlertState
        Get
            Return Me._AlertLevel
        End Get
        Set(ByVal value As AlertState)
            Me._AlertLevel = value
        End Set
    End Property
    Public Property Message As String
        Get
            Return Me._Message
        End Get
        Set(ByVal value As String)
            Me._Message = value
        End Set
    End Property

End Class
