' Holds the client and message types for a settings service reached through the gateway.
' PaymentEngineCloudSettingClient posts load, save, list and delete requests to the matching
' pesettings paths through ProcessRequest and returns typed responses. Load, save and delete
' requests strip underscores and slashes from the user, client and software names, while list
' requests send their fields unchanged. Every client method turns a failure into an error response
' instead of throwing, so callers check the response's result fields.
Namespace xAPI.xPECloudSettings
Public Class PaymentEngineCloudSettingClient
    Inherits ApiHttpClient

    ''' <summary>
    ''' Sets the timeout to 20000, which matches the base default.
    ''' </summary>
    Public Sub New()
        Timeout = 20000
    End Sub
    ''' <summary>
    ''' Sends every request to the given address by turning on the alternate-IP setting passed to
    ''' the web upload.
    ''' </summary>
    Public Sub New(staticIP As String)
        Me.New()
        AlternateIP = staticIP
        UseAlternateIP = True
    End Sub

#Region "OperationalSettings"
    ''' <summary>
    ''' Logs entry and exit. Any exception, including one rethrown from ProcessRequest, is logged
    ''' and returned as an error LoadSettingsResponse with xResult "E" and the exception message.
    ''' </summary>
    Public Function LoadSettings(request As LoadSettingsRequest) As LoadSettingsResponse
        Try
            Logger.Log("Enter")
            Return ProcessRequest(Of LoadSettingsResponse)(request, "pesettings/load")
        Catch ex As Exception
            Logger.LogException_LogOnly(ex, "")
            Return InternalErrorResponse(Of solvodexDictionary, LoadSettingsResponse)(ex.Message)
        Finally
            Logger.Log("Exit")
        End Try
    End Function

    ''' <summary>
    ''' Handles errors the same way as LoadSettings, using the save path and a dictionary-typed
    ''' error response.
    ''' </summary>
    Public Function SaveSettings(request As SaveSettingsRequest) As SaveSettingsResponse
        Try
            Logger.Log("Enter")
            Return ProcessRequest(Of SaveSettingsResponse)(request, "pesettings/save")
        Catch ex As Exception
            Logger.LogException_LogOnly(ex, "")
            Return InternalErrorResponse(Of solvodexDictionary, SaveSettingsResponse)(ex.Message)
        Finally
            Logger.Log("Exit")
        End Try
    End Function

    ''' <summary>
    ''' The error response is typed with a string list to match ListSettingsResponse.
    ''' </summary>
    Public Function ListSettings(request As ListSettingsRequest) As ListSettingsResponse
        Try
            Logger.Log("Enter")
            Return ProcessRequest(Of ListSettingsResponse)(request, "pesettings/list")
        Catch ex As Exception
            Logger.LogException_LogOnly(ex, "")
            Return InternalErrorResponse(Of List(Of String), ListSettingsResponse)(ex.Message)
        Finally
            Logger.Log("Exit")
        End Try
    End Function

    ''' <summary>
    ''' The error response is typed with a string to match DeleteSettingsResponse.
    ''' </summary>
    Public Function DeleteSettings(request As DeleteSettingsRequest) As DeleteSettingsResponse
        Try
            Logger.Log("Enter")
            Return ProcessRequest(Of DeleteSettingsResponse)(request, "pesettings/delete")
        Catch ex As Exception
            Logger.LogException_LogOnly(ex, "")
            Return InternalErrorResponse(Of String, DeleteSettingsResponse)(ex.Message)
        Finally
            Logger.Log("Exit")
        End Try
    End Function

#End Region

End Class

#Region "LoadSettings"
Public Class LoadSettingsRequest
    Implements IApiRequest

    Private SoftwareNameValue As String = ""
    Private ClientNameValue As String = ""
    Private UserNameValue As String = ""
    ''' <summary>
    ''' Underscores and slashes are removed on set and again on get, so "my_client/a" becomes
    ''' "myclienta". The second pass changes nothing in a stored value, and Nothing stays Nothing.
    ''' </summary>
    Public Property xUserName As String
        Get
            Return UserNameValue?.Replace("_", "").Replace("/", "")
        End Get
        Set(value As String)
            UserNameValue = value?.Replace("_", "").Replace("/", "")
        End Set
    End Property
    Public Property xClientName As String
        Get
            Return ClientNameValue?.Replace("_", "").Replace("/", "")
        End Get
        Set(value As String)
            ClientNameValue = value?.Replace("_", "").Replace("/", "")
        End Set
    End Property
    Public Property xSoftwareName As String
        Get
            Return SoftwareNameValue?.Replace("_", "").Replace("/", "")
        End Get
        Set(value As String)
            SoftwareNameValue = value?.Replace("_", "").Replace("/", "")
        End Set
    End Property
    Public xKey As String = ""
    Public xSoftwareVersion As String = ""

End Class
#End Region

#Region "ListSettings"
''' <summary>
''' Unlike the other requests, its software name is a plain field and is carried without stripping.
''' </summary>
Public Class ListSettingsRequest
    Implements IApiRequest

    Public xKey As String = ""
    Public xSoftwareName As String = ""
    Public xSoftwareVersion As String = ""

End Class
#End Region

#Region "SaveSettings"
Public Class SaveSettingsRequest
    Implements IApiRequest

    Private SoftwareNameValue As String = ""
    Private ClientNameValue As String = ""
    Private UserNameValue As String = ""
    ''' <summary>
    ''' Strips names the same way as LoadSettingsRequest.
    ''' </summary>
    Public Property xUserName As String
        Get
            Return UserNameValue?.Replace("_", "").Replace("/", "")
        End Get
        Set(value As String)
            UserNameValue = value?.Replace("_", "").Replace("/", "")
        End Set
    End Property
    Public Property xClientName As String
        Get
            Return ClientNameValue?.Replace("_", "").Replace("/", "")
        End Get
        Set(value As String)
            ClientNameValue = value?.Replace("_", "").Replace("/", "")
        End Set
    End Property
    Public Property xSoftwareName As String
        Get
            Return SoftwareNameValue?.Replace("_", "").Replace("/", "")
        End Get
        Set(value As String)
            SoftwareNameValue = value?.Replace("_", "").Replace("/", "")
        End Set
    End Property
    Public xKey As String = ""
    Public xSoftwareVersion As String = ""
    ''' <summary>
    ''' Holds the settings payload for the save and starts empty.
    ''' </summary>
    Public xSettings As New solvodexDictionary

End Class
#End Region

#Region "DeleteSettings"
Public Class DeleteSettingsRequest
    Implements IApiRequest

    Private SoftwareNameValue As String = ""
    Private ClientNameValue As String = ""
    Private UserNameValue As String = ""
    ''' <summary>
    ''' Strips names the same way, and delete requests also carry an xSettings dictionary.
    ''' </summary>
    Public Property xUserName As String
        Get
            Return UserNameValue?.Replace("_", "").Replace("/", "")
        End Get
        Set(value As String)
            UserNameValue = value?.Replace("_", "").Replace("/", "")
        End Set
    End Property
    Public Property xClientName As String
        Get
            Return ClientNameValue?.Replace("_", "").Replace("/", "")
        End Get
        Set(value As String)
            ClientNameValue = value?.Replace("_", "").Replace("/", "")
        End Set
    End Property
    Public Property xSoftwareName As String
        Get
            Return SoftwareNameValue?.Replace("_", "").Replace("/", "")
        End Get
        Set(value As String)
            SoftwareNameValue = value?.Replace("_", "").Replace("/", "")
        End Set
    End Property
    Public xKey As String = ""
    Public xSoftwareVersion As String = ""
    Public xSettings As New solvodexDictionary

End Class
#End Region

#Region "Responses"
Public Class LoadSettingsResponse
    Inherits ApiResponse(Of solvodexDictionary)

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Fills the result data directly, while the parameterless constructor leaves it to the base
    ''' type.
    ''' </summary>
    Public Sub New(resultData As solvodexDictionary)
        MyBase.New()
        xResultData = resultData
    End Sub

    ''' <summary>
    ''' The exception overload defers entirely to the ApiResponse constructor.
    ''' </summary>
    Public Sub New(ex As Exception)
        MyBase.New(ex)
    End Sub

End Class

Public Class ListSettingsResponse
    Inherits ApiResponse(Of List(Of String))

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(resultData As List(Of String))
        MyBase.New()
        xResultData = resultData
    End Sub

    Public Sub New(ex As Exception)
        MyBase.New(ex)
    End Sub

End Class

Public Class SaveSettingsResponse
    Inherits ApiResponse(Of solvodexDictionary)

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(resultData As solvodexDictionary)
        MyBase.New()
        xResultData = resultData
    End Sub

    Public Sub New(ex As Exception)
        MyBase.New(ex)
    End Sub

End Class

''' <summary>
''' Has no constructor that takes result data, so the string result comes only through the inherited
''' xResultData.
''' </summary>
Public Class DeleteSettingsResponse
    Inherits ApiResponse(Of String)

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ex As Exception)
        MyBase.New(ex)
    End Sub

End Class

#End Region

End Namespace
