' Treats a true/false value as acceptable only while it equals DesiredValue, which defaults to
' True. It also supplies the description text and the failure message that the TriggerThresholds
' base class works with.
#Region "Imports"

Imports PriraTo
Imports System.Runtime.Serialization
Imports PropertyTools.Wpf
Imports System.ComponentModel

#End Region

<Category("Static"), Serializable(), DisplayName("Boolean Trigger"), Description("Defines a desired boolean (yes/no or on/off) value."), DataContract(), ValueTypeAttribute(GetType(Boolean))> Public Class BooleanTriggerThresholds
    Inherits TriggerThresholds

    Sub New(ByVal DesiredValue As Boolean)
        Me.DesiredValue = DesiredValue
    End Sub

    Sub New()
    End Sub

    Protected Overrides ReadOnly Property GeneratedDescription() As String
        Get
            ' Names the value that makes the trigger fire, which is the opposite of DesiredValue.
            ' With True desired and an alert level shown as Warning, it reads "Warning if False".
            Return String.Format("{0} if {1}", AlertLevel, Not DesiredValue)
        End Get
    End Property

    Protected Overrides ReadOnly Property NamesOfPropertiesUsedByGeneratedDescription() As System.Collections.Generic.IEnumerable(Of String)
        Get
            Return New String() {"AlertLevel", "DesiredValue"}
        End Get
    End Property

    Protected Overrides Function CheckValue(ByVal Value As Object, ByVal ValuePresentation As String, ByRef Message As String) As Boolean
        ' Value is an Object, so this comparison is resolved at run time. Message is assigned only
        ' on a mismatch and is left untouched otherwise.
        Dim Result As Boolean = (Value = DesiredValue)
        If Not Result Then
            Dim MessageBuilder As New System.Text.StringBuilder
            MessageBuilder.AppendLine("Parameters")
            MessageBuilder.AppendLine("----------")
            MessageBuilder.AppendLine(String.Format("Value: {0} ({1})", Value, ValuePresentation))

            Message = MessageBuilder.ToString
        End If
        Return Result
    End Function

    Private _DesiredValue As Boolean = True
    <Description("Defines whether the value should be true or false; if the value does not match, the trigger will fire."), DisplayName("Expected Value"), Category("Value"), DataMember(), SortOrder(2000)> Public Property DesiredValue() As Boolean
        Get
            Return _DesiredValue
        End Get
        Set(ByVal value As Boolean)
            _DesiredValue = value
            RaisePropertyChanged("DesiredValue")
        End Set
    End Property

    Public Overrides Function Clone() As TriggerThresholds
        ' DesiredValue goes through the constructor, and CloneFrom then copies the settings held
        ' by the base class.
        Dim Result As New BooleanTriggerThresholds(Me.DesiredValue)
        Result.CloneFrom(Me)
        Return Result
    End Function

End Class
