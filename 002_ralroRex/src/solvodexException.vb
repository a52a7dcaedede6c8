Option Compare Text

Public Class solvodexException
    Inherits Exception

#Region "NEW"
    Public Sub New(ByVal message As String, Optional ByVal setAdditionalTextToLog As String = "")
        MyBase.New(message)
        Me.AdditionalTextToLog = setAdditionalTextToLog
    End Sub
    Public Sub New(ByVal innerException As Exception, Optional ByVal setAdditionalTextToLog As String = "")
        ' Reuses the inner exception's message; a Nothing innerException throws here and in the
        ' constructor below.
        Me.New(innerException.Message, innerException, setAdditionalTextToLog)
    End Sub
#End Region

#Region "NEW2"
    Public Sub New(ByVal message As String, ByVal innerException As Exception, Optional ByVal setAdditionalTextToLog As String = "")
        MyBase.New(message, innerException)
        ' Only an exact solvodexException merges its log text; subclasses fall to the Else branch.
        ' When merged, setAdditionalTextToLog is ignored.
        If innerException.GetType().ToString = Me.GetType.ToString Then
            Dim innerException2 As solvodexException = DirectCast(innerException, solvodexException)
            Me.AdditionalTextToLog = solvodexCore.IIfNotNull("", Me.AdditionalTextToLog, " ") & innerException2.AdditionalTextToLog
        Else
            Me.AdditionalTextToLog = setAdditionalTextToLog
        End If
    End Sub
#End Region

#Region "PROPERTIES"
    Public AdditionalTextToLog As String
#End Region

End Class
