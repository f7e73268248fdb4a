''' <summary>
''' Specifies the type of value which a thresholds class is able to evaluate.
''' </summary>
<AttributeUsage(AttributeTargets.Class)>
Public Class ValueTypeAttribute
    Inherits Attribute

    ''' <summary>
    ''' Records the value type that the attributed thresholds class evaluates. Nothing in this
    ''' class validates it.
    ''' </summary>
    Public Sub New(Type As Type)
        Me.Type = Type
    End Sub

    Private _Type As Type
    Public Property Type As Type
        Get
            Return _Type
        End Get
        Set(value As Type)
            _Type = value
        End Set
    End Property

End Class
