Imports PriraTo
''' <summary>
''' Carries a value with its display text and a message; Value and Message stay writable after
''' construction, but the presentation is fixed once the constructor sets it.
''' </summary>
Public Class ThresholdsStateChangeEventArgs
    Inherits System.EventArgs

#Region "Constructors"

    ''' <summary>
    ''' Presentation and message default to empty strings.
    ''' </summary>
    Public Sub New(ByVal Value As Object, Optional ByVal ValuePresentation As String = "", Optional ByVal Message As String = "")
        MyBase.New()
        Me.Value = Value
        ' The setter is private, so this is the only place the presentation is set. A later change
        ' to Value still changes the fallback text.
        Me.ValuePresentation = ValuePresentation
        Me.Message = Message
    End Sub

#End Region

#Region "Data members"

#Region "Properties"

    Public Property Value() As Object
        Get
            Return _Value
        End Get
        Set(ByVal value As Object)
            _Value = value
        End Set
    End Property
    Private _Value As Object

    Public Property ValuePresentation() As String
        Get
            ' Falls back to Value.ToString when no presentation was given. It stays empty when
            ' Value is also Nothing.
            Dim Result As String = _ValuePresentation
            If String.IsNullOrEmpty(_ValuePresentation) And Not Value Is Nothing Then
                ' Example: Value 42 with no presentation yields "42", while an explicit
                ' presentation such as "42 %" is returned unchanged.
                Result = Value.ToString
            End If
            Return Result
        End Get
        Private Set(ByVal value As String)
            _ValuePresentation = value
        End Set
    End Property
    Private _ValuePresentation As String = String.Empty

    Public Property Message() As String
        Get
            Return _Message
        End Get
        Set(ByVal value As String)
            _Message = value
        End Set
    End Property
    ''' <summary>
    ''' Unlike the presentation, the message has no fallback, so it stays Nothing if the caller
    ''' passes Nothing.
    ''' </summary>
    Private _Message As String

#End Region

#End Region

End Class
