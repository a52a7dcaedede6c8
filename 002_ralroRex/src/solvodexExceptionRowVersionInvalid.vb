''' <summary>
''' Because the merge requires an exact type match, wrapping this in a solvodexException drops its
''' log text.
''' </summary>
Public Class solvodexExceptionRowVersionInvalid
    Inherits solvodexException

#Region "NEW"
    Public Sub New(ByVal message As String, Optional ByVal setAdditionalTextToLog As String = "")
        MyBase.New(message, setAdditionalTextToLog)
    End Sub
#End Region

End Class
