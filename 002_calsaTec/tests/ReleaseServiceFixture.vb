Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Xunit

''' <summary>
''' Once a run: a registry folder of the run's own, and the release service's replacement started on a free
''' port of this machine, which the control's calls reach through the proxy setting.
''' </summary>
Public Class ReleaseServiceFixture
    Implements IDisposable

    Public Const Version As String = "9.1"
    Private ReadOnly service As Process

    Public Sub New()
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Path.GetTempPath(), Path.GetRandomFileName()))
        Dim port As Integer = FreePort()
        service = Process.Start(New ProcessStartInfo("mono", "ReleaseService.exe " & Version & " " & port) With {
            .WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory, .UseShellExecute = False, .RedirectStandardOutput = True})
        service.StandardOutput.ReadLine()
        WebRequest.DefaultWebProxy = New WebProxy("http://127.0.0.1:" & port)
        Environment.SetEnvironmentVariable("http_proxy", "http://127.0.0.1:" & port)
    End Sub

    ''' <summary>A port of this machine that nothing listens on.</summary>
    Public Shared Function FreePort() As Integer
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        FreePort = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        service.Kill()
    End Sub

End Class

<CollectionDefinition("Release service")>
Public Class ReleaseServiceCollection
    Implements ICollectionFixture(Of ReleaseServiceFixture)
End Class
