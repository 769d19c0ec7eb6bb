''' <summary>The web API's stand-in, started on a free loopback port for one test and stopped after it.</summary>
Public Class ApiStandIn
    Implements IDisposable
    Public ReadOnly Url As String
    Public ReadOnly Received As String = Path.Combine(Path.GetTempPath(), "api-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly Server As Process

    ' Shippers as the stand-in takes them: "100001" or "100001=yyyy-MM-dd,yyyy-MM-dd".
    Public Sub New(ParamArray Shippers As String())
        Dim Free As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        Free.Start()
        Dim Port = CType(Free.LocalEndpoint, Net.IPEndPoint).Port
        Free.Stop()
        Url = "http://127.0.0.1:" & Port
        Server = Process.Start(New ProcessStartInfo("mono", $"""{Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ManifestApi.exe")}"" {Port} KEY ""{Received}"" {String.Join(" ", Shippers)}") With
            {.UseShellExecute = False, .RedirectStandardOutput = True})
        Server.StandardOutput.ReadLine()
    End Sub

    Public Function Files() As String()
        Return Directory.GetFiles(Received).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f).ToArray()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Kill()
        Server.Dispose()
        If Directory.Exists(Received) Then Directory.Delete(Received, True)
    End Sub
End Class
