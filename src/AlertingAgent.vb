Imports System.IO
Imports System.Reflection
Imports System.Security.Permissions
Imports Microsoft.Win32
Imports System.ServiceProcess

''' <summary>
''' Encapsulates the functionality of the alerting agent.
''' </summary>
Public Class AlertingAgent

#Region "Properties"
    ''' <summary>
    ''' The service controlling the Alerter service. Used to allow self-testing when the service is not running.
    ''' </summary>
    Public Shared Property AlerterService As ServiceController

    ''' <summary>
    ''' Indicates whether the Alerter service is running.
    ''' </summary>
    Public Shared ReadOnly Property AlerterServiceRunning As Boolean
        Get
            ' With no controller assigned this stays False, so GenerateActivity is True.
            Dim Result As Boolean = False
            If AlerterService IsNot Nothing Then
                ' ServiceController caches Status; without Refresh a stale state would be
                ' reported.
                AlerterService.Refresh()
                Result = (AlerterService.Status = ServiceControllerStatus.Running)
            End If

            Return Result
        End Get
    End Property

    ''' <summary>
    ''' Indicates whether activities triggered by alerts should be generated. 
    ''' Suppressed for the service if the tray application is running, and for the tray application if the service is running.
    ''' </summary>
    Public Shared ReadOnly Property GenerateActivity As Boolean
        Get
            ' True whenever no service controller is assigned or the service is not Running. A
            ' process that never assigns AlerterService therefore always runs actions.
            Return Not AlerterServiceRunning
        End Get
    End Property

    ''' <summary>
    ''' Indicates whether polling of monitors is enabled. If not then only alerts triggered by external means will be executed. 
    ''' </summary>
    ''' <remarks>The default value is True.</remarks>
    Public Shared Property MonitorPollingEnabled As Boolean = True

#End Region

#Region "Configuration"
    Private Config As Configuration

    Public Sub LoadConfiguration(ConfigStream As Stream)
        Me.Config = Configuration.Deserialise(ConfigStream)
    End Sub

    ''' <summary>
    ''' Loads the agent and its configuration from disk.
    ''' </summary>
    Public Shared Function LoadAgent() As AlertingAgent
        ' Runs first so that loading and its failures are logged. It also reads
        ' ConfigurationDirectory, which performs the registry lookup.
        InitialiseLogging()

        Dim ConfigurationFile As New FileInfo(Path.Combine(ConfigurationDirectory.FullName, "Config.xml"))
        Dim Agent As AlertingAgent
        If Not ConfigurationFile.Exists Then
            Dim Message As String = String.Format("Configuration file not found: {0}", ConfigurationFile.FullName)
            Log.Error(Message)
            ' The failure is logged before throwing, so it is recorded even if the caller does
            ' not log it.
            Throw New FileNotFoundException(Message, ConfigurationFile.FullName)
        Else
            Log.Info(String.Format("Loading configuration from {0}.", ConfigurationFile.FullName))
            Try
                Agent = New AlertingAgent
                ' FileShare.Read lets other readers open the file while it is loaded.
                Using ConfigStream As New FileStream(ConfigurationFile.FullName, FileMode.Open, FileAccess.Read, FileShare.Read)
                    Agent.LoadConfiguration(ConfigStream)
                End Using
            Catch Ex As Exception
                Dim Message As String = String.Format("Error loading agent configuration: {0}", Ex.Message)
                Log.Error(Message)
                ' Any load failure is rethrown with a readable message, and the original kept
                ' as the inner exception.
                Throw New Exception(Message, Ex)
            End Try

        End If

        Return Agent
    End Function

#End Region

#Region "Logging"

    Public Shared Sub InitialiseLogging()
        ' Set global properties used by the different appenders
        log4net.GlobalContext.Properties("ConfigurationDirectory") = ConfigurationDirectory.FullName
        ' These properties must be set before configuring, so appenders can use them in file
        ' paths and layouts when Logging.xml is first read.
        log4net.GlobalContext.Properties("ProcessName") = Process.GetCurrentProcess.ProcessName

        ' ConfigureAndWatch re-reads Logging.xml whenever it changes, so logging can be
        ' adjusted without restarting.
        log4net.Config.XmlConfigurator.ConfigureAndWatch(New FileInfo(Path.Combine(ConfigurationDirectory.FullName, "Logging.xml")))
    End Sub

    Private Shared Log As log4net.ILog = log4net.LogManager.GetLogger(GetType(AlertingAgent))

#End Region

#Region "Input Parameters"

    ''' <summary>
    ''' The directory from which configuration and other resources will be read.
    ''' </summary>
    ''' <remarks>The default value is the application directory.</remarks>
    Public Shared Property ConfigurationDirectory As DirectoryInfo
        Get
            ' The getter never sets ConfigurationDirectoryLoaded, so the registry is read on
            ' every access until the setter is used. After that the assigned value always
            ' wins.
            If Not ConfigurationDirectoryLoaded Then

                Using RegistryKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\PriraTo\" & "Alerter")
                    If RegistryKey IsNot Nothing Then
                        Dim ConfigurationDirectoryValue As String = CStr(RegistryKey.GetValue("Configuration Directory"))
                        ' A missing key or an empty value keeps the previous directory, which
                        ' starts as the process current directory.
                        If Not String.IsNullOrEmpty(ConfigurationDirectoryValue) Then
                            _ConfigurationDirectory = New DirectoryInfo(ConfigurationDirectoryValue)
                        End If
                    End If
                End Using

            End If

            Return _ConfigurationDirectory
        End Get
        Set(value As DirectoryInfo)
            _ConfigurationDirectory = value
            ConfigurationDirectoryLoaded = True
        End Set
    End Property
    ''' <summary>
    ''' Taken from the current directory when the type is initialised, not from the executable's
    ''' location.
    ''' </summary>
    Private Shared _ConfigurationDirectory As DirectoryInfo = New DirectoryInfo(Environment.CurrentDirectory)
    Private Shared ConfigurationDirectoryLoaded As Boolean = False

#End Region

#Region "Assembly Resolution"

    ''' <summary>
    ''' Registered in the shared constructor, so resolution is active from the first use of any
    ''' AlertingAgent member.
    ''' </summary>
    Shared Sub New()
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf ResolveAssemblyInConfigurationDirectory
    End Sub

    ''' <summary>
    ''' Resolves assemblies from the configuration directory, where they may not be present in the current directory.
    ''' </summary>
    Private Shared Function ResolveAssemblyInConfigurationDirectory(Sender As Object, Args As ResolveEventArgs) As Assembly
        Dim ReferencedAssemblyName As String = Args.Name
        Dim Parts = ReferencedAssemblyName.Split(","c)
        Dim FileName = Parts(0)
        Dim FullFileName = Path.Combine(ConfigurationDirectory.FullName, FileName & ".dll")
        Dim Result As Assembly = Nothing

        Try
            ' Load errors are swallowed. Returning Nothing lets the runtime report its own
            ' resolution failure.
            Result = Assembly.LoadFrom(FullFileName)
        Catch Ex As Exception
            Result = Nothing
        End Try

        If Result Is Nothing Then
            ' A second attempt from the current directory is made only when it differs from
            ' the configuration directory.
            If ConfigurationDirectory.FullName <> Environment.CurrentDirectory Then
                ' We might be running from some place other than the application directory
                Try
                    FullFileName = Path.Combine(Environment.CurrentDirectory, FileName & ".dll")
                    Result = Assembly.LoadFrom(FullFileName)
                Catch Ex As Exception

                End Try
            End If
        End If

        Return Result
    End Function

#End Region

End Class
