''' <summary>
''' Wrapping this in a solvodexException merges its log text into the outer exception's.
''' </summary>
Public Class solvodexExceptionRowVersionInvalid
    Inherits solvodexException

#Region "NEW"
    Public Sub New(ByVal message As String, Optional ByVal setAdditionalTextToLog As String = "")
        MyBase.New(message, setAdditionalTextToLog)
    End Sub
#End Region

End Class
