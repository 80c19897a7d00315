' The example's host: runs one request through this folder's ASP.NET application and writes the
' page's HTML to standard output. Usage: mono bin/example.exe PAGE [QUERY]
Public Class Host
    Inherits MarshalByRefObject

    Public Shared Sub Main(ByVal args() As String)
        Dim site As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, ".."))
        Dim h As Host = CType(ApplicationHost.CreateApplicationHost(GetType(Host), "/", site), Host)
        Console.Write(h.Run(args(0), If(args.Length > 1, args(1), "")))
    End Sub

    Public Function Run(ByVal page As String, ByVal query As String) As String
        Dim writer As New StringWriter
        HttpRuntime.ProcessRequest(New SimpleWorkerRequest(page, query, writer))
        Return writer.ToString()
    End Function

End Class
