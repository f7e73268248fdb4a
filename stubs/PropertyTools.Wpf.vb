' Stand-in for the property grid attributes of PropertyTools.Wpf, which is not served on NuGet.
' Each attribute only keeps the values it is given; nothing here draws a property grid.
Namespace PropertyTools.Wpf

    <AttributeUsage(AttributeTargets.Property)>
    Public Class SortOrderAttribute
        Inherits Attribute
        Public Sub New(SortOrder As Integer)
            Me.SortOrder = SortOrder
        End Sub
        Public Property SortOrder As Integer
    End Class

    <AttributeUsage(AttributeTargets.Property)>
    Public Class OptionalAttribute
        Inherits Attribute
    End Class

    <AttributeUsage(AttributeTargets.Property)>
    Public Class HeightAttribute
        Inherits Attribute
        Public Sub New(Height As Double)
            Me.Height = Height
        End Sub
        Public Property Height As Double
    End Class

    <AttributeUsage(AttributeTargets.Property)>
    Public Class FormatStringAttribute
        Inherits Attribute
        Public Sub New(FormatString As String)
            Me.FormatString = FormatString
        End Sub
        Public Property FormatString As String
    End Class

    <AttributeUsage(AttributeTargets.Property)>
    Public Class SlidableAttribute
        Inherits Attribute
        Public Sub New(Minimum As Double, Maximum As Double, SmallChange As Double, LargeChange As Double)
            Me.Minimum = Minimum
            Me.Maximum = Maximum
            Me.SmallChange = SmallChange
            Me.LargeChange = LargeChange
        End Sub
        Public Property Minimum As Double
        Public Property Maximum As Double
        Public Property SmallChange As Double
        Public Property LargeChange As Double
    End Class

End Namespace
