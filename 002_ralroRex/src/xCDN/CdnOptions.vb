' Request settings for CdnClient. Only Timeout has a default, 60000; the others start as Nothing
' or False.
Namespace xCDN
Public Class CdnOptions

    Public Property UserAgent As String
    Public Property Timeout As Integer = 60000
    Public Property CacheControl As String
    Public Property AlternateIP As String
    Public Property UseAlternateIP As Boolean

End Class
End Namespace
