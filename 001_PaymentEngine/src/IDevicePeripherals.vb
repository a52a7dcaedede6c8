' Capability interfaces for prompts on the device: choice prompts, free entry, ZIP, tip, cashback,
' email, phone, account type, an ePad signature, and an EMV PIN step. Text prompts return the
' entry as a string. Tip and cashback take the amount and return a Decimal.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms
Imports ralroRex

Namespace PaymentEngine
Friend Interface IDevice_Prompt
    ''' <summary>
    ''' Options lists the choices offered, and both message lines default to empty.
    ''' </summary>
    Function Prompt(PromptType As String, Options As IEnumerable(Of String), Optional ByVal MessageLine1 As String = "", Optional ByVal MessageLine2 As String = "") As String 'Yes No prompt
End Interface

Friend Interface IDevice_PromptEntry
    Function PromptEntry() As String
End Interface

Friend Interface IDevice_ZipPrompt
    Function PromptForZip(ByVal WorkerBee As BackgroundWorker) As String
End Interface

Friend Interface IDevice_TipPrompt
    Function PromptForTip(ByVal Amount As Decimal) As Decimal
End Interface

''' <summary>
''' Kept apart from IDevice_TipPrompt, so a device can implement either tip style on its own.
''' </summary>
Friend Interface IDeviceTipPromptMultiOption
    Function PromptForTipMultiOption(ByVal amount As Decimal) As Decimal
End Interface

Friend Interface IDevice_Cashback
    Function PromptForCashback(ByVal Amount As Decimal, CardNumber As String) As Decimal
End Interface

Friend Interface IDevice_EmailPrompt
    Function PromptForEmail(ByVal WorkerBee As BackgroundWorker) As String
End Interface

Friend Interface IDevice_PhonePrompt
    Function PromptForPhone(ByVal WorkerBee As BackgroundWorker) As String
End Interface

Friend Interface IDevice_AccountType
    Function PromptAccountType(amount As Decimal) As String
End Interface

Friend Interface IDevice_Signature_ePad
    ''' <summary>
    ''' Both members are read-write, so either side can set the completion flag or the captured
    ''' bitmap.
    ''' </summary>
    Property Done As Boolean
    Property SignatureBitmap As Bitmap
End Interface

Friend Interface IDeviceEmvPinCvm
    ''' <summary>
    ''' Takes card data as a solvodexDictionary and returns one, like Insert in IDevice_EMV.
    ''' </summary>
    Function PinCvm(workerBee As BackgroundWorker, amount As Decimal, ByVal isNegativeAmount As Boolean, data As solvodexDictionary, command As String) As solvodexDictionary
End Interface
End Namespace
