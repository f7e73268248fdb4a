' Checks whether a value is empty, meaning null or zero-length text, and treats it as acceptable
' only when that matches ShouldBeEmpty. It describes the firing condition and builds a failure
' message showing the offending value.
#Region "Imports"

Imports PriraTo
Imports System.Runtime.Serialization
Imports PropertyTools.Wpf
Imports System.ComponentModel

#End Region

Public Class StringEmptyTriggerThresholds
    Inherits TriggerThresholds

    Sub New(ByVal ShouldBeEmpty As Boolean)
        Me.ShouldBeEmpty = ShouldBeEmpty
    End Sub

    Sub New()
    End Sub

    Protected Overrides ReadOnly Property GeneratedDescription() As String
        Get
            ' Describes when the trigger fires. With ShouldBeEmpty True and an alert level shown
            ' as Warning, the text is "Warning if not empty".
            Return String.Format("{0} if {1}empty", AlertLevel, If(ShouldBeEmpty, "not ", String.Empty))
        End Get
    End Property

    Protected Overrides ReadOnly Property NamesOfPropertiesUsedByGeneratedDescription() As System.Collections.Generic.IEnumerable(Of String)
        Get
            Return New String() {"AlertLevel", "ShouldBeEmpty"}
        End Get
    End Property

    Protected Overrides Function CheckValue(ByVal Value As Object, ByVal ValuePresentation As String, ByRef Message As String) As Boolean
        ' Value arrives as an Object and is converted to String at run time, so Nothing counts as
        ' empty.
        Dim Result As Boolean = (String.IsNullOrEmpty(Value) = ShouldBeEmpty)
        If Not Result Then
            Dim MessageBuilder As New System.Text.StringBuilder
            If String.IsNullOrEmpty(Value) Then
                ' When the value should have had text but is empty, only the fixed sentence is
                ' written.
                MessageBuilder.AppendLine(String.Format("Value is empty.", Value, ValuePresentation))
            Else
                MessageBuilder.Append(String.Format("Value: {0}", Value))
                ' The presentation is added in brackets only when it differs from the value, so
                ' the message reads "Value: abc" rather than "Value: abc (abc)".
                If Value <> ValuePresentation Then
                    MessageBuilder.Append(String.Format(" ({0})", ValuePresentation))
                End If
                MessageBuilder.AppendLine()
            End If

            Message = MessageBuilder.ToString
        End If
        Return Result
    End Function

    Public Overrides Function Clone() As TriggerThresholds
        ' ShouldBeEmpty goes through the constructor, and CloneFrom then copies the settings held
        ' by the base class.
        Dim Result As New StringEmptyTriggerThresholds(ShouldBeEmpty)
        Result.CloneFrom(Me)
        Return Result
    End Function

#Region "Data members"

#Region "Properties"

    Private _ShouldBeEmpty As Boolean = True
    <DisplayName("Should Be Empty"), DataMember(), SortOrder(2000), Description("Defines whether the string should be empty; if the string does not match this desired state, the trigger will fire."), Category("Value")> Public Property ShouldBeEmpty() As Boolean
        Get
            Return _ShouldBeEmpty
        End Get
        Set(ByVal value As Boolean)
            _ShouldBeEmpty = value
            RaisePropertyChanged("ShouldBeEmpty")
        End Set
    End Property


#End Region

#End Region

End Class
