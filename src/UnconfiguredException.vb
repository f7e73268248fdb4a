''' <summary>
''' Exception whose message joins the given property names with commas, for example "Port, Script".
''' </summary>
Public Class UnconfiguredException
    Inherits System.Exception

    Sub New(ByVal UnconfiguredPropertyNames As List(Of String))
        MyBase.New(String.Format("The following required properties are unconfigured: {0}", String.Join(", ", UnconfiguredPropertyNames.ToArray)))
    End Sub
End Class
