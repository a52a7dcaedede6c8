' Implements ISerializable for a dictionary: input is parsed as a URL query string and output is
' whatever ToString returns.
Imports System.Web

Public Class UrlSerializableDictionary
    Inherits solvodexDictionary
    Implements ISerializable

#Region "MAIN"
    Public Sub Deserialize(ByVal data As String) Implements ISerializable.Deserialize
        Me.Add(HttpUtility.ParseQueryString(data), "")
    End Sub
    Public Function Serialize() As String Implements ISerializable.Serialize
        Return ToString()
    End Function
#End Region

End Class
