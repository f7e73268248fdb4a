Imports System.Runtime.CompilerServices
Imports System.ServiceProcess

Namespace Global.PriraTo.ServiceManagement

    Public Module ServiceControllerExtensions

        ''' <summary>
        ''' Stops the service unless it is stopped, waits until it has stopped, then starts it and
        ''' waits until it runs.
        ''' </summary>
        <Extension()> Public Sub Restart(Controller As ServiceController)
            If Controller.Status <> ServiceControllerStatus.Stopped Then
                Controller.Stop()
                Controller.WaitForStatus(ServiceControllerStatus.Stopped)
            End If
            Controller.Start()
            Controller.WaitForStatus(ServiceControllerStatus.Running)
        End Sub

    End Module

End Namespace
