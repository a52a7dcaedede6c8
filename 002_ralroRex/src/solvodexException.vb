Option Compare Text

Public Class solvodexException
    Inherits Exception

#Region "NEW"
    Public Sub New(ByVal message As String, Optional ByVal setAdditionalTextToLog As String = "")
        MyBase.New(message)
        Me.AdditionalTextToLog = setAdditionalTextToLog
    End Sub
    Public Sub New(ByVal innerException As Exception, Optional ByVal setAdditionalTextToLog As String = "")
        ' Reuses the inner exception's message; a Nothing innerException throws here.
        Me.New(innerException.Message, innerException, setAdditionalTextToLog)
    End Sub
#End Region

#Region "NEW2"
    Public Sub New(ByVal message As String, ByVal innerException As Exception, Optional ByVal setAdditionalTextToLog As String = "")
        MyBase.New(message, innerException)
        ' A solvodexException or any subclass merges its log text; other exceptions fall to the Else branch.
        ' When merged, setAdditionalTextToLog is placed before the inner exception's log text.
        If TypeOf innerException Is solvodexException Then
            Dim innerException2 As solvodexException = DirectCast(innerException, solvodexException)
            Me.AdditionalTextToLog = solvodexCore.IIfNotNull("", setAdditionalTextToLog, " ") & innerException2.AdditionalTextToLog
        Else
            Me.AdditionalTextToLog = setAdditionalTextToLog
        End If
    End Sub
#End Region

#Region "PROPERTIES"
    Public AdditionalTextToLog As String
#End Region

End Class
