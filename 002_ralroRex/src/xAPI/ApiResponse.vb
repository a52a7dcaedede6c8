' Generic result envelope that starts as a success carrying a short reference number, which is
' logged on creation. The exception constructor switches it to an error with the exception
' message, and the data constructor attaches a payload.
Namespace xAPI
Public Class ApiResponse(Of T)
    Public xResult As String
    Public xRefNum As String = xLeft(Guid.NewGuid().ToString().Replace("-", "").ToLower(), 8)
    Public ReadOnly xAssemblyVersion As String
    Public xStatus As String
    Public xError As String
    Public xResultData As T

    Public ReadOnly Property xFormattedResponse As String
        Get
            Return String.Format("{0}{1} {2}", xStatus, IIfNotNull(": ", xError, ""), IIfNotNull("(", xRefNum, ")"))
        End Get
    End Property

    Public Sub New()
        xAssemblyVersion = "2.40.2207.2824"
        Logger.Log("Response RefNum: " & xRefNum)
        xResult = "S"
        xStatus = "Success"
        xError = ""
    End Sub

    Public Sub New(ex As Exception)
        ' Chaining to the default constructor first means the reference number is logged and the
        ' defaults are set before they are overwritten.
        Me.New()
        xResult = "E"
        xStatus = "Error"
        xError = ex.Message
        Logger.LogException_LogOnly(ex, "")
    End Sub

    Public Sub New(resultData As T)
        Me.New()
        xResult = "S"
        xStatus = "Success"
        xError = ""
        xResultData = resultData
    End Sub
End Class
End Namespace
