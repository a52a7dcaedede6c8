' Cloud settings types: a KeyNotFoundException that carries only a message, and load options
' giving a cache directory and whether to reload the cache.
Namespace PaymentEngine
Public Module modCloudSettings
    Public Class KeyNotFoundException
        Inherits Exception

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class LoadSettingsOptions
        Public Property CacheDirectory As String
        Public Property ReloadCache As Boolean
    End Class
End Module
End Namespace
