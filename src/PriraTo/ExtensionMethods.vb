Imports System.Runtime.CompilerServices

Namespace Global.PriraTo

    Public Module ExtensionMethodsForType

        ''' <summary>
        ''' Whether a value of the type Source can be used as a value of the type Target.
        ''' </summary>
        <Extension()> Public Function IsConvertableFrom(Target As Type, Source As Type) As Boolean
            Return Target.IsAssignableFrom(Source)
        End Function

    End Module

    Public Module ExtensionMethodsForTimeSpan

        ''' <summary>
        ''' A short readable duration in the largest unit that holds at least one whole unit, with
        ''' Precision significant digits: for example 1.5 seconds gives "1.50 s" for a precision of 3.
        ''' </summary>
        <Extension()> Public Function ToFriendlyString(Duration As TimeSpan, Precision As Integer) As String
            Dim Units = {Tuple.Create(Duration.TotalDays, "d"), Tuple.Create(Duration.TotalHours, "h"),
                         Tuple.Create(Duration.TotalMinutes, "min"), Tuple.Create(Duration.TotalSeconds, "s")}
            Dim Unit = Units.FirstOrDefault(Function(u) Math.Abs(u.Item1) >= 1)
            If Unit Is Nothing Then Unit = Tuple.Create(Duration.TotalMilliseconds, "ms")
            Dim IntegerDigits As Integer = If(Unit.Item1 = 0, 1, CInt(Math.Floor(Math.Log10(Math.Abs(Unit.Item1)))) + 1)
            Dim Decimals As Integer = Math.Max(0, Precision - IntegerDigits)
            Return String.Format("{0} {1}", Math.Round(Unit.Item1, Decimals).ToString("F" & Decimals), Unit.Item2)
        End Function

    End Module

End Namespace
