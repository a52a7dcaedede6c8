' Keeps a local copy of an eligible-product list that is refreshed at most once a day, and uses it
' to mark which line items of a payment request are FSA eligible. Epl.GetEpl refreshes the shared
' Products list under a lock. It reuses the list in memory, then a file under a day old, and
' otherwise asks the gateway for a download URL and saves what it returns.
' GetLineItemsWithFsaEligibility builds FsaLineItem objects from numbered request parameters and
' checks their UPCs against Products, so Products must be loaded first.
Option Compare Text

Imports PaymentEngine.xTransaction
Imports ralroRex.solvodexCore
Imports ralroRex.solvodexExtensions
Imports ralroRex.xWeb
Imports ralroRex.modLogger
Imports System.IO

Namespace PaymentEngine

    Namespace Fsa

        ''' <summary>
        ''' Instances hold only the file path; the product list, its load time and the lock are
        ''' shared, so every Epl sees the same data.
        ''' </summary>
        Public Class Epl

            Private ReadOnly ProductsFileName As String = PaymentEnginePath("SIGIS_List_CSV.txt")
            Private ReadOnly CategoriesFileName As String
            ''' <summary>
            ''' Starts at Date's minimum value, so the first refresh always skips the in-memory
            ''' shortcut.
            ''' </summary>
            Private Shared DateUpdated As Date
            Private Shared ReadOnly UpdateLock As New Object
            Public Shared Property Products As List(Of EplProduct)

            Friend Shared Function GetEpl(request As Request) As Epl
                Dim apl As New Epl()
                Call apl.UpdateApl(request)
                Return apl
            End Function

            ''' <summary>
            ''' UpdateLock serializes refreshes, so concurrent requests never download or write the
            ''' file at the same time; any failure is logged and rethrown to GetEpl's caller.
            ''' </summary>
            Private Sub UpdateApl(request As Request)
                SyncLock UpdateLock
                    Try
                        Logger.Log("Enter", "UpdateApl")

                        ' TimeSpan.Days truncates, so this means under 24 hours since the last
                        ' load, not the same calendar day; a load at 23:00 is reused until 23:00
                        ' the next day.
                        If (ralroRex.solvodexCore.NowLambda - DateUpdated).Days = 0 AndAlso Products IsNot Nothing Then
                            Return
                        End If

                        Dim aplFile As New FileInfo(ProductsFileName)
                        If aplFile.Exists Then
                            ' A file written within the last 24 hours, whether by this process or
                            ' an earlier run, is parsed instead of downloaded again.
                            If (ralroRex.solvodexCore.NowLambda - aplFile.LastWriteTime).Days = 0 Then
                                GoTo read
                            End If
                        End If

                        Logger.Log("Updating EPL...", "UpdateApl")

                        Dim reportRequest = New ralroRex.xGateway.Report.Request(New ralroRex.xGateway.RequestSettings(request.xKey, request.xVersion, request.xSoftwareName, request.xSoftwareVersion))
                        reportRequest.xCommandType = ralroRex.xGateway.EnumCommandType.eplclient
                        Dim report As ralroRex.xGateway.Report.Response = reportRequest.Process("", 45000)

                        If Not report.Approved Then Throw New ralroRex.ResponseException(report.FormattedResponse)
                        ' The report data is a JSON list of URL entries; only the first entry is
                        ' downloaded.
                        Dim l = CType(report.xReportData.DeserializeJSON(Of List(Of EplUrl)), List(Of EplUrl))
                        Dim url = l.FirstOrDefault?.URL
                        Dim aplData = DownloadString(url, "", 60000, "", "", False, False)

                        ' The file is overwritten before parsing, so its write time starts the
                        ' next day-long reuse window.
                        File.WriteAllText(ProductsFileName, aplData)

read:
                        ' Each CSV row becomes an EplProduct through a DataTable-to-JSON round
                        ' trip, so columns map to fields by name.
                        Products = CSVToDataTable(ProductsFileName, False, False).ToJSON.DeserializeJSON(Of List(Of EplProduct))()
                        ' Set only after a successful parse, so a failed refresh is tried again on
                        ' the next call.
                        DateUpdated = ralroRex.solvodexCore.NowLambda

                    Catch ex As Exception
                        Logger.LogException(ex, "UpdateApl")
                        Throw
                    Finally
                        Logger.Log("Exit", "UpdateApl")
                    End Try
                End SyncLock
            End Sub
        End Class

        Public Class EplProduct
            Public UPC As String
            Public GTIN As String
            Public Description As String
            Public FLC As String
            Public CategoryDescription As String
            Public SubCategoryDescription As String
            Public FinestCategoryDescription As String
            Public ManufacturerName As String
            Public ChangeDate As String
            Public ChangeIndicator As String
        End Class

        Friend Class EplUrl
            Public URL As String
        End Class

        Public Class FsaLineItem

            <Newtonsoft.Json.JsonProperty("xdescription")>
            Public Property Description As String

            <Newtonsoft.Json.JsonProperty("xupc")>
            Public Property Upc As String

            <Newtonsoft.Json.JsonProperty("xqty")>
            Public Property Qty As Decimal

            <Newtonsoft.Json.JsonProperty("xunit")>
            Public Property Unit As String

            <Newtonsoft.Json.JsonProperty("xunitprice")>
            Public Property UnitPrice As Decimal

            <Newtonsoft.Json.JsonProperty("xeligiblequantity")>
            Public Property EligibleQuantity As Decimal

            <Newtonsoft.Json.JsonProperty("xprivatelabel")>
            Public PrivateLabel As String

            <Newtonsoft.Json.JsonProperty("xisrxdepartmentitem")>
            Public IsRxDepartmentItem As Boolean
        End Class

        Public Module FsaExtensions

            <Runtime.CompilerServices.Extension>
            Public Function GetLineItemsWithFsaEligibility(request As Request, epl As Epl) As List(Of FsaLineItem)
                Try
                    Logger.Log("Enter", "GetLineItemsWithFsaEligibility")

                    Dim lineItemDict As New Dictionary(Of String, FsaLineItem)
                    ' Keys look like x<index><field>, such as x1qty or x12unitprice; all keys that
                    ' share an index fill one item.
                    For Each key In request.AdditionalParameters.Keys
                        Dim value = request.AdditionalParameters(key).Trim
                        key = key.Trim()

                        ' These keys flag a UPC as private label and are read in the eligibility
                        ' pass, not parsed as item fields.
                        If key.StartsWith("xprivatelabel_") Then Continue For

                        ' For x12qty the digits kept are 12, so the item is keyed by "12"; keys
                        ' with no digits in the slice are skipped.
                        Dim lIndex = RemoveNonNumerics(xMid(key, 2, 3), False)
                        If Not IsNumeric(lIndex) Then Continue For

                        If Not lineItemDict.ContainsKey(lIndex) Then
                            lineItemDict.Add(lIndex, New FsaLineItem)
                        End If

                        ' Option Compare Text makes these matches case-insensitive, so X1QTY also
                        ' sets Qty; other suffixes set no field.
                        Select Case key
                            Case $"x{lIndex}qty"
                                lineItemDict(lIndex).Qty = NzDec(value, 0)
                            Case $"x{lIndex}upc"
                                lineItemDict(lIndex).Upc = value
                            Case $"x{lIndex}unit"
                                lineItemDict(lIndex).Unit = value
                            Case $"x{lIndex}unitprice"
                                lineItemDict(lIndex).UnitPrice = NzDec(value, 0)
                            Case $"x{lIndex}description"
                                lineItemDict(lIndex).Description = value
                        End Select
                    Next

                    'determine fsa eligibility
                    For Each lineItem In lineItemDict.Values
                        ' An item is eligible when the request flags its UPC as private label, or
                        ' when any EPL product's UPC or GTIN equals it, ignoring case. Eligibility
                        ' is all or nothing: EligibleQuantity is either the full Qty or zero.
                        If request.AdditionalParameters.Any(Function(x) x.Key.Equals("xprivatelabel_" & lineItem.Upc, StringComparison.OrdinalIgnoreCase)) OrElse Epl.Products.Any(Function(x) x.UPC.Equals(lineItem.Upc, StringComparison.OrdinalIgnoreCase) OrElse x.GTIN.Equals(lineItem.Upc, StringComparison.OrdinalIgnoreCase)) Then
                            lineItem.EligibleQuantity = lineItem.Qty
                        Else
                            lineItem.EligibleQuantity = 0
                        End If
                    Next

                    Return lineItemDict.Values.ToList
                Catch ex As Exception
                    ' The exception is logged and rethrown, so the caller decides how to fail.
                    Logger.LogException_LogOnly(ex, "GetLineItemsWithFsaEligibility")
                    Throw
                Finally
                    Logger.Log("Exit", "GetLineItemsWithFsaEligibility")
                End Try
            End Function

            <Runtime.CompilerServices.Extension>
            Public Function GetProductFromEpl(apl As Epl, upc As String) As EplProduct
                ' Pads to 16 characters so that codes differing only in leading zeros compare
                ' equal; 12345 becomes eleven zeros followed by 12345.
                upc = upc.PadLeft(16, "0")
                ' A product matches on its UPC as stored, or with its last character dropped, both
                ' padded the same way; a listed 123456 therefore matches an input of 12345. The
                ' result is Nothing when the list isn't loaded or nothing matches.
                Return Epl.Products?.Find(Function(x) upc.In({x.UPC.PadLeft(16, "0"), xLeft(x.UPC, x.UPC.Length - 1).PadLeft(16, "0")}))
            End Function

        End Module
    End Namespace
End Namespace
