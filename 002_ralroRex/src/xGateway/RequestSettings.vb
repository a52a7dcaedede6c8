Namespace xGateway
''' <summary>
''' The credentials and software identity that a gateway request or report is created with.
''' </summary>
Public Class RequestSettings
    Public Property xKey As String
    Public Property xVersion As String
    Public Property xSoftwareName As String = ""
    Public Property xSoftwareVersion As String = ""

    Public Sub New(xKey As String, xVersion As String)
        Me.xKey = xKey
        Me.xVersion = xVersion
    End Sub

    Public Sub New(xKey As String, xVersion As String, xSoftwareName As String, xSoftwareVersion As String)
        Me.New(xKey, xVersion)
        Me.xSoftwareName = xSoftwareName
        Me.xSoftwareVersion = xSoftwareVersion
    End Sub
End Class
End Namespace
