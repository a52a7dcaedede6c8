''' <summary>
''' Compare version strings. For example, ralroRex.VersionComparer.Compare("1.0.2", "1.0.10") returns a negative number
''' </summary>
Public Class VersionComparer
    Implements System.Collections.Generic.IComparer(Of String)

    ''' <summary>
    ''' IComparer for version. Comparing "1.0.2" to "1.0.10" returns a negative number
    ''' </summary>
    Public Shared Property Comparer() As VersionComparer = New VersionComparer()

    ''' <summary>
    ''' Compare two version strings
    ''' </summary>
    ''' <param name="x">First version</param>
    ''' <param name="y">Second version</param>
    Public Function Compare(ByVal x As String, ByVal y As String) As Integer Implements System.Collections.Generic.IComparer(Of String).Compare
        Dim versionX As String() = x.Split("."c)
        Dim versionY As String() = y.Split("."c)

        For i As Integer = 0 To versionX.Length - 1
            ' When x has more parts than y, x sorts first, so "1.0.1" is less than "1.0".
            If versionY.Length <= i Then Return -1
            ' Each part must convert to Integer, so "1.0a" throws.
            If CType(versionX(i), Integer) <> CType(versionY(i), Integer) Then
                Return (CType(versionX(i), Integer) - CType(versionY(i), Integer))
            End If
        Next

        ' A shorter x that matches the leading parts of y sorts after it, so "1.0" is greater
        ' than "1.0.5".
        If versionY.Length > versionX.Length Then Return 1
        Return 0 'versions are identical
    End Function

End Class
