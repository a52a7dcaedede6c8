' Turns a hex string into bytes, two characters per byte, so "0A1B" gives 0A, 1B; an empty string
' gives an empty array.
Namespace PaymentEngine.IDTech
    Friend Module Tools
        Friend Function StringToByteArray(ByVal text As String) As Byte()
            Dim bytes(text.Length \ 2 - 1) As Byte
            For i As Integer = 0 To text.Length - 1 Step 2
                bytes(i \ 2) = Byte.Parse(text(i).ToString() & text(i + 1).ToString(), Globalization.NumberStyles.HexNumber)
            Next
            Return bytes
        End Function
    End Module
End Namespace
