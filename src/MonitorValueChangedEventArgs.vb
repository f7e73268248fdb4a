''' <summary>
''' Arguments for a MonitorValueChanged event
''' </summary>
Public Class MonitorValueChangedEventArgs
    Inherits EventArgs

    ''' <summary>
    ''' Creates ValueChanged event arguments indicating a value change
    ''' </summary>
    ''' <param name="Value">Value we now have</param>
    ''' <param name="ValuePresentation">Presentation string for value</param>
    Public Sub New(Value As Object, Optional ValuePresentation As String = "")
        ' ValueError stays Nothing. RecordValueChange relies on that to treat these arguments as a
        ' value change.
        Me.Value = Value
        Me.ValuePresentation = ValuePresentation
    End Sub

    ''' <summary>
    ''' Creates ValueChanged event arguments indicating an error during value acquisition
    ''' </summary>
    ''' <param name="ValueError">Error encountered ...</param>
    Public Sub New(ValueError As Exception)
        ' Value stays Nothing for error arguments.
        Me.ValueError = ValueError
    End Sub

    ''' <summary>
    ''' Value, if applicable
    ''' </summary>
    Public Property Value As Object
        Get
            Return _Value
        End Get
        Set(value As Object)
            _Value = value
        End Set
    End Property

    ''' <summary>
    ''' Gets the string presentation of the value, if it is not set
    ''' </summary>
    Public Property ValuePresentation As String
        Get
            Dim Retval As String = _ValuePresentation
            If String.IsNullOrEmpty(_ValuePresentation) Then
                ' The fallback needs a value. For error arguments Value is Nothing, so read this
                ' only on value-change arguments.
                Retval = Value.ToString()
            End If
            Return Retval
        End Get
        Private Set(value As String)
            _ValuePresentation = value
        End Set
    End Property

    ''' <summary>
    ''' Internal store for value
    ''' </summary>
    Private _Value As Object

    ''' <summary>
    ''' Internal store for value presentation
    ''' </summary>
    Private _ValuePresentation As String = String.Empty

    ''' <summary>
    ''' Indicates the error that occurred while determining value, if applicable.
    ''' </summary>
    Public Property ValueError As Exception
        Get
            Return _ValueError
        End Get
        Set(value As Exception)
            _ValueError = value
        End Set
    End Property

    Private _ValueError As Exception
End Class
