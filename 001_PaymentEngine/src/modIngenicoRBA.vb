' Builds the text requests sent to the terminal and reads its simple replies. Most builders return
' the two-digit message number and a dot followed by fields joined by FS, GS (0x1D) or nothing,
' with amounts in whole cents. The T and D tag builders produce the name:length:value fields that
' Response parses. SetSerialNum checks a reported serial number against the one kept in the
' settings. Option Compare Text makes the string comparisons here case-insensitive.
Option Compare Text

Imports ralroRex

Namespace PaymentEngine
    Friend Module modIngenicoRBA

        ''' <summary>
        ''' The "a" form carries text, and its length comes from the text itself (Length16); hTag
        ''' and dTag take theirs from the hex value (HexLength16).
        ''' </summary>
        Friend Function aTag(T As String, V As String) As String
            Return "T{0}:{1}:a{2}".F(T.PadLeftHex, V.Length16, V)
        End Function

        Friend Function hTag(T As String, V As String) As String
            Return "T{0}:{1}:h{2}".F(T.PadLeftHex, V.HexLength16, V)
        End Function

        ''' <summary>
        ''' A D field holds a hex value, and Response files it under NonEMVTags rather than TLVs.
        ''' </summary>
        Friend Function dTag(T As String, V As String) As String
            Return "D{0}:{1}:h{2}".F(T.PadLeftHex, V.HexLength16, V)
        End Function

        ''' <summary>
        ''' xTag9F1E is ByRef: an empty value is replaced by the kept one, and the caller goes on
        ''' with it. A value equal to the kept one passes, ignoring case.
        ''' </summary>
        Public Sub SetSerialNum(Settings As PaymentEngineSettings, ByRef xTag9F1E As String)
            Try
                Logger.Log("Enter", "SetSerialNum")

                Logger.Log("SerialNum: '{0}'".F(xTag9F1E), "SetSerialNum")
                If xTag9F1E = "" Then
                    xTag9F1E = Settings.Internal.xTag9F1E
                ElseIf xTag9F1E <> Settings.Internal.xTag9F1E Then
                    Logger.Log("Internal SN: " & Settings.Internal.xTag9F1E, "SetSerialNum")
                    ' If the last eight characters match but the text differs, as with
                    ' 0000ABCD1234 against ABCD1234, this throws a retry and leaves the settings
                    ' untouched. Any other difference marks the device for initialization, saves
                    ' the settings and throws.
                    If xTag9F1E.xRight(8) = Settings.Internal.xTag9F1E.xRight(8) Then
                        Throw New Exception("Please Retry (SN: Partial Mismatch)")
                    Else
                        Settings.SetDevice_Initialization_Required("SN: Mismatch")
                        Settings.Internal.Save()

                        Throw New Exception("Device Serial Number Mismatch. Initialization Required")
                    End If
                End If

            Catch ex As Exception
                Throw Logger.LogException(ex, "SetSerialNum")
            Finally
                Logger.Log("Exit", "SetSerialNum")
            End Try
        End Sub

#Region "Transaction/Pin/EMV/Send"

        'REFERENCE FILE: Hostlink_User_Manual_Ingenico_ClientSoft_6.2_NA.pdf

        Friend Function Online_01() As String
            Return "01.00000000"
        End Function

        Friend Function Offline_00() As String
            Return "00.0000"
        End Function

        Friend Function Reset_10() As String
            Return "10.1"
        End Function

        ''' <summary>
        ''' The amount goes out in cents with no separator: PaymentType B and 12.34 give 04.0B1234.
        ''' </summary>
        Friend Function PaymentType_04(PaymentType As String, Amount As Decimal) As String
            Return ("04.0" & PaymentType & (Amount * 100).ToString("0")).F()
        End Function

        ''' <summary>
        ''' The cashback follows a GS only when it is not zero: 12.34 with 5.00 gives 13.1234, GS,
        ''' 500. ToString("0") rounds to whole cents.
        ''' </summary>
        Friend Function Amount_13(Amount As Decimal, Optional Cashback As Decimal = 0) As String
            If Cashback <> 0 Then
                Return "13." & (Amount * 100).ToString("0") & ChrW(&H1D) & (Cashback * 100).ToString("0")
            Else
                Return "13." & (Amount * 100).ToString("0")
            End If
        End Function

        ''' <summary>
        ''' No dot is added here; the caller's Command brings it, so ".01" gives 14.01.
        ''' </summary>
        Friend Function CommandType_14(Command As String) As String
            Return "14" & Command
        End Function

        Friend Function CardRead_23_87(IsEncrypted As Boolean, Message As String, Readers As String) As String
            Return (If(IsEncrypted, "87.", "23.") & Message & FS & Readers).F()
        End Function

        Friend Function EMV_33_00(SuspendSteps As String) As String
            ' {0} is FS and {1} the suspend steps, giving the header, two FS, the steps, then
            ' three FS.
            Return "33.00.0000{0}{0}{1}{0}{0}{0}".F(FS, SuspendSteps)
        End Function

        Friend Function EMVStatus_33_01() As String
            '1.2.16	EMV STATUS 
            'This flow remains NOT USED
            Return ""
        End Function

        Friend Function TermCap_33_07(Tag84 As String, Tag9F33 As String) As String
            Return _
                {"33.07.0000", Tag84, Tag9F33}.ToJoin(FS) & FS  'FS Terminating
        End Function

        ''' <summary>
        ''' The fields are the header and tag 8A, then tag 91 only when Tag91 is non-empty, since
        ''' the test reads as (Tag91 = "") = False. A D1011 copy of 8A is added only when Tag8A is
        ''' 3130. The join puts FS between fields, and one more FS ends the string.
        ''' </summary>
        Friend Function Authorization_33_04(Tag8A As String, Tag91 As String, HostDecision As xEMV.EnumHostDecision) As String
            Dim xList As New solvodexList

            '33.04.0000<fs>8A<apprvddecline><fs>91or8E<fs>

            xList.Add("33.04.0000")

            xList.Add(hTag("8A", Tag8A))

            If Tag91 = "" = False Then
                xList.Add(hTag("91", Tag91))
            End If

            If Tag8A = "3130" Then
                xList.Add(dTag("1011", Tag8A))
            End If

            Return _
                xList.ToJoin(FS) & FS       'FS Terminating
        End Function

        ''' <summary>
        ''' Sends custom tag data down to device
        ''' </summary>
        ''' <param name="CommandType">
        '''                - Must be less than 128 bytes.
        '''                - Example: CO.01
        '''                </param>
        Friend Function TagData_33_09(CommandType As String, Optional Tag As String = "") As String
            Return _
"33.09.0000" & FS &
CommandType & FS &    'Command Type
Tag & FS              'FS Terminating
        End Function

        Friend Function Save_Restore_34(State As String) As String
            Return "34." & State
        End Function

        Friend Function ReadSettings_61(Group As String, Index As String) As String
            ' This single-setting form joins group and index with GS, while the list overload
            ' joins its items with FS.
            Return "61." & {Group, Index}.ToJoin(ChrW(&H1D))
        End Function

        Friend Function ReadSettings_61(Data As solvodexList) As String
            Return "61." & Data.ToJoin(FS)
        End Function

        Friend Function WriteSettings_60(Group As String, Index As String, Data As String) As String
            Return "60." & {Group, Index, Data}.ToJoin(ChrW(&H1D))
        End Function

        Friend Function WriteSettings_60(Data As solvodexList) As String
            Return "60." & Data.ToJoin(FS)
        End Function

#End Region

        Friend Function Reboot_97() As String
            Return "97."
        End Function

#Region "Unit data/Signature/Input/Display/Pin/File"

        Friend Function UnitData_07() As String
            Return "07."
        End Function

        Friend Function Signature_20(Prompt As String) As String
            Return "20." & Prompt
        End Function

        Friend Function NumericInput_21(Prompt As String) As String
            Return "21." & Prompt
        End Function

        ''' <summary>
        ''' The non-empty lines, each after an FS.
        ''' </summary>
        Friend Function Message_24(Lines As IEnumerable(Of String)) As String
            ' For example, {"Approved", "", "Thank You", ""} gives 24., FS, Approved, FS, Thank
            ' You; all-empty lines give just 24.
            Return "24." & Lines.Where(Function(Line) Line <> "").Select(Function(Line) FS & Line).ToJoin("")
        End Function

        Friend Function PinEntry_31(CardNumber As String) As String
            Return "31." & CardNumber
        End Function

        ''' <summary>
        ''' The head of one block of a file write. BlockType is "O" (only block), "F" (first), "N"
        ''' (next) or "L" (last); the block's data follows the FS, 8-bit encoded.
        ''' </summary>
        Friend Function FileWrite_62(BlockType As String, Name As String) As String
            Return "62." & BlockType & Name & FS
        End Function

#End Region

#Region "Replies"

        ''' <summary>
        ''' A reply's status: the character after "NN.", "0" when the request succeeded.
        ''' </summary>
        Friend Function ReplyStatus(Reply As String) As String
            Return Reply.xMid(4, 1)
        End Function

        ''' <summary>
        ''' Reads a card read reply: "23." ("87." when encrypted), the status, then tracks 1, 2 and
        ''' 3 separated by FS. Tracks 1 and 2 come back as xMagstripe, each with its sentinels.
        ''' </summary>
        Friend Function ParseCardRead(Reply As String) As solvodexDictionary
            If ReplyStatus(Reply) <> "0" Then Throw New DeviceException($"Card Read Failed ({ReplyStatus(Reply)})")
            ' Track 1 starts right after the status, and only the first two FS-separated fields
            ' are used. A missing field comes back as Nothing from ElementAtOrDefault.
            Dim Tracks = Reply.xMid(5).Split(CharFS)
            Return New solvodexDictionary("xMagstripe", Track("%", Tracks.ElementAtOrDefault(0)) & Track(";", Tracks.ElementAtOrDefault(1)))
        End Function

        Private Function Track(Sentinel As String, Data As String) As String
            ' An empty or missing track gives "", and a track already starting with its sentinel
            ' is kept as is. Otherwise it is wrapped, so 1234=5678 as track 2 becomes ;1234=5678?.
            If Data = "" OrElse Data.StartsWith(Sentinel) Then Return Nz(Data, "")
            Return Sentinel & Data & "?"
        End Function

#End Region

    End Module
End Namespace
