Imports System.IO

''' <summary>
''' Starts the alerting agent: an optional first argument names the configuration directory. The
''' agent runs, monitors polling and actions firing, until the process is stopped.
''' </summary>
Public Module Program

    Public Function Main(Arguments As String()) As Integer
        If Arguments.Length > 0 Then AlertingAgent.ConfigurationDirectory = New DirectoryInfo(Arguments(0))
        Dim Agent As AlertingAgent
        Try
            MonitorHistory.CreateDatabaseIfMissing()
            Agent = AlertingAgent.LoadAgent()
        Catch Ex As Exception
            Console.Error.WriteLine(Ex.Message)
            Return 1
        End Try
        System.Threading.Thread.Sleep(System.Threading.Timeout.Infinite)
        GC.KeepAlive(Agent)
        Return 0
    End Function

End Module
