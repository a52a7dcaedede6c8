Imports ralroRex

Namespace PaymentEngine.Ewic
''' <summary>
''' Each JsonProperty attribute sets the key Newtonsoft reads and writes for that property, so
''' renaming a property leaves the JSON keys unchanged.
''' </summary>
Public Class EwicLineItem
    <Newtonsoft.Json.JsonProperty("xdescription")> Public Property Description As String
    <Newtonsoft.Json.JsonProperty("xupc")> Public Property Upc As String
    ''' <summary>
    ''' Qty is a Decimal, so a fractional quantity such as 1.5 is held exactly in base ten before
    ''' the price product is rounded.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("xqty")> Public Property Qty As Decimal
    <Newtonsoft.Json.JsonProperty("xunit")> Public Property Unit As String
    <Newtonsoft.Json.JsonProperty("xunitprice")> Public Property UnitPrice As Decimal
    <Newtonsoft.Json.JsonProperty("xcategorycode")> Public Property CategoryCode As String
    <Newtonsoft.Json.JsonProperty("xsubcategory")> Public Property SubCategory As String
    ''' <summary>
    ''' EligibleQuantity feeds RoundedEligiblePrice the same way Qty feeds RoundedPrice.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("xeligiblequantity")> Public Property EligibleQuantity As Decimal
    ''' <summary>
    ''' Ignored by JSON, so it is never sent or read.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore> Public Property EligibleUomQuantity As Decimal

    ''' <summary>
    ''' Recomputed on every read from UnitPrice and Qty, and marked JsonIgnore so it is never
    ''' serialized.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore> ReadOnly Property RoundedPrice As Decimal
        Get
            ' Rounds to cents, ties to even: 2.49 * 1.5 = 3.735 gives 3.74.
            Return solvodexCore.NzDec_Round(Me.UnitPrice * Me.Qty, 2, 0D, MidpointRounding.ToEven)
        End Get
    End Property
    <Newtonsoft.Json.JsonIgnore> ReadOnly Property RoundedEligiblePrice As Decimal
        Get
            ' Same rounding on the eligible quantity: 2.49 * 0.5 = 1.245 gives 1.24.
            Return solvodexCore.NzDec_Round(Me.UnitPrice * Me.EligibleQuantity, 2, 0D, MidpointRounding.ToEven)
        End Get
    End Property

End Class
End Namespace
