Namespace xAPI
''' <summary>
''' Marks a class that ApiHttpClient.ProcessRequest may send as its JSON body.
''' </summary>
Public Interface IApiRequest
End Interface
End Namespace
