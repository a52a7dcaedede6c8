' Downloads bytes or text from a gateway host through xWeb, applying one CdnOptions object to
' every request. A missing options object is replaced with defaults.
Namespace xCDN
Public Class CdnClient
    Implements ICdnClient

    Private ReadOnly HostValue As xGateway.eHost
    Private ReadOnly OptionsValue As CdnOptions

    Public Sub New(host As xGateway.eHost, options As CdnOptions)
        HostValue = host
        OptionsValue = If(options, New CdnOptions())
    End Sub

    Public Function DownloadBytes(path As String) As Byte() Implements ICdnClient.DownloadBytes
        ' The URL joins the fixed host with the caller's path. The user agent, timeout, cache
        ' control and alternate IP all come from the options.
        Return xWeb.DownloadData(xGateway.Url(HostValue, path), OptionsValue.UserAgent, OptionsValue.Timeout, OptionsValue.CacheControl, "", OptionsValue.AlternateIP, OptionsValue.UseAlternateIP)
    End Function

    Public Function DownloadString(path As String) As String Implements ICdnClient.DownloadString
        Return xWeb.DownloadString(xGateway.Url(HostValue, path), OptionsValue.UserAgent, OptionsValue.Timeout, OptionsValue.CacheControl, "", OptionsValue.AlternateIP, OptionsValue.UseAlternateIP)
    End Function

End Class
End Namespace
