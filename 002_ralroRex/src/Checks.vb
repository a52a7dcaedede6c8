''' <summary>
''' Plain holder for a check's Micr, Account, Routing and CheckNum strings, each starting empty.
''' </summary>
Public Module Checks
    Public Class CheckInfo
        Public Micr As String = ""
        Public Account As String = ""
        Public Routing As String = ""
        Public CheckNum As String = ""
    End Class
End Module
