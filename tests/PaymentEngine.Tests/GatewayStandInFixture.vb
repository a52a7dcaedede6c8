Imports System.Net
Imports ralroRex.xGateway

''' <summary>
''' Runs the gateway stand-in (stubs/GatewayStandIn) on a free loopback port for a test class,
''' and points the program's gateway addresses at it.
''' </summary>
Public Class GatewayStandInFixture
    Implements IDisposable

    Private ReadOnly standIn As Process
    Public ReadOnly BaseUrl As String

    Public Sub New()
        Dim port = LoopbackDevice.FreePort()

        Dim exe = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "GatewayStandIn.exe")
        standIn = Process.Start(New ProcessStartInfo("mono", $"""{exe}"" {port}") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        BaseUrl = $"http://127.0.0.1:{port}"
        For attempt = 1 To 100
            Try
                Using client As New WebClient
                    client.DownloadString(BaseUrl & "/status")
                End Using
                Exit For
            Catch ex As WebException
                Threading.Thread.Sleep(100)
            End Try
        Next
        modGateway.BaseUrlOverride = BaseUrl
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        modGateway.BaseUrlOverride = Nothing
        If Not standIn.HasExited Then standIn.Kill()
        standIn.Dispose()
    End Sub
End Class
