' Decides whether two unit-of-measure strings name the same unit by looking both up in fixed
' groups of comma-separated synonyms.
Imports ralroRex

Namespace PaymentEngine.Ewic
Partial Module modEwic
#Region " Variables "
    ''' <summary>
    ''' Each entry is one synonym group; lookups within a group ignore case.
    ''' </summary>
    Private UOMList As List(Of String) = New List(Of String) From {
        "dz,doz,dzn,dz.,doz.,dzn.,dzns,dozen",
        "OUNCE,OZ,oz.",
        "Gallon,gal,gal.,gl,G,galn",
        "$$$,CASH VALUE BENEFIT(CVB)",
        "can,container,jar,bag,cnt,bottle,box,carton"}
#End Region

    Public Function IsEqualUOM(Uom1 As String, Uom2 As String) As Boolean
        Try
            Logger.Log("Enter", "IsEqualUOM")

            ' A null Uom1 throws here, and the Catch turns that into False.
            If Uom1.Equals(Uom2) Then Return True
            If Uom1.IsNullOrEmpty OrElse Uom2.IsNullOrEmpty Then Return False

            ' Only the first group containing Uom1 is consulted, and Uom2 must appear in that same
            ' group. So "doz" and "DZN" match, but "oz" and "gal" do not.
            Dim values = UOMList.Find(Function(x)
                                          Return x.
                                              Split(",").
                                              Any(Function(y)
                                                      Return y.Equals(Uom1, StringComparison.OrdinalIgnoreCase)
                                                  End Function)
                                      End Function)

            If values.IsNullOrEmpty Then Return False

            Return values.Split(",").
                Any(Function(x)
                        Return x.Equals(Uom2, StringComparison.OrdinalIgnoreCase)
                    End Function)
        Catch ex As Exception
            Logger.LogException(ex, "IsEqualUOM")
            Return False
        Finally
            Logger.Log("Exit", "IsEqualUOM")
        End Try
    End Function

End Module
End Namespace
