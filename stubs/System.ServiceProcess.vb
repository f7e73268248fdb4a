' Stand-in for the Windows Service Control Manager as the Alerter uses it through
' System.ServiceProcess.ServiceController, whose calls all throw NotImplementedException under Mono.
' It hands on to Debian's `service` command and the init scripts in /etc/init.d: a service's name is
' its script's name, its display name the script's LSB Short-Description. Only this machine is
' served; any other machine name is refused as an unreachable Service Control Manager.
Imports System.IO
Imports System.Text.RegularExpressions

Namespace System.ServiceProcess

    Public Enum ServiceControllerStatus
        Stopped = 1
        Running = 4
    End Enum

    Public Class ServiceController
        Implements IDisposable
        Private Const ScriptDirectory As String = "/etc/init.d"
        Private _ServiceName As String = String.Empty
        Private _DisplayName As String = String.Empty

        Public Property MachineName As String = "."

        Public Property ServiceName As String
            Get
                CheckMachine()
                If String.IsNullOrEmpty(_ServiceName) Then
                    _ServiceName = Directory.GetFiles(ScriptDirectory).Select(Function(Script) Path.GetFileName(Script)).FirstOrDefault(Function(Name) String.Equals(ReadDisplayName(Name), _DisplayName, StringComparison.OrdinalIgnoreCase))
                    If _ServiceName Is Nothing Then
                        _ServiceName = String.Empty
                        Throw NotFound(_DisplayName)
                    End If
                End If
                If Not File.Exists(Path.Combine(ScriptDirectory, _ServiceName)) Then Throw NotFound(_ServiceName)
                Return _ServiceName
            End Get
            Set(value As String)
                _ServiceName = value
                _DisplayName = String.Empty
            End Set
        End Property

        Public Property DisplayName As String
            Get
                If String.IsNullOrEmpty(_DisplayName) Then _DisplayName = ReadDisplayName(ServiceName)
                Return _DisplayName
            End Get
            Set(value As String)
                _DisplayName = value
                _ServiceName = String.Empty
            End Set
        End Property

        Public ReadOnly Property Status As ServiceControllerStatus
            Get
                Return If(RunService("status") = 0, ServiceControllerStatus.Running, ServiceControllerStatus.Stopped)
            End Get
        End Property

        ''' <summary>
        ''' Nothing is cached: every read of Status asks the service command again.
        ''' </summary>
        Public Sub Refresh()
        End Sub

        Public Sub Start()
            If RunService("start") <> 0 Then Throw New InvalidOperationException(String.Format("Cannot start service {0} on computer '{1}'.", ServiceName, MachineName))
        End Sub

        Public Sub [Stop]()
            If RunService("stop") <> 0 Then Throw New InvalidOperationException(String.Format("Cannot stop service {0} on computer '{1}'.", ServiceName, MachineName))
        End Sub

        ''' <summary>
        ''' Holds no handle: each call runs the service command anew.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

        Public Sub WaitForStatus(DesiredStatus As ServiceControllerStatus)
            Do While Status <> DesiredStatus
                Threading.Thread.Sleep(250)
            Loop
        End Sub

        Private Sub CheckMachine()
            If Not {".", "localhost", ""}.Contains(If(MachineName, "").ToLowerInvariant) Then
                Throw New InvalidOperationException(String.Format("Cannot open Service Control Manager on computer '{0}'. This operation might require other privileges.", MachineName))
            End If
        End Sub

        Private Function NotFound(Name As String) As Exception
            Return New InvalidOperationException(String.Format("Service {0} was not found on computer '{1}'.", Name, MachineName))
        End Function

        Private Shared Function ReadDisplayName(Name As String) As String
            Dim Header = Regex.Match(File.ReadAllText(Path.Combine(ScriptDirectory, Name)), "^#\s*Short-Description:\s*(.*?)\s*$", RegexOptions.Multiline)
            Return If(Header.Success, Header.Groups(1).Value, Name)
        End Function

        Private Function RunService(Command As String) As Integer
            ' The output goes to /dev/null: a daemon that the command starts keeps its output open.
            Dim Info As New ProcessStartInfo("sh", String.Format("-c 'service ""$0"" {1} >/dev/null 2>&1' ""{0}""", ServiceName, Command)) With {.UseShellExecute = False}
            Using ServiceProcess As Process = Process.Start(Info)
                ServiceProcess.WaitForExit()
                Return ServiceProcess.ExitCode
            End Using
        End Function
    End Class

End Namespace
