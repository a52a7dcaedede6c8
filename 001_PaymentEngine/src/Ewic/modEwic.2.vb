' With Option Compare Text, string = and <> in this file ignore case, which WicItem.Equals relies
' on. WicItem is a 10-character benefit item made of a 2-character category, a 3-character
' subcategory and a 5-digit quantity in hundredths; the string constructor and ToString convert
' between the two forms. GroupByCategory merges items sharing a category and subcategory and
' splits totals that exceed the 999.99 field limit. ValidateItems checks requested quantities
' against summed balances, and ValidateEwicRequest checks each requested UPC against the state's
' approved product list.
Option Compare Text

Imports ralroRex
Imports ralroRex.solvodexCore
Imports ralroRex.solvodexExtensions


Namespace PaymentEngine.eWic
Module modEwic
    Friend Class WicItem
        Inherits xTransaction.modShowItems.clsItem
        <Newtonsoft.Json.JsonProperty("xcategorycode")>
        Public CategoryCode As String
        <Newtonsoft.Json.JsonProperty("xsubcategory")>
        Public SubCategoryCode As String
        ''' <summary>
        ''' Five digits, the first three being the whole part and the last two hundredths.
        ''' </summary>
        Private Units As String
        <Newtonsoft.Json.JsonProperty("xqty")>
        Public Property Quantity As Decimal
            Get
                ' "01250" becomes "012.50", which is 12.5.
                Return CDec(Units.Substring(0, 3) & "." & Units.Substring(3, 2))
            End Get
            Set(value As Decimal)
                If CDbl(value) > 999.99 Then Throw New Exception("Max quantity 999.99; Quantity: " & value)
                If value.ToString.Contains(".") Then
                    ' Digits past the second decimal place are truncated, not rounded: 12.5 gives
                    ' "01250" and 1.239 gives "00123".
                    Units = CInt(Fix(value)).PadWithZeroesToLength(3) & value.ToString.Split("."c)(1).PadRight(2, "0"c).Substring(0, 2)
                Else
                    ' A whole value such as 7 gives "00700".
                    Units = CInt(value).PadWithZeroesToLength(3) & "00"
                End If
            End Set
        End Property
        Public Sub New(Item As String)
            If Item.Length <> 10 Then
                Throw New Exception("Invalid item string; length: " & Item.Length)
            End If
            CategoryCode = Item.Substring(0, 2)
            SubCategoryCode = Item.Substring(2, 3)
            Units = Item.Substring(5)
        End Sub
        Public Sub New(Item As xTransaction.modShowItems.clsItem,
                       CategoryCode As String,
                       SubCategoryCode As String)
            ' Chains to the three-argument constructor to set codes and quantity, then copies the
            ' display fields from the source item.
            Me.New(CategoryCode, SubCategoryCode, Item.Quantity)
            Description = Item.Description
            UPC = Item.UPC
            UnitPrice = Item.UnitPrice
        End Sub
        <Newtonsoft.Json.JsonConstructorAttribute>
        Public Sub New(categoryCode As String,
                       subCategoryCode As String,
                       quantity As Decimal)
            ' "00000" only fills the quantity slot so the string constructor's length check
            ' passes; the real quantity is set next.
            Me.New(categoryCode & subCategoryCode & "00000")
            Me.Quantity = quantity
        End Sub
        Public Overrides Function ToString() As String
            Return CategoryCode & SubCategoryCode & Units
        End Function
        ''' <summary>
        ''' Quantity is ignored, so two items are equal when category and subcategory match,
        ''' ignoring case; an item with a blank category equals nothing.
        ''' </summary>
        Public Overrides Function Equals(obj As Object) As Boolean
            Dim oWicItem As WicItem = TryCast(obj, WicItem)
            If oWicItem Is Nothing Then Return False
            If CategoryCode.IsNullOrWhiteSpace Then Return False
            If CategoryCode <> oWicItem.CategoryCode Then Return False
            If SubCategoryCode <> oWicItem.SubCategoryCode Then Return False
            Return True
        End Function
        Friend Shared Function GroupByCategory(Items As List(Of WicItem)) As List(Of WicItem)
            Try
                Logger.Log("Enter")
                Dim groupedItems As New List(Of WicItem)
                Dim remainingItems As New List(Of WicItem)(Items)
                For Each item As WicItem In Items
                    ' Matches are taken from remainingItems, so once a group has been summed and
                    ' removed, later members of that group find nothing and are skipped.
                    Dim itemCloneList As List(Of WicItem) = remainingItems.FindAll(Function(i) i.Equals(item))
                    If itemCloneList.Count < 1 Then Continue For
                    Dim sum As Decimal = 0
                    For Each itemClone As WicItem In itemCloneList
                        remainingItems.RemoveItem(itemClone)
                        sum += itemClone.Quantity
                    Next
                    ' Splits into full 999.99 items: a sum of 1500 yields one "99999" item and
                    ' then a final item of 500.01.
                    While CDbl(sum) > 999.99
                        groupedItems.Add(New WicItem($"{item.CategoryCode}{item.SubCategoryCode}99999"))
                        sum -= 999.99D
                    End While
                    ' The final item copies its description, UPC and unit price from the first
                    ' item of the group.
                    groupedItems.Add(New WicItem(item, item.CategoryCode, item.SubCategoryCode) With {.Quantity = sum})
                Next
                Return groupedItems
            Catch ex As Exception
                Logger.LogException_LogOnly(ex, "")
                Throw
            Finally
                Logger.Log("Exit")
            End Try
        End Function
    End Class
    Public Class IneligibleItemException
        Inherits Exception
        Public Item As WicItem
        Public Sub New(message As String, item As WicItem)
            MyBase.New(message)
            Me.Item = item
        End Sub
    End Class
    Public Sub ValidateItems(SourceItems As IEnumerable(Of WicItem),
                             ItemsToValidate As IEnumerable(Of WicItem))
        Try
            Logger.Log("Enter")
            Dim ItemBalance As New Dictionary(Of String, Decimal)
            For Each I As WicItem In SourceItems
                ' Balances are summed per category plus subcategory key, so 1.00 and 2.50 under
                ' one key give 3.50.
                ItemBalance(I.CategoryCode & I.SubCategoryCode) = If(
                    ItemBalance.ContainsKey(I.CategoryCode & I.SubCategoryCode),
                    ItemBalance(I.CategoryCode & I.SubCategoryCode),
                    0) + I.Quantity
            Next
            For Each I As WicItem In ItemsToValidate
                If Not ItemBalance.ContainsKey(I.CategoryCode & I.SubCategoryCode) Then
                    Throw New IneligibleItemException(String.Format("Item {0} is not eligible", I), I)
                End If
                ' Requests are subtracted in order, so against a balance of 3.50, requests of 2.00
                ' and 2.00 fail on the second one.
                ItemBalance(I.CategoryCode & I.SubCategoryCode) -= I.Quantity
                If ItemBalance(I.CategoryCode & I.SubCategoryCode) < 0 Then
                    Throw New IneligibleItemException(String.Format("Insufficient balance for item {0}", I), I)
                End If
            Next
        Catch ex As Exception
            Logger.LogException_LogOnly(ex, "")
            Throw
        Finally
            Logger.Log("Exit")
        End Try
    End Sub
    Public Sub ValidateEwicRequest(Request As xTransaction.Request,
                                   Settings As modPaymentEngine.PaymentEngineSettings)
        Try
            Logger.Log("Enter")
            Dim Items As List(Of xTransaction.modShowItems.clsItem) = xTransaction.modShowItems.GetListItems(Request)
            If Items.Count < 1 Then Throw New Exception("No items requested")
            Dim oAPL As New modApl.clsApl(Settings.Internal.Merchant_Ewic_State)
            ' The product list is refreshed before the lookup, so eligibility is judged against
            ' the updated list.
            oAPL.UpdateApl(Request)
            Dim NonEligibleItem As xTransaction.modShowItems.clsItem =
                Items.FirstOrDefault(Function(x) Not oAPL.ProductList.Any(Function(P) P.UPC_PLU = x.UPC))
            If NonEligibleItem IsNot Nothing Then
                Throw New Exception_Info(String.Format("Item ({0}) is not eligible", NonEligibleItem.Description))
            End If
        Catch ex As Exception
            Logger.LogException_LogOnly(ex, "")
            Throw
        Finally
            Logger.Log("Exit")
        End Try
    End Sub
End Module
End Namespace
