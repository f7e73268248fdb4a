Imports System.Runtime.Serialization
Imports System.IO

<DataContract()> Public Class Configuration

    Public Sub Serialise(Stream As IO.Stream)
        Dim NDCS As New NetDataContractSerializer
        ' NetDataContractSerializer records .NET type names, so subclasses round-trip. The Simple
        ' format omits version details, and both methods must use the same setting.
        NDCS.AssemblyFormat = Runtime.Serialization.Formatters.FormatterAssemblyStyle.Simple
        NDCS.WriteObject(Stream, Me)
    End Sub

    Public Shared Function Deserialise(Stream As IO.Stream) As Configuration
        Dim NDCS As New NetDataContractSerializer
        NDCS.AssemblyFormat = Runtime.Serialization.Formatters.FormatterAssemblyStyle.Simple
        ' DirectCast throws InvalidCastException if the stream's root object is not a
        ' Configuration.
        Return DirectCast(NDCS.ReadObject(Stream), Configuration)
    End Function

    <DataMember()> Public Property RootComponent As AlertingRootComponent
    <DataMember()> Public Property Actions As New List(Of TriggerAction)

End Class
