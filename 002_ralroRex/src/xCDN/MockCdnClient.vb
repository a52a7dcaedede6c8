' Serves CDN downloads from a caller-supplied function instead of the network. DownloadString
' decodes those same bytes with the Encoding property, so both must be set before use.
Imports System.Text

Namespace xCDN
Public Class MockCdnClient
    Implements ICdnClient

    Public Property GetMockDataFunction As Func(Of String, Byte())
    Public Property Encoding As Encoding

    Public Function DownloadBytes(path As String) As Byte() Implements ICdnClient.DownloadBytes
        Return GetMockDataFunction.Invoke(path)
    End Function

    Public Function DownloadString(path As String) As String Implements ICdnClient.DownloadString
        Return DownloadBytes(path).GetString(Encoding)
    End Function

End Class
End Namespace
