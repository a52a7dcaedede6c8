' Builds the fixed-layout request strings for offline eWIC messages and parses the matching
' response strings by fixed character offsets. Each request is an underscore, a two-digit message
' code and then fields, and timestamps come from NowLambda in yyyyMMddHHmmss form. Each response
' constructor reads the hex error code at positions 3 to 6 and then message-specific fields, each
' only when the string is long enough to hold it, so a short response leaves the rest at default
' values. A _21 reply can arrive in several blocks: OfflineResponse_21 gathers them, exposes the
' header of the last block added along with every item, and reports through HasNext whether more
' blocks are expected.
Imports System.Globalization
Imports ralroRex
Imports ralroRex.solvodexCore
Imports ralroRex.solvodexExtensions


Namespace PaymentEngine.eWic
Public Module modOfflineEwic
#Region "_10 ValidateCard"
    Friend Function OfflineRequest_10(ProcessingMode As modEnums.EnumProcessingMode) As String
        Dim dt As Date = NowLambda()
        Dim TimeDatestring As String = dt.ToString("yyyyMMddHHmmss")
        ' The processing mode is written as its decimal byte value with no padding, so the message
        ' length depends on it: a mode of 2 ends the string in "02", and a mode of 12 ends it in
        ' "012".
        Return $"_10{TimeDatestring}0{CByte(ProcessingMode)}"
    End Function
#End Region

    ''' <param name="State">
    ''' Store location 2-char state code 
    ''' ex: Kentucky = "KY"
    ''' </param>
#Region "_20 Get Issuer Params"
    ''' <summary>
    ''' Unlike the _30 to _60 builders, this one does not check the state code's length.
    ''' </summary>
    Friend Function OfflineRequest_20(State As String) As String
        Dim dt As Date = NowLambda()
        Dim TimeDatestring As String = dt.ToString("yyyyMMddHHmmss")
        Return $"_20{State}{TimeDatestring}"
    End Function

#End Region

#Region "_30 PreAuth Purchase"
    ''' <summary>
    ''' Holds the state and items for a _30 message, checked on construction, and renders them
    ''' through Request.
    ''' </summary>
    Friend Class OfflineRequest_30
#Region "Properties"
        Private _State As String
        ReadOnly Property State As String
            Get
                Return _State
            End Get
        End Property
        Private _Items As IEnumerable(Of WicItem)
        Public ReadOnly Property Items As IEnumerable(Of WicItem)
            Get
                Return _Items
            End Get
        End Property
#End Region
        Public Sub New(State As String,
                       Items As IEnumerable(Of WicItem))
            ' A state of Nothing fails here on the Length call before the custom check can run.
            If State.Length <> 2 Then Throw New Exception($"Invalid state: {State}")
            ' The item count is written as a two-digit field in Request, which is why 99 is the
            ' limit.
            If Items.Count > 99 Then Throw New Exception("Number of items cannot exceed 99")
            _State = State
            _Items = Items
        End Sub
        Friend Function Request() As String
            Try
                Logger.Log("Enter")
                ' Layout is "_30", state, "000", the item count twice as two digits, then each
                ' item's 10-character form with no separator, so "KY" with 3 items gives
                ' "_30KY0000303" followed by 30 item characters.
                Return $"_30{State}000{Items.Count.PadWithZeroesToLength(2)}{Items.Count.PadWithZeroesToLength(2)}{Items.ToList.ToJoin("")}"
            Catch ex As Exception
                ' Whatever LogException_LogOnly returns is thrown in place of the original
                ' exception.
                Throw Logger.LogException_LogOnly(ex, "")
            Finally
                Logger.Log("Exit")
            End Try
        End Function
    End Class
#End Region

#Region "_40 Change Login Code"
    Friend Function OfflineRequest_40(State As String,
                                      HclEntry As modHcl.HCLItem) As String
        If State.Length <> 2 Then Throw New Exception($"Invalid state: {State}")
        ' The timestamp is the HCL entry's effective time, not the current time.
        Return $"_40{State}{HclEntry.DateTimeEffective.ToString("yyyyMMddHHmmss")}{HclEntry.MessageReasonCode}"
    End Function
#End Region

#Region "_50 Key Change"
    Friend Function OfflineRequest_50(State As String,
                                      CompletionCode As String) As String
        If State.Length <> 2 Then Throw New Exception($"Invalid state: {State}")
        ' Codes shorter than two characters are not padded, so the message shrinks by the missing
        ' characters.
        If CompletionCode.Length > 2 Then Throw New Exception($"Invalid CompletionCode length: {CompletionCode.Length}")
        Return $"_50{State}{CDate(NowLambda()):yyyyMMddHHmmss}{CompletionCode}"
    End Function
#End Region

#Region "_60 Update Max PIN Attempt for AVS"
    Friend Function OfflineRequest_60(State As String,
                                      Optional MaxPinAttemptsAllowed As Integer = 3) As String
        If State.Length <> 2 Then Throw New Exception($"Invalid state: {State}")
        ' With the default of 3 the field is "03".
        Return $"_60{State}{MaxPinAttemptsAllowed.PadWithZeroesToLength(2)}"
    End Function
#End Region

#Region "_70 Update Terminal Setup Parameters"
    Friend Function OfflineRequest_70() As String
        Return "_70"
    End Function
#End Region

#Region "_80 Mailing Label Printing"
    ''' <summary>
    ''' The logging wrapper only records entry and exit around a constant result.
    ''' </summary>
    Friend Function OfflineRequest_80() As String
        Try
            Logger.Log("Enter")
            Return "_80"
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, "")
        Finally
            Logger.Log("Exit")
        End Try
    End Function
#End Region

#Region "_90 Set PIN"
    Friend Function OfflineRequest_90() As String
        Return "_90"
    End Function
#End Region

#Region "Responses"
    Friend Class OfflineResponse_11
        Friend ReadOnly ErrorCode As modEnums.EnumWSPIReturnCode
        Friend ReadOnly State As String
        Friend ReadOnly PanLength As String
        Friend ReadOnly Pan As String
        Public Sub New(Response As String)
            ' Length > 6 guarantees index 6 exists, so the four-character error field at 3 to 6
            ' can be cut; the later guards follow the same rule for each field's last index.
            If Response.Length > 6 Then ErrorCode = HexStringToEnumWSPIReturnCode(Response.Substring(3, 4))
            If Response.Length > 8 Then State = Response.Substring(7, 2)
            If Response.Length > 10 Then PanLength = Response.Substring(9, 2)
            ' The PAN is everything from position 11 on; PanLength is kept as text and is not used
            ' to trim it.
            If Response.Length > 11 Then Pan = Response.Substring(11)
        End Sub
    End Class
    ''' <summary>
    ''' Accumulates _21 blocks in arrival order, so the header properties always reflect the most
    ''' recently added block.
    ''' </summary>
    Friend Class OfflineResponse_21
        Private ReadOnly Blocks As New List(Of OfflineResponse_21Block)
        Friend ReadOnly Items As New List(Of WicItem)
        Friend ReadOnly Property ErrorCode() As modEnums.EnumWSPIReturnCode
            Get
                ' With no blocks yet, ErrorCode reports WSPI_OK, State and Issuer are Nothing and
                ' both dates are Date.MinValue.
                If Blocks.Count < 1 Then Return modEnums.EnumWSPIReturnCode.WSPI_OK
                Return Blocks.Last.ErrorCode
            End Get
        End Property
        Friend ReadOnly Property State As String
            Get
                If Blocks.Count < 1 Then Return Nothing
                Return Blocks.Last.State
            End Get
        End Property
        Friend ReadOnly Property Exp As Date
            Get
                If Blocks.Count < 1 Then Return Date.MinValue
                Return Blocks.Last.Exp
            End Get
        End Property
        Friend ReadOnly Property FirstBenefitDate As Date
            Get
                If Blocks.Count < 1 Then Return Date.MinValue
                Return Blocks.Last.FirstBenefitDate
            End Get
        End Property
        Friend ReadOnly Property Issuer As String
            Get
                If Blocks.Count < 1 Then Return Nothing
                Return Blocks.Last.Issuer
            End Get
        End Property
        Friend ReadOnly Property HasNext As Boolean
            Get
                ' True before the first block, so a caller looping on HasNext fetches at least one
                ' block.
                If Blocks.Count < 1 Then Return True
                Return Not Blocks.Last.IsLast
            End Get
        End Property
        Public Sub Add(ResponseBlock As OfflineResponse_21Block)
            Blocks.Add(ResponseBlock)
            ' Items from every block are appended, giving the combined list across all blocks.
            Items.AddRange(ResponseBlock.Items)
        End Sub
    End Class
    ''' <summary>
    ''' One block of a _21 reply, laid out as error code, state, continuation flag, two yyyyMMdd
    ''' dates, a 15-character issuer, three two-digit counters, then 10-character items.
    ''' </summary>
    Friend Class OfflineResponse_21Block
        Friend ReadOnly ErrorCode As modEnums.EnumWSPIReturnCode
        Friend ReadOnly State As String
        Friend ReadOnly IsLast As Boolean
        Friend ReadOnly Exp As Date
        Friend ReadOnly FirstBenefitDate As Date
        Friend ReadOnly Issuer As String
        Friend ReadOnly BlockNumber As Integer
        Friend ReadOnly TotalNumOfItems As Integer
        Friend ReadOnly NumOfItems As Integer
        Private _Items As New List(Of WicItem)
        Friend ReadOnly Property Items As List(Of WicItem)
            Get
                Return _Items
            End Get
        End Property
        Public Sub New(Response As String)
            If Response.Length > 6 Then ErrorCode = HexStringToEnumWSPIReturnCode(Response.Substring(3, 4))
            If Response.Length > 8 Then State = Response.Substring(7, 2)
            ' IsLast is the negation of NzBool on position 9 with False as the default, so a flag
            ' that NzBool cannot read makes the block count as last.
            If Response.Length > 9 Then IsLast = Not NzBool(Response.Substring(9, 1), False)
            ' TryParseExact sets the field to Date.MinValue when the eight characters are not a
            ' valid yyyyMMdd date, so a bad date does not throw.
            If Response.Length > 17 Then Date.TryParseExact(Response.Substring(10, 8), "yyyyMMdd", Nothing, DateTimeStyles.None, Exp)
            If Response.Length > 25 Then Date.TryParseExact(Response.Substring(18, 8), "yyyyMMdd", Nothing, DateTimeStyles.None, FirstBenefitDate)
            If Response.Length > 40 Then Issuer = Response.Substring(26, 15)
            ' CInt throws on a non-numeric two-character field, unlike the date fields above.
            If Response.Length > 42 Then BlockNumber = CInt(Response.Substring(41, 2))
            If Response.Length > 44 Then TotalNumOfItems = CInt(Response.Substring(43, 2))
            If Response.Length > 46 Then NumOfItems = CInt(Response.Substring(45, 2))
            ' Items are parsed from the remainder regardless of NumOfItems.
            If Response.Length > 47 Then SetItems(Response.Substring(47))
        End Sub
        Private Sub SetItems(ItemsString As String)
            ' Cuts the text into 10-character items and drops any shorter tail: 25 characters
            ' yield items at 0 and 10, and characters 20 to 24 are ignored.
            For n As Integer = 0 To ItemsString.Length Step 10
                If ItemsString.Length < n + 10 Then Exit For
                _Items.Add(New WicItem(ItemsString.Substring(n, 10)))
            Next
        End Sub
    End Class
    Friend Class OfflineResponse_31
        Friend ReadOnly ErrorCode As modEnums.EnumWSPIReturnCode
        Friend ReadOnly State As String
        Friend ReadOnly TransactionSignature_Length As Integer
        Friend ReadOnly TransactionSignature As String
        Public Sub New(Response As String)
            If Response.Length > 6 Then ErrorCode = HexStringToEnumWSPIReturnCode(Response.Substring(3, 4))
            If Response.Length > 8 Then State = Response.Substring(7, 2)
            ' CInt throws if the two length characters are not numeric.
            If Response.Length > 10 Then TransactionSignature_Length = CInt(Response.Substring(9, 2))
            If Response.Length > 11 Then TransactionSignature = Response.Substring(11)
        End Sub
    End Class
    Friend Class OfflineResponse_41
        Friend ReadOnly ErrorCode As modEnums.EnumWSPIReturnCode
        Friend ReadOnly State As String
        Public Sub New(Response As String)
            If Response.Length > 6 Then ErrorCode = HexStringToEnumWSPIReturnCode(Response.Substring(3, 4))
            If Response.Length > 8 Then State = Response.Substring(7, 2)
        End Sub
    End Class
    Friend Class OfflineResponse_51
        Friend ReadOnly ErrorCode As modEnums.EnumWSPIReturnCode
        Friend ReadOnly State As String
        Public Sub New(Response As String)
            If Response.Length > 6 Then ErrorCode = HexStringToEnumWSPIReturnCode(Response.Substring(3, 4))
            If Response.Length > 8 Then State = Response.Substring(7, 2)
        End Sub
    End Class
    Friend Class OfflineResponse_61
        Friend ReadOnly ErrorCode As modEnums.EnumWSPIReturnCode
        Friend ReadOnly PinResultCode As modEnums.EnumPinResultCode
        Public Sub New(Response As String)
            If Response.Length > 6 Then ErrorCode = HexStringToEnumWSPIReturnCode(Response.Substring(3, 4))
            ' In this reply positions 7 to 8 carry the PIN result code rather than a state.
            If Response.Length > 8 Then PinResultCode = StringToEnumPinResultCode(Response.Substring(7, 2))
        End Sub
    End Class
    Friend Class OfflineResponse_71
        Friend ReadOnly ErrorCode As modEnums.EnumWSPIReturnCode
        Public Sub New(Response As String)
            If Response.Length > 6 Then ErrorCode = HexStringToEnumWSPIReturnCode(Response.Substring(3, 4))
        End Sub
    End Class
    Friend Class OfflineResponse_81
        Friend ReadOnly ErrorCode As modEnums.EnumWSPIReturnCode
        Public Sub New(Response As String)
            If Response.Length > 6 Then ErrorCode = HexStringToEnumWSPIReturnCode(Response.Substring(3, 4))
        End Sub
    End Class
    Friend Class OfflineResponse_91
        Friend ReadOnly ErrorCode As modEnums.EnumWSPIReturnCode
        Friend ReadOnly ResultCode As modEnums.EnumPinResultCode
        Public Sub New(Response As String)
            If Response.Length > 6 Then ErrorCode = HexStringToEnumWSPIReturnCode(Response.Substring(3, 4))
            If Response.Length > 8 Then ResultCode = StringToEnumPinResultCode(Response.Substring(7, 2))
        End Sub
    End Class
#End Region

    ''' <summary>
    ''' A gateway TempStore extended with eWIC benefit dates, issuer and the item string.
    ''' </summary>
    Friend Class OfflineEwicTempStore
        Inherits xGateway.TempStore

#Region "Properties"
        Public xLastBenefitDate As String
        Public xFirstBenefitDate As String
        Public xBenefitsIssuingIdentity As String
        Private _EwicItems As String
        Public Property EwicItems As String
            Get
                Return _EwicItems
            End Get
            Set(value As String)
                _EwicItems = value
            End Set
        End Property

#End Region

#Region "New"
        Public Sub New()
            MyBase.New()
        End Sub
        ''' <summary>
        ''' Only the four card fields are copied from the given store; the eWIC fields start as
        ''' Nothing.
        ''' </summary>
        Public Sub New(MyStore As xGateway.TempStore)
            xCardNum = MyStore.xCardNum
            xDUKPT = MyStore.xDUKPT
            xExp = MyStore.xExp
            xMagstripe = MyStore.xMagstripe
        End Sub
#End Region

    End Class

End Module
End Namespace
