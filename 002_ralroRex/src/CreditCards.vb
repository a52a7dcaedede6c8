' Works out a card's type from its leading characters, keeps one card's data together with
' validation helpers, splits a DUKPT string into its parts, and parses EMV chip data into
' dictionaries of hex strings. CreditCardType checks fixed six-character prefixes first, then the
' EBT validator, then the first digit. CreditCardInfo reshapes the magstripe and expiry through
' the parse and validate helpers each time they are set or read. On the chip side, ParseTags walks
' the bytes with a TagParser, AddWithDistinctKey keeps repeated tags apart, and FlattenNestedTags
' parses constructed tags again, recursively. Option Compare Text makes every string "=" in this
' file case-insensitive.
Option Compare Text

Imports System.Text.RegularExpressions

Public Module CreditCards

#Region "Functions"

    ''' <summary>
    ''' The order of checks matters. The exact six-character prefixes are tested before the
    ''' first-digit switch, so 659999 and 659997 never fall into the "6" branch as Discover.
    ''' </summary>
    Public Function CreditCardType(cardNumber As String) As EnumCardTypes
        Try

            Dim currentNumber = Mid(cardNumber, 1, 6)
            If IsOJCBin(currentNumber) Then
                Return EnumCardTypes.OJC
            End If

            If IsDonorsFundBin(currentNumber) Then
                Return EnumCardTypes.DonorsFund
            End If


            If IsPledgerBin(currentNumber) Then
                Return EnumCardTypes.Pledger
            End If

            ' An empty result from the validator is taken to mean the number passes as EBT. This
            ' runs before the first-digit switch, so it wins over the Visa, MasterCard and other
            ' branches.
            If solvodexValidate.CreditCard.Card(cardNumber, "ebt") = "" Then
                Return EnumCardTypes.EBT
            End If

            Dim secondNumber = Left(cardNumber, 1)
            Select Case secondNumber
                Case "2"
                    Return EnumCardTypes.MasterCard
                Case "3"
                    Dim numberVal As Integer
                    Int32.TryParse(Left(cardNumber, 4), numberVal)
                    ' TryParse leaves numberVal at 0 when the first four characters are not all
                    ' digits, so such numbers end as Amex without the pattern checks. For example,
                    ' "3782…" parses to 3782, matches neither pattern and also ends as Amex.
                    If numberVal = 0 Then
                        Return EnumCardTypes.Amex
                    Else

                        Dim dinerPattern As String = "^(300|301|302|303|304|305|3095|36|38|39)"
                        Dim jcbPattern As String = "(^(35(?:2[89]|[3-8][\d])))|(^(30(?:8[89]|[9][^5])))|(^(31(?:0[012]|(?:[1][^01]|(?:[2][0]|[5][89])))))|(^(33(?:3[7-9]|[4][\d])))"

                        ' Diners takes 3095, which the JCB pattern leaves out. JCB further needs
                        ' exactly 16 characters, and every other 3-number ends as Amex.
                        If Regex.IsMatch(cardNumber, dinerPattern) Then
                            Return EnumCardTypes.Diners
                        ElseIf cardNumber.Length = 16 AndAlso Regex.IsMatch(cardNumber, jcbPattern) Then
                            Return EnumCardTypes.JCB
                        Else
                            Return EnumCardTypes.Amex
                        End If
                    End If
                Case "4"
                    Return EnumCardTypes.Visa
                Case "5"
                    Return EnumCardTypes.MasterCard
                Case "6"
                    Dim numberVal As Integer
                    Int32.TryParse(Left(cardNumber, 6), numberVal)
                    ' As with the "3" branch, a non-numeric six-character prefix parses to 0 and
                    ' counts as Discover. The single prefix 679999 is the only "6" case sent to
                    ' MasterCard.
                    If numberVal = 0 Then
                        Return EnumCardTypes.Discover
                    ElseIf numberVal = 679999 Then
                        Return EnumCardTypes.MasterCard
                    Else
                        Return EnumCardTypes.Discover
                    End If
                Case Else
                    Return EnumCardTypes.Unknown

            End Select

        Catch x As Exception
            ' Throw without an argument rethrows after logging, so the caller still sees the
            ' original exception and stack trace.
            Logger.LogException_LogOnly(x)
            Throw
        End Try

    End Function

    Public Function IsDonorsFundBin(bin As String) As Boolean
        Return bin = "659999"
    End Function

    Public Function IsPledgerBin(bin As String) As Boolean
        Return bin = "659997"
    End Function

    ''' <summary>
    ''' The value tested here is also hard-coded as a gift BIN in CreditCardInfo.IsGiftBIN.
    ''' </summary>
    Public Function IsOJCBin(Bin As String) As Boolean
        If Bin = "690066" Then
            Return True
        Else
            Return False
        End If
    End Function

#End Region

#Region "Enums"

    ''' <summary>
    ''' The members take their values by position, starting with Unknown as 0, so inserting a member
    ''' shifts the number of every later one. CreditCardType returns only some of these values.
    ''' </summary>
    Public Enum EnumCardTypes
        Unknown
        EBT
        GiftCard
        Amex
        Visa
        MasterCard
        Discover
        Diners
        JCB
        FleetOne
        FleetCor
        MCFleet
        VisaFleet
        Voyager
        WEX
        OJC
        DonorsFund
        Pledger
        DebitCard
        DebitCardNotPIN
    End Enum

    Public Enum EnumEncodingScheme
        Base64
        Hex
    End Enum

    Public Enum EnumTaxAdjust
        DefaultSetting
        SendAlert
        AutoAdjustTax
        DoNotSendAlert
    End Enum


#End Region

#Region "Classes"


    ''' <summary>
    ''' One card's entry data. Either a magstripe, a typed card number with an expiry, a token, or
    ''' an encrypted flag supplies the card, and the Valid* methods check which combinations are
    ''' allowed.
    ''' </summary>
    Public Class CreditCardInfo

        Public Property MagStripe() As String
            Get
                Return _Magstripe
            End Get
            Set(value As String)
                'Strip out ending ? - EASE-82, EASE-844
                If value <> "" Then
                    ' Only non-empty input is run through the magstripe parser, and an empty
                    ' string is stored unchanged. Because ValidMagstripe assigns this property,
                    ' its values are parsed again as well.
                    value = solvodexParse.solvodexParse.ParseMagstripe(value, False, False, False)
                End If
                _Magstripe = value
            End Set
        End Property
        Private _Magstripe As String = ""

        Public CardNumber As String = ""

        Public EncryptedData As String = ""

        Public Exp As String = ""

        ''' <summary>
        ''' Reads normalise the stored Exp each time through the validator, with EBT cards using the
        ''' basic EBT variant. Writes normalise first and store the result in Exp, so the stored
        ''' value already has the validator's form.
        ''' </summary>
        Public Property Exp_FourDigit As String
            Get
                If IsEBT Then
                    Return solvodexValidate.CreditCard.Exp_EBT_Basic(Exp)
                Else
                    Return solvodexValidate.CreditCard.Exp(Exp, ThrowEx)
                End If
            End Get
            Set(value As String)
                Dim newValue = solvodexValidate.CreditCard.Exp(value, ThrowEx)
                Exp = newValue
            End Set
        End Property

        ''' <summary>
        ''' Swaps the two halves of the four-digit value; for example, 0427 gives 2704.
        ''' </summary>
        Public ReadOnly Property Exp_yyMM As String
            Get
                Dim exp4 = Exp_FourDigit
                Return exp4.xRight(2) & exp4.xLeft(2)
            End Get
        End Property

        ''' <summary>
        ''' Returns a number only when there is no magstripe, with everything but letters and digits
        ''' removed; for example, "4111-1111 1111 1111" gives "4111111111111111".
        ''' </summary>
        Public Function GetCardNumber_MagstripeEmpty() As String
            If MagStripe = "" Then
                Return Regex.Replace(CardNumber, "[^a-zA-Z0-9]", "").Trim
            End If
            Return ""
        End Function

        Public Name As String = ""
        Public ServiceCode As String
        Public Sub New()

        End Sub

        ''' <summary>
        ''' ForceAddExp lets the expiry through even when a magstripe is present.
        ''' </summary>
        Public Function GetExp_MagstripeEmpty() As String
            If MagStripe = "" Or ForceAddExp Then
                Return Exp_FourDigit
            Else
                Return ""
            End If
        End Function

        Public Token As String = ""
        ''' <summary>
        ''' A token may not come with both a card number and an expiry, nor with a magstripe. A
        ''' token with only a card number still passes.
        ''' </summary>
        Public Function ValidToken_CardInfo() As Boolean
            If Token <> "" And CardNumber <> "" And Exp <> "" Then
                Return False
            End If

            If Token <> "" And MagStripe <> "" Then
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' Passes when at least one of magstripe, card number or the Encrypted flag supplies card
        ''' data.
        ''' </summary>
        Public Function ValidCardNumber() As Boolean
            If MagStripe = "" And CardNumber = "" And Encrypted = False Then
                Return False
            End If

            Return True
        End Function

        Public Encrypted As Boolean = False
        Public GiftBINs As String = ""
        Public ContactlessTemp As Boolean = False

        Public Function GetTrack1() As String
            Return solvodexParse.solvodexParse.GetTrack1(MagStripe.Trim)
        End Function

        Public Function GetTrack2() As String
            Return solvodexParse.solvodexParse.GetTrack2(MagStripe.Trim)
        End Function

        ''' <summary>
        ''' An empty magstripe, an EBT BIN, or encrypted data is accepted before any track checks.
        ''' The track checks may also shorten MagStripe as a side effect.
        ''' </summary>
        Public Function ValidMagstripe() As Boolean

            If MagStripe.Trim = "" Then
                Return True
            End If

            ' The BIN comes from the number parsed out of the magstripe, with six zeros as Nz's
            ' fallback when nothing is parsed.
            If IsEbtBin(Mid(Nz(solvodexParse.solvodexParse.ParseCardNumber(MagStripe), New String("0"c, 6)), 1, 6)) Then
                Return True
            End If

            If Encrypted Then
                Return True
            End If

            If MagStripe.Contains(";") Then
                ' Splits at the first ";" only. The part before it is tried as track 1 and the
                ' part after it as track 2.
                Dim parts = Split(MagStripe, ";", 2, CompareMethod.Text)
                If parts.Count = 2 Then
                    Dim track1 = ""
                    Dim track2 = ""
                    If solvodexParse.solvodexParse.ValidTrack1(parts(0)) = True Then
                        track1 = parts(0)
                    End If
                    If solvodexParse.solvodexParse.ValidTrack2(parts(1)) = True Then
                        track2 = parts(1)
                    End If
                    ' When only one side is a valid track, MagStripe is cut down to that side, so
                    ' later GetTrack1 and GetTrack2 calls see only the kept track.
                    If track1 <> "" And track2 <> "" Then
                        Return True
                    ElseIf track1 <> "" Then
                        MagStripe = track1
                        Return True
                    ElseIf track2 <> "" Then
                        MagStripe = track2
                        Return True
                    End If
                End If
            End If


            ' Reached when there is no ";" or neither side was valid on its own. The whole string
            ' is then tested as a single track.
            If solvodexParse.solvodexParse.ValidTrack1(MagStripe) Then
                Return True
            ElseIf solvodexParse.solvodexParse.ValidTrack2(MagStripe) Then
                Return True
            Else
                Return False
            End If

        End Function

        Public IsEBT As Boolean
        ''' <summary>
        ''' Left returns the whole number when it is shorter than length, so a short number yields a
        ''' short BIN rather than an error.
        ''' </summary>
        Public Function Bin(Optional length As Integer = 6) As String
            Return Left(CardNumber, length)
        End Function

        Public Function LastFour() As String
            Return Right(CardNumber, 4)
        End Function

        ''' <summary>
        ''' 690066 always counts as gift. Otherwise the BIN must exactly match one entry in the
        ''' comma-separated GiftBINs, with spaces removed first, so "600000, 600001" becomes the
        ''' list 600000 and 600001.
        ''' </summary>
        Public Function IsGiftBIN() As Boolean
            If Bin(6) = "690066" Then
                Return True
            End If

            If GiftBINs.Trim = "" Then
                Return False
            Else
                Return GiftBINs.Replace(" ", "").Split(","c).Contains(Bin(6))
            End If

        End Function

        ''' <summary>
        ''' Copies the card number into Token when the parser recognises it as a token; otherwise
        ''' Token is left unchanged.
        ''' </summary>
        Public Sub CardLooksLikeTokenSetToken()
            If solvodexParse.solvodexParse.IsToken(CardNumber) Then
                Token = CardNumber
            End If
        End Sub

        Public ThrowEx As Boolean = True
        Public ForceAddExp As Boolean = False

        ''' <summary>
        ''' To simulate a cardNumber only token (EASE-409)
        ''' </summary>
        Public Sub CardNumberTokenLuhnCheckSetToken(luhnCheckTokens As List(Of Integer))
            ' Computes the Luhn sum of the card number's digits: every second digit from the right
            ' is doubled, and 9 is taken off results above 9. The sum mod 10 is then compared with
            ' each listed value, and the first match copies the number into Token. For example,
            ' "19" gives 2 + 9 = 11, so the list {1} marks it as a token. A number with a valid
            ' check digit gives 0.
            For Each tokenLastDigit In luhnCheckTokens
                ' Mostly from: https://en.wikipedia.org/wiki/Luhn_algorithm#C
                If (RemoveNonNumerics(CardNumber, False).Select(Function(c, i) (AscW(c) - 48) << ((RemoveNonNumerics(
                            CardNumber, False).Length - i - 1) And 1)).Sum(Function(n) If(n > 9, n - 9, n)) Mod 10) _
                        = tokenLastDigit Then
                    Token = CardNumber
                    Exit For
                End If
            Next
        End Sub

    End Class

    ''' <summary>
    ''' Adds a PIN and separate track strings to the inherited card fields.
    ''' </summary>
    Public Class GiftCardInfo
        Inherits CreditCardInfo

        Public Pin As String = ""
        Public Track1 As String = ""
        Public Track2 As String = ""

    End Class

    ''' <summary>
    ''' Splits one concatenated DUKPT string by fixed character positions.
    ''' </summary>
    Public Class DUKPT

        Public DUKPT As String = ""

        ''' <summary>
        ''' The first 16 characters are the PIN part; a shorter string returns whatever is there.
        ''' </summary>
        Public Function Pin() As String
            Return Mid(DUKPT, 1, 16)
        End Function

        ''' <summary>
        ''' The KSN starts at character 17. If characters 17 to 20 are "FFFF" (in any case, under
        ''' Option Compare Text), they are skipped and the KSN starts at character 21.
        ''' </summary>
        Public Function KSN() As String
            If Mid(DUKPT, 17, 4) = "FFFF" Then
                Return Mid(DUKPT, 21)
            Else
                Return Mid(DUKPT, 17)
            End If
        End Function
    End Class

#End Region

End Module

#Region "solvodexParse"
Namespace solvodexParse

    Public Module EMV

        ''' <summary>
        ''' Builds the string one byte at a time, from startPosition for length bytes. A length of 0
        ''' gives an empty string, and a range past the array end throws.
        ''' </summary>
        Public Function GetCharW(data As Byte(), startPosition As Integer, length As Integer) As String

            Dim result As String = ""

            For x = startPosition To length + startPosition - 1
                result &= New Byte() {data(x)}.ToChrW
            Next

            Return result

        End Function

        ''' <summary>
        ''' Constructed tags are decoded from their hex value, parsed again with an empty prefix and
        ''' flattened recursively, so nested keys are bare tag hex. Unlike ParseTags, a later
        ''' duplicate key overwrites an earlier one here. The Finally block logs Exit even when an
        ''' exception is thrown.
        ''' </summary>
        Public Function FlattenNestedTags(tlvData As solvodexDictionary) As solvodexDictionary
            Try
                Logger.Log("Enter")

                Dim falttenedTagsResult = New solvodexDictionary()

                For Each emvCard In tlvData
                    If solvodexParse.ContainsConstructedData(emvCard.Key) Then
                        Dim nestedTags = FlattenNestedTags(ParseTags(emvCard.Value.HexToBytes, 0, ""))
                        For Each nestedTag In nestedTags
                            falttenedTagsResult(nestedTag.Key) = nestedTag.Value
                        Next
                    Else
                        falttenedTagsResult(emvCard.Key) = emvCard.Value
                    End If
                Next

                Return falttenedTagsResult
            Catch ex As Exception
                Throw Logger.LogException_LogOnly(ex)
            Finally
                Logger.Log("Exit")
            End Try
        End Function

        Public Function ParseTags(data As Byte(), startPosition As Integer, Optional tagPrefix As String = "xTag") As solvodexDictionary
            Dim tagParser As New TagParser(data, startPosition)
            Dim parsedTags As New solvodexDictionary

            For Each emvCard In tagParser.ParseTags(tagPrefix)
                AddWithDistinctKey(parsedTags, emvCard)
            Next

            Return parsedTags
        End Function

        ''' <summary>
        ''' Tries the key with a growing counter suffix until it finds one not yet in the
        ''' dictionary, so a repeated tag is kept as a separate entry instead of making Add throw.
        ''' </summary>
        Public Sub AddWithDistinctKey(destination As solvodexDictionary, item As KeyValuePair(Of String, String))
            Dim keyCounter = ""
            While destination.ContainsKey(item.Key & IIfNotNull("_", keyCounter))
                keyCounter = Nz(NzInt(keyCounter) + 1)
            End While

            destination.Add(item.Key & IIfNotNull("_", keyCounter), item.Value)
        End Sub

        ''' <summary>
        ''' A byte array plus a cursor. ParseTags moves the cursor forward as it reads, while
        ''' GetNext and ModifyNext act at the cursor without moving it.
        ''' </summary>
        Public Class TagParser
            Public data As Byte()
            Public position As Integer

            Public Sub New(data As Byte(), startPosition As Integer)
                Me.data = data
                position = startPosition
            End Sub

            ''' <summary>
            ''' Replaces length bytes at the cursor with dataToInsert in a newly sized array. For
            ''' example, with 10 bytes, the cursor at 4, length 2 and 3 inserted bytes, bytes 0 to 3
            ''' stay, the insert fills 4 to 6, old bytes 6 to 9 move to 7 to 10, and the result is
            ''' 11 bytes.
            ''' </summary>
            Public Sub ModifyNext(length As Integer, dataToInsert As Byte())

                Dim newData(data.Length + dataToInsert.Length - length - 1) As Byte


                Array.Copy(data, newData, position)

                Array.Copy(dataToInsert, 0, newData, position, dataToInsert.Length)

                Array.Copy(data, position + length, newData, position + dataToInsert.Length, data.Length - position - length)

                data = newData
            End Sub

            Public Function GetNext(length As Integer) As Byte()
                Dim result(length - 1) As Byte

                Array.Copy(data, position, result, 0, length)

                Return result
            End Function

            ''' <summary>
            ''' Reads BER-TLV items one after another until the data runs out, yielding prefix plus
            ''' tag hex mapped to value hex. For example, 9F 02 06 00 00 00 00 01 00 gives the key
            ''' xTag9F02 with the value 000000000100.
            ''' </summary>
            Public Iterator Function ParseTags(Optional tagPrefix As String = "xTag") As IEnumerable(Of KeyValuePair(Of String, String))

                Do While position < data.Length
                    Try

                        Dim tag = data(position).ToHex

                        ' A lone byte left where a tag should start is yielded as "EndByte", and
                        ' parsing stops.
                        If position = data.Length - 1 Then
                            Yield New KeyValuePair(Of String, String)("EndByte", data(position).ToHex)
                            Exit Function
                        End If


                        ' When the low five bits are all set, the tag goes on into the next byte.
                        ' If that byte has its high bit set, one more byte is taken, so tags here
                        ' are at most three bytes long.
                        If (data(position) And &H1F) = &H1F Then
                            position += 1
                            tag &= data(position).ToHex

                            If data(position) > 127 Then
                                position += 1
                                tag &= data(position).ToHex
                            End If

                        End If

                        position += 1


                        'field length
                        Dim length As Integer = 0
                        ' With the high bit set, the low seven bits give how many length bytes
                        ' follow, read as big-endian hex; for example, 81 C8 gives a length of
                        ' 200. Without the high bit, the byte itself is the length.
                        If (data(position) And 128) = 128 Then

                            Dim neededBytes = data(position) Xor 128
                            Dim lengthBytes As String = ""

                            For x = 0 To neededBytes - 1
                                position += 1
                                lengthBytes &= data(position).ToHex
                            Next

                            Try
                                ' More length bytes than an Int32 can hold fail here. The message
                                ' thrown below is then caught again by the outer handler, logged
                                ' and rethrown.
                                length = Convert.ToInt32(lengthBytes, 16)


                            Catch ex As Exception
                                Logger.LogException_LogOnly(ex)

                                Throw New Exception("Invalid chip read; try again (B).")
                            End Try

                        Else
                            length = data(position)
                        End If


                        Dim value As String = ""
                        For y = 0 To length - 1
                            position += 1
                            value &= data(position).ToHex
                        Next

                        ' Moves the cursor past the last value byte, so the next pass starts at
                        ' the next tag.
                        position += 1

                        Yield New KeyValuePair(Of String, String)(tagPrefix & tag, value)

                    Catch ex As IndexOutOfRangeException
                        ' Truncated data, where a length claims more bytes than remain, ends up
                        ' here. The raw data is logged, and a generic chip-read error is thrown
                        ' with the original exception as its inner exception.
                        Logger.LogException_LogOnly(ex)

                        Try
                            Logger.Log(data.ToChrW_HexBlend)
                            Logger.Log(data.ToHex)
                        Catch ex2 As Exception
                            Logger.LogException_LogOnly(ex2)
                        End Try

                        Throw New Exception("Invalid chip read; try again.", ex)
                    Catch ex As Exception
                        Logger.LogException_LogOnly(ex)

                        Try
                            Logger.Log(data.ToChrW_HexBlend)
                            Logger.Log(data.ToHex)
                        Catch ex2 As Exception
                            Logger.LogException_LogOnly(ex2)
                        End Try

                        Throw
                    End Try


                Loop
            End Function

        End Class


    End Module

End Namespace
#End Region
