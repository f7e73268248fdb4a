' Decides whether a numeric monitor value lies too far from the mean of the monitor's recorded
' history, measured in standard deviations. It plugs into the TriggerThresholds base through the
' overridden CheckValue, which the base calls on each value change before starting or stopping its
' delay timer from the result. Until the history reaches back further than
' MinimumHistoricalDataSampleSize, and yields a mean and deviation, every value is acceptable.
' Clone copies the variance settings and then the common ones through CloneFrom, and
' GeneratedDescription puts the same rules into words for display.
Imports PropertyTools.Wpf
Imports System.ComponentModel
Imports System.Runtime.Serialization

<Category("Dynamic"), DisplayName("Standard Deviation"), ValueType(GetType(Double))>
<DataContract(), Description("Defines thresholds which will trigger alerts for values which vary significantly from the mean historical value.")>
Public Class VarianceTriggerThresholds
    Inherits TriggerThresholds

    Public Sub New()

    End Sub

    ''' <summary>
    ''' The optional maximum flag defaults to False here, unlike the field default of True, so
    ''' New(True) checks only the low side.
    ''' </summary>
    Public Sub New(UseMinimumThreshold As Boolean, Optional UseMaximumThreshold As Boolean = False)
        Me.New()
        Me.UseMinimumThreshold = UseMinimumThreshold
        Me.UseMaximumThreshold = UseMaximumThreshold
    End Sub

    ''' <summary>
    ''' Every skipped condition leaves Acceptable True and Message untouched, so the base class
    ''' keeps its previous LastMessage for such values.
    ''' </summary>
    Protected Overrides Function CheckValue(Value As Object, ValuePresentation As String, ByRef Message As String) As Boolean
        Dim Acceptable As Boolean = True

        If UseMinimumThreshold Or UseMaximumThreshold Then
            If Monitor.SupportsNumericalValues Then
                'Check an acceptable data sample has been obtained
                If Monitor.History.EarliestRecordedNumericValueEventTime < DateTime.UtcNow - MinimumHistoricalDataSampleSize Then
                    Dim Mean As Double
                    Dim StdDev As Double
                    ' If the history cannot supply a mean and standard deviation, the value counts
                    ' as acceptable.
                    If Monitor.History.GetMeanAndStandardDeviation(Mean, StdDev) Then

                        ' For example, with a mean of 100, a StdDev of 5 and the default variance
                        ' of 6, the threshold is 30 and the accepted range is 70 to 130.
                        Dim DeviationThreshold As Double = Me.AcceptableVariance * StdDev
                        Dim MinimumValue As Double = Mean - DeviationThreshold
                        Dim MaximumValue As Double = Mean + DeviationThreshold

                        Dim ActualValue As Double = Monitor.GetNumericalValue(Value)

                        Dim ThresholdViolated As String
                        Dim ThresholdValue As Double = 0
                        ThresholdViolated = String.Empty

                        ' Only one side is reported; the minimum test runs first, so a value of 65
                        ' in the example above is flagged as below the minimum.
                        If UseMinimumThreshold And ActualValue < MinimumValue Then
                            ThresholdValue = MinimumValue
                            ThresholdViolated = "Minimum Value"
                            Message = String.Format("Value {2} is below minimum threshold ({0} < {1})",
                                                    Value, MinimumValue, ValuePresentation)
                            Acceptable = False
                        ElseIf UseMaximumThreshold And ActualValue > MaximumValue Then
                            ThresholdValue = MaximumValue
                            ThresholdViolated = "Maximum Value"
                            Message = String.Format("Value {2} is above maximum threshold ({0} > {1})",
                                                    Value, MaximumValue, ValuePresentation)
                            Acceptable = False
                        End If

                        'If not acceptable, create a report from the metric parameters stored
                        'at the time the value was calculated
                        If Not Acceptable Then
                            ' The report becomes the Message, which the base class stores as
                            ' LastMessage and passes with the ThresholdsViolated event once the
                            ' delay expires.
                            Dim ReportBuilder As New Text.StringBuilder
                            ReportBuilder.AppendLine("Parameters")
                            ReportBuilder.AppendLine("----------")
                            ReportBuilder.AppendLine(String.Format("Violated Threshold: {0}", ThresholdViolated))
                            ReportBuilder.AppendLine(String.Format("Violated Threshold Value: {0}", ThresholdValue))
                            ReportBuilder.AppendLine(String.Format("Value: {0} ({1})", Value, ValuePresentation))
                            Message = ReportBuilder.ToString
                        End If
                    End If
                End If
            End If
        End If

        Return Acceptable
    End Function

    Public Overrides Function Clone() As TriggerThresholds
        ' The variance settings are copied before CloneFrom adds Delay and AlertLevel; Monitor is
        ' not set, so the clone watches nothing until a monitor is assigned.
        Dim NewThresholds As New VarianceTriggerThresholds
        NewThresholds.AcceptableVariance = AcceptableVariance
        NewThresholds.UseMinimumThreshold = UseMinimumThreshold
        NewThresholds.UseMaximumThreshold = UseMaximumThreshold
        NewThresholds.MinimumHistoricalDataSampleSize = MinimumHistoricalDataSampleSize
        NewThresholds.CloneFrom(Me)
        Return NewThresholds
    End Function

    Protected Overrides ReadOnly Property GeneratedDescription As String
        Get
            ' This default is returned when neither side is enforced, matching CheckValue, which
            ' then accepts every value.
            Dim Description As String = "Always acceptable"

            If UseMinimumThreshold Or UseMaximumThreshold Then
                ' With AlertLevel Warning, both flags set and a variance of 6, the result is
                ' "Warning if more than 6 standard deviations from the mean".
                Description = String.Format("{0} if more than {1} standard deviations ", AlertLevel, AcceptableVariance)
                If UseMinimumThreshold And UseMaximumThreshold Then
                    Description &= "from"
                ElseIf UseMinimumThreshold Then
                    Description &= "below"
                ElseIf UseMaximumThreshold Then
                    Description &= "above"
                End If
                Description &= " the mean"
            End If

            Return Description
        End Get
    End Property

    Protected Overrides ReadOnly Property NamesOfPropertiesUsedByGeneratedDescription As IEnumerable(Of String)
        Get
            ' Lists exactly the properties GeneratedDescription reads; a new property that changes
            ' the wording needs adding here too.
            Return {NameOf(UseMinimumThreshold),
                    NameOf(UseMaximumThreshold), NameOf(AlertLevel), NameOf(AcceptableVariance)}
        End Get
    End Property

    ''' <summary>
    ''' The setter enforces no range; the value multiplies StdDev directly in CheckValue to give the
    ''' distance from the mean on each side.
    ''' </summary>
    Private _AcceptableVariance As Double = 6
    ''' <summary>
    ''' The acceptable number of standard deviations from the mean in the value. The 
    ''' default value is 6, which equates to an acceptable variance for a Gaussian
    ''' distribution of 1 in 500 million.
    ''' </summary>
    ''' <remarks>Choosing standard deviation values</remarks>
    <DisplayName("Acceptable Variance"), Category("Variance")>
    <DataMember(), Description("The variance from the mean which is considered acceptable, measured in standard deviations.")>
    <SortOrder(2000), FormatString("0.00"), Slidable(3, 8, 0.1, 1)>
    Public Property AcceptableVariance As Double
        Set(value As Double)
            _AcceptableVariance = value
            RaisePropertyChanged("AcceptableVariance")
        End Set
        Get
            Return _AcceptableVariance
        End Get
    End Property

    ''' <summary>
    ''' Read together with UseMaximumThreshold; when both are False, CheckValue skips all checks.
    ''' </summary>
    Private _UseMinimumThreshold As Boolean = True
    ''' <summary>
    ''' If True, the threshold will be triggered when the monitored value is too low.
    ''' True by default.
    ''' </summary>
    <DisplayName("Enforce Minimum Threshold"), Category("Variance")>
    <DataMember(), Description("Specifies whether values can be considered too low.")>
    <SortOrder(2001)>
    Public Property UseMinimumThreshold As Boolean
        Set(value As Boolean)
            _UseMinimumThreshold = value
            RaisePropertyChanged("UseMinimumThreshold")
        End Set
        Get
            Return _UseMinimumThreshold
        End Get
    End Property

    Private _UseMaximumThreshold As Boolean = True
    ''' <summary>
    ''' If True, the threshold will be triggered when the monitored value is too high.
    ''' True by default.
    ''' </summary>
    <DisplayName("Enforce Maximum Threshold"), Category("Variance"),
    DataMember(), Description("Specifies whether values can be considered too high."),
    SortOrder(2002)>
    Public Property UseMaximumThreshold As Boolean
        Set(value As Boolean)
            _UseMaximumThreshold = value
            RaisePropertyChanged("UseMaximumThreshold")
        End Set
        Get
            Return _UseMaximumThreshold
        End Get
    End Property

    ''' <summary>
    ''' Compared in CheckValue against the time of the earliest recorded numeric event, not against
    ''' a count of samples.
    ''' </summary>
    Private _MinimumHistoricalDataSampleSize As TimeSpan = TimeSpan.FromDays(2)
    ''' <summary>
    ''' The minimum of history for which standard deviation thresholds can
    ''' be used. Up to this time after the values are first recorded, the
    ''' threshold will be considered acceptable.
    ''' </summary>
    <SortOrder(1000000), DisplayName("Minimum Sample Size")>
    <Description("The minimum amount of historical data required for this threshold to begin raising alerts."),
    DataMember(), Category("Advanced")>
    Public Property MinimumHistoricalDataSampleSize As TimeSpan
        Set(value As TimeSpan)
            _MinimumHistoricalDataSampleSize = value
            RaisePropertyChanged("MinimumHistoricalDataSampleSize")
        End Set
        Get
            Return _MinimumHistoricalDataSampleSize
        End Get
    End Property

End Class
