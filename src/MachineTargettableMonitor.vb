' Base class for monitors that act on a particular machine. It finds the nearest ancestor whose
' type is exactly Machine and listens to that machine's property changes. Subclasses react through
' OnTargetMachineChanged for address changes and OnTargetMachineDescriptionChanged for description
' changes.
Imports System.Runtime.Serialization
Imports System.ComponentModel

<DataContract()> _
Public MustInherit Class MachineTargettableMonitor : Inherits Monitor

#Region " Constructors "

    Public Sub New()
    End Sub

    Public Sub New(ByVal Parent As AlertingComposite)
        MyBase.New(Parent)
        ' Polls once as soon as the parent is attached.
        Poll()
    End Sub

#End Region

    <Browsable(False)> ReadOnly Property TargetMachine() As Machine
        Get
            Dim myParent As AlertingComposite = Me.Parent
            If myParent IsNot Nothing Then
                ' The comparison is on the exact type, so a subclass of Machine is passed over;
                ' Nothing is returned when no ancestor matches.
                While Not myParent.GetType Is GetType(Machine)
                    myParent = myParent.Parent
                    If myParent Is Nothing Then Exit While
                End While
            End If
            Return myParent
        End Get
    End Property
    Dim CurrentTargetMachine As Machine

#Region " Methods "

    Protected Overrides Sub OnParentChanged()
        ' Acts only when a machine is found and differs from the current one. The old handler is
        ' removed so events from a former machine no longer reach this monitor.
        If (TargetMachine IsNot Nothing) And (Not TargetMachine Is CurrentTargetMachine) Then
            If CurrentTargetMachine IsNot Nothing Then RemoveHandler CurrentTargetMachine.PropertyChanged, AddressOf TargetMachinePropertyChanged
            CurrentTargetMachine = TargetMachine
            AddHandler CurrentTargetMachine.PropertyChanged, AddressOf TargetMachinePropertyChanged
            If TargetMachine.Address IsNot Nothing Then OnTargetMachineChanged()
        End If
    End Sub

    Protected Overridable Sub OnTargetMachineChanged()
    End Sub

    Protected Overridable Sub OnTargetMachineDescriptionChanged()
    End Sub

#End Region

    Private Sub TargetMachinePropertyChanged(ByVal Sender As Object, ByVal Args As PropertyChangedEventArgs)
        Select Case Args.PropertyName
            Case "Address"
                OnTargetMachineChanged()
            ' A Machine with no user description also raises Description when its Address changes,
            ' so both hooks may run for a single address change.
            Case "Description"
                OnTargetMachineDescriptionChanged()
        End Select
    End Sub

End Class
