Namespace xGateway
''' <summary>
''' Abstract base shared by the report result types, so only derived classes are created. Every
''' field is a public auto-property with no checks. Strings start as Nothing, and the Booleans
''' (xIsTOR, xIsDebit, xIsSwiped, xIsEMV) start as False. An unset Boolean therefore reads the same
''' as an explicit False.
''' </summary>
Public MustInherit Class xGatewayBaseReportResult
    Inherits xGatewayBaseReport
    ''' <summary> ''' Property for identifying The Onion Router Network. Boolean value. Optional parameter
    ''' </summary >
    Public Property xIsTOR As Boolean
    ''' <summary> ''' Provide the domain that contains the merchant’s website or the domain used for processing.
    ''' </summary >
    Public Property xDomain As String
    ''' <summary> ''' The name of the website that initiated the request.
    ''' </summary >
    Public Property xWebsite As String
    ''' <summary> ''' Specify the IP address of the client, even if the client is behind a proxy. No IPv6 support.
    ''' </summary >
    Public Property xRequest_Client_IP As String
    ''' <summary> ''' Use to pass the IP address of the client without being rejected when client’s IP is behind a proxy. No IPv6 support.
    ''' </summary >
    Public Property xClientIP As String
    ''' <summary> ''' The first 4 and last 4 characters of the consumer’s card number.
    ''' </summary >
    Public Property xMaskedCardNumber As String
    ''' <summary> ''' Masked account number for an eCheck transaction.
    ''' </summary >
    Public Property xMaskedAccountNumber As String
    ''' <summary> ''' Used for Gift Balance Inquiry.
    ''' </summary >
    Public Property xRemainingBalance As String
    ''' <summary> ''' Credit Card number’s ﬁrst six digits.
    ''' </summary >
    Public Property xCardBin As String
    ''' <summary> ''' Credit Card type.
    ''' </summary >
    Public Property xCCType As String
    ''' <summary> ''' Permits Gift Certificate gift messages to be sent to the merchant processing server. .
    ''' </summary >
    Public Property xGiftMessage As String
    ''' <summary> ''' Unique identifier for every successful transaction.
    ''' </summary >
    Public Property xGatewayRefNum As String
    ''' <summary> ''' The transaction status of a transaction.
    ''' </summary >
    Public Property xGatewayResult As String
    ''' <summary> ''' Reason for a voided or declined transaction.
    ''' </summary >
    Public Property xGatewayError As String
    ''' <summary> ''' AVS result.
    ''' </summary >
    Public Property xGatewayAVS As String
    ''' <summary> ''' Shipping AVS result.
    ''' </summary >
    Public Property xGatewayAVSS As String
    ''' <summary> ''' ZIP AVS result.
    ''' </summary >
    Public Property xGatewayAVSZ As String
    ''' <summary> ''' CVV2/CVC2/CID result.
    ''' </summary >
    Public Property xGatewayCVV As String
    ''' <summary>
    ''' Separate from xGatewayResult and xResponseResult. The class never copies a value from one to
    ''' another, so each must be set directly.
    ''' </summary>
    Public Property xGatewayResponseResult As String
    ''' <summary> ''' 3DS result
    ''' </summary >
    Public Property xResponse3DSecure As String
    ''' <summary> ''' List of order items. .
    ''' </summary >
    Public Property xOrderItems As String
    ''' <summary> ''' Product name.
    ''' </summary >
    Public Property xItemName As String
    ''' <summary> ''' Product price.
    ''' </summary >
    Public Property xItemPrice As String
    ''' <summary> ''' Product SKU#.
    ''' </summary >
    Public Property xItemSKU As String
    ''' <summary> ''' The quantity of the item being sold.
    ''' </summary >
    Public Property xQuantity As String
    ''' <summary> ''' The proccessor used by gateway (ex: vericenter).
    ''' </summary >
    Public Property xProcessor As String
    ''' <summary> ''' Credit Card type (True = Debit, False = Credit).
    ''' </summary >
    Public Property xIsDebit As Boolean
    ''' <summary> ''' Indicates whether the card was swiped.
    ''' </summary >
    Public Property xIsSwiped As Boolean
    ''' <summary> ''' EMV transaction originated with a chip card.
    ''' </summary >
    Public Property xIsEMV As Boolean
    ''' <summary> ''' Is the transaction reviewed (Needs Review).
    ''' </summary >
    Public Property xReviewed As String
    ''' <summary> ''' Is the transaction resubmitted as Fraudulent.
    ''' </summary >
    Public Property xFraudResubmitted As String
    ''' <summary> ''' Sends values to the Fraud Department (Y or N).
    ''' </summary >
    Public Property xSendToFraud As String
    ''' <summary> ''' Price before Shipping.
    ''' </summary >
    Public Property xSubtotal As String
    ''' <summary> ''' Coupon code used.
    ''' </summary >
    Public Property xCoupon As String
    ''' <summary> ''' Status of the order.
    ''' </summary >
    Public Property xOrderStatus As String
    ''' <summary> ''' Features used for the transaction.
    ''' </summary >
    Public Property xFeatureType As String
    ''' <summary> ''' Used when only a selected few fields are needed to be returned.
    ''' </summary >
    Public Property xLimitFields As String
    ''' <summary> ''' Merchant ID search. Overrides credentails to return transactions only from selected Merchant ID.
    ''' </summary >
    Public Property xQueryByMID As String
    ''' <summary> ''' Forces the request to the Athena Reporting entity.
    ''' </summary >
    Public Property xForceAthenaReporting As String
    ''' <summary> ''' Amount refunded in the XRefundAmount field.
    ''' </summary >
    Public Property xReturnRefundAmount As String
    ''' <summary> ''' Tells the system to use new reporting options if available.
    ''' </summary >
    Public Property xUseNewReporting As String
    ''' <summary> ''' Attempts to route the request based on the payment card source.
    ''' </summary >
    Public Property xCardSource As String
    ''' <summary> ''' ID string that may be used to track a transaction through an external system.
    ''' </summary >
    Public Property xExternalTransactionID As String
    ''' <summary> ''' The processing fee amount.
    ''' </summary >
    Public Property xProcessingFee As String
    ''' <summary> ''' Split amount used for Split Capture.
    ''' </summary >
    Public Property xSplitAmount As String
    ''' <summary> ''' Transaction rate for percentage.
    ''' </summary >
    Public Property xRatePercentage As String
    ''' <summary> ''' Transaction rate per item.
    ''' </summary >
    Public Property xRatePerItem As String
    ''' <summary> ''' Net Amount of the transcation.
    ''' </summary >
    Public Property xNetAmount As String
    ''' <summary> ''' Name of the bank issuing the card.
    ''' </summary >
    Public Property xIssuingBank As String
    ''' <summary> ''' Phone number of the bank issuing the card.
    ''' </summary >
    Public Property xIssuingBankPhone As String
    ''' <summary> ''' Website of the bank issuing the card.
    ''' </summary >
    Public Property xIssuingBankWebsite As String
    ''' <summary> ''' The type of card (comsumer, corporate etc.)
    ''' </summary >
    Public Property xBinType As String
    ''' <summary> ''' Boolean value that indicates if the transaction is Split Capturable
    ''' </summary >
    Public Property xIsSplitCapturable As String
    ''' <summary> ''' THe number of uccessful transactions.
    ''' </summary >
    Public Property xClearedCount As String
    ''' <summary> ''' The amount of uccessful transactions.
    ''' </summary >
    Public Property xClearedAmount As String
    ''' <summary> ''' Verification code used for name verification.
    ''' </summary >
    Public Property xResponseNameVerificationCode As String
    ''' <summary> ''' Verification code used for email verification.
    ''' </summary >
    Public Property xResponseEmailVerificationCode As String
    ''' <summary> ''' Verification code used for phone verification.  
    ''' </summary >
    Public Property xResponsePhoneVerificationCode As String
    ''' <summary> ''' Specifies the Card Authorization status.
    ''' </summary >
    Public Property xCardAuth As String
    ''' <summary> ''' Specifies the Transaction Type requested.
    ''' </summary >
    Public Property xTransactionType As String
    ''' <summary> ''' Specifies which mode to pass transaction through
    ''' </summary >
    Public Property xTransactionMode As String
    ''' <summary> ''' Specify minimum days when setting up a recurring transaction
    ''' </summary >
    Public Property xRecurringFrequency As String
    ''' <summary> ''' Specify yyyy-MM-dd formation
    ''' </summary >
    Public Property xRecurringEnd As String
    ''' <summary> ''' Forces the consumer to prove their identity (for EBTs) or the issuer to enroll
    ''' </summary >
    Public Property xForceAuthentication As String
    ''' <summary> ''' This parameter is used for mobile integragtions such as ApplePay and GooglePay
    ''' </summary >
    Public Property xTTPToken As String
    ''' <summary> ''' Order channel used by merchant
    ''' </summary >
    Public Property xOrderChannel As String
    ''' <summary> ''' ISO 4217 numeric currency code
    ''' </summary >
    Public Property xCurrencyCode As String
    ''' <summary>
    ''' This field and the two after it hold free-form text. No length or format rule applies here,
    ''' so whatever is assigned is kept as is.
    ''' </summary>
    Public Property xVerifyPayload As String
    ''' <summary>
    ''' Held apart from xVerifyPayload. Setting one does not change the other.
    ''' </summary>
    Public Property xVerifyResponse As String
    ''' <summary>
    ''' Plain text with no format rule in this class.
    ''' </summary>
    Public Property xEnginePassthrough As String
    ''' <summary> ''' The logo of the page.
    ''' </summary >
    Public Property xMerchantLogo As String
    ''' <summary> ''' The name of the merchant.
    ''' </summary >
    Public Property xMerchantName As String
    ''' <summary> ''' The merchant’s street address.
    ''' </summary >
    Public Property xMerchantStreet As String
    ''' <summary> ''' The second line of the merchant’s street address.
    ''' </summary >
    Public Property xMerchantStreet2 As String
    ''' <summary> ''' The merchant’s city address
    ''' </summary >
    Public Property xMerchantCity As String
    ''' <summary> ''' The merchant’s state address
    ''' </summary >
    Public Property xMerchantState As String
    ''' <summary> ''' The merchant’s ZIP code.
    ''' </summary >
    Public Property xMerchantZip As String
    ''' <summary> ''' The merchant’s phone number
    ''' </summary >
    Public Property xMerchantPhone As String
    ''' <summary> ''' The W shipping amount.
    ''' </summary >
    Public Property xShipAmount As String
    ''' <summary> ''' The Shipping method
    ''' </summary >
    Public Property xShipMethod As String
    ''' <summary> ''' The order type.
    ''' </summary >
    Public Property xOrderType As String
    ''' <summary> ''' The formatted date of the order.
    ''' </summary >
    Public Property xOrderDate As String
    ''' <summary> ''' The login name used in processing credentials.
    ''' </summary >
    Public Property xLoginName As String
    ''' <summary> ''' The login password used in processing credentials.
    ''' </summary >
    Public Property xLoginPassword As String
    ''' <summary> ''' The comments from the buyer while the order was being created.
    ''' </summary >
    Public Property xCustomerComments As String
    ''' <summary> ''' Comments from the sales representative or merchant created before or after the order was placed.
    ''' </summary >
    Public Property xSalesRepComments As String
    ''' <summary> ''' The date in which the order became an invoice to BelviLix.
    ''' </summary >
    Public Property xEnteredDate As String
    ''' <summary> ''' Whether the transaction is processed or failed.
    ''' </summary >
    Public Property xResponseResult As String
    ''' <summary> ''' Detailed information for voided or failed transactions.
    ''' </summary >
    Public Property xResponseError As String
    ''' <summary>
    ''' This field sits beside xGatewayAVS, xGatewayAVSS and xGatewayAVSZ with no link between them.
    ''' Setting one leaves the others as they were, so a reader must use the field the derived
    ''' report fills.
    ''' </summary>
    Public Property xResponseAVSCode As String
    ''' <summary> ''' Card Verification CVV/CVC Response code, as provided by bank.
    ''' </summary >
    Public Property xResponseCVVCode As String
    ''' <summary> ''' Reference number for the transaction from the gateway.
    ''' </summary >
    Public Property xResponseRefNum As String
    ''' <summary> ''' Error resulting from a declined or rejected transaction.
    ''' </summary >
    Public Property xErrorCode As String
    ''' <summary> ''' Name given to the network that processed the payment.
    ''' </summary >
    Public Property xAuthNetwork As String
    ''' <summary> ''' Payment network identification number.
    ''' </summary >
    Public Property xAuthNetworkIDCode As String
    ''' <summary> ''' The 2-digit month, 2-digit day, and 4-digit year format of the date when a batch was settled.
    ''' </summary >
    Public Property xBatchDate As String
    ''' <summary> ''' The time format of the date and time when a batch was settled.
    ''' </summary >
    Public Property xBatchTime As String
    ''' <summary>
    ''' Plain String with no format rule. It is not tied to any login or credential field in this
    ''' class.
    ''' </summary>
    Public Property xClerk As String
    ''' <summary> ''' The total monetary amount settled on SummaryCodes Section.
    ''' </summary >
    Public Property xTotalAmount As String
    ''' <summary> ''' The total number of transacts on SummaryCodes Section.
    ''' </summary >
    Public Property xTotalCount As String
    ''' <summary> ''' The total amount of the transacts on SummaryCodes Section.
    ''' </summary >
    Public Property xSaleAmount As String
    ''' <summary>
    ''' Counts and amounts in this class are Strings, so nothing is parsed or validated here.
    ''' Callers must convert them before doing arithmetic. In Visual Basic, "2" + "3" on two Strings
    ''' gives "23", not 5, and sorting "9" and "10" as text puts "10" first. Each value can also be
    ''' Nothing or empty, and any code that sums or compares these fields must decide what that
    ''' means.
    ''' </summary>
    Public Property xSaleCount As String
    ''' <summary> ''' The amount settled on CreditCode Section.
    ''' </summary >
    Public Property xCreditAmount As String
    ''' <summary> ''' The number of Credit transaction in CreditCode Section.
    ''' </summary >
    Public Property xCreditCount As String
    ''' <summary> ''' The amount of a combined Visa and Mastercard (MC) Discover transaction.
    ''' </summary >
    Public Property xVisaMcDiscAmount As String
    ''' <summary> ''' The number of a combined Visa and Mastercard (MC) Discover transaction.
    ''' </summary >
    Public Property xVisaMcDiscCount As String
    ''' <summary> ''' The amount of Credit Card transactions.
    ''' </summary >
    Public Property xCreditCardAmount As String
    ''' <summary> ''' The number of Credit Card transactions.
    ''' </summary >
    Public Property xCreditCardCount As String
    ''' <summary> ''' The amount for an EMV PIN transaction for a Visa Debit Card (with online PIN).
    ''' </summary >
    Public Property xEMVPinAmount As String
    ''' <summary> ''' The number of transactions for an EMV PIN transaction for a Visa Debit Card (with online PIN).
    ''' </summary >
    Public Property xEMVPinCount As String
    ''' <summary> ''' The total monetary amount settled on DebitCode Section.
    ''' </summary >
    Public Property xDebitAmount As String
    ''' <summary> ''' The number of count transactions on DebitCode Section.
    ''' </summary >
    Public Property xDebitCount As String
    ''' <summary> ''' Supplemental Nutritional Assistance Program
    ''' </summary >
    Public Property xEBTCount As String
    ''' <summary> ''' Supplemental Nutritional Assistance Program
    ''' </summary >
    Public Property xEBTAmount As String
    ''' <summary>
    ''' These untyped Amex totals sit beside xAmexSaleCount, xAmexSaleAmount, xAmexCreditCount and
    ''' xAmexCreditAmount. Nothing here derives one set from the other, so each is filled and read
    ''' on its own.
    ''' </summary>
    Public Property xAmexCount As String
    ''' <summary>
    ''' Kept apart from the per-type Amex sale and credit amounts. The class does not check that
    ''' those amounts add up to this value.
    ''' </summary>
    Public Property xAmexAmount As String
    ''' <summary> ''' Number of Visa sales transactions
    ''' </summary >
    Public Property xVisaSaleCount As String
    ''' <summary> ''' Amount of Visa sales transactions
    ''' </summary >
    Public Property xVisaSaleAmount As String
    ''' <summary> ''' Number of Visa credit transactions
    ''' </summary >
    Public Property xVisaCreditCount As String
    ''' <summary> ''' Amount of Visa credit transactions
    ''' </summary >
    Public Property xVisaCreditAmount As String
    ''' <summary> ''' Number of Visa DS sales transactions
    ''' </summary >
    Public Property xVisaDSSaleCount As String
    ''' <summary> ''' Amount of Visa DS sales transactions
    ''' </summary >
    Public Property xVisaDSSaleAmount As String
    ''' <summary> ''' Number of Visa DS credit transactions
    ''' </summary >
    Public Property xVisaDSCreditCount As String
    ''' <summary> ''' Amount of Visa DS credit transactions
    ''' </summary >
    Public Property xVisaDSCreditAmount As String
    ''' <summary> ''' Number of MC sales transactions
    ''' </summary >
    Public Property xMCSaleCount As String
    ''' <summary> ''' Amount of MC sales transactions
    ''' </summary >
    Public Property xMCSaleAmount As String
    ''' <summary> ''' Number of MC credit transactions
    ''' </summary >
    Public Property xMCCreditCount As String
    ''' <summary> ''' Amount of MC credit transactions
    ''' </summary >
    Public Property xMCCreditAmount As String
    ''' <summary> ''' Number of Discover sales transactions
    ''' </summary >
    Public Property xDiscoverSaleCount As String
    ''' <summary> ''' Amount of Discover sales transactions
    ''' </summary >
    Public Property xDiscoverSaleAmount As String
    ''' <summary> ''' Number of Discover credit transactions
    ''' </summary >
    Public Property xDiscoverCreditCount As String
    ''' <summary> ''' Amount of Discover credit transactions
    ''' </summary >
    Public Property xDiscoverCreditAmount As String
    ''' <summary> ''' Number of Diners sales transactions
    ''' </summary >
    Public Property xDinersSaleCount As String
    ''' <summary> ''' Amount of Diners sales transactions
    ''' </summary >
    Public Property xDinersSaleAmount As String
    ''' <summary> ''' Number of Diners credit transactions
    ''' </summary >
    Public Property xDinersCreditCount As String
    ''' <summary> ''' Amount of Diners credit transactions
    ''' </summary >
    Public Property xDinersCreditAmount As String
    ''' <summary> ''' Number of Amex sales transactions
    ''' </summary >
    Public Property xAmexSaleCount As String
    ''' <summary> ''' Amount of Amex sales transactions
    ''' </summary >
    Public Property xAmexSaleAmount As String
    ''' <summary> ''' Number of Amex credit transactions
    ''' </summary >
    Public Property xAmexCreditCount As String
    ''' <summary> ''' Amount of Amex credit transactions
    ''' </summary >
    Public Property xAmexCreditAmount As String
    ''' <summary> ''' Number of EBT sales transactions
    ''' </summary >
    Public Property xEBTSaleCount As String
    ''' <summary> ''' Amount of EBT sales transactions
    ''' </summary >
    Public Property xEBTSaleAmount As String
    ''' <summary> ''' Number of EBT credit transactions
    ''' </summary >
    Public Property xEBTCreditCount As String
    ''' <summary> ''' Amount of EBT credit transactions
    ''' </summary >
    Public Property xEBTCreditAmount As String
    ''' <summary> ''' Number of E-WIC sales transactions
    ''' </summary >
    Public Property xEwicSaleCount As String
    ''' <summary> ''' Amount of E-WIC sales transactions
    ''' </summary >
    Public Property xEwicSaleAmount As String
    ''' <summary> ''' Number of E-WIC credit transactions
    ''' </summary >
    Public Property xEwicCreditCount As String
    ''' <summary> ''' Amount of E-WIC credit transactions
    ''' </summary >
    Public Property xEwicCreditAmount As String
    ''' <summary> ''' Amount of modified items
    ''' </summary >
    Public Property xEwicModifiedItems As String
    ''' <summary> ''' Number of other Debit sales transactions
    ''' </summary >
    Public Property xDebitSaleCount As String
    ''' <summary> ''' Amount of other Debit sales transactions
    ''' </summary >
    Public Property xDebitSaleAmount As String
    ''' <summary> ''' Number of other Debit credit transactions
    ''' </summary >
    Public Property xDebitCreditCount As String
    ''' <summary> ''' Amount of other Debit credit transactions
    ''' </summary >
    Public Property xDebitCreditAmount As String
    ''' <summary> ''' Number of EMV PIN sales transactions
    ''' </summary >
    Public Property xEMVPinSaleCount As String
    ''' <summary> ''' Amount of EMV PIN sales transactions
    ''' </summary >
    Public Property xEMVPinSaleAmount As String
    ''' <summary> ''' Number of EMV PIN credit transactions
    ''' </summary >
    Public Property xEMVPinCreditCount As String
    ''' <summary> ''' Amount of EMV PIN credit transactions
    ''' </summary >
    Public Property xEMVPinCreditAmount As String
    ''' <summary> ''' The Group ID of the member
    ''' </summary >
    Public Property xGroupID As String
    ''' <summary>
    ''' Paired in meaning with xGroupID above, but the class does not require one when the other is
    ''' set.
    ''' </summary>
    Public Property xMemberID As String
    ''' <summary> ''' The GiftReward number of the month and year of the given card
    ''' </summary >
    Public Property xGiftRewardExp As String
    ''' <summary> ''' Pin for Gift or Rewards
    ''' </summary >
    Public Property xGiftPin As String
    ''' <summary> ''' Location of the merchant the transaction was processed through.
    ''' </summary >
    Public Property xLocation As String
    ''' <summary> ''' Parent location of the current merchant location.
    ''' </summary >
    Public Property xParentLocation As String
    ''' <summary> ''' Count total of transactions in gateway.
    ''' </summary >
    Public Property xTransactionCount As String
    ''' <summary> ''' The type of digital wallet used to process the transaction.
    ''' </summary >
    Public Property xDigitalWalletType As String
    ''' <summary> ''' Query the results of 3D authentication performed on transaction.
    ''' </summary >
    Public Property x3dsResponseCode As String
    ''' <summary>
    ''' The crypto fields are Strings like the other fees. None of them is linked to xProcessingFee,
    ''' xNetAmount or the settlement totals.
    ''' </summary>
    Public Property xCryptoStatus As String
    Public Property xCryptoProcessingFee As String
    Public Property xCryptoNetworkFee As String
    ''' <summary>
    ''' This field is not computed from xCryptoProcessingFee and xCryptoNetworkFee. Any total that
    ''' should match them has to be checked by the caller.
    ''' </summary>
    Public Property xCryptoTransactionFee As String
    ''' <summary>
    ''' Stored as text, so comparing two values here is a string comparison, not a numeric one.
    ''' </summary>
    Public Property xVersionApi As String
    ''' <summary>
    ''' The legacy fields from here to the end of the class are raw Strings with no type or range
    ''' rule. Nothing here maps them onto the current-named fields, so a value set in one is not
    ''' seen in the other.
    ''' </summary>
    Public Property xLegacyBelvilix_SID As String
    Public Property xLegacyBelvilix_UID As String
    Public Property xLegacyBelvilix_Client As String
    Public Property xLegacyBelvilix_Charge_Client As String
    Public Property xLegacyBelvilix_Submit As String
    Public Property xLegacyBelvilix_Generate As String
    ''' <summary>
    ''' Like the other legacy fields, this has no default beyond Nothing and is not checked when
    ''' set.
    ''' </summary>
    Public Property xLegacyBelvilix_Charge As String
    ''' <summary>
    ''' A separate field from xLegacyBelvilix_Client and xLegacyBelvilix_Charge_Client. The class
    ''' keeps no link between the three.
    ''' </summary>
    Public Property xLegacyBelvilix_ClientID As String
    Public Property xLegacyBelvilix_Client_Type As String
    ''' <summary>
    ''' Distinct from xLegacyBelvilix_Client_Type. Both are stored independently.
    ''' </summary>
    Public Property xLegacyBelvilix_CType As String
    ''' <summary>
    ''' Unrelated in this class to xExternalTransactionID. The two are set separately.
    ''' </summary>
    Public Property xLegacyBelvilix_Record_External_Transaction As String
    ''' <summary>
    ''' Last of the legacy fields. Adding a new one here only adds storage, since nothing in the
    ''' class enumerates or validates these fields.
    ''' </summary>
    Public Property xLegacyBelvilix_Auto_Request As String

End Class
End Namespace
