' PAX response codes: 0 is OK, 100 a decline and 200 a card read. The 10000x values are timeout,
' abort and format error.
Imports Newtonsoft.Json
Imports IDTechSDK_RemoteClientModel
Imports System.Windows.Forms

Namespace PaymentEngine.PAX
    Public Enum ResponseCode
        Ok = 0
        Decline = 100
        CardReadOk = 200
        Timeout = 100001
        Aborted = 100002 'command aborted
        FormatError = 100003 'format error
    End Enum
End Namespace
