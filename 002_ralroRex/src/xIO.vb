Imports System.IO

''' <summary>
''' File helpers that log what they do.
''' </summary>
Public Module xIO

    Public Function FileExists(fileName As String) As Boolean
        Return Not String.IsNullOrEmpty(fileName) AndAlso File.Exists(fileName)
    End Function

    ''' <summary>
    ''' Throws FileNotFoundException with messageFormat ({0} is the file name) when the file is
    ''' missing.
    ''' </summary>
    Public Sub FileExists_ThrowException(fileName As String, messageFormat As String)
        If Not FileExists(fileName) Then Throw New FileNotFoundException(F(messageFormat, fileName), fileName)
    End Sub

    ''' <summary>
    ''' Deletes the file if it is there; a missing file is not an error.
    ''' </summary>
    Public Sub DeleteFile(fileName As String)
        If FileExists(fileName) Then
            Logger.Log("Delete: " & fileName)
            File.Delete(fileName)
        End If
    End Sub

End Module
