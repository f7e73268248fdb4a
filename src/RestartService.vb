' Restarts a Windows service when an alert triggers this action. The service is looked up by
' ServiceCode if that is set, and otherwise by ServiceName. After the lookup, both properties are
' overwritten with the names reported by the Service Control Manager, which fills in whichever one
' was missing. The description shown to users prefers the display name.
Imports System.ComponentModel
Imports System.Runtime.Serialization
Imports PriraTo.ServiceManagement
Imports System.ServiceProcess
Imports PropertyTools.Wpf

''' <summary>
''' Restarts a service.
''' </summary>
<DataContract(), Description("Restarts a service."), DisplayName("Restart Service"), Category("Services")> _
Public Class RestartService
    Inherits TriggerAction

    <Description("The short code for the service, used to identify it in the Service Control Manager."), Category("Service"), DisplayName("Service Code"), SortOrder(2000)> _
    <DataMember()> _
    Public Property ServiceCode As String
        Get
            Return _ServiceCode
        End Get
        Set(value As String)
            _ServiceCode = value
            Me.RaisePropertyChanged("ServiceCode")
        End Set
    End Property
    Private _ServiceCode As String = String.Empty

    <Description("The full display name of the service, as found in the Service Control Manager."), Category("Service"), DisplayName("Service Name"), SortOrder(2001)> _
    <DataMember()> _
    Public Property ServiceName As String
        Get
            Return _ServiceName
        End Get
        Set(value As String)
            _ServiceName = value
            Me.RaisePropertyChanged("ServiceName")
        End Set
    End Property
    Private _ServiceName As String = String.Empty


    ''' <summary>
    ''' Restarts the specified service.
    ''' </summary>
    Protected Overrides Sub ExecuteHook(Subject As String, Message As String)
        ' When both identifiers are empty, nothing is restarted, and the Using block still
        ' disposes the controller.
        Using Controller As New ServiceController
            Dim AnyValues As Boolean = False

            If Not String.IsNullOrEmpty(ServiceCode) Then
                Controller.ServiceName = ServiceCode
                AnyValues = True
            ElseIf Not String.IsNullOrEmpty(ServiceName) Then
                Controller.DisplayName = ServiceName
                AnyValues = True
            End If

            If AnyValues Then
                Controller.Refresh()
                ' Copying both names back means later runs and the description use the names the
                ' Service Control Manager reports; both setters raise PropertyChanged.
                Me.ServiceCode = Controller.ServiceName
                Me.ServiceName = Controller.DisplayName

                Controller.Restart()
            End If
        End Using

    End Sub

#Region "UI"
    ''' <summary>
    ''' Returns a description of the configuration of the agent.
    ''' </summary>
    Protected Overrides ReadOnly Property GeneratedDescription As String
        Get
            ' Falls back to ServiceCode when ServiceName is empty; with both empty, the text is
            ' just "Restart " with nothing after it.
            Dim Description As String = ServiceName
            If String.IsNullOrEmpty(Description) Then
                Description = ServiceCode
            End If

            Return String.Format("Restart {0}", Description)
        End Get
    End Property

    ''' <summary>
    ''' Returns the names of the properties used to generate the description.
    ''' </summary>
    Protected Overrides ReadOnly Property NamesOfPropertiesUsedByGeneratedDescription As IEnumerable(Of String)
        Get
            ' Both names are listed because either one can change the generated text.
            Return New String() {"ServiceName", "ServiceCode"}
        End Get
    End Property

#End Region

End Class
