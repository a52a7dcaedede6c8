''' <summary>
''' One entry of an eWIC benefit balance, as the gateway returns them in a JSON list
''' (xRemainingBalanceEBTW). Quantities are in hundredths of the unit of measure, as on the card.
''' </summary>
Public Class EwicBalance
    Public Property CategoryCode As String = ""
    Public Property SubCategoryCode As String = ""
    Public Property Description As String = ""
    Public Property UnitOfMeasure As String = ""
    Public Property RemainingBalance As Decimal

    ''' <summary>
    ''' RemainingBalance in units: 250 hundredths is 2.5.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore()> Public Property RemainingBalanceDecimal As Decimal
        Get
            Return RemainingBalance / 100
        End Get
        Set(value As Decimal)
            RemainingBalance = value * 100
        End Set
    End Property
End Class
