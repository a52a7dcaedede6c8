' Validators for bank-check fields, card data and a few terminal values. Most return an empty
' string on success and a short message on failure, so callers test for an empty result. Exp and
' Exp_EBT_Basic throw instead, and Exp_Expired and Exp_Valid turn Exp's exceptions into booleans
' by matching the message text. Option Compare Text makes every = and <> string comparison here
' ignore case; Contains and StartsWith stay case-sensitive.
Option Compare Text

Public Class solvodexValidate
    Public Class Check
        ''' <summary>
        ''' Rejects blank input and any text holding ? or @; nothing else is checked. A Nothing
        ''' argument fails at Trim.
        ''' </summary>
        Public Shared Function Micr(ByVal data As String) As String
            If data.Trim = "" Or data.Contains("?") Or data.Contains("@") Then
                Return "Invalid MICR"
            End If

            Return ""
        End Function
        ''' <summary>
        ''' Requires exactly nine digits after trimming. Weights 3, 7, 1 repeat across the digits,
        ''' and the weighted total must be a nonzero multiple of 10. Example: 011000015 gives
        ''' 0+7+1+0+0+0+0+7+5 = 20 and passes, while 000000000 sums to 0 and fails.
        ''' </summary>
        Public Shared Function Routing(ByVal data As String) As String
            data = data.Trim
            If Not IsNumeric_0to9(data) Then
                Return "Invalid Value"
            End If

            If Len(data) <> 9 Then
                Return F("Invalid Length ({0})", Len(data))
            End If

            'http://www.miamioh.edu/finance/departments/treasury/setup-direct-deposit-paychecks/routing-number/what-does-my-routing-number-mean/index.html
            Dim sum = 0
            For i = 0 To data.Length - 1
                Dim pp = NzInt(data(i), 0)
                Select Case i
                    Case 0, 3, 6
                        sum += pp * 3
                    Case 1, 4, 7
                        sum += pp * 7
                    Case 2, 5, 8
                        sum += pp * 1
                End Select
            Next

            If sum = 0 Or sum Mod 10 <> 0 Then
                Return "Invalid"
            End If

            Return ""
        End Function
        ''' <summary>
        ''' Digits only, with no trimming. A 15 to 19 digit value that passes LuhnCheck and has a
        ''' known card type is refused as a card before length is checked. Anything else must be 4
        ''' to 17 digits.
        ''' </summary>
        Public Shared Function Account(ByVal data As String) As String
            If Not IsNumeric_0to9(data) Then
                Return "Invalid Value"
            End If

            If data.Length >= 15 AndAlso data.Length <= 19 AndAlso (CreditCard.LuhnCheck(data) AndAlso CreditCardType(data) <> EnumCardTypes.Unknown) Then
                Return "Invalid Account Number (CC)"
            End If

            If Len(data) < 4 OrElse Len(data) > 17 Then
                Return F("Invalid Length ({0})", Len(data))
            End If
            Return ""
        End Function
        ''' <summary>
        ''' Blank passes; otherwise the value must be all digits and not numerically zero, so 000
        ''' fails while 0012 passes.
        ''' </summary>
        Public Shared Function CheckNum(ByVal data As String) As String
            If data <> "" And (Not IsNumeric_0to9(data) OrElse NzDec(data, 0) = 0) Then
                Return "Invalid Value"
            End If

            Return ""
        End Function
    End Class
    Public Class CreditCard
        Public Shared ThrowEx As Boolean = True
        ''' <summary>
        ''' For commands starting with ebt in any case (ebtw is labelled eWIC), only the six-digit
        ''' prefix and the exact length from GetEbtLength are checked. Other cards need the Luhn
        ''' test and 13 to 19 digits. A value containing six asterisks counts as masked and passes
        ''' untested.
        ''' </summary>
        Public Shared Function Card(ByVal cardNumber As String, ByVal command As String) As String
            cardNumber = cardNumber.Trim 'just in case
            If command.ToLower.StartsWith("ebt") Then
                Dim kind = CStr(If(command.ToLower.StartsWith("ebtw"), "eWIC", "EBT"))
                Dim bin = xLeft(cardNumber, 6)
                If Not IsEbtBin(bin) Then
                    Return F("Invalid {0} Card", kind) & If(bin <> "", " (" & bin & ")", "")
                End If
                If cardNumber.Length <> GetEbtLength(bin) Then
                    Return F("Invalid {0} Card Length ({1})", kind, cardNumber.Length)
                End If
            Else
                ' A 19-digit WEX number is validated on its last 13 digits only.
                If solvodexParse.solvodexParse.GetFleetCardType(cardNumber) = EnumCardTypes.WEX AndAlso cardNumber.Length = 19 Then
                    cardNumber = cardNumber.Substring(6, 13)
                End If
                If cardNumber.Contains("******") Then Return ""
                ' Inline Luhn: each digit is shifted left one bit (doubled) when its distance from
                ' the right end is odd, and results over 9 lose 9. Example: 79927398713 sums to 70
                ' and passes. An empty string sums to 0 and is caught by the length test.
                If cardNumber.Select(Function(c, i) (AscW(c) - 48) << (cardNumber.Length - i - 1 And 1)).Sum(Function(n) If(n > 9, n - 9, n)) Mod 10 <> 0 Then
                    Return "Invalid Card"
                End If
                If cardNumber.Length < 13 Or cardNumber.Length > 19 Then
                    Return F("Invalid Card Length ({0})", cardNumber.Length)
                End If
            End If
            Return ""
        End Function
        ''' <summary>
        ''' Nothing, blank, and values already masked with five asterisks or five x's (either case)
        ''' pass; anything else is told it must be masked.
        ''' </summary>
        Public Shared Function CreditCard_OOS(ByVal cardNumber As String, ByVal magstripe As Boolean) As String
            If cardNumber Is Nothing Then Return ""
            cardNumber = cardNumber.Trim().ToLower()
            If cardNumber = "" Then Return ""
            If cardNumber.Contains("*****") Or cardNumber.Contains("xxxxx") Then Return ""
            Return (If(magstripe, "Magstripe", "Cardnumber")) & " must be masked"
        End Function
        ''' <summary>
        ''' Only the trimmed length is limited, to 50 characters.
        ''' </summary>
        Public Shared Function Token(ByVal data As String) As String
            If data.Trim().Length > 50 Then Return "Invalid Token Length"
            Return ""
        End Function
        ''' <summary>
        ''' Blank passes through; otherwise exactly four digits are required or it throws, and the
        ''' value comes back unchanged.
        ''' </summary>
        Public Shared Function Exp_EBT_Basic(ByVal expiration As String) As String
            If expiration = "" Then Return ""

            If expiration.Length <> 4 OrElse Not IsNumeric_0to9(expiration) Then
                Throw New Exception("Invalid Expiration Date (EBT)")
            End If

            Return expiration
        End Function
        ''' <summary>
        ''' The card stays good through its whole named month: 1227 counts as expired from January
        ''' 1, 2028. Input such as 5/27 fails the exact parse.
        ''' </summary>
        Public Shared Function Exp_EBT(ByVal expiration As String) As String
            ' 1227 becomes 12/01/2027, which is read month first in any culture.
            expiration = F("{0}/{1}/20{2}", Left(expiration.Trim, 2), "01", Right(expiration.Trim, 2))

            Dim dt As Date = Nothing, s As Date = Nothing

            If Not Date.TryParseExact(expiration, "M/d/yyyy", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, s) Then
                Return "Invalid Expiration Date"
            End If
            dt = s

            If TodayLambda() >= dt.AddMonths(1) Then
                Return "Expired Card"
            End If

            Return ""
        End Function
        ''' <summary>
        ''' Normalizes to MMYY or throws. The 3 to 6 length check happens before non-digits are
        ''' stripped, and 3 or 5 digits get a leading zero. Both 12/27 and 122027 become 1227. The
        ''' throwEx parameter hides the shared ThrowEx field, since VB names ignore case.
        ''' </summary>
        Public Shared Function Exp(ByVal expiration As String, Optional ByVal throwEx As Boolean = True) As String
            expiration = expiration.Trim()

            If expiration = "" Then Return ""

            If expiration.Length < 3 Or expiration.Length > 6 Then
                Throw New Exception(F("Invalid Expiration Length ({0})", expiration.Length))
            Else
                expiration = Text.RegularExpressions.Regex.Replace(expiration, "[^0-9]", "")
                If expiration.Length = 3 Then expiration = expiration.PadLeft(4, "0"c)
                If expiration.Length = 5 Then expiration = expiration.PadLeft(6, "0"c)
            End If

            Dim mon = Left(expiration, 2)
            Dim yep = F("20{0}", Right(expiration, 2))

            Dim dt As Date = Nothing

            If Not Date.TryParseExact(F("{0}/{1}/{2}", mon, "01", yep), "M/d/yyyy", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dt) Then
                Throw New Exception("Invalid Expiration Date")
            End If

            If TodayLambda() >= dt.AddMonths(1) And throwEx Then
                Throw New Exception("Expired Card")
            End If

            Return F("{0}{1}", mon, Right(yep, 2))
        End Function
        ''' <summary>
        ''' True only when Exp throws Expired Card; every other outcome gives False.
        ''' </summary>
        Public Shared Function Exp_Expired(ByVal expiration As String) As Boolean
            Try
                Exp(expiration, True)
            Catch ex As Exception
                If ex.Message.ToLower = "expired card" Then
                    Return True
                Else
                    Return False
                End If
            End Try
            Return False
        End Function
        ''' <summary>
        ''' False only when no real month and year parse; a bad length or an expired card still
        ''' returns True.
        ''' </summary>
        Public Shared Function Exp_Valid(ByVal expiration As String) As Boolean
            Try
                Exp(expiration, True)
            Catch ex As Exception
                If ex.Message.ToLower = "invalid expiration date" Then
                    Return False
                Else
                    Return True
                End If
            End Try
            Return True
        End Function
        ''' <summary>
        ''' Char.GetNumericValue gives -1 for a non-digit, and that value is summed rather than
        ''' rejected; an empty string returns True.
        ''' </summary>
        Public Shared Function LuhnCheck(ByVal cardNumber As String) As Boolean
            Dim sum = 0
            Dim isSecond = False
            For i = cardNumber.ToCharArray.Length - 1 To 0 Step -1

                Dim d As Integer = CInt(Fix(Char.GetNumericValue(cardNumber(i))))

                If isSecond Then
                    d = d * 2
                    If d > 9 Then
                        d -= 9
                    End If
                End If

                sum += d
                isSecond = Not isSecond
            Next

            Return (sum Mod 10 = 0)
        End Function
        ''' <summary>
        ''' Keeps the input's last four digits and picks the prefix and length from its first digit:
        ''' 15 digits for 3, 16 otherwise. A leading 9, or four or fewer digits, uses 999999.
        ''' Example, Visa with its flag set: middleLength = 16 - 6 - 4 = 6, so five random digits
        ''' follow 448275, then a trial digit, then the last four.
        ''' </summary>
        Public Shared Function GenerateToken_Luhn(ByVal maskedCardNumber As String, ByVal useValidAmexBin As Boolean, ByVal useValidVisaBin As Boolean, ByVal useValidMCBin As Boolean, ByVal useValidDiscoverBin As Boolean) As String
            Try
                Logger.Log("Enter")
                maskedCardNumber = maskedCardNumber.RemoveNonNumerics(False)
                Dim firstSix = If(maskedCardNumber.Length > 4, Left(maskedCardNumber, 1), "9")
                Dim last4 = Right(maskedCardNumber, 4)

                Dim middleLength As Integer
                Select Case firstSix
                    Case "3"
                        If useValidAmexBin Then firstSix = "371559" 'http://www.ingenico-us.com/IIAS/AppsDevToolkit/TestTranCardInfo.asp
                        middleLength = 15 - firstSix.Length - last4.Length
                    Case "4"
                        If useValidVisaBin Then firstSix = "448275" 'Visa
                        middleLength = 16 - firstSix.Length - last4.Length
                    Case "5"
                        If useValidMCBin Then firstSix = "546616" 'MasterCard 
                        middleLength = 16 - firstSix.Length - last4.Length
                    Case "6"
                        If useValidDiscoverBin Then firstSix = "601100" 'Discover
                        middleLength = 16 - firstSix.Length - last4.Length
                    Case "9"
                        firstSix = "999999" 'CreditCardTest
                        middleLength = 16 - firstSix.Length - last4.Length
                    Case Else
                        middleLength = 16 - firstSix.Length - last4.Length
                End Select
                ' New Random() is seeded from the tick count on .NET Framework, so the pause keeps
                ' rapid calls from sharing a seed.
                Threading.Thread.Sleep(20)
                Dim random = Nz(New Random().Next(NzInt("1" & StrDup(middleLength - 2, "0"c), 0), NzInt(StrDup(middleLength - 1, "9"c), 0)), "")

                ' Doubled or not, the ten trial digits cover every remainder mod 10, so one of
                ' them passes for an all-digit prefix.
                For i = 0 To 9 'try up to 10 times to create a luhn/mod10 number
                    Dim ccToTest = firstSix & random & i.ToString() & last4

                    If LuhnCheck(ccToTest) Then
                        Return ccToTest
                    End If
                Next
                Throw New Exception("Unable to validate card")
            Catch ex As Exception
                Throw Logger.LogException(ex, "")
            Finally
                Logger.Log("Exit")
            End Try
        End Function
        ''' <summary>
        ''' Example: start 411111 with i = 7 gives 4111110000000007; LuhnCheck's result is not kept.
        ''' </summary>
        Public Shared Sub GenerateCreditCards(ByVal start As Long, ByVal count As Long)
            For i As Long = 0 To count - 1
                Dim ccToTest = start.ToString & i.ToString.PadLeft(16 - start.ToString.Length, "0"c)

                LuhnCheck(ccToTest)
            Next
        End Sub
        ''' <summary>
        ''' Amex cards per CreditCardType need exactly 4 characters and every other type exactly 3;
        ''' NL and NA skip the check.
        ''' </summary>
        Public Shared Function CVV(ByVal cv As String, ByVal cardNumber As String) As String
            cv = cv.Trim()

            If cv.In("NL", "NA") Then
                Return ""
            End If

            If cv.Length = 0 Or cv.Length > 4 Then
                Return F("Invalid CVV Length ({0})", cv.Length)
            End If

            Select Case CreditCardType(cardNumber)
                Case EnumCardTypes.Amex
                    If cv.Length <> 4 Then Return F("Invalid CVV Length ({0})", cv.Length)
                Case Else
                    If cv.Length <> 3 Then Return F("Invalid CVV Length ({0})", cv.Length)
            End Select

            Return ""
        End Function
        ''' <summary>
        ''' False for a space, an equals sign, or swipe or xevt in any case; with validateLength,
        ''' the length must also be 32 or 36.
        ''' </summary>
        Public Shared Function DUKPT(ByVal data As String, Optional ByVal validateLength As Boolean = False) As Boolean
            If data.Contains(" ") Or data.Contains("=") Or data.ToLower.Contains("swipe") Or data.ToLower.Contains("xevt") Then
                Return False
            ElseIf validateLength AndAlso (data.Length <> 32 And data.Length <> 36) Then
                Return False
            End If
            Return True
        End Function
        ''' <summary>
        ''' True for Nothing, blank, or anything containing * or x in either case.
        ''' </summary>
        Public Shared Function DUKPT_OOS(ByVal data As String) As Boolean
            If data Is Nothing Then
                Return True
            End If
            data = data.ToLower.Trim
            If data = "" Then
                Return True
            End If
            If data.Contains("*") Or data.Contains("x") Then
                Return True
            End If
            Return False
        End Function
    End Class
    Public Class Misc
        ''' <summary>
        ''' Only blank values and those containing ? or @ are rejected; the address itself is not
        ''' parsed.
        ''' </summary>
        Public Shared Function IP(ByVal data As String) As String
            If data.Trim = "" Or data.Contains("?") Or data.Contains("@") Then
                Return "Invalid IP"
            End If
            Return ""
        End Function

        Public Shared Function TerminalNumber(ByVal data As String) As String
            If data.Trim.Length > 2 Then
                Return F("Invalid Terminal Number Length ({0})", data.Trim.Length)
            End If
            Return ""
        End Function

        ''' <summary>
        ''' Only an AAC cryptogram from the 9F27 value produces the message.
        ''' </summary>
        Public Shared Function ContactlessCardSupported(ByVal tag9F27 As String) As String
            Select Case xEMV.GetCryptogram(tag9F27)
                Case xEMV.EnumCryptogram.AAC
                    Return "Card not supported on contactless interface. Please insert/swipe card."
            End Select
            Return ""
        End Function
    End Class
End Class
