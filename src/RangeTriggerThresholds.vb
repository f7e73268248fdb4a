' Treats a comparable value as acceptable when it lies within an optional lower bound and an
' optional upper bound, each switched on by its own flag. Assigning a bound through its property
' switches its flag on, while the flags alone decide whether a bound is checked, described or
' cloned. CheckValue compares the incoming value with the active bounds and builds a failure
' message naming the bound that was crossed. GeneratedDescription turns the same settings into
' readable text.
#Region "Imports"

Imports PriraTo
Imports System.Runtime.Serialization
Imports System.ComponentModel
Imports PropertyTools.Wpf

#End Region

<Category("Static"), DisplayName("Range Thresholds"), Description("Defines a range of acceptable values."), DataContract(), Serializable(), ValueTypeAttribute(GetType(IComparable))> Public Class RangeTriggerThresholds(Of T As IComparable)
    Inherits TriggerThresholds

#Region "Constructors"

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Going through the property setters turns both UseMinimumValueThreshold and
    ''' UseMaximumValueThreshold on.
    ''' </summary>
    Public Sub New(ByVal MinimumValueThreshold As T, ByVal MaximumValueThreshold As T)
        Me.MinimumValueThreshold = MinimumValueThreshold
        Me.MaximumValueThreshold = MaximumValueThreshold
    End Sub

#End Region

#Region "Overridden properties and overloads"

    Protected Overrides ReadOnly Property GeneratedDescription() As String
        Get
            ' Returned unchanged when neither bound is in use. With bounds of 10 and 90 and an
            ' alert level shown as Warning, the text becomes "Warning if less than 10 or more than
            ' 90". With only the maximum active, it becomes "Warning if more than 90".
            Dim Result As String = "Always acceptable"

            If UseMinimumValueThreshold Or UseMaximumValueThreshold Then
                Result = String.Format("{0} if", AlertLevel)

                If UseMinimumValueThreshold Then
                    Result &= String.Format(" less than {0}", MinimumValueThreshold.ToString)
                    If UseMaximumValueThreshold Then
                        Result &= " or"
                    End If
                End If

                If UseMaximumValueThreshold Then
                    Result &= String.Format(" more than {0}", MaximumValueThreshold.ToString)
                End If
            End If

            Return Result
        End Get
    End Property

    Protected Overrides ReadOnly Property NamesOfPropertiesUsedByGeneratedDescription() As System.Collections.Generic.IEnumerable(Of String)
        Get
            Return New String() {"UseMinimumValueThreshold", "UseMaximumValueThreshold", "AlertLevel", "MinimumValueThreshold", "MaximumValueThreshold"}
        End Get
    End Property

    Protected Overrides Function CheckValue(ByVal Value As Object, ByVal ValuePresentation As String, ByRef Message As String) As Boolean
        Dim Result As Boolean = True

        ' A value that is not IComparable is never compared, so it counts as acceptable and no
        ' Message is set.
        If GetType(IComparable).IsAssignableFrom(Value.GetType) Then
            Dim TypedValue As IComparable = CType(Value, IComparable)

            Dim ThresholdIdentifier As String = String.Empty
            Dim ViolatedThresholdValue As T = Nothing
            ' Bounds are inclusive and the minimum is tested first, so at most one violation is
            ' reported. With bounds of 10 and 90, a value of 10 passes, 5 reports Minimum Value
            ' and 95 reports Maximum Value.
            If UseMinimumValueThreshold And TypedValue.CompareTo(Me.MinimumValueThreshold) < 0 Then
                ViolatedThresholdValue = Me.MinimumValueThreshold
                ThresholdIdentifier = "Minimum Value"
                Result = False
            ElseIf UseMaximumValueThreshold And TypedValue.CompareTo(Me.MaximumValueThreshold) > 0 Then
                ViolatedThresholdValue = Me.MaximumValueThreshold
                ThresholdIdentifier = "Maximum Value"
                Result = False
            End If

            If Not Result Then
                Dim MessageBuilder As New System.Text.StringBuilder
                MessageBuilder.AppendLine("Parameters")
                MessageBuilder.AppendLine("----------")
                MessageBuilder.AppendLine(String.Format("Violated Threshold: {0}", ThresholdIdentifier))
                MessageBuilder.AppendLine(String.Format("Violated Threshold Value: {0}", ViolatedThresholdValue))
                MessageBuilder.AppendLine(String.Format("Value: {0} ({1})", Value, ValuePresentation))

                ' Assigned only on failure, so on success the caller's Message keeps whatever it
                ' held before.
                Message = MessageBuilder.ToString
            End If
        End If

        Return Result
    End Function

#End Region

#Region "Data members"

#Region "Properties"

    <OptionalAttribute(), SortOrder(2000), DisplayName("Minimum"), Category("Range"), Description("The minimum acceptable value; values below this threshold will trigger actions.")> Public Property MinimumValueThreshold() As T
        Get
            Return _MinimumValueThreshold
        End Get
        Set(ByVal value As T)
            _MinimumValueThreshold = value
            ' Assigning a bound activates it; to keep a stored bound without checking it, clear
            ' the flag after assigning.
            UseMinimumValueThreshold = True
            RaisePropertyChanged("MinimumValueThreshold")
        End Set
    End Property
    ''' <summary>
    ''' Serialised through the field rather than the property, so loading does not run the setter
    ''' and force UseMinimumValueThreshold on; the stored flag decides instead.
    ''' </summary>
    <DataMember()> Private _MinimumValueThreshold As T = Nothing

    <DisplayName("No Minimum"), Category("Range"), DataMember(), Description("Specifies whether values can be considered too low."), Browsable(False)> Public Property UseMinimumValueThreshold() As Boolean
        Get
            Return _UseMinimumValueThreshold
        End Get
        Set(ByVal Value As Boolean)
            _UseMinimumValueThreshold = Value
            RaisePropertyChanged("UseMinimumValueThreshold")
        End Set
    End Property
    Private _UseMinimumValueThreshold As Boolean = False

    <OptionalAttribute(), SortOrder(2001), Description("The maximum acceptable value; values above this threshold will trigger actions."), Category("Range"), DisplayName("Maximum")> Public Property MaximumValueThreshold() As T
        Get
            Return _MaximumValueThreshold
        End Get
        Set(ByVal value As T)
            _MaximumValueThreshold = value
            UseMaximumValueThreshold = True
            RaisePropertyChanged("MaximumValueThreshold")
        End Set
    End Property
    ''' <summary>
    ''' Serialised through the field for the same reason, so a loaded maximum does not switch
    ''' UseMaximumValueThreshold on.
    ''' </summary>
    <DataMember()> Private _MaximumValueThreshold As T = Nothing

    <DataMember(), Description("Specifies whether values can be considered too high."), Category("Range"), Browsable(False), DisplayName("No Maximum")> Public Property UseMaximumValueThreshold() As Boolean
        Get
            Return _UseMaximumValueThreshold
        End Get
        Set(ByVal value As Boolean)
            _UseMaximumValueThreshold = value
            RaisePropertyChanged("UseMaximumValueThreshold")
        End Set
    End Property
    Private _UseMaximumValueThreshold As Boolean = False

#End Region

#End Region

    Public Overrides Function Clone() As TriggerThresholds
        ' The constructor turns both flags on, so the source's real flags must be copied after it.
        ' Reversing these steps would leave both bounds active in every clone.
        Dim Result As New RangeTriggerThresholds(Of T)(MinimumValueThreshold, MaximumValueThreshold)
        Result.UseMinimumValueThreshold = UseMinimumValueThreshold
        Result.UseMaximumValueThreshold = UseMaximumValueThreshold

        Result.CloneFrom(Me)

        Return Result
    End Function

End Class
