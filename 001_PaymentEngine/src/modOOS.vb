Option Compare Text

Imports ralroRex
Imports ralroRex.xGateway

Namespace PaymentEngine
''' <summary>
''' The gateway requests the out-of-scope drivers (terminals that run the transaction themselves)
''' share: checking a terminal with the gateway and looking up what the gateway recorded for a
''' transaction such a terminal ran.
''' </summary>
Friend Module modOOS

    Private Function GatewayRequestSettings(settings As PaymentEngineSettings) As RequestSettings
        Return New RequestSettings(settings.Merchant_Key, "5.0.0", ApplicationProductName(), ApplicationVersion())
    End Function

    ''' <summary>
    ''' Asks the gateway (oos:validate) whether the terminal with this identifier may be used with
    ''' the merchant's key; a refusal throws. With no identifier there is nothing to ask.
    ''' </summary>
    Friend Sub ValidateOOSIdentifier(settings As PaymentEngineSettings, identifier As String)
        Try
            Logger.Log("Enter", NameOf(ValidateOOSIdentifier))
            If identifier = "" Then Exit Sub

            Dim request As New Transaction.Request(GatewayRequestSettings(settings)) With {
                .xCommandType = EnumCommandType.OOS_Validate,
                .xOOSIdentifier = identifier,
                .xDeviceName = settings.Device_Name
            }
            Dim response = request.Process(settings.GatewayURL)
            If Not response.Approved Then Throw New Exception_Info(response.FormattedResponse)
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, NameOf(ValidateOOSIdentifier))
        Finally
            Logger.Log("Exit", NameOf(ValidateOOSIdentifier))
        End Try
    End Sub

    ''' <summary>
    ''' The gateway's record of transaction refNum (report:transaction): the batch, the terminal
    ''' identifier and the terminal's own reference number it was reported with. No rows when the
    ''' gateway has none.
    ''' </summary>
    Friend Function GetOriginalTransaction(settings As PaymentEngineSettings, refNum As Long) As DataView
        Try
            Logger.Log("Enter", NameOf(GetOriginalTransaction))

            Dim report As New Report.Request(GatewayRequestSettings(settings)) With {
                .xCommandType = EnumCommandType.Report_Transaction,
                .xRefNum = refNum.ToString,
                .xFields = "xRefNum,xResponseBatch,xOOSIdentifier,xOOSRefnum"
            }
            Dim response = report.Process(settings.GatewayURL)
            If Not response.Approved Then Throw New Exception_Info(response.FormattedResponse)
            Return response.xReportData_DataView
        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, NameOf(GetOriginalTransaction))
        Finally
            Logger.Log("Exit", NameOf(GetOriginalTransaction))
        End Try
    End Function

End Module
End Namespace
