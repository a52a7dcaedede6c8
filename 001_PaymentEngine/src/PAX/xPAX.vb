' Builds payment-terminal request fields and parses terminal replies. Payload maps a Request's
' command type through GetEDCType and GetCommand, then puts amount, account, trace and AVS/tip
' fields into an ordered list, with 0x1F between subfields. Response splits each reply field on
' 0x1F and picks which trailing fields to read by EDC type. GetVar sends an A02 request over an
' IComm and reads the reply through InputTextResponse. Option Compare Text makes = and Select Case
' string comparisons case-insensitive.
Option Compare Text

Imports System.ComponentModel
Imports ralroRex
Imports ralroRex.modLogger

Namespace PaymentEngine.PAX
Public Module xPAX

    ''' <summary>
    ''' Inputs for one terminal transaction; the string fields start empty, so an unset value
    ''' becomes an empty subfield.
    ''' </summary>
    Public Class Request
        Public CommandType As ralroRex.xGateway.EnumCommandType
        Public Invoice As String = ""
        Public Amount As Decimal
        Public Tip As Decimal
        Public Street As String = ""
        Public Zip As String = ""
        Public AuthCode As String = ""
        Public EnableTipPrompt As Boolean = False
        Public AllowDuplicate As Boolean = False
        Public ExternalRequestId As String = ""

    End Class

    ''' <summary>
    ''' Each array holds one reply field split on 0x1F; all start empty, so a short reply leaves the
    ''' missing fields empty and the loop and properties below still run.
    ''' </summary>
    Public Class Response
        Public Status() As String = {}
        Public Command() As String = {}
        Public Version() As String = {}
        Public ResponseCode() As String = {}
        Public ResponseMessage() As String = {}
        Public SerialNumber() As String = {}
        Public HostInfo() As String = {}
        Public TransactionType() As String = {}
        Public AmountInfo() As String = {}
        Public AccountInfo() As String = {}
        Public TraceInfo() As String = {}
        Public AVSInfo() As String = {}
        Public CommercialInfo() As String = {}
        Public MOTO() As String = {}
        Public AdditionalInfo() As String = {}
        Public Shared ReadOnly EcrAbortedErrorCodes() As String = {"100002", "100003"}

        Public AdditionalInfoDict As New ralroRex.solvodexDictionary
        Public Sub New(MyResult As String(),
                       EDCType As String)
            If MyResult.Length >= 1 Then Status = MyResult(0).Split(Convert.ToChar(&H1F))
            If MyResult.Length >= 2 Then Command = MyResult(1).Split(Convert.ToChar(&H1F))
            If MyResult.Length >= 3 Then Version = MyResult(2).Split(Convert.ToChar(&H1F))
            If MyResult.Length >= 4 Then ResponseCode = MyResult(3).Split(Convert.ToChar(&H1F))
            If MyResult.Length >= 5 Then ResponseMessage = MyResult(4).Split(Convert.ToChar(&H1F))
            If MyResult.Length >= 6 Then HostInfo = MyResult(5).Split(Convert.ToChar(&H1F))
            If MyResult.Length >= 7 Then TransactionType = MyResult(6).Split(Convert.ToChar(&H1F))
            If MyResult.Length >= 8 Then AmountInfo = MyResult(7).Split(Convert.ToChar(&H1F))
            If MyResult.Length >= 9 Then AccountInfo = MyResult(8).Split(Convert.ToChar(&H1F))
            If MyResult.Length >= 10 Then TraceInfo = MyResult(9).Split(Convert.ToChar(&H1F))

            ' From index 10 the layout depends on EDCType: T00 reads AVS, commercial, MOTO and
            ' additional info at 10 to 13, while T02, T04 and T06 read additional info at 10. An
            ' 11-field T02 reply sets AdditionalInfo from MyResult(10), but under T00 it sets only
            ' AVSInfo.
            If MyResult.Length >= 11 AndAlso EDCType = "T00" Then AVSInfo = MyResult(10).Split(Convert.ToChar(&H1F))

            If MyResult.Length >= 11 Then
                If EDCType = "T02" OrElse
                   EDCType = "T04" OrElse
                   EDCType = "T06" Then
                    AdditionalInfo = MyResult(10).Split(Convert.ToChar(&H1F))
                End If
            End If

            If MyResult.Length >= 12 AndAlso EDCType = "T00" Then CommercialInfo = MyResult(11).Split(Convert.ToChar(&H1F))

            If MyResult.Length >= 13 AndAlso EDCType = "T00" Then MOTO = MyResult(12).Split(Convert.ToChar(&H1F))

            If MyResult.Length >= 14 AndAlso EDCType = "T00" Then AdditionalInfo = MyResult(13).Split(Convert.ToChar(&H1F))

            ' Count converts to Boolean, so any nonzero count enters; each raw subfield goes whole
            ' to AdditionalInfoDict.Add, which xRefnum searches for HREF.
            If AdditionalInfo.Count Then
                For Each I As String In AdditionalInfo
                    AdditionalInfoDict.Add(I)
                Next
            End If
        End Sub

        Public ReadOnly Property xStatus As String
            Get
                Return HostInfo?.ElementAtOrDefault(1)
            End Get
        End Property

        ''' <summary>
        ''' If() moves on only when a value is Nothing, so an index 3 that is present but empty is
        ''' returned as an empty string. HREF is used only when HostInfo has fewer than four
        ''' entries.
        ''' </summary>
        Public ReadOnly Property xRefnum As String
            Get
                Return If(If(HostInfo?.ElementAtOrDefault(3),
                             HostInfo?.ElementAtOrDefault(7)),
                          AdditionalInfoDict?.TryGetValue("HREF"))
            End Get
        End Property

        ''' <summary>
        ''' Index 2, falling back to index 6 only when index 2 is Nothing, the same rule as xRefnum.
        ''' </summary>
        Public ReadOnly Property xAuthCode As String
            Get
                Return If(HostInfo?.ElementAtOrDefault(2),
                          HostInfo?.ElementAtOrDefault(6))
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Each Description is the version text written into requests; Payload always sends v1_26, and
    ''' A02_GetVar pads only for v1_47.
    ''' </summary>
    Public Enum ApiVersion
        <Description("1.26")>
        v1_26
        <Description("1.38")>
        v1_38
        <Description("1.47")>
        v1_47
        <Description("1.62")>
        v162
    End Enum

    ''' <summary>
    ''' List order is the request order: EDC type, version, command, amount, account, trace, then
    ''' the AVS/tip item. The lookups above throw for unsupported command types before any field is
    ''' built, so callers never get a partial list.
    ''' </summary>
    Public Function Payload(ByVal Request As Request,
                            ByVal EnablePin As Boolean,
                            ByVal MerchantURL As String,
                            ByVal Refnum As Long) As ralroRex.solvodexList

        Dim EDCType = GetEDCType(Request.CommandType, EnablePin)
        Dim Command = GetCommand(Request.CommandType)
        Dim ECRInvoice = GetECRRef(Request.Invoice)
        Dim EBTType = GetEBTType(Request.CommandType)
        Dim Invoice = GetInvoice(Request.Invoice, MerchantURL)

        Dim Result As New ralroRex.solvodexList From {
            EDCType,
            ApiVersion.v1_26.Description,
            Command,
            Amount(Request),
            AccountInformation(Request),
            TraceInformation(Request, ECRInvoice, Invoice, Refnum)
        }

        ' Only T00 and T06 carry AVS and the tip-prompt flag: Zip Z, Street S and a prompt give
        ' Z<0x1F>S<0x1C>1<0x1C>. T02 and T04 send just two 0x1C.
        If EDCType.In("T00", "T06") Then
            Result.Add(AVSInformation(Request) & Convert.ToChar(&H1C) &
                       If(Request.EnableTipPrompt, "1", "0") &
                       Convert.ToChar(&H1C))
        Else
            Result.Add(Convert.ToChar(&H1C) & Convert.ToChar(&H1C))
        End If

        Return Result

    End Function

    ''' <summary>
    ''' Matches substrings of the lowercased enum name in the order cc, ebt, gift, so the first
    ''' match wins. EnablePin only splits cc into T02 or T00. A name with none of these, such as
    ''' IssueReversal, throws.
    ''' </summary>
    Public Function GetEDCType(ByVal Command As ralroRex.xGateway.EnumCommandType,
                               EnablePin As Boolean) As String

        If Command.ToString.ToLower.Contains("cc") Then

            If EnablePin Then Return "T02"
            Return "T00"

        ElseIf Command.ToString.ToLower.Contains("ebt") Then

            Return "T04"

        ElseIf Command.ToString.ToLower.Contains("gift") Then

            Return "T06"
        End If

        Throw New Exception($"Unsupported Command: {Command}")

    End Function

    ''' <summary>
    ''' Formats to two decimals and drops the point, so Amount 20 and Tip 3.5 give
    ''' 2000&lt;0x1F&gt;350, and a zero tip leaves the second subfield empty. Codes 06, 16, 23 and
    ''' 24 send an empty field, except CC_Adjust, which maps to 23 yet keeps amount and tip.
    ''' </summary>
    Private Function Amount(ByVal Request As Request) As String

        Dim A As String =
            If(Request.Tip <> 0,
               Request.Tip.ToString("0.00").Replace(".", ""),
               ""
               )

        Select Case GetCommand(Request.CommandType)
            Case "06", "16", "23", "24"
                ' A tip adjust shares its code with the voids, but it carries the new tip.
                If Request.CommandType <> ralroRex.xGateway.EnumCommandType.CC_Adjust Then Return ""
        End Select

        Return $"{Request.Amount.ToString("0.00").Replace(".", "")}{Convert.ToChar(&H1F)}{A}"

    End Function

    ''' <summary>
    ''' EBT letter (F, C or empty), then, when duplicates are allowed and the code is not 06, 16 or
    ''' 23, two 0x1F put the flag 1 third: Ebtfs_Sale gives F&lt;0x1F&gt;&lt;0x1F&gt;1.
    ''' </summary>
    Private Function AccountInformation(ByVal Request As Request) As String

        Return $"{GetEBTType(Request.CommandType)}{If(Request.AllowDuplicate AndAlso GetCommand(Request.CommandType).NotIn("06", "16", "23"), $"{Convert.ToChar(&H1F)}{Convert.ToChar(&H1F)}1", "")}"

    End Function

    ''' <summary>
    ''' Six 0x1F-separated subfields: ECR reference, invoice, auth code, RefNum, current time as
    ''' yyyyMMddHHmmss, external id; empty inputs keep their separators.
    ''' </summary>
    Private Function TraceInformation(ByVal Request As Request,
                                      ByVal ECRInvoice As String,
                                      ByVal Invoice As String,
                                      ByVal RefNum As Long) As String

        Return $"{ECRInvoice}{Convert.ToChar(&H1F)}{Invoice}{Convert.ToChar(&H1F)}{Request.AuthCode}{Convert.ToChar(&H1F)}{RefNum}{Convert.ToChar(&H1F)}{ralroRex.solvodexCore.NowLambda().ToString("yyyyMMddHHmmss")}{Convert.ToChar(&H1F)}{Request.ExternalRequestId}"

    End Function

    Private Function AVSInformation(ByVal Request As Request) As String

        Return $"{Request.Zip}{Convert.ToChar(&H1F)}{Request.Street}"


    End Function

    ''' <summary>
    ''' Unlisted types throw. Select Case takes the first matching Case, so CC_Void, listed under
    ''' both 03 and 23, returns 03.
    ''' </summary>
    Public Function GetCommand(ByVal Command As ralroRex.xGateway.EnumCommandType) As String

        Select Case Command
            Case ralroRex.xGateway.EnumCommandType.CC_Sale,
                 ralroRex.xGateway.EnumCommandType.Ebtcb_Sale,
                 ralroRex.xGateway.EnumCommandType.Ebtfs_Sale,
                 ralroRex.xGateway.EnumCommandType.Gift_Redeem,
                 ralroRex.xGateway.EnumCommandType.Gift_Redeem
                Return "01"

            Case ralroRex.xGateway.EnumCommandType.CC_Credit,
                 ralroRex.xGateway.EnumCommandType.Ebtfs_Return,
                 ralroRex.xGateway.EnumCommandType.Ebtfs_Credit,
                 ralroRex.xGateway.EnumCommandType.GiftIssueReturn
                Return "02"

            Case ralroRex.xGateway.EnumCommandType.CC_Void
                Return "03"

            Case ralroRex.xGateway.EnumCommandType.CC_AuthOnly
                Return "04"

            Case ralroRex.xGateway.EnumCommandType.CC_PostAuth
                Return "05"

            Case ralroRex.xGateway.EnumCommandType.Gift_Issue
                Return "08"

            Case ralroRex.xGateway.EnumCommandType.IssueReversal
                Return "10"

            Case ralroRex.xGateway.EnumCommandType.GiftIssueVoidReturn
                Return "12"

            Case ralroRex.xGateway.EnumCommandType.CC_Balance,
                 ralroRex.xGateway.EnumCommandType.Ebtcb_Balance,
                 ralroRex.xGateway.EnumCommandType.Ebtfs_Balance,
                 ralroRex.xGateway.EnumCommandType.Gift_Balance
                Return "16"

            Case ralroRex.xGateway.EnumCommandType.CC_Adjust,
                 ralroRex.xGateway.EnumCommandType.CC_Void,
                 ralroRex.xGateway.EnumCommandType.IssueVoidPostAuth,
                 ralroRex.xGateway.EnumCommandType.IssueVoidTipAdj
                Return "23"

            Case Else
                Throw New Exception($"Unsupported Command: {Command}")

        End Select

    End Function

    ''' <summary>
    ''' An empty invoice, or Nothing, which = treats as empty, becomes the current Ticks. Only the
    ''' last 8 characters are kept, so INV-000123456 becomes 00123456.
    ''' </summary>
    Public Function GetECRRef(ByVal MyInvoice As String) As String

        If MyInvoice = "" Then MyInvoice = ralroRex.solvodexCore.Nz(ralroRex.solvodexCore.NowLambda().Ticks, "")

        Return If(MyInvoice.Length <= 8,
                  MyInvoice,
                  MyInvoice.Substring(MyInvoice.Length - 8)
                  )

    End Function

    ''' <summary>
    ''' Keeps the last 20 characters when the URL contains the host named below, otherwise the last
    ''' 8, so a 12-character invoice is sent whole or cut to 8. String.Contains is ordinal, so that
    ''' match stays case-sensitive.
    ''' </summary>
    Public Function GetInvoice(ByVal MyInvoice As String,
                               ByVal MyUrl As String) As String

        'My invoice length is 20.
        Return If(
            MyUrl.Contains("cardknox.com"),
            If(MyInvoice.Length <= 20,
                  MyInvoice,
                  MyInvoice.xRight(20)
                  ),
            If(MyInvoice.Length <= 8,
                  MyInvoice,
                  MyInvoice.xRight(8)
                  )
            )

    End Function

    ''' <summary>
    ''' F for ebtfs names, C for ebtcb names, empty for non-EBT commands; any other ebt name throws,
    ''' which aborts Payload.
    ''' </summary>
    Public Function GetEBTType(ByVal Command As ralroRex.xGateway.EnumCommandType) As String

        If Not Command.ToString.ToLower.Contains("ebt") Then Return ""

        If Command.ToString.ToLower.Contains("ebtfs") Then
            Return "F"
        ElseIf Command.ToString.ToLower.Contains("ebtcb") Then
            Return "C"
        End If

        Throw New Exception($"Unsupported EBT Type: {Command}")

    End Function

    ''' <summary>
    ''' Codes 1, 2 and 4 all mean PIN, 3 and 5 PIN plus signature, and 8 or any unlisted code, empty
    ''' included, gives Unknown.
    ''' </summary>
    Public Function GetCVM(ByVal CVMCode As String) As ralroRex.xEMV.EnumCVM

        Select Case CVMCode
            Case "0" : Return ralroRex.xEMV.EnumCVM.PinVerificationFailed
            Case "1" : Return ralroRex.xEMV.EnumCVM.VerifiedByPin
            Case "2" : Return ralroRex.xEMV.EnumCVM.VerifiedByPin
            Case "3" : Return ralroRex.xEMV.EnumCVM.VerifiedByPinAndSignature
            Case "4" : Return ralroRex.xEMV.EnumCVM.VerifiedByPin
            Case "5" : Return ralroRex.xEMV.EnumCVM.VerifiedByPinAndSignature
            Case "6" : Return ralroRex.xEMV.EnumCVM.Signature
            Case "7" : Return ralroRex.xEMV.EnumCVM.NoSignatureRequired
            Case "8" : Return ralroRex.xEMV.EnumCVM.Unknown
            Case Else : Return ralroRex.xEMV.EnumCVM.Unknown
        End Select

    End Function

    ''' <summary>
    ''' Unlisted codes, such as a one-digit 1, give Unknown Card Type instead of throwing.
    ''' </summary>
    Public Function GetCCType(ByVal CCType As String) As String

        Select Case CCType
            Case "01" : Return "Visa"
            Case "02" : Return "MasterCard"
            Case "03" : Return "AMEX"
            Case "04" : Return "Discover"
            Case "05" : Return "Diner Club"
            Case "06" : Return "enRoute"
            Case "07" : Return "JCB"
            Case "08" : Return "Revolution Card"
            Case Else : Return "Unknown Card Type"
        End Select

    End Function

    ''' <summary>
    ''' Joins A02, version text, 01 and the name with 0x1C: v1_26 and SerialNumber give
    ''' A02&lt;0x1C&gt;1.26&lt;0x1C&gt;01&lt;0x1C&gt;SerialNumber, and v1_47 adds four 0x1C. The
    ''' catch throws whatever LogException_LogOnly returns.
    ''' </summary>
    Public Function A02_GetVar(ByVal Version As ApiVersion,
                               ByVal VarName As String) As String

        Try

            Dim MyCommandNumber = "A02"
            Dim MyNumberOfViewableCharacters = "01"
            Dim P As String = $"{MyCommandNumber}{Convert.ToChar(&H1C)}{Version.Description}{Convert.ToChar(&H1C)}{MyNumberOfViewableCharacters}{Convert.ToChar(&H1C)}{VarName}"
            If Version = ApiVersion.v1_47 Then
                P &= $"{Convert.ToChar(&H1C)}{Convert.ToChar(&H1C)}{Convert.ToChar(&H1C)}{Convert.ToChar(&H1C)}"
            End If
            Return P

        Catch ex As Exception

            Throw Logger.LogException_LogOnly(ex, "A02_GetVar")

        End Try

    End Function

    ''' <summary>
    ''' The terminal variables the drivers read with A02: the terminal's serial number and its
    ''' open batch.
    ''' </summary>
    Public Const SerialNumberVariable As String = "SerialNumber"
    Public Const BatchNumberVariable As String = "BatchNumber"

    ''' <summary>
    ''' Reads a terminal variable (A02) over Comm and returns its value. A reply other than OK
    ''' throws a PaxException with the terminal's message.
    ''' </summary>
    Public Function GetVar(ByVal Comm As IComm,
                           ByVal Version As ApiVersion,
                           ByVal VarName As String) As String

        ' The reply bytes from Comm.GetData go to InputTextResponse; an unparsable reply becomes
        ' FormatError, which is not Ok, so it also throws PaxException. Every exception is logged
        ' and rethrown, and Finally logs Exit on both paths.
        Try
            Logger.Log("Enter", "GetVar")

            Dim Reply As New InputTextResponse(Comm.GetData(A02_GetVar(Version, VarName).ToBytes))
            If Reply.ResponseCode <> PAX.ResponseCode.Ok Then Throw New PaxException($"{VarName}: {Reply.ResponseMessage}")
            Return Nz(Reply.Text, "")

        Catch ex As Exception

            Throw Logger.LogException_LogOnly(ex, "GetVar")

        Finally
            Logger.Log("Exit", "GetVar")
        End Try

    End Function

End Module
End Namespace
