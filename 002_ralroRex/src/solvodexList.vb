''' <summary>
''' A list of strings; solvodexListExtensions and the extension module add the joins and clean-ups.
''' </summary>
Public Class solvodexList
    Inherits List(Of String)
End Class

Public Module solvodexListExtensions
    ''' <summary>
    ''' Returns a copy without the Nothing and empty entries, in the same order.
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function RemoveEmpty(values As List(Of String)) As List(Of String)
        Return values.Where(Function(x) Not String.IsNullOrEmpty(x)).ToList
    End Function
End Module
