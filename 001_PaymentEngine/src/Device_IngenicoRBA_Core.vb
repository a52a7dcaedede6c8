Option Compare Text

Imports ralroRex
Imports ralroRex.xEMV

Namespace PaymentEngine
    Partial Friend MustInherit Class Device_IngenicoRBA_Core
        Implements IDevice
        Implements IDevice_Serial, IDevice_IP,
            IDevice_EMV,
            IDeviceEmvPinCvm,
            IDeviceEmvQuickChip,
            IDevice_Swipe,
            IDevice_Pin,
            IDevice_Cancel,
            IDevice_Welcome,
            IDevice_CloseConnection,
            IDevice_Passthrough,
            IDevice_Validate,
            IDevice_Download,
            IDevice_ShowMessage,
            IDevice_Cashback,
            IDeviceConfig_IsDefault

        Private Property MySettings As PaymentEngineSettings Implements IDevice.Settings

#Region "Utility"

        ''' <summary>
        ''' Checks if block is the first block.
        ''' </summary>
        ''' <returns>True if first block, false if no.</returns>
        Private Function IsFirstBlock(BlockNumber As Integer) As Boolean
            Return BlockNumber = 1
        End Function

        ''' <summary>
        ''' Checks if block is the only block.
        ''' </summary>
        ''' <returns>True if only block, false if no.</returns>
        Private Function IsOnlyBlock(TotalNumberOfBlocks As Integer) As Boolean
            Return TotalNumberOfBlocks = 1
        End Function

        ''' <summary>
        ''' Checks if block is the last block.
        ''' </summary>
        ''' <returns>True if last block, false if no.</returns>
        Private Function IsLastBlock(BlockNumber As Integer, TotalNumberOfBlocks As Integer) As Boolean
            Return BlockNumber = TotalNumberOfBlocks
        End Function

        'REFERENCE FILE: ingenico-rba_send_8_bit_requests_on_de30_de31_vp3300_vp5300_a930_v21g.pdf

        ''' <summary>
        ''' Send over TLV and other data using 8-bit code
        ''' </summary>
        ''' <remarks>
        ''' Send data as-is (without Base16 encoding).<br/>
        ''' If one of the encoded bytes is less than 0x20, then the byte shall be sent as the sequence [0xFF 0x20+byte].<br/>
        ''' If one of the encoded bytes is 0xFF then the byte shall be sent as the sequence [0xFF 0xFF].</remarks>
        Public Function IngenicoEncode_8Bit(MyBytes() As Byte) As List(Of Byte)
            Try
                Logger.Log("Enter", "IngenicoEncode_8Bit")

                Dim Data As New List(Of Byte)

                For Each MyByte As Byte In MyBytes
                    Select Case MyByte
                        Case Is < &H20
                            Data.Add(&HFF)
                            Data.Add(CByte(&H20 + MyByte))
                        Case &HFF
                            Data.Add(&HFF)
                            Data.Add(MyByte)
                        Case Else
                            Data.Add(MyByte)
                    End Select
                Next

                Return Data

            Catch ex As Exception
                Throw Logger.LogException_LogOnly(ex, "IngenicoEncode_8Bit")
            Finally
                Logger.Log("Exit", "IngenicoEncode_8Bit")
            End Try
        End Function

        Public Overridable Function DefaultPort() As String Implements IDevice_IP.DefaultPort
            Return "12000"
        End Function

        Friend Sub Log(Load As String, Contact As Boolean)
        End Sub

        Friend Function IngenicoAIDFormat(MyValue() As Byte) As String
            Return ToHex(MyValue).Replace("-", " ")
        End Function

        Private Function Node_AID(Tag As String, Value As String) As String
            Return _
("            <node tag=""0x{T}""> {V} </node>" & vbCrLf) _
            .Replace("{T}", Tag) _
            .Replace("{V}", ToHex(HexToBytes(Value)).Replace("-", " "))
        End Function

        Private Function VisaSpecific(AID As clsAID) As solvodexList
            Dim List As New solvodexList

            'Mobile
            List.Add(Node_AID("9F66", AID.TTQ))
            List.Add(Node_AID("9FA15D", ToHex(AID.GroupName)))
            List.Add(Node_AID("9F91831E", "01"))

            Return List
        End Function

        Private Function DiscoverSpecific(AID As clsAID) As solvodexList
            Dim List As New solvodexList

            Select Case AID.AID
                Case "A0000001523010"
                    List.Add(Node_AID("9F66", AID.TTQ))
                    List.Add(Node_AID("9F09", AID.AVN_Primary))
                    List.Add(Node_AID("9F33", AID.CtlsTermCap))
                Case "A0000001524010", "A0000003241010"
                    List.Add(Node_AID("9FA15D", ToHex(AID.GroupName)))
                    List.Add(Node_AID("9F1A", AID.CurrCode.PadLeft(4, "0"c)))
            End Select

            Return List
        End Function

        Private Function AmexSpecific(AID As clsAID) As solvodexList
            Dim List As New solvodexList

            List.Add(Node_AID("9F1B", AID.CtlsFloorLimit.xRight(8)))
            List.Add(Node_AID("9F918200", "00 3C"))
            List.Add(Node_AID("9F91820A", AID.AVN_Primary))
            List.Add(Node_AID("9F33", AID.CtlsTermCap))
            List.Add(Node_AID("9F6D", "C0"))

            Return List
        End Function

#End Region

    End Class
End Namespace
