' Holds a text filter, either a literal substring or a regular expression, with a case-sensitivity
' switch, and keeps a compiled Regex in step with those settings. Each setter rebuilds the Regex
' before it raises its change notification. The Regex property builds the Regex on first read if
' none exists yet.
Imports System.Runtime.Serialization
Imports System.Text.RegularExpressions
Imports PriraTo.Controls.MvvmFoundation

<DataContract()> _
Public Class FilterSettings : Inherits ObservableObject

#Region " Constructors "

    Public Sub New()
    End Sub

#End Region

    ''' <summary>
    ''' Only these three fields are serialised; the Regex is rebuilt from them.
    ''' </summary>
    <DataMember()> Dim _Pattern As String = ""
    <DataMember()> Dim _UseRegularExpressions As Boolean = False
    <DataMember()> Dim _CaseSensitive As Boolean = False

    Dim _Regex As Regex

#Region " Properties "

    Property Pattern() As String
        Get
            Return _Pattern
        End Get
        Set(ByVal value As String)
            _Pattern = value
            UpdateRegex()
            RaisePropertyChanged("Pattern")
        End Set
    End Property

    Property UseRegularExpressions() As Boolean
        Get
            Return _UseRegularExpressions
        End Get
        Set(ByVal value As Boolean)
            _UseRegularExpressions = value
            UpdateRegex()
            RaisePropertyChanged("UseRegularExpressions")
        End Set
    End Property

    Property CaseSensitive() As Boolean
        Get
            Return _CaseSensitive
        End Get
        Set(ByVal value As Boolean)
            _CaseSensitive = value
            UpdateRegex()
            RaisePropertyChanged("CaseSensitive")
        End Set
    End Property

    ReadOnly Property Regex() As Regex
        Get
            ' After deserialisation the fields are set without running the setters, so _Regex
            ' starts as Nothing and is built here.
            If _Regex Is Nothing Then UpdateRegex()
            Return _Regex
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Every setter calls this, so Regex always matches the current settings. A malformed pattern
    ''' makes the Regex constructor throw out of the setter, and again on each read of Regex.
    ''' </summary>
    Private Sub UpdateRegex()
        _Regex = Nothing
        Dim myPattern As String = Pattern
        ' Example: the pattern "a.b" in plain mode becomes "a\.b", which matches only that literal
        ' text rather than any character between a and b.
        If Not UseRegularExpressions Then myPattern = Regex.Escape(Pattern)
        Dim myOptions As RegexOptions = RegexOptions.None
        ' Matching ignores case by default, since CaseSensitive starts as False.
        If Not CaseSensitive Then myOptions = myOptions Or RegexOptions.IgnoreCase
        _Regex = New Regex(myPattern, myOptions)
        RaisePropertyChanged("Regex")
    End Sub

End Class
