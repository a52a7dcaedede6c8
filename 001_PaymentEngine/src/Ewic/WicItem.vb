' Models a WIC benefit line as a 2-character category, a 3-character subcategory and a 5-digit
' unit field holding a quantity with two implied decimals. The string constructor parses this
' 10-character form and ToString rebuilds it. Quantity converts between the unit field and a
' Decimal capped at 999.99. GroupByCategory merges items that Equals treats as matching and splits
' totals over the cap. ValidateItems checks requested quantities against available ones per code
' pair, and ValidateEwicRequest rejects UPCs missing from the current product list. Option Compare
' Text makes the = string comparisons here case-insensitive.
Option Compare Text

Imports Newtonsoft.Json
Imports PaymentEngine.xTransaction
Imports ralroRex

Namespace PaymentEngine.Ewic
Module modEwic
    Friend Class WicItem
        Inherits LineItem
        Public Property CategoryDescription As String
        Public Property SubCategoryDescription As String


        ''' <summary>
        ''' Five digits, the first three the whole part and the last two hundredths, so "01250"
        ''' means 12.50. Only the string constructor and the Quantity setter assign it.
        ''' </summary>
        Private Units As String
        ''' <summary>
        ''' Place holder for amount or current balance
        ''' </summary>
        Private _RemainingBalance As String

#Region " Properties "
        <JsonProperty("xqty")>
        Shadows Property Quantity As Decimal
            Get
                ' Reinserts the decimal point after the third digit: "01250" becomes "012.50",
                ' then 12.5.
                Return CDec(Units.Substring(0, 3) & "." & Units.Substring(3, 2))
            End Get
            Set(ByVal value As Decimal)
                ' 999.99 is the largest value that five digits with two implied decimals can hold.
                If CDbl(value) > 999.99 Then Throw New InvalidValueException($"Invalid Quantity (Quantity: {value}, Max: 999.99)")

                If value.ToString.Contains(".") Then
                    ' Fraction digits are cut, not rounded: 3.456 gives "003" & "45", and 12.5
                    ' pads to "01250".
                    Units = CInt(Math.Truncate(value)).PadWithZeroesToLength(3) & value.ToString.Split(".")(1).PadRight(2, "0").Substring(0, 2)
                Else
                    Units = CInt(value).PadWithZeroesToLength(3) & "00"
                End If
            End Set
        End Property

        Public ReadOnly Property RemainingQuantity As Decimal
            Get
                ' The balance is read as hundredths, so "1250" yields 12.5.
                Return NzDec(RemainingBalance) / 100
            End Get
        End Property

        Public Property RemainingBalance As String
            Get
                Return _RemainingBalance
            End Get
            Set(ByVal value As String)
                _RemainingBalance = value
            End Set
        End Property

#End Region

#Region " Constructors "
        Public Sub New()
        End Sub

        Public Sub New(item As String)
            ' Characters 0-1 are the category, 2-4 the subcategory and 5-9 the units, so
            ' "0112301250" is category "01", subcategory "123" and quantity 12.50.
            If item.Length <> 10 Then Throw New InvalidValueException($"Invalid Item (Length: {item.Length})")

            CategoryCode = item.Substring(0, 2)
            SubcategoryCode = item.Substring(2, 3)

            Units = item.Substring(5)
        End Sub

        Public Sub New(item As LineItem, categoryCode As String, subcategoryCode As String)
            ' Takes the quantity from the source line, then copies its description, UPC and price.
            MyClass.New(categoryCode, subcategoryCode, item.Quantity)

            Me.Description = item.Description
            Me.UPC = item.UPC
            Me.UnitPrice = item.UnitPrice
        End Sub

        <JsonConstructor()>
        Public Sub New(categoryCode As String, subcategoryCode As String, quantity As Decimal)
            ' Starts with zero units as a placeholder. The length check passes only if the two
            ' codes together have five characters; the Quantity setter then validates and fills
            ' the real units.
            MyClass.New($"{categoryCode}{subcategoryCode}00000")
            Me.Quantity = quantity
        End Sub
#End Region

#Region " Base Class Overrides "
        Public Overrides Function ToString() As String
            Return CategoryCode & SubcategoryCode & Units
        End Function

        ''' <summary>
        ''' Quantity is ignored, so items with the same category and subcategory match. An item
        ''' whose own category is blank equals nothing.
        ''' </summary>
        Public Overrides Function Equals(obj As Object) As Boolean
            Dim item As WicItem = TryCast(obj, WicItem)
            Return item IsNot Nothing AndAlso
                Not CategoryCode.IsNullOrWhiteSpace AndAlso
                CategoryCode = item.CategoryCode AndAlso
                SubcategoryCode = item.SubcategoryCode
        End Function
#End Region

#Region " Functions and Methods "
        ''' <summary>
        ''' Returns one item per distinct code pair in first-seen order, carrying the summed
        ''' quantity of all equal items.
        ''' </summary>
        Friend Shared Function GroupByCategory(Items As List(Of WicItem)) As List(Of WicItem)

            Try
                Logger.Log("Enter", "GroupByCategory")

                Dim ItemsNew As List(Of WicItem) = New List(Of WicItem)
                Dim ItemsTemp As List(Of WicItem) = New List(Of WicItem)(Items)
                Dim ItemQty As Decimal

                For Each i In Items

                    ' ItemsTemp shrinks as groups are consumed, so a later duplicate of an already
                    ' grouped item finds nothing and is skipped.
                    Dim ItemQtys As List(Of WicItem) = ItemsTemp.FindAll(Function(x) x.Equals(i))

                    If ItemQtys.Count >= 1 Then

                        ItemQty = 0
                        For Each ItemRemove In ItemQtys
                            ItemsTemp.RemoveItem(ItemRemove)
                            ItemQty += ItemRemove.Quantity
                        Next

                        ' Totals over the cap are emitted as full 999.99 items (units "99999")
                        ' with no description or UPC. For example, 1200 becomes 999.99 plus a
                        ' remainder item of 200.01.
                        While CDbl(ItemQty) > 999.99
                            ItemsNew.Add(New WicItem($"{i.CategoryCode}{i.SubcategoryCode}99999"))
                            ItemQty -= New Decimal(99999, 0, 0, False, 2)
                        End While

                        Dim groupedItem As WicItem = New WicItem(i, i.CategoryCode, i.SubcategoryCode)
                        groupedItem.Quantity = ItemQty
                        ItemsNew.Add(groupedItem)
                    End If
                Next

                Return ItemsNew

            Catch ex As Exception
                Logger.LogException_LogOnly(ex, "GroupByCategory")
                Throw
            Finally
                Logger.Log("Exit", "GroupByCategory")
            End Try
        End Function


#End Region
    End Class

    ''' <summary>
    ''' Sums the available quantity per category+subcategory key, then deducts each requested item.
    ''' It throws when a key is absent or a balance drops below zero: with 2 available, requests of
    ''' 1.5 and 1 fail on the second. Dictionary keys compare case-sensitively, unlike Equals.
    ''' </summary>
    Public Sub ValidateItems(sourceItems As IEnumerable(Of WicItem), itemsToValidate As IEnumerable(Of WicItem))
        Try
            Logger.Log("Enter", "ValidateItems")

            Dim amounts As Dictionary(Of String, Decimal) = New Dictionary(Of String, Decimal)

            For Each item In sourceItems
                amounts(item.CategoryCode & item.SubcategoryCode) = If(amounts.ContainsKey(item.CategoryCode & item.SubcategoryCode), amounts(item.CategoryCode & item.SubcategoryCode), 0) + item.Quantity
            Next

            For Each item In itemsToValidate
                If Not amounts.ContainsKey(item.CategoryCode & item.SubcategoryCode) Then Throw New IneligibleItemException($"Item {item} is not eligible", item)
                amounts(item.CategoryCode & item.SubcategoryCode) -= item.Quantity
                If amounts(item.CategoryCode & item.SubcategoryCode) < 0 Then Throw New IneligibleItemException($"Insufficient balance for item {item}", item)
            Next
        Catch ex As Exception
            Logger.LogException_LogOnly(ex, "ValidateItems")
            Throw
        Finally
            Logger.Log("Exit", "ValidateItems")
        End Try
    End Sub

    Public Class IneligibleItemException
        Inherits Exception

        ''' <summary>
        ''' The item that failed, kept for callers to report.
        ''' </summary>
        Public Item As WicItem

        Public Sub New(message As String, item As WicItem)
            MyBase.New(message)
            Me.Item = item
        End Sub
    End Class


#Region " Extensions "
    ''' <summary>
    ''' Requires at least one line item, then fails on the first item whose UPC matches no UPC_PLU
    ''' among the products returned by Apl.GetApl for this request.
    ''' </summary>
    <Runtime.CompilerServices.Extension>
    Public Sub ValidateEwicRequest(request As xTransaction.Request, settings As PaymentEngineSettings)
        Try
            Logger.Log("Enter", "ValidateEwicRequest")

            Dim items As List(Of LineItem) = request.GetLineItems
            If items.Count = 0 Then Throw New MissingRequiredValueException("No items requested")

            Dim currentApl = Apl.GetApl(request)

            Dim invalid = items.FirstOrDefault(Function(x) Not currentApl.Products.Any(Function(p) p.UPC_PLU = x.UPC))
            If invalid IsNot Nothing Then Throw New ralroRex.Exception_Info($"Item ({invalid.Description}) is not eligible")


        Catch ex As Exception
            Logger.LogException_LogOnly(ex, "ValidateEwicRequest")
            Throw
        Finally
            Logger.Log("Exit", "ValidateEwicRequest")
        End Try
    End Sub
#End Region


End Module

End Namespace
