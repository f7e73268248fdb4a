' Groups alerting items under a parent, with a fixed generated description and a hidden,
' serialised icon identifier.
Imports System.Runtime.Serialization
Imports System.ComponentModel

<DataContract()> _
Public Class MonitoringGroup : Inherits AlertingComposite

#Region " Constructors "

    Public Sub New()
    End Sub

    Public Sub New(ByVal Parent As AlertingComposite)
        MyBase.New(Parent)
    End Sub

#End Region

    Protected Overrides ReadOnly Property GeneratedDescription() As String
        Get
            Return "New Group"
        End Get
    End Property

    Protected Overrides Function EnabledModifier() As Boolean
        ' A group with no parent is never enabled; otherwise it follows its parent's Enabled
        ' value.
        Dim myEnabled As Boolean = False
        If Parent IsNot Nothing Then myEnabled = Parent.Enabled
        Return myEnabled
    End Function

    <Browsable(False)> _
    <DataMember()> _
    Public Property IconId() As String

End Class
