''' <summary>
''' Repeats one character; a negative count is clamped, giving an empty string.
''' </summary>
Public Module xStrings
    Public Function Repeat(ch As Char, number As Integer) As String
        Return New String(ch, Math.Max(number, 0))
    End Function
End Module
