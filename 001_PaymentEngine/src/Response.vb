' Parses one terminal reply into its command, sub-command, status and tags. The header is split
' from the tag fields at the first FS, and its status is checked before any tag is read, so a
' failing status throws and no object results. Each later field is a T tag, stored in TLVs, or a D
' tag, stored in NonEMVTags, both keyed as xTag plus the tag name. Option Compare Text makes the
' string comparisons here case-insensitive.
Option Compare Text

Imports ralroRex

Namespace PaymentEngine
    Friend Class Response
        Public Command As String = ""
        Public SubCommand As String = ""
        Public StatusCode As String = ""
        Public TLVs As solvodexDictionary = New solvodexDictionary
        Public NonEMVTags As solvodexDictionary = New solvodexDictionary

        Public Sub New(Data As String)
            Try
                Logger.Log("Enter", ".ctor")

                'Truncate at ETX
                If Data.Contains(STX) Then Data = Data.xLeft(Data.IndexOf(ETX))

                ' The limit of 2 keeps every FS after the first inside the tag part, which is
                ' split again below.
                Dim responses() As String = Data.Split(New Char() {FS}, 2)

                ' Positions are 1-based: for 33.03.0000, Command is "33.", SubCommand is "03."
                ' (dot included) and StatusCode is "00". For a reply such as 04.0, the status is
                ' the single character after the dot.
                Command = responses(0).xMid(1, 3)

                If Command = "33." Then
                    SubCommand = responses(0).xMid(4, 3)
                    StatusCode = responses(0).xMid(7, 2)
                Else
                    StatusCode = responses(0).xMid(4, 1)
                End If

                CheckStatusCode()

                If responses.Length = 1 Then Exit Sub

                Dim Value = ""

                ' Empty entries from doubled FS are dropped, so blank fields never reach the
                ' parsing below.
                For Each Item In responses(1).Split({FS}, StringSplitOptions.RemoveEmptyEntries)
                    If Item.xLeft(1) = "D" OrElse Item.xLeft(2) = "D" Then
                        'Splitting
                        'D679:10:00a00000303362aa7e1e
                        Dim xKey = Item.xMid(2).Split(":")
                        ' After its first letter, the field splits as name:length:value. An "a"
                        ' value (or "A", under Option Compare Text) is text turned into hex
                        ' digits; any other value is kept without its first letter. For example,
                        ' T9F27:01:h80 gives xTag9F27 = 80.
                        If xKey(2).xLeft(1) = "a" Then
                            'aTag
                            Value = xKey(2).xMid(2).ToHex.RemoveHexWhitespace
                        Else
                            'hTag
                            Value = xKey(2).xMid(2)
                        End If
                        ' D tags are keyed like T tags, so D1011 becomes xTag1011 in NonEMVTags.
                        NonEMVTags.Add("xTag" & xKey(0), Value)
                    Else
                        'Splitting
                        'T57:10:000000000000000000000000000000000000
                        Dim xKey = Item.xMid(2).Split(":")
                        If xKey(2).xLeft(1) = "a" Then
                            'aTag
                            Value = xKey(2).xMid(2).ToHex.RemoveHexWhitespace
                        Else
                            'hTag
                            Value = xKey(2).xMid(2)
                            Select Case xKey(0)
                                Case "57"
                                    'Workaround for sloppy tag A79D05 which writes blank tag value T57:34:<34 zeros>
                                    If Value = "".PadLeft(34, "0"c) Then
                                        ' This check covers only h values, and skipping the Add
                                        ' leaves xTag57 out of TLVs instead of holding zeros.
                                        Continue For
                                    End If
                            End Select
                        End If
                        TLVs.Add("xTag" & xKey(0), Value)
                    End If
                Next
            Catch ex As Exception
                Throw Logger.LogException_LogOnly(ex, ".ctor")
            Finally
                Logger.Log("Exit", ".ctor")
            End Try
        End Sub

        ''' <summary>
        ''' Only 33. and 04. replies are checked. For 33., status 00 passes, 01 to 12 throw with
        ''' their text, and any other code passes. For 04., any status but 0 throws.
        ''' </summary>
        Public Sub CheckStatusCode()
            Select Case Command
                Case "33."
                    Select Case StatusCode
                        Case "00"
                        Case "01"
                            Throw New Exception("Error: Fail")
                        Case "02"
                            Throw New Exception("Error: Invalid packet number for type")
                        Case "03"
                            Throw New Exception("Error: Invalid message header")
                        Case "04"
                            Throw New Exception("Error: Update list fail")
                        Case "05"
                            Throw New Exception("Error: Suspend List fail")
                        Case "06"
                            Throw New Exception("Error: Update timer fail")
                        Case "07"
                            Throw New Exception("Error: Tag list fail")
                        Case "08"
                            Throw New Exception("Error: Invalid Target")
                        Case "09"
                            Throw New Exception("Error: Invalid load source")
                        Case "10"
                            Throw New Exception("Error: Invalid filename")
                        Case "11"
                            Throw New Exception("Error: File not found")
                        Case "12"
                            Throw New Exception("Error: Invalid Command Type")
                    End Select
                Case "04."
                    If StatusCode <> "0" Then
                        Throw New Exception("Operation failed (04)")
                    End If
            End Select
        End Sub

    End Class
End Namespace
