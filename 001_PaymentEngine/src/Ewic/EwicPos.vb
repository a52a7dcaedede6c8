' Turns a JSON list of benefit balances into a dictionary keyed by category code plus subcategory
' code. It then builds line items from a request's numbered additional parameters and works out
' how many units of each the balances cover. Each item is matched against the approved product
' list, date-checked in CDP states and given the product's normalized code. It is then debited
' from the shared balance dictionary, so items handled earlier get first claim. Option Compare
' Text makes the module's string comparisons, including the Select Case on parameter keys,
' case-insensitive.
Option Compare Text
Imports System.Globalization
Imports PaymentEngine.xTransaction
Imports ralroRex
Imports PaymentEngine.Ewic
Namespace PaymentEngine.Ewic
Module EwicPos
  Public Function GetBalance(remainingBalance As String) As Dictionary(Of String, EwicBalance)
    Try
      ' An empty string is rejected the same way as Nothing, as an ArgumentNullException.
      If remainingBalance.IsNullOrEmpty Then Throw New ArgumentNullException(NameOf(remainingBalance))
      ' The key joins the two codes with no separator, matching the lookups built later from
      ' product codes. Two entries with the same pair make ToDictionary throw, which is logged and
      ' rethrown.
      Return remainingBalance.DeserializeJSON(Of EwicBalance()).ToDictionary(Function(x) x.CategoryCode & x.SubCategoryCode)
    Catch ex As Exception
      Logger.LogException_LogOnly(ex)
      Throw
    Finally
      Logger.Log("Exit")
    End Try
  End Function

  ''' <summary>
  ''' Returns one item per item number found in the parameters. As a side effect it lowers the
  ''' balances in the dictionary passed in, so the caller sees what remains after every item.
  ''' </summary>
  Public Function GetLineItemsWithEwicEligibility(request As PaymentEngine.xTransaction.Request, apl As Apl, balance As Dictionary(Of String, EwicBalance)) As List(Of EwicLineItem)
    Try
      Logger.Log("Enter")
      Dim dic As New Dictionary(Of String, EwicLineItem)
      For Each keyString As String In request.AdditionalParameters.Keys
        Dim val As String = request.AdditionalParameters(keyString).Trim
        keyString = keyString.Trim
        ' Keys whose slice holds no digits leave an empty string, which IsNumeric rejects, so the
        ' key is skipped.
        Dim itemNumber As String = xMid(keyString, 2, 3).RemoveNonNumerics
        If IsNumeric(itemNumber) Then
          ' The entry is created before the suffix is checked, so a key with an unknown suffix
          ' still yields an item with default values.
          If Not dic.ContainsKey(itemNumber) Then dic.Add(itemNumber, New EwicLineItem)
          Select Case keyString
            Case $"x{itemNumber}qty"
              dic(itemNumber).Qty = val.NzDec
            Case $"x{itemNumber}upc"
              dic(itemNumber).Upc = val
            Case $"x{itemNumber}unit"
              dic(itemNumber).Unit = val
            Case $"x{itemNumber}unitprice"
              dic(itemNumber).UnitPrice = val.NzDec
            Case $"x{itemNumber}description"
              dic(itemNumber).Description = val
            Case $"x{itemNumber}category"
              dic(itemNumber).CategoryCode = val
          End Select
        End If
      Next
      ' Items draw from the same balance dictionary one after another, so an earlier item can use
      ' up what a later one would have received.
      For Each item In dic.Values
        item.EligibleQuantity = GetAndDeductEligibleQuantity(item, apl, balance)
      Next
      Return dic.Values.ToList
    Catch ex As Exception
      Logger.LogException_LogOnly(ex)
      Throw
    Finally
      Logger.Log("Exit")
    End Try
  End Function

  ''' <summary>
  ''' Returns 0 for products that are not approved or are outside their dates. Otherwise it rewrites
  ''' the item's code and description from the product and picks which balance key or keys to debit.
  ''' </summary>
  Private Function GetAndDeductEligibleQuantity(item As EwicLineItem, apl As Apl, balance As Dictionary(Of String, EwicBalance)) As Decimal
    ' A Static local, so one compiled regex is built once and shared by every call.
    Static StartZeroes As New Text.RegularExpressions.Regex("^0+", Text.RegularExpressions.RegexOptions.Compiled)
    Try
      Dim Product As AplProduct = GetProductFromApl(apl, item.Upc)
      If Product Is Nothing Then Return 0
      If apl.IsEwicCDPState Then
        Dim StartDate As Date
        Dim EndDate As Date
        Dim StartOk As Boolean = Date.TryParseExact(Product.DateEffective, "yyyyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.None, StartDate)
        Dim EndOk As Boolean = Date.TryParseExact(Product.DateEnd, "yyyyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.None, EndDate)
        ' Both dates must parse as yyyyMMdd or the item gets nothing. The end date is compared
        ' with Today, so a product ending today still qualifies.
        If Not StartOk OrElse Not EndOk OrElse StartDate > Date.Now OrElse EndDate < Date.Today Then Return 0
      End If

      ' Example: an approved code 000012345678 becomes 12345678. Being 8 characters, it is then
      ' padded back to 000012345678, while shorter codes stay unpadded.
      item.Upc = StartZeroes.Replace(Product.UPC_PLU, "")
      If item.Upc.Length >= 7 Then item.Upc = item.Upc.PadLeft(12, CChar("0"))
      ' VB treats Nothing as equal to "", so a missing description is also filled.
      If item.Description = "" Then item.Description = Product.ItemDescription

      Dim SubCategory As String = $"{Product.CategoryCode}{Product.SubCategoryCode}"
      Dim SubCategoryBalance As EwicBalance = Nothing
      Dim GenericCodeSubCategory As String = $"{Product.CategoryCode}000"
      Dim GenericCodeSubCategoryBalance As EwicBalance = Nothing

      ' A purchase-indicator item of a specific subcategory draws on both balances only when the
      ' specific and generic balances are positive and the units match. Any other case falls
      ' through to the ordinary lookup below.
      If apl.IsEwicCDPState Then
        If Product.PurchaseIndicator = "1" Then
          Dim SubCategoryHasBalance As Boolean? = balance.TryGetValue(SubCategory, SubCategoryBalance) AndAlso SubCategoryBalance?.RemainingBalance > 0
          If Not SubCategoryHasBalance Then
            'specific has no balance
          Else
            ' A product whose own subcategory is already 000 cannot straddle, because both keys
            ' would be the same.
            Dim GenericHasBalance As Boolean? = GenericCodeSubCategory <> SubCategory AndAlso balance.TryGetValue(GenericCodeSubCategory, GenericCodeSubCategoryBalance) AndAlso GenericCodeSubCategoryBalance?.RemainingBalance > 0
            If Not GenericHasBalance Then
              'Generic has no balance
            ElseIf Not IsEqualUOM(Product.UnitOfMeasure, GenericCodeSubCategoryBalance?.UnitOfMeasure) Then
              'Uom does not match
            ElseIf Not GenericHasBalance.HasValue OrElse Not SubCategoryHasBalance.HasValue Then
              'Generic or specific or both missing
            Else
              'Uom Equal
              Return GetAndDeductEligibleStraddleQuantity(Product, item, balance, SubCategory, NzDec(SubCategoryBalance?.RemainingBalanceDecimal), GenericCodeSubCategory, NzDec(GenericCodeSubCategoryBalance?.RemainingBalanceDecimal))
            End If
          End If
        Else
          ' In CDP states, items without the purchase indicator draw only on their own subcategory
          ' and never on the 000 balance.
          If balance.TryGetValue(SubCategory, SubCategoryBalance) AndAlso SubCategoryBalance?.RemainingBalance > 0 Then Return GetAndDeductEligibleQuantity(Product, item, balance, SubCategory, SubCategoryBalance.RemainingBalanceDecimal)
          Return 0
        End If
      End If
      ' Reached outside CDP states, or by indicator items that did not straddle. The specific
      ' balance is tried first, then the 000 balance for indicator items.
      If balance.TryGetValue(SubCategory, SubCategoryBalance) AndAlso SubCategoryBalance?.RemainingBalance > 0 Then Return GetAndDeductEligibleQuantity(Product, item, balance, SubCategory, SubCategoryBalance.RemainingBalanceDecimal)
      If Product.PurchaseIndicator = "1" Then
        'lookup general EWIC sub category balance under new sub category code of 000
        If balance.TryGetValue(GenericCodeSubCategory, GenericCodeSubCategoryBalance) AndAlso GenericCodeSubCategoryBalance?.RemainingBalance > 0 Then Return GetAndDeductEligibleQuantity(Product, item, balance, GenericCodeSubCategory, NzDec(GenericCodeSubCategoryBalance?.RemainingBalanceDecimal))
      End If
      Return 0
    Catch ex As Exception
      Logger.LogException_LogOnly(ex)
      Throw
    End Try
  End Function
  ''' <summary>
  ''' Caps the need at the sum of both balances and debits the specific balance first. Only the
  ''' excess is taken from the generic one.
  ''' </summary>
  Private Function GetAndDeductEligibleStraddleQuantity(product As AplProduct, item As EwicLineItem, balance As Dictionary(Of String, EwicBalance), specificSubCategory As String, specificSubCategoryBalance As Decimal, genericSubCategory As String, genericSubCategoryBalance As Decimal) As Decimal
    Dim BalanceTotal = specificSubCategoryBalance + genericSubCategoryBalance
    ' BenefitQuantity is in hundredths. Quantity 3 with 1600 needs 48 benefit units.
    Dim uomQuantity As Decimal = (item.Qty * product.BenefitQuantity.NzDec) / 100
    ' For category 19 the need is the line's rounded price, not a unit count.
    Dim EligibleUomQuantity = If(product.CategoryCode = "19", item.RoundedPrice, uomQuantity)
    Dim EligibleBalance As Decimal
    Dim RoundedEligibleUomQuantityStraddle As Decimal = System.Math.Min(BalanceTotal, EligibleUomQuantity)
    Logger.Log($"UPC: {item.Upc}, SubCategory: {specificSubCategory}, SubCategoryBalance: {specificSubCategoryBalance}, UomQuantity: {EligibleUomQuantity}, EligibleUomQuantity: {RoundedEligibleUomQuantityStraddle}")
    item.CategoryCode = product.CategoryCode
    ' In this branch the balance counts money, so the covered amount is converted back into a
    ' product count through the unit price. A zero unit price throws.
    If product.BenefitUnitDescription.In("$$$", product.UnitOfMeasure) Then
      Dim products = RoundedEligibleUomQuantityStraddle / item.UnitPrice
      Dim roundedProducts As Decimal = products.NzDec_Round(12)
      ' Example: specific 5.00, generic 10.00, cost 7.50. Specific drops to 0 and generic to 7.50.
      If specificSubCategoryBalance < (roundedProducts * item.UnitPrice).NzDec_Round(2) Then
        balance(specificSubCategory).RemainingBalanceDecimal = 0
        balance(genericSubCategory).RemainingBalanceDecimal -= ((roundedProducts * item.UnitPrice).NzDec_Round(2) - specificSubCategoryBalance)
      Else
        balance(specificSubCategory).RemainingBalanceDecimal -= (roundedProducts * item.UnitPrice).NzDec_Round(2)
      End If
      EligibleBalance = If(RoundedEligibleUomQuantityStraddle = item.RoundedPrice, item.Qty, roundedProducts)
    Else
      ' A line the balances cover debits its whole quantity. Otherwise, for example, a balance of
      ' 40 against 48 needed for qty 3 gives 2.5, rounded down to 2, which debits 32.
      Dim products As Decimal = If(RoundedEligibleUomQuantityStraddle = uomQuantity, item.Qty, ((RoundedEligibleUomQuantityStraddle / uomQuantity) * item.Qty).NzDec_RoundDown)
      ' Example: specific 30, generic 10, two products at 1600 each. Debiting 32 zeroes specific
      ' and leaves generic at 8.
      If specificSubCategoryBalance < (products * product.BenefitQuantity.NzDec / 100) Then
        balance(specificSubCategory).RemainingBalanceDecimal = 0
        balance(genericSubCategory).RemainingBalanceDecimal -= (products * product.BenefitQuantity.NzDec / 100) - specificSubCategoryBalance
      Else
        balance(specificSubCategory).RemainingBalanceDecimal -= products * product.BenefitQuantity.NzDec / 100
      End If
      EligibleBalance = If(RoundedEligibleUomQuantityStraddle = uomQuantity, item.Qty, products)
    End If
    Return EligibleBalance
  End Function
  ''' <summary>
  ''' The single-balance counterpart. It also stores the capped amount on the item as
  ''' EligibleUomQuantity.
  ''' </summary>
  Private Function GetAndDeductEligibleQuantity(product As AplProduct, item As EwicLineItem, balance As Dictionary(Of String, EwicBalance), subCategory As String, subCategoryBalance As Decimal) As Decimal
    Dim uomQuantity As Decimal = (item.Qty * product.BenefitQuantity.NzDec) / 100
    Dim EligibleUomQuantity = If(product.CategoryCode = "19", item.RoundedPrice, uomQuantity)
    Dim EligibleBalance As Decimal
    Dim RoundedEligibleUomQuantity As Decimal = System.Math.Min(subCategoryBalance, EligibleUomQuantity)
    Logger.Log($"UPC: {item.Upc}, SubCategory: {subCategory}, SubCategoryBalance: {subCategoryBalance}, UomQuantity: {EligibleUomQuantity}, EligibleUomQuantity: {RoundedEligibleUomQuantity}")
    item.EligibleUomQuantity = RoundedEligibleUomQuantity
    item.CategoryCode = product.CategoryCode
    If product.BenefitUnitDescription.In("$$$", product.UnitOfMeasure) Then
      ' A fully covered line debits exactly its capped amount and returns the whole quantity.
      If RoundedEligibleUomQuantity = item.RoundedPrice Then
        balance(subCategory).RemainingBalanceDecimal -= RoundedEligibleUomQuantity
        EligibleBalance = item.Qty
      Else
        ' Example: capped 5.00 at unit price 2.00 gives 2.5 products and a debit of 5.00.
        Dim products As Decimal = (RoundedEligibleUomQuantity / item.UnitPrice).NzDec_Round(12)
        balance(subCategory).RemainingBalanceDecimal -= (products * item.UnitPrice).NzDec_Round(2)
        EligibleBalance = products
      End If
    Else
      If RoundedEligibleUomQuantity = uomQuantity Then
        balance(subCategory).RemainingBalanceDecimal -= RoundedEligibleUomQuantity
        EligibleBalance = item.Qty
      Else
        ' Example: balance 20 against 48 needed for quantity 3 gives 1.25. Rounded down, that is
        ' 1, which debits 16 and leaves 4.
        Dim products As Decimal = ((RoundedEligibleUomQuantity / uomQuantity) * item.Qty).NzDec_RoundDown
        balance(subCategory).RemainingBalanceDecimal -= products * product.BenefitQuantity.NzDec / 100
        EligibleBalance = products
      End If
    End If
    Return EligibleBalance
  End Function
  Private Function GetProductFromApl(apl As Apl, upc As String) As AplProduct
    ' Both sides are padded to 16 so codes with different zero prefixes still match. An approved
    ' code also matches with its last character dropped. A missing product list, or a line with
    ' no code, yields Nothing.
    Dim u = upc?.PadLeft(16, CChar("0"))
    ' Find returns the first product in list order that matches. When two approved codes match,
    ' the earlier one supplies the category and dates.
    Return apl.Products?.Find(Function(x) u.In(x.UPC_PLU.PadLeft(16, CChar("0")), x.UPC_PLU.xLeft(x.UPC_PLU.Length - 1).PadLeft(16, CChar("0"))))
  End Function
End Module
End Namespace
