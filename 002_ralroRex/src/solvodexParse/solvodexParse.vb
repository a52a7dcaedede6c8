' Turns raw card input into card details and classifies fleet cards by BIN; the input can be
' swiped magstripe text (track 1 "%B…^name^YYMM…" and/or track 2 "PAN=YYMM…"), a typed number, a
' masked number or EMV tag values. CreditCard is the entry point: it reads the name from the raw
' text, normalizes the text with ParseMagstripe, then reads number and expiration from the
' normalized result and throws on bad lengths. ParseMagstripe picks tracks with ValidTrack1 and
' PartialValidTrack2, which call ParseCardNumber in turn, so these functions must agree on track
' layout. Option Compare Text makes = and <> case-insensitive here; the .NET Contains, StartsWith
' and Replace calls stay case-sensitive.
Option Compare Text

Imports ralroRex.CreditCards
Imports ralroRex.solvodexCore
Imports ralroRex.solvodexExtensions
Imports ralroRex.solvodexValidate
Imports System.Text.RegularExpressions

Namespace solvodexParse
Public Module solvodexParse

    ''' <summary>
    ''' Builds a CreditCardInfo, throwing with a message that names the field ("Trackdata" or
    ''' "Card") on bad input; empty input returns a blank card with no error. Masked input is
    ''' flagged Encrypted and is kept with its mask characters instead of being reduced to digits.
    ''' </summary>
    Public Function CreditCard(magstripeOrCardNumber As String, isMagstripeField As Boolean, Optional keepInvalidTrack2 As Boolean = False, Optional isGiftCommand As Boolean = False, Optional giftBINs As String = "", Optional skipLuhnCheck As Boolean = False) As CreditCardInfo
        Dim fieldData As String = If(isMagstripeField, "Trackdata", "Card")
        Dim magstripe As String = Nz(magstripeOrCardNumber, "").Trim

        Dim cc As New CreditCardInfo
        cc.GiftBINs = giftBINs
        ' A lambda, so the gift test runs at each use, after the card fields below are filled, not
        ' once here.
        Dim isGift = Function() isGiftCommand Or cc.IsGiftBIN()

        If magstripe.Contains("*****") OrElse magstripe.ToLower.Contains("xxxxx") Then
            cc.Encrypted = True
        End If

        If magstripe = "" Then
            Return cc
        End If

        If IsMagstripe(magstripe) Then
            ' Swipes shorter than 15 characters are rejected before any parsing.
            If magstripe.Length < 15 Then Throw New Exception(F("Invalid {0} (Length={1})", fieldData, Nz(magstripe.Length, "")))
            ' The name is read from the raw text, before normalization may change it;
            ' ContactlessTemp is a property passed ByRef, so VB writes the flag back after the
            ' call.
            cc.Name = ParseName(magstripe, cc.ContactlessTemp)
            magstripe = ParseMagstripe(magstripe, keepInvalidTrack2, skipLuhnCheck, isGiftCommand)
            cc.CardNumber = ParseCardNumber(magstripe)
            cc.Exp = ParseExpiration(magstripe)
            cc.MagStripe = magstripe
            ' "Invalid" means track 2 data too short to hold an expiry; gift cards tolerate it by
            ' dropping the stored swipe, other cards fail.
            If cc.Exp = "Invalid" Then
                If isGift() Then
                    cc.MagStripe = ""
                Else
                    Throw New Exception(F("Invalid {0}", fieldData))
                End If
            End If
            If cc.CardNumber = "" Then Throw New Exception(F("Invalid {0}", fieldData))
        Else
            If Not cc.Encrypted Then
                ' Typed numbers keep only digits, so "4111 1111-1111 1111" becomes 16 digits.
                cc.CardNumber = Regex.Replace(magstripe, "[^0-9]", "").Trim
            Else
                cc.CardNumber = magstripe.Trim
            End If
        End If
        ' These String.Replace calls are case-sensitive; they strip only lowercase brand words and
        ' "%".
        cc.CardNumber = cc.CardNumber.Replace("%", "").Replace("visa", "").Replace("master", "").Replace("amex", "").Replace("discover", "")
        Dim CardLen = cc.CardNumber.Length

        ' Unmasked numbers must be 13 to 19 digits (gift cards may be shorter); masked numbers
        ' longer than 19 are blanked without an error.
        If Not cc.Encrypted Then
            If CardLen < 13 AndAlso Not isGift() Then
                Throw New Exception(F("Invalid Card Length ({0})", Nz(CardLen, "")))
            ElseIf CardLen > 19 Then
                cc.CardNumber = ""
                Throw New Exception(F("Invalid Card Length ({0})", Nz(CardLen, "")))
            End If
        Else
            If CardLen > 19 Then
                cc.CardNumber = ""
            End If
        End If

        Return cc
    End Function

    ''' <summary>
    ''' Only text that has an "=" is touched: every ASCII letter anywhere is removed, and a track
    ''' starting with ";" gets a closing "?" if it lacks one.
    ''' </summary>
    Public Function RemoveCharsFromMagstripeEnd(magstripe As String) As String
        If Nz(magstripe, "").Split("=").Length > 1 Then
            magstripe = Regex.Replace(magstripe, "[a-zA-Z]", "").Trim

            If Right(magstripe, 1) <> "?" And Left(magstripe, 1) = ";" Then
                magstripe &= "?"
            End If
        End If
        Return magstripe
    End Function

    ''' <summary>
    ''' The name is the second "^" field with its "/" parts reversed, so "%B4111…^DOE/JOHN^2512…"
    ''' gives "JOHN DOE". Fewer than three fields, or a name with no letters, gives "".
    ''' </summary>
    Public Function ParseName(magstripe As String, Optional ByRef Contactless As Boolean = False) As String
        Dim magStripeSplit = Nz(magstripe, "").Split("^")
        If magStripeSplit.Length < 3 Then Return ""
        ' A name field that is just "/" sets the Contactless flag; the next check then returns "".
        If magStripeSplit(1).Trim = "/" Then Contactless = True
        If Regex.Replace(magStripeSplit(1), "[^a-zA-Z]", "") = "" Then Return ""
        Return Array.ConvertAll(magStripeSplit(1).Split("/").Reverse.ToArray, Function(text) text.Trim).ToJoin(" ").Trim
    End Function

    Public Function ParseCardNumber(magstripe As String) As String
        magstripe = magstripe.Trim
        Dim cardNumber As String

        ' Track 2 layout wins when the text starts with ";" or has "=" without a "%B" start; a
        ' combined "%B…?;…=…?" swipe therefore goes to the track 1 branch below.
        If (magstripe.Contains("=") AndAlso Not magstripe.StartsWith("%B", StringComparison.OrdinalIgnoreCase)) OrElse magstripe.StartsWith(";") Then
            ' Takes the part after the first ";" (or the whole text when there is none) up to "=":
            ' ";4111111111111111=2512101?" gives "4111111111111111".
            cardNumber = Nz(magstripe.Split(";").ElementAtOrDefault(1), magstripe.Split(";").LastOrDefault).Split("=").FirstOrDefault
        ElseIf magstripe.StartsWith("%B", StringComparison.OrdinalIgnoreCase) OrElse magstripe.Contains("^") Then
            ' Track 1: the text before the first "^", minus a leading "%B".
            cardNumber = magstripe.Split("^").FirstOrDefault
            If cardNumber.StartsWith("%B", StringComparison.OrdinalIgnoreCase) Then
                cardNumber = Mid(cardNumber, 3)
            End If
        ElseIf IsNumeric_0to9(magstripe) AndAlso solvodexValidate.CreditCard.LuhnCheck(magstripe) Then
            ' A bare number is accepted only if it is all digits and passes the Luhn check.
            cardNumber = magstripe
        ElseIf magstripe.Contains("81.") Then
            cardNumber = magstripe.Replace("81.", "")
        Else
            Return ""
        End If

        ' Masked input returns the raw slice, mask characters included, without the digit and
        ' length filtering below.
        If Encrypted(magstripe) Then
            Return cardNumber
        End If

        cardNumber = Regex.Replace(cardNumber, "[^0-9]", "")
        ' After removing non-digits the result must be 13 to 19 digits, else "".
        If cardNumber.Length < 13 Then Return "" 'Probably an expiration date, clerk data, etc
        If cardNumber.Length > 19 Then Return ""

        Return cardNumber
    End Function

    ''' <summary>
    ''' Normalizes first, then returns the first ";"-separated part only if it is a valid track 1;
    ''' otherwise "".
    ''' </summary>
    Public Function GetTrack1(magstripe As String) As String
        magstripe = ParseMagstripe(magstripe)
        Dim trackSplit = Split(magstripe.Trim, ";")
        If trackSplit.Count < 1 Then Return ""
        If ValidTrack1(trackSplit(0)) Then Return trackSplit(0)
        Return ""
    End Function

    ''' <summary>
    ''' Normalizes first; a single part is tested as track 2 on its own, and with several parts only
    ''' the second is tested.
    ''' </summary>
    Public Function GetTrack2(magstripe As String) As String
        magstripe = ParseMagstripe(magstripe)
        Dim trackSplit = Split(magstripe.Trim, ";")

        Select Case trackSplit.Count
            Case 0
                Return ""
            Case 1
                If ValidTrack2(trackSplit(0)) Then
                    Return trackSplit(0)
                End If
            Case Else
                If ValidTrack2(trackSplit(1)) Then
                    Return trackSplit(1)
                End If
        End Select

        Return ""
    End Function

    ''' <summary>
    ''' Returns the expiry as MMYY, "" when none is found, or "Invalid" when track 2 data holds
    ''' fewer than four characters after "=" and no track 1 can take over.
    ''' </summary>
    Public Function ParseExpiration(magstripe As String) As String
        magstripe = ParseMagstripe(magstripe)

        Dim exp As String
        ' Track 2 is preferred; IndexOf is 0-based and Mid 1-based, so +2 starts just after "=".
        ' With "=2512…", exp is "2512".
        If magstripe.ToUpper.Contains("=") Then
            exp = Mid(magstripe, magstripe.IndexOf("=") + 2, 4)
            If exp.Length < 4 Then
                If (magstripe.ToUpper.StartsWith("%B") And InStrCount(magstripe, "^") = 2) = False Then
                    Return "Invalid"
                End If
            Else
                GoTo DidSomething
            End If
        End If

        ' Fallback for track 1 with exactly two "^": the expiry is the first four characters of
        ' the last field.
        If magstripe.ToUpper.StartsWith("%B") And InStrCount(magstripe, "^") = 2 Then
        Else
            Return ""
        End If

        exp = Mid(magstripe.Split("^").LastOrDefault, 1, 4)

DidSomething:
        If exp.Length <> 4 OrElse Not IsNumeric_0to9(exp) Then Return ""
        ' Swaps YYMM to MMYY: "2512" becomes "12" & "25" = "1225". Non-numeric or short values
        ' give "".
        Return Mid(exp, 3, 2) & Mid(exp, 1, 2)
    End Function

    ''' <summary>
    ''' Reads the three digits after the four-digit expiry. Unlike ParseExpiration it does not
    ''' normalize the input first, so it expects text already in track layout.
    ''' </summary>
    Public Function ParseServiceCode(magstripe As String) As String
        Dim code As String = ""
        If magstripe.ToUpper.Contains("=") Then
            ' "=" at 0-based index i puts the code at 1-based positions i+6 to i+8: "=2512101…"
            ' gives "101".
            code = Mid(magstripe, magstripe.IndexOf("=") + 6, 3)
            If code.Length < 3 Then
                If (magstripe.ToUpper.StartsWith("%B") And InStrCount(magstripe, "^") = 2) = False Then
                    Return ""
                End If
            Else
                GoTo DidSomething
            End If
        End If

        If magstripe.ToUpper.StartsWith("%B") And InStrCount(magstripe, "^") = 2 Then

        Else
            Return ""
        End If

        ' Track 1 fallback: characters 5 to 7 of the last "^" field, after the YYMM expiry.
        code = Mid(magstripe.Split("^").LastOrDefault, 5, 3)

DidSomething:
        If code.Length = 3 AndAlso IsNumeric_0to9(code) Then
            Return code
        End If

        Return ""
    End Function

#Region "EMV"

    ''' <summary>
    ''' True when the service code starts with 2 or 6, the first digits that mark a chip-capable
    ''' card; no service code gives False.
    ''' </summary>
    Public Function IsEMVServiceCode(magstripe As String) As Boolean
        Dim svcCode = ParseServiceCode(magstripe).xLeft(1)

        Return svcCode = "2" OrElse svcCode = "6"
    End Function

    ''' <summary>
    ''' Cuts the data before its last "?". A "?" found only at the first position leaves the data
    ''' unchanged, since index 0 also means none was found.
    ''' </summary>
    Public Function CleanEMVTrackData(singleTrackData As String) As String
        If singleTrackData = "" Then Return ""

        Dim questionMarkIndex As Integer = 0

        If singleTrackData.Contains("?") Then questionMarkIndex = singleTrackData.LastIndexOf("?")

        If questionMarkIndex <> 0 Then
            singleTrackData = singleTrackData.Substring(0, questionMarkIndex)
        End If

        Return singleTrackData
    End Function

    ''' <summary>
    ''' Converts EMV tag 57 (track 2 equivalent data) by turning every "D" into "=" and dropping
    ''' every "F" pad: "4111111111111111D2512101F" gives "4111111111111111=2512101".
    ''' </summary>
    Public Function xTag57ToMagstripe(xTag57 As String) As String
        Return xTag57.Replace("D", "=").Replace("F", "")
    End Function

    ''' <summary>
    ''' Decodes hex text to ASCII; empty input stays empty.
    ''' </summary>
    Public Function xTag99ToDukpt(xTag99 As String) As String
        If xTag99 = "" Then Return ""
        Return xTag99.HexToAscii
    End Function

    ''' <summary>
    ''' Normalizes raw reader output into "%B…?" for track 1 and/or ";…?" for track 2, or to bare
    ''' "digits=digits?" when only track 2 remains. It may throw when the two tracks carry different
    ''' card numbers.
    ''' </summary>
    Function ParseMagstripe(data As String, Optional keepInvalidTrack2 As Boolean = False, Optional skipLuhnCheck As Boolean = False, Optional isGiftCommand As Boolean = False) As String
        If data = "" Then Return ""
        ' Maps these single characters to "^" plus a letter, and the last one to ";", so that
        ' later steps see standard separators.
        data = Replace(data, "Ê", "^E")
        data = Replace(data, "Â", "^A")
        data = Replace(data, "Î", "^I")
        data = Replace(data, "Ô", "^O")
        data = Replace(data, "Û", "^U")
        data = Replace(data, "ף", ";")

        ' Text recognized as an encrypted swipe skips all rewriting and is only trimmed.
        If Not EncryptedSwipe(data) Then
            If data.Contains("?^;") Then data = data.Replace("?^;", "?;")
            ' A lone track 2 made only of digits, with no "=", is returned as is.
            If IsNumeric_0to9(data.xMid(2, data.Length - 2)) And Not data.Contains("=") And data.StartsWith(";") And data.EndsWith("?") Then
                Return data
            End If

            ' These prefix rewrites bring the various reader openings to a "%B" start; a leading
            ' ";" is removed so the text splits cleanly below.
            If data.ToUpper.StartsWith("5B") Then data = "%B" & Mid(data, 3)
            If data.ToUpper.StartsWith("%?") Then data = Mid(data, 3)
            If data.ToUpper.StartsWith("%E?") Then data = Mid(data, 4)
            If data.ToUpper.StartsWith("+%B") Then data = Mid(data, 2)
            If data.ToUpper.StartsWith("%B+") Or data.ToUpper.StartsWith("%B ") Then data = Mid(data, 1, 2) & Mid(data, 4)
            If data.ToUpper.StartsWith(";") Then data = Mid(data, 2)
            If data.ToUpper.StartsWith("B") AndAlso data.Contains("^") Then data = "%" & data
            If Mid(data.ToUpper, 2, 1) = "%" AndAlso Mid(data.ToUpper, 3, 1) = "B" Then data = Mid(data, 2)
            If data.ToUpper.StartsWith("%") AndAlso Not data.ToUpper.StartsWith("%B") AndAlso data.Contains("^") Then data = "%B" & Mid(data, 2)

            ' And binds tighter than Or: the last character is dropped when the text ends with
            ' "M;", or when it starts with "81.B" and ends with ";".
            If data.EndsWith("M;") Or data.StartsWith("81.B") And data.EndsWith(";") Then data = Mid(data, 1, Len(data) - 1)

            ' A "%B" text with no "?" keeps only what follows its last ";".
            If data.ToUpper.StartsWith("%B") AndAlso Not data.ToUpper.Contains("?") Then
                data = data.Split(";").LastOrDefault
            End If

            If data.StartsWith("81.B") Then
                data = "%B" & Mid(data, 5)
            End If
            ' For other text with "^", the part after the first ";" is kept (or the last part when
            ' there is no ";").
            If Not data.ToUpper.StartsWith("%B") AndAlso Not data.ToUpper.Contains("81.B") AndAlso data.Contains("^") Then
                data = Nz(data.Split(";").ElementAtOrDefault(1), data.Split(";").LastOrDefault)
            End If

            If data.ToUpper.StartsWith("%B") AndAlso data.Contains("^") AndAlso Not data.Contains(";") Then
                data &= If(Right(data, 1) <> "?", "?", "")
            End If

            ' Everything from character code 3 onward is discarded.
            data = If(data.Contains(Chr(3)), Left(data, data.IndexOf(Chr(3))), data)

            data = data.xReplace(Chr(28), "?;")
            data = data.xReplace(";;", ";")
            data = Nz(data, "")

            ' Splits into at most two parts, so any further ";" stays inside the second part.
            Dim trackSplit As String() = If(data.Contains(Chr(28)), Split(data, Chr(28), 2), Split(data, ";", 2))

            Dim track1 = New String() {}
            Dim track2 As String = ""

            ' With two parts the swipe is rebuilt as "t1?;track2?". A trailing "M" or "R" on track
            ' 2 becomes "?". A track 1 that starts with character code 2 gets "%" in its place and
            ' loses "81.".
            If trackSplit.Count = 2 Then
                Dim t1 = trackSplit(0).Trim
                track2 = trackSplit(1).Replace(Chr(27), "").Replace(Chr(28), "").Trim
                If t1.StartsWith(Chr(2)) Then
                    t1 = "%" & t1.Replace(Chr(2), "").Replace("81.", "")
                End If
                If Right(track2, 1) = "M" Then
                    track2 = Left(track2, track2.Length - 1).Trim & "?"
                End If
                If Right(track2, 1) = "R" Then
                    track2 = Left(track2, track2.Length - 1).Trim & "?"
                End If

                data = t1 & If(Right(t1, 1) <> "?", "?;", ";") & track2 & If(Right(track2, 1) <> "?", "?", "")
                ' Splitting on "?" gives candidate pieces:
                ' "%B4111…^DOE/JOHN^2512101?;4111…=2512101?" gives "%B4111…^DOE/JOHN^2512101",
                ' ";4111…=2512101" and "".
                track1 = data.Split("?")
            ElseIf trackSplit.Count = 1 Then
                track1 = trackSplit(0).Split("?")
            End If

            Dim goodTrack1 As String = ""
            Dim goodTrack2 As String = ""

            ' Both searches use the same piece list; the first piece passing each test wins, and
            ' its "?" terminator is restored.
            Dim t1Data = GetValidTrackData(track1, AddressOf solvodexParse.ValidTrack1)
            Dim t2Data = GetValidTrackData(track1, AddressOf solvodexParse.PartialValidTrack2)

            If t1Data.Length <> 0 Then goodTrack1 = t1Data(0) & "?"
            If t2Data.Length <> 0 Then goodTrack2 = t2Data(0) & "?"

            ' When asked, a raw track 2 that failed the test is still kept, but only beside a good
            ' track 1.
            If keepInvalidTrack2 Then
                If goodTrack2 = "" AndAlso goodTrack1 <> "" AndAlso track2 <> "" Then
                    goodTrack2 = ";" & track2
                End If
            End If

            Dim result = goodTrack1 & goodTrack2


            If result <> "" Then
                ' Two tracks whose card numbers both parse but differ are refused instead of
                ' picking one.
                If goodTrack1 <> "" AndAlso goodTrack2 <> "" AndAlso ParseCardNumber(goodTrack1) <> "" AndAlso ParseCardNumber(goodTrack2) <> "" AndAlso solvodexParse.ValidTrack1(goodTrack1) AndAlso solvodexParse.PartialValidTrack2(goodTrack2) AndAlso ParseCardNumber(goodTrack1) <> ParseCardNumber(goodTrack2) Then
                    Throw New Exception("Invalid Trackdata (Conflict)")
                End If

                ' With no usable piece, data keeps its rewritten form and goes through the fixes
                ' below.
                data = result
            End If

            ' Text with "^" and "/" that lacks "%B" is treated as contactless track 1: "%B" goes
            ' in front, plus a closing "?" when missing.
            If Not data.ToUpper.StartsWith("%B") AndAlso data.Contains("^") AndAlso data.Contains("/") AndAlso data.EndsWith("?") Then 'pincharge contactless
                data = "%B" & data
            End If

            If Not data.ToUpper.StartsWith("%B") AndAlso data.Contains("^") AndAlso data.Contains("/") AndAlso Not data.EndsWith("?") Then 'contactless (plus)
                data = "%B" & data & "?"
            End If

            ' Outside track 1, "*" and "?" are stripped; a lowercase "%b" is then made uppercase.
            If Not data.ToUpper.StartsWith("%B") Then data = data.Replace("*", "").Replace("?", "")
            data = data.Replace("%b", "%B")

            ' Unmasked track 2 alone keeps only digits and "=" with one closing "?":
            ' ";4111…=2512101?" becomes "4111…=2512101?".
            If ValidTrack1(data) = False And PartialValidTrack2(data) = True And Encrypted(data) = False Then
                data = Regex.Replace(data, "[^0-9\=]", "") & "?"
            End If
        End If

        Return data.Trim
    End Function

    ''' <summary>
    ''' Keeps, in input order, the entries that validFunc accepts.
    ''' </summary>
    Private Function GetValidTrackData(trackData As String(), validFunc As Func(Of String, Boolean)) As String()
        Dim validData As New List(Of String)

        For Each t In trackData
            If validFunc(t) = True Then validData.Add(t)
        Next

        Return validData.ToArray
    End Function

    ''' <summary>
    ''' True when any separator listed here appears, or any "b" or "d" in either case. A hex token
    ''' containing those letters therefore counts as a magstripe.
    ''' </summary>
    Public Function IsMagstripe(data As String) As Boolean
        If data.Contains("%") Then Return True
        If data.Contains(";") Then Return True
        If data.Contains("=") Then Return True
        If data.Contains("?") Then Return True
        If data.Contains("^") Then Return True
        If data.Contains(".") Then Return True
        If data.ToUpper.Contains("B") Then Return True
        If data.ToUpper.Contains("D") Then Return True

        Return False
    End Function

    ''' <summary>
    ''' A valid track 1 starts with "%B", has at least two "^", yields a card number and has an
    ''' expiry after the name.
    ''' </summary>
    Public Function ValidTrack1(track1 As String) As Boolean
        Return track1.ToUpper.StartsWith("%B") AndAlso InStrCount(track1, "^") > 1 AndAlso ParseCardNumber(track1) <> "" AndAlso Track1ContainsExpAfterName(track1)
    End Function

    Private Function Track1ContainsExpAfterName(track1 As String) As Boolean
        If Not track1.Contains("^") Then Return False
        Dim splitData = track1.Split("^")
        If splitData.Length < 3 Then Return False
        ' The third "^" field must begin with four characters that VB IsNumeric accepts.
        Return splitData.Length > 2 AndAlso splitData(2).Length >= 4 AndAlso IsNumeric(splitData(2).Substring(0, 4))
    End Function

    ''' <summary>
    ''' The text before the first "=" needs at least 13 characters and the text after it at least 9,
    ''' or 7 when the first six card digits are an EBT BIN: "4111111111111111=251210112345" gives 16
    ''' and 12.
    ''' </summary>
    Public Function ValidTrack2(track2 As String) As Boolean
        If track2.Contains("=") AndAlso track2.Split("=").Length > 1 Then
            Dim minLen = 9
            If IsEbtBin(Nz(ParseCardNumber(track2), New String("0", 6)).xMid(1, 6)) Then : minLen = 7 : End If
            If track2.Split("=")(0).Length >= 13 AndAlso track2.Split("=")(1).Length >= minLen Then
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Any text of two or more characters that contains "=" passes.
    ''' </summary>
    Public Function PartialValidTrack2(track2 As String) As Boolean
        If Not track2.Contains("=") Then Return False
        If track2.Length < 2 Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Short data (32 characters or fewer) is rejected unless it holds either tag marker. Longer
    ''' data must be hex and must parse as EMV tags; any exception yields False.
    ''' </summary>
    Public Function IsEMVTLVData(data As String) As Boolean
        Try
            If data.Length <= 32 AndAlso Not data.ToUpper.Contains("DFEE25") AndAlso Not data.ToUpper.StartsWith("DFEF61") Then Return False
            Dim dataBytes As Byte() = Nothing
            If Not data.TryHexToBytes(dataBytes) Then Return False
            EMV.ParseTags(dataBytes, 0, "xTag")
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Removes the "xtag" prefix and any "_" suffix, lowercased: "xTag9F02_1" gives "9f02".
    ''' </summary>
    Private Function GetHexTagName(tagName As String) As String
        tagName = tagName.ToLower.Replace("xtag", "")
        If tagName.Contains("_") Then : tagName = tagName.Substring(0, tagName.IndexOf("_")) : End If
        Return tagName
    End Function

    ''' <summary>
    ''' Tests bit 0x20 of the first tag byte, the constructed-data flag: "xTag70" gives 0x70 And
    ''' 0x20 = 0x20, so True; "xTag57" gives 0 and False.
    ''' </summary>
    Public Function ContainsConstructedData(tagName As String) As Boolean
        Return (GetHexTagName(tagName).HexToBytes()(0) And 32) = 32
    End Function

    ''' <summary>
    ''' A token is 32 to 49 letters or digits with none of the track markers checked by
    ''' ContainsStrings.
    ''' </summary>
    Public Function IsToken(data As String) As Boolean
        If data.Length >= 32 And data.Length < 50 And Not data.ContainsStrings("=", "^", "%", "B") And Regex.IsMatch(data, "^[a-zA-Z0-9]+$") Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' An encrypted swipe carries the "|EncryptedNEO2" marker, or is longer than 300 characters and
    ''' contains "*".
    ''' </summary>
    Public Function EncryptedSwipe(magstripe As String) As Boolean
        If magstripe.Contains("|EncryptedNEO2") Then Return True
        If magstripe.Length > 300 AndAlso magstripe.Contains("*") Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' A run of five "*" or five x's in either case marks masked data.
    ''' </summary>
    Public Function Encrypted(magstripe As String) As Boolean
        magstripe = magstripe.Trim
        If magstripe.Contains("*****") Then
            Return True
        ElseIf magstripe.ToLower.Contains("xxxxx") Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function Pin(rawDukpt As String) As DUKPT
        Dim ret As New DUKPT
        ' Input of 32 or 36 characters is used whole as the DUKPT data (PIN block, then KSN).
        ' Longer input yields 32 characters starting at position 10 after "%02", or position 9
        ' otherwise. Shorter input gives an empty DUKPT.
        If rawDukpt.Length = 32 Or rawDukpt.Length = 36 Then
            ret.DUKPT = rawDukpt
        ElseIf rawDukpt.Length > 36 Then
            If rawDukpt.StartsWith("%02") Then
                ret.DUKPT = Mid(rawDukpt, 10, 32)
            Else
                ret.DUKPT = Mid(rawDukpt, 9, 32)
            End If
        Else
            Return ret
        End If

        Return ret
    End Function

    ''' <summary>
    ''' Reduces a magstripe to its card number, then classifies by the first six characters. Any
    ''' exception is logged and rethrown, and "Exit" is logged on every path.
    ''' </summary>
    Public Function GetFleetCardType(magstripeOrPan As String) As EnumCardTypes
        Try
            If IsMagstripe(magstripeOrPan) Then
                magstripeOrPan = ParseCardNumber(magstripeOrPan)
            End If

            Dim bin = magstripeOrPan.xLeft(6)

            Select Case bin
                Case "501486"
                    Return EnumCardTypes.FleetOne 'Universal Fleet
                Case "707649", "707685"
                    Return EnumCardTypes.FleetCor
                Case "708885", "708886", "708887", "708888", "708889"
                    Return EnumCardTypes.Voyager
                Case "690046"
                    Return EnumCardTypes.WEX
                Case Else
                    ' A Static local, so the compiled regex is built once and shared by all calls.
                    Static rxMCFleet As New Regex("553[2-3][3-8][0-1]|5560[8-9][3-9]|556[1-5][0-9][0-9]|5567[0-9][0-9]", RegexOptions.Compiled)

                    If rxMCFleet.IsMatch(bin) Then
                        Return EnumCardTypes.MCFleet
                    End If

                    If IsVisaFleet(bin) Then
                        Return EnumCardTypes.VisaFleet
                    End If
            End Select

            Return EnumCardTypes.Unknown
        Catch ex As Exception
            Throw modLogger.Logger.LogException_LogOnly(ex, "")
        Finally
            modLogger.Logger.Log("Exit")
        End Try
    End Function

    ''' <summary>
    ''' Non-numeric BINs give False; numeric ones are checked against each listed range with
    ''' Between: "461450" falls in 461400–461499.
    ''' </summary>
    Private Function IsVisaFleet(bin As String) As Boolean
        Dim binInt As Integer

        If Not Integer.TryParse(bin, binInt) Then Return False

        Return binInt.Between(448460, 448611) OrElse binInt.Between(448613, 448615) OrElse binInt.Between(448617, 448674) OrElse binInt.Between(448676, 448686) OrElse binInt.Between(461400, 461499) OrElse binInt.Between(480700, 480899)
    End Function

#End Region

End Module
End Namespace
