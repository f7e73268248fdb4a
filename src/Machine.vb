' Represents a target computer by its address in the alerting tree, always as a root with no
' parent, and provides a shared, locked instance for the local computer. Once Locked is set,
' Address changes are silently ignored, so the local machine keeps "localhost".
Imports System.Runtime.Serialization
Imports System.ComponentModel
Imports PriraTo.Controls.MvvmFoundation

<DataContract()> _
Public Class Machine : Inherits AlertingComposite

#Region " Constructors "

    Public Sub New()
        MyBase.New(Nothing)
    End Sub

#End Region

    Dim _Address As String = "localhost"
    Dim _Locked As Boolean = False

    ''' <summary>
    ''' Created when the type is first used; every caller of LocalMachine shares this one instance.
    ''' </summary>
    Shared _LocalMachine As Machine = CreateLocalMachine()

    <DataMember()> Property Address() As String
        Get
            Return _Address
        End Get
        Set(ByVal value As String)
            If Not Locked Then
                _Address = value
                RaisePropertyChanged("Address")
            End If
        End Set
    End Property

    Protected Overrides ReadOnly Property GeneratedDescription() As String
        Get
            Return Address
        End Get
    End Property

    Protected Overrides ReadOnly Property NamesOfPropertiesUsedByGeneratedDescription() As System.Collections.Generic.IEnumerable(Of String)
        Get
            ' Lets an Address change also raise Description while no user description is set.
            Return New String() {"Address"}
        End Get
    End Property

#Region " Local Machine "

    Public Shared Function CreateLocalMachine() As Machine
        Dim myMachine As New Machine
        ' Description is set before locking. Locked blocks only Address changes, and the user text
        ' hides the generated address.
        myMachine.Description = "This Machine"
        myMachine.Locked = True
        Return myMachine
    End Function

    Public Shared ReadOnly Property LocalMachine() As Machine
        Get
            Return _LocalMachine
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Serialised, so a deserialised locked machine also keeps its address fixed.
    ''' </summary>
    <DataMember()> <Browsable(False)> Property Locked() As Boolean
        Get
            Return _Locked
        End Get
        Private Set(ByVal value As Boolean)
            _Locked = value
        End Set
    End Property

End Class
