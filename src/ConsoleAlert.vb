Imports System.ComponentModel
Imports System.Runtime.Serialization

''' <summary>
''' Prints alert messages to the console.
''' </summary>
<DataContract(), Description("Prints alert messages to the console."), DisplayName("Console"), Category("Testing"), Browsable(False)> _
Public Class ConsoleAlert
    Inherits TriggerAction

    ''' <summary>
    ''' Subject and message go to separate lines between fixed banners. Browsable(False) keeps
    ''' this action out of the property grid.
    ''' </summary>
    Protected Overrides Sub ExecuteHook(Subject As String, Message As String)
        Console.WriteLine("***************************** Alert *****************************")
        Console.WriteLine(String.Format("Subject: {0}", Subject))
        Console.WriteLine(String.Format("Message: {0}", Message))
        Console.WriteLine("*****************************************************************")
    End Sub

#Region "UI"
    ''' <summary>
    ''' Returns a description of the configuration of the agent.
    ''' </summary>
    Protected Overrides ReadOnly Property GeneratedDescription As String
        Get
            ' Constant text, so no property change can alter the description.
            Return "Console"
        End Get
    End Property

#End Region

End Class
