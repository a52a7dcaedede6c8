' Extends SettingsBaseV2 with three public fields: two strings that default to empty, and
' Stream_Read_Wait, which defaults to 50.
Imports PaymentEngine.modPaymentEngine
Imports ralroRex.modLogger
Imports ralroRex.modXMLStorable

Namespace PaymentEngine
    Public Class PaymentEngineExtSettingsBase
        Inherits SettingsBaseV2

        'Trident fields
        Public xKey As String = ""
        Public Type As String = ""
        Public Stream_Read_Wait As Integer = 50
    End Class

End Namespace
