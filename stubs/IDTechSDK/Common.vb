' Stand-in for the ID TECH device SDK (IDTechSDK.dll), which can't be had here: the data helpers
' the project calls. They do the real work (hex text to bytes, BER-TLV to a dictionary).

Imports System.Globalization
Imports System.Text

Namespace IDTechSDK

    Public NotInheritable Class Common
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Two hex digits per byte, either case: "9F41" gives &amp;H9F, &amp;H41. Nothing or ""
        ''' gives an empty array; an odd length or a non-hex digit throws.
        ''' </summary>
        Public Shared Function getByteArray(hex As String) As Byte()
            If String.IsNullOrEmpty(hex) Then Return New Byte() {}
            If hex.Length Mod 2 <> 0 Then
                Throw New ArgumentException("A hex string needs an even number of digits.", NameOf(hex))
            End If
            Dim bytes(hex.Length \ 2 - 1) As Byte
            For i As Integer = 0 To bytes.Length - 1
                bytes(i) = Byte.Parse(hex.Substring(i * 2, 2), NumberStyles.AllowHexSpecifier, CultureInfo.InvariantCulture)
            Next
            Return bytes
        End Function

        ''' <summary>
        ''' Reads the top level of a BER-TLV block into tag → value. Tags are upper-case hex
        ''' ("9F41"); values are hex, lower case unless <paramref name="uppercaseValues"/>.
        ''' Constructed tags (FF8105, FFEE01 …) keep their content as one value: the callers unpack
        ''' them. A tag seen twice keeps its last value. Nothing gives an empty dictionary; a block
        ''' cut short throws.
        ''' </summary>
        Public Shared Function processTLVUnencrypted(tlv As Byte(), uppercaseValues As Boolean) As Dictionary(Of String, String)
            Dim result As New Dictionary(Of String, String)
            If tlv Is Nothing Then Return result

            Dim i As Integer = 0
            While i < tlv.Length
                ' Tag: one byte, or more when its low five bits are all set; then each further
                ' byte with the high bit set is followed by another.
                Dim tagStart As Integer = i
                Dim first As Integer = tlv(i)
                i += 1
                If (first And &H1F) = &H1F Then
                    Do
                        If i >= tlv.Length Then Throw New ArgumentException("The TLV data ends inside a tag.", NameOf(tlv))
                        Dim b As Integer = tlv(i)
                        i += 1
                        If (b And &H80) = 0 Then Exit Do
                    Loop
                End If
                Dim tag As String = ToHex(tlv, tagStart, i - tagStart, True)

                ' Length: one byte below &H80, else &H81..&H83 give the count of length bytes.
                If i >= tlv.Length Then Throw New ArgumentException($"The TLV data ends before the length of tag {tag}.", NameOf(tlv))
                Dim length As Integer = tlv(i)
                i += 1
                If (length And &H80) <> 0 Then
                    Dim count As Integer = length And &H7F
                    If count = 0 OrElse count > 3 Then Throw New ArgumentException($"Tag {tag} has a length form that is not supported.", NameOf(tlv))
                    If i + count > tlv.Length Then Throw New ArgumentException($"The TLV data ends inside the length of tag {tag}.", NameOf(tlv))
                    length = 0
                    For k As Integer = 1 To count
                        length = (length << 8) Or tlv(i)
                        i += 1
                    Next
                End If

                If length > tlv.Length - i Then Throw New ArgumentException($"The TLV data ends inside the value of tag {tag}.", NameOf(tlv))
                result(tag) = ToHex(tlv, i, length, uppercaseValues)
                i += length
            End While

            Return result
        End Function

        Private Shared Function ToHex(data As Byte(), start As Integer, count As Integer, upper As Boolean) As String
            Dim format As String = If(upper, "X2", "x2")
            Dim sb As New StringBuilder(count * 2)
            For k As Integer = start To start + count - 1
                sb.Append(data(k).ToString(format, CultureInfo.InvariantCulture))
            Next
            Return sb.ToString()
        End Function
    End Class

End Namespace
