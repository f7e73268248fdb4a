' Sends an alert as an email through an SmtpClient that holds the server settings. Host and Port
' are stored on that client rather than in fields, and the credentials are rebuilt whenever
' Username or Password changes. When the action is triggered, the subject is repeated at the top
' of the body, followed by a blank line and the message. A deserialisation hook recreates the
' client before stored values are applied. The configuration check reports a missing sender or
' recipients and credentials given only halfway.
Imports System.Runtime.Serialization
Imports System.Net
Imports System.Net.Mail
Imports System.Text
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports PropertyTools.Wpf

''' <summary>
''' Sends email alerts.
''' </summary>
<DataContract(), Description("Sends email alerts."), DisplayName("Email"), Category("Alert")> _
Public Class SMTPAlert
    Inherits TriggerAction

#Region "Properties"
    ''' <summary>
    ''' The client is the only storage for Host and Port, so it must exist before those properties
    ''' are set; it starts at localhost on the SmtpClient default port.
    ''' </summary>
    Private Client As New SmtpClient("localhost")

    <Description("The address of the server via which email alerts will be sent."), DefaultValue("localhost"), Category("Server"), DataMember(), SortOrder(3000)> _
    Public Property Host As String
        Get
            Return Client.Host
        End Get
        Set(value As String)
            Client.Host = value
        End Set
    End Property

    <Description("The port on which to connect to the server for sending email alerts."), Category("Server"), DataMember(), SortOrder(3001), DefaultValue(25)> _
    Public Property Port As Integer
        Get
            Return Client.Port
        End Get
        Set(value As Integer)
            Client.Port = value
        End Set
    End Property

    <Description("Username for authenticating with the server for sending email alerts."), Category("Server"), DataMember(EmitDefaultValue:=False), SortOrder(3002)> _
    Public Property Username As String
        Get
            Return _Username
        End Get
        Set(value As String)
            _Username = value
            Me.SetCredentials()
            Me.RaisePropertyChanged("Username")
        End Set
    End Property
    Private _Username As String

    <Description("Password for authenticating with the server for sending email alerts."), Category("Server"), DataMember(EmitDefaultValue:=False), DataType(DataType.Password), SortOrder(3003)> _
    Public Property Password As String
        Get
            Return _Password
        End Get
        Set(value As String)
            _Password = value
            Me.SetCredentials()
            Me.RaisePropertyChanged("Password")
        End Set
    End Property
    Private _Password As String

    Private Sub SetCredentials()
        ' Credentials are set only when both values are present; with just one of them the client
        ' has none, so a username with an empty password sends without authentication.
        If Not String.IsNullOrEmpty(Username) And Not String.IsNullOrEmpty(Password) Then
            Client.Credentials = New NetworkCredential(Username, Password)
        Else
            Client.Credentials = Nothing
        End If
    End Sub

    <Description("The address information of the sender on whose behalf the email alerts will be sent."), Category("Messages"), DataMember(), SortOrder(2000)> _
    Public Property Sender As String
        Get
            Return _Sender
        End Get
        Set(value As String)
            _Sender = value
            Me.RaisePropertyChanged("Sender")
        End Set
    End Property
    Private _Sender As String

    <Description("The addresses to which the email alerts will be sent."), Category("Messages"), DataMember(), SortOrder(2001)> _
    Public Property Recipients As String
        Get
            Return _Recipients
        End Get
        Set(value As String)
            _Recipients = value
            Me.RaisePropertyChanged("Recipients")
        End Set
    End Property
    Private _Recipients As String

#End Region

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(Sender As String, Recipients As String)
        MyBase.New()
        Me.Sender = Sender
        Me.Recipients = Recipients
    End Sub

    Protected Overrides ReadOnly Property GeneratedDescription As String
        Get
            Return String.Format("Email: {0}", Recipients)
        End Get
    End Property

    Protected Overrides ReadOnly Property NamesOfPropertiesUsedByGeneratedDescription As IEnumerable(Of String)
        Get
            Return New String() {"Recipients"}
        End Get
    End Property

    Protected Overrides Sub ExecuteHook(Subject As String, Message As String)
        ' For example, subject "Disk" and message "Low" give a body of "Disk", an empty line, then
        ' "Low", each ending in a line break.
        Dim Body As New StringBuilder
        Body.AppendLine(Subject)
        Body.AppendLine()
        Body.AppendLine(Message)

        ' Recipients is passed as one string, which SmtpClient.Send accepts as a comma-separated
        ' list of addresses.
        Client.Send(Sender, Recipients, Subject, Body.ToString)
    End Sub
    Protected Overrides Sub GetUnconfiguredProperties(ByRef UnconfiguredPropertyNames As System.Collections.Generic.List(Of String))
        If String.IsNullOrEmpty(Sender) Then
            UnconfiguredPropertyNames.Add("Sender")
        End If
        If String.IsNullOrEmpty(Recipients) Then
            UnconfiguredPropertyNames.Add("Recipients")
        End If
        ' A username without a password, or a password without a username, is reported; leaving
        ' both empty is accepted as a setup without authentication.
        If String.IsNullOrEmpty(Username) And Not String.IsNullOrEmpty(Password) Then
            UnconfiguredPropertyNames.Add("Username")
        End If
        If Not String.IsNullOrEmpty(Username) And String.IsNullOrEmpty(Password) Then
            UnconfiguredPropertyNames.Add("Password")
        End If
    End Sub

    <OnDeserializing()> _
    Private Sub DeserialisationConstructor(Context As StreamingContext)
        ' The data contract serialiser runs no constructors or field initialisers, so the client
        ' is recreated here, before Host and Port are deserialised onto it.
        Client = New SmtpClient("localhost")
    End Sub

End Class
