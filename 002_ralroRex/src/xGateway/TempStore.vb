Namespace xGateway
''' <summary>
''' Card data kept between two requests (an eWIC balance and the sale after it). Its public fields
''' fill the keys a Transaction.Request leaves empty when an Ebtw_Sale is processed.
''' </summary>
Public Class TempStore
    Implements IymwDictionary

    Public Property ListType As solvodexDictionary.EnumListTypes = solvodexDictionary.EnumListTypes.Fields Implements IymwDictionary.ListType
    Public Property AdditionalParameters As solvodexDictionary = New solvodexDictionary Implements IymwDictionary_Core.AdditionalParameters

    Public xCardNum As String
    Public xExp As String
    Public xMagstripe As String
    Public xDUKPT As String
End Class
End Namespace
