' Builds the fixed-format request strings for offline eWIC commands and parses their replies into
' typed objects. Each request starts with an underscore and a two-digit command code, from _10 to
' _90, followed by fixed-width fields. Every reply class reads a four-character hex error code at
' index 3, and most then read a two-character state at index 7. The 21 reply can arrive in several
' parts: each part is parsed as an OfflineResponse_21Block and added to an OfflineResponse_21,
' which a caller keeps filling until HasNext turns false. OfflineEwicTempStore carries card data
' and benefit fields between steps.
Imports ralroRex
Imports ralroRex.modLogger

Namespace PaymentEngine.Ewic
Public Module modOfflineEwic

    ''' <summary>
    ''' The timestamp from NowLambda is 14 digits. It is followed by a literal "0" and the
    ''' processing mode's numeric byte value, so a mode of 2 makes the string end in "02".
    ''' </summary>
    Friend Function OfflineRequest_10(ProcessingMode As EnumProcessingMode) As String
        Return $"_10{NowLambda().ToString("yyyyMMddHHmmss")}0{CByte(ProcessingMode)}"
    End Function

    ''' <summary>
    ''' The state is inserted as given, without the two-character check that the _40, _50 and _60
    ''' builders apply, and it comes before the 14-digit timestamp.
    ''' </summary>
    Friend Function OfflineRequest_20(State As String) As String
        Return $"_20{State}{NowLambda().ToString("yyyyMMddHHmmss")}"
    End Function

    Friend Function OfflineRequest_40(State As String, HclEntry As HCLItem) As String
        If State.Length <> 2 Then
            Throw New Exception($"Invalid state: {State}")
        End If
        ' This sends the HCL entry's effective time rather than the current time, followed by the
        ' entry's message reason code.
        Return $"_40{State}{HclEntry.DateTimeEffective.ToString("yyyyMMddHHmmss")}{HclEntry.MessageReasonCode}"
    End Function

    ''' <summary>
    ''' CompletionCode may be zero to two characters and is appended without padding, so the
    ''' request's length varies with it.
    ''' </summary>
    Friend Function OfflineRequest_50(State As String, CompletionCode As String) As String
        If State.Length <> 2 Then
            Throw New Exception($"Invalid state: {State}")
        ElseIf CompletionCode.Length > 2 Then
            Throw New Exception($"Invalid CompletionCode length: {CompletionCode.Length}")
        End If
        ' The date and the time come from a single NowLambda call.
        Return $"_50{State}{NowLambda():yyyyMMddHHmmss}{CompletionCode}"
    End Function

    Friend Function OfflineRequest_60(State As String, Optional MaxPinAttemptsAllowed As Integer = 3) As String
        If State.Length <> 2 Then
            Throw New Exception($"Invalid state: {State}")
        End If
        ' The attempt count defaults to 3 and is formatted to two places by PadWithZeroesToLength.
        Return $"_60{State}{MaxPinAttemptsAllowed.PadWithZeroesToLength(2)}"
    End Function

    Friend Function OfflineRequest_70() As String
        ' Commands _70 and _90 carry nothing beyond the code itself.
        Return "_70"
    End Function

    Friend Function OfflineRequest_80() As String
        ' Returns the same kind of constant as _70, wrapped in Enter/Exit logging. Any exception
        ' is logged and rethrown through LogException_LogOnly.
        Try
            Logger.Log("Enter")
            Return "_80"
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex)
        Finally
            Logger.Log("Exit")
        End Try
    End Function

    Friend Function OfflineRequest_90() As String
        Return "_90"
    End Function

    ''' <summary>
    ''' The constructor validates the inputs so that Request can build the _30 message without
    ''' further checks. The item sequence is stored as passed in.
    ''' </summary>
    Friend Class OfflineRequest_30

        Public ReadOnly Property State As String
        Public ReadOnly Property Items As IEnumerable(Of WicItem)

        Public Sub New(State As String, Items As IEnumerable(Of WicItem))
            If State.Length <> 2 Then
                Throw New Exception($"Invalid state: {State}")
            ElseIf Items.Count > 99 Then
                Throw New Exception("Number of items cannot exceed 99")
            End If

            Me.State = State
            Me.Items = Items
        End Sub

        Friend Function Request() As String
            Try
                Logger.Log("Enter")

                ' The layout is "_30", then the state, a literal "000", the item count twice, and
                ' every item's string form joined with no separator. Count is evaluated on the
                ' IEnumerable at each use.
                Return $"_30{State}000{Items.Count.PadWithZeroesToLength(2)}{Items.Count.PadWithZeroesToLength(2)}{Items.ToList.ToJoin("")}"

            Catch ex As Exception
                Throw Logger.LogException_LogOnly(ex)
            Finally
                Logger.Log("Exit")
            End Try
        End Function

    End Class

    ''' <summary>
    ''' Each field is set only when the reply is long enough to hold it. A short reply leaves the
    ''' later strings Nothing and ErrorCode at its enum default.
    ''' </summary>
    Friend Class OfflineResponse_11

        Friend ReadOnly ErrorCode As EnumWSPIReturnCode
        Friend ReadOnly State As String
        Friend ReadOnly PanLength As String
        Friend ReadOnly Pan As String

        Public Sub New(Response As String)
            ' A length greater than 6 guarantees that indices 3 to 6 exist for the hex code. Each
            ' deeper check likewise guards the substring that follows it.
            If Response.Length > 6 Then
                ErrorCode = HexStringToEnumWSPIReturnCode(Response.Substring(3, 4))
                If Response.Length > 8 Then
                    State = Response.Substring(7, 2)
                    If Response.Length > 10 Then
                        PanLength = Response.Substring(9, 2)
                        If Response.Length > 11 Then
                            ' Pan takes everything from index 11 onward. PanLength is kept as text
                            ' and is not used to trim it.
                            Pan = Response.Substring(11)
                        End If
                    End If
                End If
            End If
        End Sub

    End Class

    ''' <summary>
    ''' Accumulates the blocks of a multi-part 21 reply. The header properties report the most
    ''' recently added block.
    ''' </summary>
    Friend Class OfflineResponse_21

        Private ReadOnly Blocks As New List(Of OfflineResponse_21Block)
        Friend ReadOnly Items As New List(Of WicItem)

        Friend ReadOnly Property ErrorCode As EnumWSPIReturnCode
            Get
                ' Before any block has arrived, the error code reads as WSPI_OK.
                If Blocks.Count < 1 Then
                    Return EnumWSPIReturnCode.WSPI_OK
                Else
                    Return Blocks.Last.ErrorCode
                End If
            End Get
        End Property

        Friend ReadOnly Property State As String
            Get
                If Blocks.Count < 1 Then
                    Return Nothing
                Else
                    Return Blocks.Last.State
                End If
            End Get
        End Property

        Friend ReadOnly Property Exp As Date
            Get
                ' Returning Nothing from a Date property yields the default Date value, not a
                ' null.
                If Blocks.Count < 1 Then
                    Return Nothing
                Else
                    Return Blocks.Last.Exp
                End If
            End Get
        End Property

        Friend ReadOnly Property FirstBenefitDate As Date
            Get
                If Blocks.Count < 1 Then
                    Return Nothing
                Else
                    Return Blocks.Last.FirstBenefitDate
                End If
            End Get
        End Property

        Friend ReadOnly Property Issuer As String
            Get
                If Blocks.Count < 1 Then
                    Return Nothing
                Else
                    Return Blocks.Last.Issuer
                End If
            End Get
        End Property

        Friend ReadOnly Property HasNext As Boolean
            Get
                ' Returns True before any block exists, so a caller's fetch loop runs at least
                ' once. It becomes False once a block flagged as last is added.
                If Blocks.Count < 1 Then
                    Return True
                Else
                    Return Not Blocks.Last.IsLast
                End If
            End Get
        End Property

        ''' <summary>
        ''' Items accumulate in arrival order. BlockNumber is not checked for duplicate or
        ''' out-of-order blocks.
        ''' </summary>
        Public Sub Add(ResponseBlock As OfflineResponse_21Block)
            Blocks.Add(ResponseBlock)
            Items.AddRange(ResponseBlock.Items)
        End Sub

    End Class

    ''' <summary>
    ''' Holds one part of the 21 reply, read from fixed positions: a flag at 9, two yyyyMMdd dates
    ''' at 10 and 18, a 15-character issuer at 26, two-digit block number, total and count at 41, 43
    ''' and 45, and 10-character items from 47.
    ''' </summary>
    Friend Class OfflineResponse_21Block

        Friend ReadOnly ErrorCode As EnumWSPIReturnCode
        Friend ReadOnly State As String
        Friend ReadOnly IsLast As Boolean
        Friend ReadOnly Exp As Date
        Friend ReadOnly FirstBenefitDate As Date
        Friend ReadOnly Issuer As String
        Friend ReadOnly BlockNumber As Integer
        Friend ReadOnly TotalNumOfItems As Integer
        Friend ReadOnly NumOfItems As Integer

        Private ReadOnly _Items As New List(Of WicItem)
        Friend ReadOnly Property Items As List(Of WicItem)
            Get
                Return _Items
            End Get
        End Property

        Public Sub New(Response As String)
            If Response.Length > 6 Then
                ErrorCode = HexStringToEnumWSPIReturnCode(Response.Substring(3, 4))
                If Response.Length > 8 Then
                    State = Response.Substring(7, 2)
                    If Response.Length > 9 Then
                        ' The flag character at index 9, as read by NzBool, is negated. A flag
                        ' that NzBool reads as true therefore means more blocks follow.
                        IsLast = Not Response.Substring(9, 1).NzBool
                        If Response.Length > 17 Then
                            ' With no format provider, the current culture is used. A malformed
                            ' date leaves the field at the default Date rather than throwing.
                            Date.TryParseExact(Response.Substring(10, 8), "yyyyMMdd", Nothing, Globalization.DateTimeStyles.None, Exp)
                            If Response.Length > 25 Then
                                Date.TryParseExact(Response.Substring(18, 8), "yyyyMMdd", Nothing, Globalization.DateTimeStyles.None, FirstBenefitDate)
                                If Response.Length > 40 Then
                                    ' The issuer is the fifteen characters at indices 26 to 40,
                                    ' stored untrimmed.
                                    Issuer = Response.Substring(26, 15)
                                    If Response.Length > 42 Then
                                        ' CInt throws on non-numeric text, so a garbled block
                                        ' number, total or count aborts construction of the block.
                                        BlockNumber = CInt(Response.Substring(41, 2))
                                        If Response.Length > 44 Then
                                            TotalNumOfItems = CInt(Response.Substring(43, 2))
                                            If Response.Length > 46 Then
                                                NumOfItems = CInt(Response.Substring(45, 2))
                                                If Response.Length > 47 Then
                                                    SetItems(Response.Substring(47))
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Splits the item text into 10-character items and drops any shorter tail. For 25
        ''' characters, items are read at offsets 0 and 10; at i = 20 the check 25 &lt; 30 exits and
        ''' the last 5 characters are discarded. NumOfItems is not compared with the number of items
        ''' read.
        ''' </summary>
        Private Sub SetItems(ItemsString As String)
            For i = 0 To ItemsString.Length Step 10
                If ItemsString.Length < i + 10 Then
                    Exit For
                End If
                _Items.Add(New WicItem(ItemsString.Substring(i, 10)))
            Next
        End Sub

    End Class

    Friend Class OfflineResponse_31

        Friend ReadOnly ErrorCode As EnumWSPIReturnCode
        Friend ReadOnly State As String
        Friend ReadOnly TransactionSignature_Length As Integer
        Friend ReadOnly TransactionSignature As String

        Public Sub New(Response As String)
            If Response.Length > 6 Then
                ErrorCode = HexStringToEnumWSPIReturnCode(Response.Substring(3, 4))
                If Response.Length > 8 Then
                    State = Response.Substring(7, 2)
                    If Response.Length > 10 Then
                        ' CInt throws if the two characters are not numeric. The signature is the
                        ' rest of the reply from index 11, regardless of the parsed length.
                        TransactionSignature_Length = CInt(Response.Substring(9, 2))
                        If Response.Length > 11 Then
                            TransactionSignature = Response.Substring(11)
                        End If
                    End If
                End If
            End If
        End Sub

    End Class

    ''' <summary>
    ''' The 41 and 51 replies carry only the error code and the state.
    ''' </summary>
    Friend Class OfflineResponse_41

        Friend ReadOnly ErrorCode As EnumWSPIReturnCode
        Friend ReadOnly State As String

        Public Sub New(Response As String)
            If Response.Length > 6 Then
                ErrorCode = HexStringToEnumWSPIReturnCode(Response.Substring(3, 4))
                If Response.Length > 8 Then
                    State = Response.Substring(7, 2)
                End If
            End If
        End Sub

    End Class

    Friend Class OfflineResponse_51

        Friend ReadOnly ErrorCode As EnumWSPIReturnCode
        Friend ReadOnly State As String

        Public Sub New(Response As String)
            If Response.Length > 6 Then
                ErrorCode = HexStringToEnumWSPIReturnCode(Response.Substring(3, 4))
                If Response.Length > 8 Then
                    State = Response.Substring(7, 2)
                End If
            End If
        End Sub

    End Class

    Friend Class OfflineResponse_61

        Friend ReadOnly ErrorCode As EnumWSPIReturnCode
        Friend ReadOnly PinResultCode As EnumPinResultCode

        Public Sub New(Response As String)
            If Response.Length > 6 Then
                ErrorCode = HexStringToEnumWSPIReturnCode(Response.Substring(3, 4))
                If Response.Length > 8 Then
                    ' The PIN result is read from the two characters after the error code and
                    ' converted by StringToEnumPinResultCode.
                    PinResultCode = StringToEnumPinResultCode(Response.Substring(7, 2))
                End If
            End If
        End Sub

    End Class

    ''' <summary>
    ''' The 71 and 81 replies hold only the error code.
    ''' </summary>
    Friend Class OfflineResponse_71

        Friend ReadOnly ErrorCode As EnumWSPIReturnCode

        Public Sub New(Response As String)
            If Response.Length > 6 Then
                ErrorCode = HexStringToEnumWSPIReturnCode(Response.Substring(3, 4))
            End If
        End Sub

    End Class

    Friend Class OfflineResponse_81

        Friend ReadOnly ErrorCode As EnumWSPIReturnCode

        Public Sub New(Response As String)
            If Response.Length > 6 Then
                ErrorCode = HexStringToEnumWSPIReturnCode(Response.Substring(3, 4))
            End If
        End Sub

    End Class

    Friend Class OfflineResponse_91

        Friend ReadOnly ErrorCode As EnumWSPIReturnCode
        Friend ReadOnly ResultCode As EnumPinResultCode

        Public Sub New(Response As String)
            If Response.Length > 6 Then
                ErrorCode = HexStringToEnumWSPIReturnCode(Response.Substring(3, 4))
                If Response.Length > 8 Then
                    ' The 91 reply uses the same PIN result enum and the same position as the 61
                    ' reply.
                    ResultCode = StringToEnumPinResultCode(Response.Substring(7, 2))
                End If
            End If
        End Sub

    End Class

    ''' <summary>
    ''' Extends the gateway temp store with the benefit dates, the issuer identity and the eWIC item
    ''' string.
    ''' </summary>
    Friend Class OfflineEwicTempStore
        Inherits ralroRex.xGateway.TempStore

        Public xLastBenefitDate As String
        Public xFirstBenefitDate As String
        Public xBenefitsIssuingIdentity As String
        Public Property EwicItems As String

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Copies only the card number, DUKPT, expiry and magstripe from the given store. The
        ''' benefit fields and EwicItems stay unset.
        ''' </summary>
        Public Sub New(MyStore As ralroRex.xGateway.TempStore)
            xCardNum = MyStore.xCardNum
            xDUKPT = MyStore.xDUKPT
            xExp = MyStore.xExp
            xMagstripe = MyStore.xMagstripe
        End Sub

    End Class

End Module
End Namespace
