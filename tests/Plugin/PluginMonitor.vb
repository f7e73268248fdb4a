Imports System.Runtime.Serialization

''' <summary>
''' A monitor type that lies outside the program: the plug-in for the assembly resolution test.
''' </summary>
<DataContract()> Public Class PluginMonitor
    Inherits RandomIntegerMonitor
End Class
