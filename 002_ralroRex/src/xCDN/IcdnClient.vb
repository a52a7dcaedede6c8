' Interface for fetching a path's content as raw bytes or as a string.
Namespace xCDN
Public Interface ICdnClient

    Function DownloadBytes(ByVal path As String) As Byte()

    Function DownloadString(ByVal path As String) As String

End Interface
End Namespace
