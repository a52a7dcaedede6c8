' Builds the printed receipt for a payment transaction response, translates its labels, and sends
' it to a named printer. GenerateReceiptData reads a Receipt and appends lines to five sections on
' the response: the header, Body1, the Body2 cardholder-verification block, Body3 and the footer.
' ResponseToDictionaryPrint then copies those sections into one printable dictionary for a
' merchant or customer copy and hooks Localize in as its translator. PrintMerchantReceipt and
' PrintCustomerReceipt print that dictionary, so GenerateReceiptData has to run on the same
' response first; otherwise the sections are empty and nothing prints. The public
' AddRemainingBalanceEbtw can run afterwards to replace the eWIC balance block inside Body3.
Option Compare Text
Imports ralroRex.Forms.xGateway
Imports xDictionaryPrint = ralroRex.Forms.DictionaryPrint
Imports Printer = ralroRex.Forms.xGateway.xGatewayReceipt
Imports ralroRex.xGateway
Imports Receipt = ralroRex.xGateway.Receipt
Imports ralroRex.solvodexXml
Imports System.Drawing.Printing
Imports System.Globalization
Namespace xGateway
Partial Public Module xGatewayReceipt
    Public Const MSG_Amount As String = "Amount"
    Public Const MSG_ServiceFee As String = "Service Fee"
    Public Const MSG_ConvenienceFee As String = "Convenience Fee"
    Public Const MSG_Balance As String = "Balance"
    Public Const MSG_TotalPayments As String = "Total Payments"
    Public Const MSG_Batch As String = "Batch #:"
    Public Const MSG_Date_Time As String = "Date/Time:"
    Public Const MSG_MERCHANT_COPY As String = "MERCHANT COPY"
    Public Const MSG_CUSTOMER_COPY As String = "CUSTOMER COPY"
    Public Const MSG_Unknown_CVM As String = "Unknown CVM:"
    Public Const MSG_Declined_by_host_or_by_card As String = "Declined by host or by card"
    Public Const MSG_Communication_Error As String = "Communication Error"
    Public Const MSG_Cancelled_by_User As String = "Cancelled by User"
    Public Const MSG_Timed_out_on_User_Input As String = "Timed out on User Input"
    Public Const MSG_Transaction_Function_Not_Completed As String = "Transaction/Function Not Completed"
    Public Const MSG_Batch_Empty As String = "Batch Empty"
    Public Const MSG_Declined_by_Merchant As String = "Declined by Merchant"
    Public Const MSG_Invalid_ECR_Parameter As String = "Invalid ECR Parameter"
    Public Const MSG_Terminal_busy_or_in_Stand_Alone_mode As String = "Terminal busy or in Stand-Alone mode"


    ''' <summary>
    ''' Prints the merchant copy and sets xReceiptPrinted only when the built receipt has entries.
    ''' Any exception goes to the logger and is rethrown.
    ''' </summary>
    Public Sub PrintMerchantReceipt(Response As Transaction.Response,
                                   PrinterName As String,
                                   LanguageCulture As Receipt.EnumLanguage)
        Try
            Logger.Log("Enter")
            Logger.Log("Printer: " & PrinterName)

            ' A blank printer name returns quietly, and the Finally block still logs the exit.
            If PrinterName = "" Then Exit Sub
            Dim Receipt As xDictionaryPrint = ResponseToDictionaryPrint(Response, True, PrinterName, LanguageCulture)
            If Receipt.Count <> 0 Then
                ' Under one specific application product name, printing runs through the logger's
                ' background-thread helper, so xReceiptPrinted is set without waiting for the
                ' print to finish.
                If ralroRex.solvodexCore.ApplicationProductName = "PaymentEngineExt" Then
                    Logger.BackgroundThread(AddressOf Receipt.Print)
                Else
                    Receipt.Print()
                End If
                Response.xReceiptPrinted = True
            End If

        Catch ex As Exception
            ' Throws whatever LogException_LogOnly returns, so callers see the exception that the
            ' logger hands back.
            Throw Logger.LogException_LogOnly(ex)
        Finally
            Logger.Log("Exit")
        End Try
    End Sub

    ''' <summary>
    ''' Does the same as the merchant version, but for the customer copy. It always prints on the
    ''' calling thread, and it has no Try block, so a print failure goes straight to the caller
    ''' without being logged.
    ''' </summary>
    Public Sub PrintCustomerReceipt(Response As Transaction.Response,
                                 PrinterName As String,
                                 LanguageCulture As Receipt.EnumLanguage)
        Logger.Log("Enter")
        Logger.Log("Printer: " & PrinterName)

        If Not PrinterName = "" Then
            Dim Receipt As xDictionaryPrint = ResponseToDictionaryPrint(Response, False, PrinterName, LanguageCulture)
            If Receipt.Count <> 0 Then
                Receipt.Print()
                Response.xReceiptPrinted = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Assembles the printable copy from the response's prebuilt sections, each added under its own
    ''' key name. It does not regenerate anything, so it depends on GenerateReceiptData having
    ''' filled the sections.
    ''' </summary>
    Public Function ResponseToDictionaryPrint(Response As Transaction.Response,
                                              MerchantCopy As Boolean,
                                              PrinterName As String,
                                              Language As Receipt.EnumLanguage) As xDictionaryPrint
        Dim Receipt As New xDictionaryPrint(PrinterName)
        ' Registers the translator before any section is added, so everything added afterwards,
        ' including the closing copy label, can be localized for the chosen language.
        Receipt.Localization(Language, AddressOf Localize)
        Receipt.Add(Response._ReceiptHeader, "Header")
        Receipt.Add(Response._ReceiptBody1, "Body1")
        ' The cardholder-verification block (signature line or PIN message) appears only on the
        ' merchant copy; the customer copy skips straight to Body3.
        If MerchantCopy Then
            Receipt.Add(Response._ReceiptBody2_CVM, "Body2")
        End If
        Receipt.Add(Response._ReceiptBody3, "Body3")
        Receipt.Add(Response._ReceiptFooter, "Footer")

        If MerchantCopy Then
            Receipt.AddLine(MSG_MERCHANT_COPY)
        Else
            Receipt.AddLine(MSG_CUSTOMER_COPY)
        End If
        Return Receipt
    End Function

    ''' <summary>
    ''' Under Option Compare Text these matches ignore case. Only fr_CA translates. Any unknown
    ''' text or language is returned unchanged, so a new label needs its own Case here.
    ''' </summary>
    Public Function Localize(Text As String, Language As Receipt.EnumLanguage) As String
        ' The en_US case and the final Case Else both return the text unchanged. This makes
        ' Localize safe to call for every label, whatever the language.
        Select Case Language
            Case Receipt.EnumLanguage.en_US
                Return Text

            Case Receipt.EnumLanguage.fr_CA
                Select Case Text
                    Case MSG_Amount
                        Return "Montant"
                    Case MSG_ServiceFee
                        Return "Frais de Service"
                    Case MSG_Balance
                        Return "Solde"
                    Case MSG_ConvenienceFee
                        Return "Frais de Commodité"
                    Case MSG_TotalPayments
                        Return "Total Paiements"
                    Case MSG_Date_Time
                        Return "Date/Heure:"
                    Case MSG_MERCHANT_COPY
                        Return "COPIE MERCHAND"
                    Case MSG_CUSTOMER_COPY
                        Return "COPIE CLIENT"

                    ' Terminal status and error messages. They reach this function when a status
                    ' or error line is printed through a localized section.
                    Case MSG_Declined_by_host_or_by_card
                        Return "Refusé par hôte ou par carte"
                    Case MSG_Communication_Error
                        Return "Erreur de communication"
                    Case MSG_Cancelled_by_User
                        Return "Annulé par l'utilisateur"
                    Case MSG_Timed_out_on_User_Input
                        Return "Expiré par l'utilisateur"
                    Case MSG_Transaction_Function_Not_Completed
                        Return "Transaction / Fonction pas achevé"
                    Case MSG_Batch_Empty
                        Return "Lot Vide"
                    Case MSG_Declined_by_Merchant
                        Return "Refusé par marchand"
                    Case MSG_Invalid_ECR_Parameter
                        Return "Paramètre ECR non valide"
                    Case MSG_Terminal_busy_or_in_Stand_Alone_mode
                        Return "Terminal occupé ou en mode autonome"
                    Case MSG_Batch
                        Return "No Lot:"
                    Case MSG_Unknown_CVM
                        Return "CVM Inconnue:"

                    ' Literal strings rather than constants. They must match, ignoring case, the
                    ' exact text that GenerateReceiptData, AddSignature or the command-type line
                    ' put on the receipt.
                    Case "Savings"
                        Return "Compte d'epargne"
                    Case "Checking"
                        Return "Compte-cheques"
                    Case "No Signature Required"
                        Return "Signature Non Requise"
                    Case "Verified by PIN"
                        Return "Verifie par NIP"
                    Case "Verified by PIN (F)"
                        Return "Verifie par NIP (F)"
                    Case "Verified by PIN (NP)"
                        Return "Verifie par NIP (NP)"
                    Case "PIN Verification Failed"
                        Return "Vérification de NIP Échec"
                    Case "Approved"
                        Return "Approuvé"
                    Case "Declined"
                        Return "Refusé"
                    Case "Error"
                        Return "Erreur"
                    Case "CC Sale"
                        Return "CC VENTE"
                    Case "CC Credit"
                        Return "CC CRÉDIT"
                    Case "CC Refund"
                        Return "CC RETOUR"
                    Case "Chip"
                        Return "Puce"
                    Case "Proximity"
                        Return "Proximité "
                    Case "Keyed"
                        Return "Carte Man. Présente"
                    Case "Swipe"
                        Return "Glissé"
                    Case "Signature on file"
                        Return "Signature au dossier"
                    Case "Cardholder Signature"
                        Return "Signature du Titulaire"
                    Case "I AGREE TO PAY ABOVE TOTAL AMOUNT"
                        Return "J'ACCEPTE DE PAYER LE MONTANT TOTAL CI-DESSUS"
                    Case "ACCORDING TO CARD ISSUER AGREEMENT"
                        Return "CONFORMÉMENT SELON L'ENTENTE D'ÉMETTEUR DE CARTE"
                    Case Else
                        Return Text
                End Select
            Case Else
                Return Text
        End Select
    End Function

#Region " Fill Properties "
    ''' <summary>
    ''' Fills the response's receipt sections from r, in order: header, Body1 (transaction details
    ''' and amounts), Body2 (CVM), Body3 (EMV data) and footer. Every failure is logged rather than
    ''' thrown, so a bad field can leave a section partly built without stopping the caller.
    ''' </summary>
    Public Sub GenerateReceiptData(response As Transaction.Response, r As Receipt, isReprintFromReporting As Boolean)

        Try
            Logger.Log("Enter")

            ' On a reprint, a status of "0" is replaced by the response result. This lets the
            ' reprint show a readable status, which the later Approved checks compare against.
            If isReprintFromReporting Then
                r.xStatus = If(r.xStatus = "0", r.xResponseResult, r.xStatus)
            End If
            ' Each header line uses the configured header text when it has one and otherwise falls
            ' back to the merchant's own name, street, city/state/zip or phone.
            response._ReceiptHeader.AddLine(Nz(r.xHeader1, r.xMerchantName))
            response._ReceiptHeader.AddLine(Nz(r.xHeader2, r.xMerchantStreet))
            response._ReceiptHeader.AddLine(Nz(r.xHeader3, r.xMerchantCity & IIfNotNull(", ", r.xMerchantState) & IIfNotNull(" ", r.xMerchantZip)))
            response._ReceiptHeader.AddLine(Nz(r.xHeader4, r.xMerchantPhone))
            response._ReceiptHeader.AddLine(r.xHeader5)
            response._ReceiptHeader.AddLine(r.xHeader6)
            response._ReceiptHeader.AddLine(r.xHeader7)
            response._ReceiptHeader.AddLine(" ", "", False)


            ' Body1 is only given a translator when a language other than en_US is set. With en_US,
            ' labels print in English.
            If Not r.xLanguage = Receipt.EnumLanguage.en_US Then
                response._ReceiptBody1.Localization(r.xLanguage, AddressOf Localize)
            End If

            ' The command type's enum name becomes the title line: it is upper-cased, and
            ' underscores and colons turn into spaces. For example, a member named Cc_Sale would
            ' print as "CC SALE", which the fr_CA translator matches to "CC VENTE" because
            ' matching ignores case.
            response._ReceiptBody1.AddLine([Enum].GetName(r.xCommandType.GetType, r.xCommandType).ToUpper.Replace("_", " ").Replace(":", " "))

            response._ReceiptBody1.AddLine(" ", "", False)
            ' Labels are padded to 14 characters so the values line up in one column. MID and TID
            ' are passed through xMask.MaskString with 4 before printing.
            response._ReceiptBody1.AddLine(xMask.MaskString(r.xMID, 4), "MID: ".PadRight(14), False)
            response._ReceiptBody1.AddLine(xMask.MaskString(r.xTID, 4), "TID: ".PadRight(14), False)
            response._ReceiptBody1.AddLine(" ", "", False)
            response._ReceiptBody1.AddLine(r.xRefNum, "Ref #: ".PadRight(14), False)
            response._ReceiptBody1.AddLine(r.xTranNum, "Tran #: ".PadRight(14), False)
            ' The batch label is translated here by calling Localize directly, since it is built
            ' before being passed as a label.
            response._ReceiptBody1.AddLine(r.xBatch, Localize(MSG_Batch, r.xLanguage).PadRight(14), False)
            Try
                ' Tag 9A is read as YYMMDD and 9F21 as HHMMSS, and both must be exactly six
                ' characters long. The two-digit year is widened by the current calendar, and a
                ' time of 143005 becomes 02:30:05 PM.
                If r.xTag9A.Length = 6 AndAlso r.xTag9F21.Length = 6 Then
                    ' A zero or out-of-range part, for example a month of 00, makes the DateTime
                    ' constructor throw. The Catch below logs it and leaves xEnteredDate
                    ' unchanged.
                    Dim tranDateTime = New DateTime(Globalization.CultureInfo.CurrentCulture.Calendar.ToFourDigitYear(NzInt(xLeft(r.xTag9A, 2), 0)), NzInt(xMid(r.xTag9A, 3, 2), 0), NzInt(xRight(r.xTag9A, 2), 0), NzInt(xLeft(r.xTag9F21, 2), 0), NzInt(xMid(r.xTag9F21, 3, 2), 0), NzInt(xRight(r.xTag9F21, 2), 0))
                    ' The invariant culture keeps the AM/PM markers and the separators fixed,
                    ' whatever the machine's locale.
                    r.xEnteredDate = tranDateTime.ToString("MM/dd/yy hh:mm:ss tt", CultureInfo.InvariantCulture)
                Else
                    r.xEnteredDate = NowLambda().ToString("MM/dd/yy hh:mm:ss tt", CultureInfo.InvariantCulture)
                End If
            Catch ex As Exception
                Logger.LogException_LogOnly(ex)
            End Try
            response._ReceiptBody1.AddLine(r.xEnteredDate, Localize(MSG_Date_Time, r.xLanguage).PadRight(14), False)


            response._ReceiptBody1.AddLine(r.xInvoice, "Inv/Tkt #: ".PadRight(14), False)
            response._ReceiptBody1.AddLine(r.xPONum, "Cust Ref #: ".PadRight(14), False)
            response._ReceiptBody1.AddLine(r.xAuthCode, "Appr Code: ".PadRight(14), False)
            response._ReceiptBody1.AddLine(r.xRetrievalRefNum, "Retrieval #: ".PadRight(14), False)
            response._ReceiptBody1.AddLine(r.xTrace, "Trace: ".PadRight(14), False)

            Try
                ' Parses the card from the card number, or from the magstripe when the number is
                ' empty. It only fills xCardType when none was supplied, and a parse failure just
                ' leaves the type as it was.
                Dim cred As CreditCards.CreditCardInfo = ralroRex.solvodexParse.solvodexParse.CreditCard(Nz(r.xCardNum, r.xMagstripe), r.xCardNum = "", True, True, "", True)
                If r.xCardType = "" Then
                    r.xCardType = Nz(CreditCards.CreditCardType(cred.CardNumber), "")
                End If
            Catch ex As Exception
                Logger.LogException_LogOnly(ex)
            End Try

            response._ReceiptBody1.AddLine(r.xCardType, "", False)
            response._ReceiptBody1.AddLine(r.xAccountType, "", False)
            response._ReceiptBody1.AddLine(r.xMaskedCardNumber, "", False)
            response._ReceiptBody1.AddLine(r.xTransactionMode, "", False)
            response._ReceiptBody1.AddLine(r.xAvsResult, "", False)
            response._ReceiptBody1.AddLine(" ", "", False)

            ' The symbol is appended to the currency code, so "USD" prints as "USD$" and "EUR" as
            ' "EUR€". Any other code prints as the bare code.
            Dim currencySymbol As String = r.xCurrency
            Select Case r.xCurrency
                Case "USD"
                    currencySymbol += "$"
                Case "CAD"
                    currencySymbol += "$"
                Case "GBP"
                    currencySymbol += "£"
                Case "EUR"
                    currencySymbol += "€"
            End Select


            If r.xCashbackAmount <> 0 Then
                response._ReceiptBody1.AddLine(r.xCashbackAmount.ToString("0.00"), "Cashback Amount " & currencySymbol & " ", True)
            End If


            ' Here the convenience fee is already inside xAmount. With xAmount 105.00 and a fee of
            ' 5.00, the lines read Amount 100.00, Convenience Fee 5.00 and Total Payments 105.00.
            If response.xConvenienceFee <> 0 Then
                Dim a = (NzDec(r.xAmount) - response.xConvenienceFee)
                response._ReceiptBody1.AddLine(a.ToString("0.00"), Localize(MSG_Amount, r.xLanguage) & " " & currencySymbol & " ", True)
                response._ReceiptBody1.AddLine(response.xConvenienceFee.ToString("0.00"), Localize(MSG_ConvenienceFee, r.xLanguage) & " " & currencySymbol & " ", True)
                response._ReceiptBody1.AddLine(NzDec(r.xAmount).ToString("0.00"), Localize(MSG_TotalPayments, r.xLanguage) & " " & currencySymbol & " ", True) 'does not include cashback amount
            Else
                ' When ShouldWrapAmountInParentheses holds, the amount is shown in brackets, so
                ' 12.5 prints as "(12.50)".
                Dim amountFormat = If(ShouldWrapAmountInParentheses(r), "(0.00)", "0.00")
                response._ReceiptBody1.AddLine(NzDec(r.xAmount).ToString(amountFormat), Localize(MSG_Amount, r.xLanguage) & " " & currencySymbol & " ", True)
            End If
            ' The service fee, unlike the convenience fee, is added on top of the amount: an
            ' amount of 100.00 with a 3.00 fee totals 103.00. When both fees are non-zero, both
            ' blocks print, each with its own total.
            If r.xServiceFee <> 0 Then
                response._ReceiptBody1.AddLine(r.xServiceFee.ToString("0.00"), Localize(MSG_ServiceFee, r.xLanguage) & " " & currencySymbol & " ", True)
                Dim b = (NzDec(r.xAmount) + r.xServiceFee)
                response._ReceiptBody1.AddLine(b.ToString("0.00"), Localize(MSG_TotalPayments, r.xLanguage) & " " & currencySymbol & " ", True)
            End If


            ' The remaining balance is printed exactly as supplied, with no number formatting
            ' applied.
            If Not r.xRemainingBalance.IsNullOrWhiteSpace Then
                response._ReceiptBody1.AddLine(r.xRemainingBalance, Localize(MSG_Balance, r.xLanguage) & " " & currencySymbol & " ", True)
            End If

            response._ReceiptBody1.AddLine(" ", "", False)
            ' Status and error are added through the localizing section, which is how texts such
            ' as "Approved" or the terminal messages can pick up their fr_CA wording.
            response._ReceiptBody1.AddLine(r.xStatus)
            response._ReceiptBody1.AddLine(r.xError)
            response._ReceiptBody1.AddLine(" ", "", False)

            If Not r.xLanguage = Receipt.EnumLanguage.en_US Then
                response._ReceiptBody2_CVM.Localization(r.xLanguage, AddressOf Localize)
            End If

            ' For unattended transactions, NoSignatureRequired, Signature and NotPerformed print
            ' nothing. VerifiedByPinAndSignature still adds the signature block.
            Select Case r.cvm
                Case xEMV.EnumCVM.NoSignatureRequired
                    If Not r.xUnattended Then response._ReceiptBody2_CVM.AddLine("No Signature Required")
                ' A PIN-verified result prints even for unattended transactions.
                Case xEMV.EnumCVM.VerifiedByPin
                    response._ReceiptBody2_CVM.AddLine("Verified by PIN")
                Case xEMV.EnumCVM.Signature
                    If Not r.xUnattended Then AddSignature(r, response._ReceiptBody2_CVM)
                Case xEMV.EnumCVM.VerifiedByPinAndSignature
                    response._ReceiptBody2_CVM.AddLine("Verified by PIN")
                    response._ReceiptBody2_CVM.AddLine(" ", "", False)
                    AddSignature(r, response._ReceiptBody2_CVM)
                Case xEMV.EnumCVM.PinVerificationFailed
                    response._ReceiptBody2_CVM.AddLine("Verified by PIN (F)")
                Case xEMV.EnumCVM.NotPerformed
                    If Not r.xUnattended Then response._ReceiptBody2_CVM.AddLine("Verified by PIN (NP)")
                Case xEMV.EnumCVM.Unknown
                    ' An unknown CVM is shown with the raw 9F34 value, and only on approved
                    ' transactions.
                    If r.xStatus = "Approved" Then
                        response._ReceiptBody2_CVM.AddLine(r.xTag9F34, MSG_Unknown_CVM)
                    End If
            End Select

            ' Takes the sixth hex digit of the TVR, which is the low nibble of its third byte. A
            ' value of exactly 8 there adds a PIN-bypassed line, whatever CVM was chosen above.
            If xMid(r.xTag95, 6, 1) = "8" Then
                response._ReceiptBody2_CVM.AddLine("Pin Bypassed")
            End If

            response._ReceiptBody2_CVM.AddLine(" ", "", False)
            ' Body3 is built before the footer. Its eWIC block depends on balance data already
            ' stored on the response.
            AddReceiptBody3(response, r, isReprintFromReporting)

            response._ReceiptFooter.AddLine(r.xFooter1)
            response._ReceiptFooter.AddLine(r.xFooter2)
            response._ReceiptFooter.AddLine(r.xFooter3)
            response._ReceiptFooter.AddLine(r.xFooter4)
            response._ReceiptFooter.AddLine(r.xFooter5)
            response._ReceiptFooter.AddLine(r.xFooter6)
            response._ReceiptFooter.AddLine(r.xFooter7)
            response._ReceiptFooter.AddLine(" ", "", False)

        Catch ex As Exception
            Logger.LogException_LogOnly(ex)
        Finally
            Logger.Log("Exit")
        End Try

    End Sub

    ''' <summary>
    ''' Writes the EMV details to Body3. Stored receipt fields such as the AID name, AID, TVR, IAD
    ''' and TSI are used first, and the raw tags fill in when a field is empty. The AID name falls
    ''' back to tag 50 decoded from hex to text.
    ''' </summary>
    Private Sub AddReceiptBody3(response As Transaction.Response, r As Receipt, isReprintFromReporting As Boolean)
        response._ReceiptBody3.AddLine(Nz(r.xAIDName, HexToAscii(r.xTag50)), "", False)
        response._ReceiptBody3.AddLine(r.xTag8A_GetMode(), "Mode: ", False)
        response._ReceiptBody3.AddLine(Nz(r.xAuthNetwork, ""), "Network: ", False)
        ' The null-conditional operator leaves the fallback as Nothing when no AID can be taken
        ' from tags 4F, 9F06 or 84.
        response._ReceiptBody3.AddLine(Nz(r.xAID, xEMV.GetAID_IfNotEmpty(r.xTag4F, r.xTag9F06, r.xTag84)?.AID), "AID: ", False)
        response._ReceiptBody3.AddLine(Nz(r.xTVR, r.xTag95), "TVR: ", False)
        response._ReceiptBody3.AddLine(Nz(r.xIAD, r.xTag9F10), "IAD: ", False)
        response._ReceiptBody3.AddLine(Nz(r.xTSI, r.xTag9B), "TSI: ", False)
        response._ReceiptBody3.AddLine(HexToAscii(r.xTag8A), "ARC: ", False)

        ' The full tag dump is added only when the mode reads "Card" and the transaction was not
        ' approved.
        If r.xTag8A_GetMode() = "Card" AndAlso r.xStatus <> "Approved" Then
            response._ReceiptBody3.AddLine(" ", "", False)
            response._ReceiptBody3.AddLine("EMV Offline Data")
            response._ReceiptBody3.AddLine(" ", "", False)

            response._ReceiptBody3.AddLine(HexToAscii(r.xTag50), "Tag 50: ", False)
            response._ReceiptBody3.AddLine(r.xTag5F2A, "Tag 5F2A: ", False)
            response._ReceiptBody3.AddLine(r.xTag5F34, "Tag 5F34: ", False)
            response._ReceiptBody3.AddLine(r.xTag82, "Tag 82: ", False)
            response._ReceiptBody3.AddLine(r.xTag95, "Tag 95: ", False)
            response._ReceiptBody3.AddLine(r.xTag9A, "Tag 9A: ", False)
            response._ReceiptBody3.AddLine(r.xTag9C, "Tag 9C: ", False)
            Dim decimalResult As Decimal = 0.0
            ' Tags 9F02 and 9F03 hold amounts in minor units. The digits 000000001050 parse to
            ' 1050 and print as 10.50, with FormatNumber's grouping for the current culture. A
            ' value that does not parse prints as the raw text.
            If Decimal.TryParse(r.xTag9F02, decimalResult) Then
                response._ReceiptBody3.AddLine(FormatNumber(decimalResult / 100, 2), "Tag 9F02: ", False)
            Else
                response._ReceiptBody3.AddLine(r.xTag9F02, "Tag 9F02: ", False)
            End If
            If Decimal.TryParse(r.xTag9F03, decimalResult) Then
                response._ReceiptBody3.AddLine(FormatNumber(decimalResult / 100, 2), "Tag 9F03: ", False)
            Else
                response._ReceiptBody3.AddLine(r.xTag9F03, "Tag 9F03: ", False)
            End If
            response._ReceiptBody3.AddLine(r.xTag9F07, "Tag 9F07: ", False)
            response._ReceiptBody3.AddLine(r.xTag9F0D, "Tag 9F0D: ", False)
            response._ReceiptBody3.AddLine(r.xTag9F0E, "Tag 9F0E: ", False)
            response._ReceiptBody3.AddLine(r.xTag9F0F, "Tag 9F0F: ", False)
            response._ReceiptBody3.AddLine(r.xTag9F10, "Tag 9F10: ", False)
            response._ReceiptBody3.AddLine(HexToAscii(r.xTag9F12), "Tag 9F12: ", False)
            response._ReceiptBody3.AddLine(r.xTag9F1A, "Tag 9F1A: ", False)
            response._ReceiptBody3.AddLine(r.xTag9F26, "Tag 9F26: ", False)
            response._ReceiptBody3.AddLine(r.xTag9F27, "Tag 9F27: ", False)
            response._ReceiptBody3.AddLine(r.xTag9F34, "Tag 9F34: ", False)
            response._ReceiptBody3.AddLine(r.xTag9F36, "Tag 9F36: ", False)
            response._ReceiptBody3.AddLine(r.xTag9F37, "Tag 9F37: ", False)
        End If
        ' Adds the eWIC balance block from the JSON stored on the response. This is empty unless
        ' the public overload has stored balances.
        AddRemainingBalanceEbtw(response)

        ' Reprints are marked as duplicates at the end of Body3, before the closing blank line.
        If isReprintFromReporting Then
            response._ReceiptBody3.AddLine(" ", "", False)
            response._ReceiptBody3.AddLine("DUPLICATE COPY")
            response._ReceiptBody3.AddLine(" ", "", False)
        End If
        response._ReceiptBody3.AddLine(" ", "", False)
    End Sub

    ''' <summary>
    ''' Lists the given eWIC balances (the engine fills their descriptions and units from the
    ''' state's approved product list) in place of the block built from the reply's own balance,
    ''' keeping the lines around it; with no block yet, the block is added at the end. No
    ''' balances (a reply that is not eWIC) leave the reply and receipt as they are.
    ''' </summary>
    Public Sub AddRemainingBalanceEbtw(response As Transaction.Response, balances As List(Of EwicBalance))
        ' Stores the balances as JSON so the private overload can rebuild the block from the
        ' response alone.
        If balances Is Nothing OrElse balances.Count = 0 Then Exit Sub
        response.xRemainingBalanceEBTW = balances.ToJSON
        Dim before = response._ReceiptBody3.Values.ToList
        Dim after As New List(Of String)
        ' The block begins with the asterisk line just before "eWIC Balance". If that title is
        ' missing, IndexOf gives -1, start becomes -2, and the new block is appended after the
        ' existing lines.
        Dim start = before.IndexOf("eWIC Balance") - 1
        If start >= 0 Then
            ' finish is the closing asterisk line after "Benefits Expire". The lines after it are
            ' kept, and the old block is cut out of the lines before it.
            Dim finish = before.FindIndex(start, Function(line) line.StartsWith("Benefits Expire")) + 1
            after = before.Skip(finish + 1).ToList
            before = before.Take(start).ToList
        End If
        ' Body3 is rebuilt from scratch, using each line's position as its key, so the keys stay
        ' "0", "1", "2"… in print order once the new block is added in the middle.
        response._ReceiptBody3.Clear()
        before.ForEach(Sub(line) response._ReceiptBody3.Add(CStr(response._ReceiptBody3.Count), line))
        AddRemainingBalanceEbtw(response)
        after.ForEach(Sub(line) response._ReceiptBody3.Add(CStr(response._ReceiptBody3.Count), line))
    End Sub

    ''' <summary>
    ''' Writes the eWIC table from the stored JSON. The table is framed by 40-character rule lines
    ''' and ends with the benefits expiry line.
    ''' </summary>
    Private Sub AddRemainingBalanceEbtw(response As Transaction.Response)
        If response.xRemainingBalanceEBTW.IsNotNullOrEmpty() Then
            Dim rb = response._ReceiptBody3

            rb.AddLine("****************************************", "", False)
            rb.AddLine("eWIC Balance", "", False)
            rb.AddLine("            ", "", False)

            ' Left-aligned columns 7 and 10 characters wide, followed by the description. A
            ' description cut to 23 characters keeps a full row at 7+10+23 = 40, the same width as
            ' the rule lines.
            Dim formatString = "{0, -7}{1, -10}{2, -20}"

            rb.AddLine(F(formatString, "Qty", "UoM", "Description"), "", False)
            rb.AddLine("----------------------------------------", "", False)

            For Each balance In response.xRemainingBalanceEBTW.DeserializeJSON(Of List(Of EwicBalance))()
                ' Balances with no description are skipped, so they print no row.
                If balance.Description.IsNotNullOrEmpty() Then
                    ' "0.##" drops trailing zeros, so 2.50 prints as 2.5 and 3.00 as 3.
                    rb.AddLine(F(formatString, balance.RemainingBalanceDecimal().ToString("0.##"), balance.UnitOfMeasure, xLeft(balance.Description, 23)), "", False)
                End If
            Next

            rb.AddLine("----------------------------------------", "", False)
            rb.AddLine("****************************************", "", False)
            ' The expiry is read as an eight-digit yyyyMMdd value and rearranged as
            ' month/day/year.
            rb.AddLine(String.Format("Benefits Expire: Midnight on {0}/{1}/{2}", xMid(response.xBenefitExpEBTW, 5, 2), xRight(response.xBenefitExpEBTW, 2), xLeft(response.xBenefitExpEBTW, 4)), "", False)
            rb.AddLine("****************************************", "", False)
        End If
    End Sub

    ''' <summary>
    ''' Adds signature-related lines only on approved transactions. Signature data longer than 3
    ''' characters counts as a signature on file.
    ''' </summary>
    Private Sub AddSignature(R As Receipt, Receipt As solvodexDictionaryLines)
        If R.xStatus = "Approved" Then
            Dim bHasSignatureData As Boolean
            If R.xSignature.Length > 3 Then
                bHasSignatureData = True
            End If
            ' Endorsement lines, when any of the six is non-empty, replace the standard agreement
            ' text. The agreement text appears only when there are no endorsements and no captured
            ' signature.
            If Not R.xEndorse1 & R.xEndorse2 & R.xEndorse3 & R.xEndorse4 & R.xEndorse5 & R.xEndorse6 = "" Then
                Receipt.AddLine(R.xEndorse1)
                Receipt.AddLine(R.xEndorse2)
                Receipt.AddLine(R.xEndorse3)
                Receipt.AddLine(R.xEndorse4)
                Receipt.AddLine(R.xEndorse5)
                Receipt.AddLine(R.xEndorse6)
            ElseIf Not bHasSignatureData Then
                Receipt.AddLine("I AGREE TO PAY ABOVE TOTAL AMOUNT")
                Receipt.AddLine("ACCORDING TO CARD ISSUER AGREEMENT")
            End If

            ' A captured signature prints as a single note. Otherwise the block leaves blank space
            ' and a signature rule, then the cardholder's name or a generic caption.
            If bHasSignatureData Then
                Receipt.AddLine("Signature on file")
            Else
                Receipt.AddLine(" ", "", False)
                Receipt.AddLine(" ", "", False)
                Receipt.AddLine("x_____________________________")
                Receipt.AddLine(Nz(R.xName, "Cardholder Signature"))
            End If
        End If
    End Sub

#End Region

End Module
End Namespace
