' Keeps a per-state approved product list and category list, refreshed at most once per 24 hours.
' UpdateApl returns early if the in-memory lists are fresh. Otherwise it loads the two local JSON
' cache files if they are fresh, or asks the gateway's Report command for signed URLs, downloads
' both lists, writes them to the cache with SaveAplList and records the time. DateUpdated gates
' these steps, and ProductList and CategoriesList stay Nothing until the first successful
' UpdateApl.
Imports ralroRex
Imports ralroRex.solvodexCore
Imports ralroRex.solvodexExtensions

Namespace PaymentEngine.eWic
Public Module modApl

    Public Class clsApl
        Private ReadOnly ProductFileName As String
        Private ReadOnly CategoryFileName As String

        Private ReadOnly State As [String]
        ''' <summary>
        ''' Starts at Date's minimum value, so the first UpdateApl call always passes the freshness
        ''' check; it is set only after the lists come from the cache or are downloaded and saved.
        ''' </summary>
        Private DateUpdated As Date

        Public ReadOnly Property ProductList() As List(Of APLProduct)
            Get
                Return _ProductList
            End Get
        End Property

        Private _ProductList As List(Of APLProduct)

        Public ReadOnly Property CategoriesList() As List(Of APLCategory)
            Get
                Return _CategoriesList
            End Get
        End Property

        Private _CategoriesList As List(Of APLCategory)

        Public Sub New(State As [String])
            ' Lowercased once so the file names and the xebtwstate parameter share one form; for
            ' example "TX" gives products.tx.json and categories.tx.json.
            Me.State = State.ToLower()
            ProductFileName = String.Format("products.{0}.json", Me.State)
            CategoryFileName = String.Format("categories.{0}.json", Me.State)
        End Sub

        Public Sub UpdateApl(Request As PaymentEngine.xTransaction.Request)
            Try
                Logger.Log("Enter")

                ' TimeSpan.Days truncates, so this returns whenever under 24 hours have passed,
                ' not only on the same day: an update at 09:00 and a call at 08:00 the next day
                ' (23 hours) returns early.
                If (NowLambda() - DateUpdated).Days = 0 Then
                    Return
                End If

                Dim pbfi = New IO.FileInfo(PaymentEnginePath(ProductFileName))
                Dim cbfi = New IO.FileInfo(PaymentEnginePath(CategoryFileName))

                ' The cache is used only when both files exist, and freshness is judged by the
                ' product file's write time alone.
                If pbfi.Exists AndAlso cbfi.Exists Then
                    If (NowLambda() - pbfi.LastWriteTime).Days = 0 Then
                        _ProductList = IO.File.ReadAllText(PaymentEnginePath(ProductFileName)).DeserializeJSON(Of List(Of APLProduct))()
                        _CategoriesList = IO.File.ReadAllText(PaymentEnginePath(CategoryFileName)).DeserializeJSON(Of List(Of APLCategory))()
                        DateUpdated = NowLambda()
                        ' Exit Try skips the download and save but still runs Finally.
                        Exit Try
                    End If
                End If

                Dim signedUrls As List(Of AplSignedUrlItem)
                Try
                    Logger.Log("Getting signed URL")
                    ' Reuses the caller's key, version and software identity, and sends the state
                    ' so the report data holds that state's signed URL items as JSON.
                    Dim Response2 = New ralroRex.xGateway.Report.Request(New ralroRex.xGateway.RequestSettings(Request.xKey, Request.xVersion, Request.xSoftwareName, Request.xSoftwareVersion) _
                                                                       With {
                                                                           .xCommandType = ralroRex.xGateway.EnumCommandType.Report,
                                                                           .AdditionalParameters _
                                                                                = New Dictionary(Of [String], [String])() From {
                                                                                    {"xebtwstate", Me.State}
                                                                                }
                                                                       }).Process("", 45000)
                    ' A declined response throws with the gateway's error text, which the catch
                    ' below logs and wraps.
                    If Not Response2.Approved() Then
                        Throw New Exception(Response2.xError)
                    End If
                    signedUrls = Response2.xReportData.DeserializeJSON(Of List(Of AplSignedUrlItem))()
                Catch ex As Exception
                    Logger.LogException_LogOnly(ex, "")
                    Throw New Exception("Failed to get signed URLs", ex)
                End Try

                ' Find returns Nothing when no item has the Products type, and reading URL then
                ' throws outside the inner Try, so only the outer handler logs and rethrows it.
                Dim productUrl As [String] = signedUrls.Find(Function(x) x.Type = AplSignedUrlItem.UrlType.Products).URL
                Try
                    Logger.Log("Downloading product list for " + State)
                    Dim strProducts = xWeb.DownloadString(productUrl, "", 60000, "", "", "", False)
                    ' Products are replaced before categories are fetched; if the category
                    ' download fails, the new products stay in memory but DateUpdated is not set,
                    ' so the next call downloads again.
                    _ProductList = strProducts.DeserializeJSON(Of List(Of APLProduct))()
                Catch ex As Exception
                    Logger.LogException_LogOnly(ex, "")
                    Throw New Exception("Failed to download products", ex)
                End Try

                Dim categoryUrl As [String] = signedUrls.Find(Function(x) x.Type = AplSignedUrlItem.UrlType.Categories).URL
                Try
                    Logger.Log("Downloading category list for " + State)
                    Dim strCategories = xWeb.DownloadString(categoryUrl, "", 60000, "", "", "", False)
                    _CategoriesList = strCategories.DeserializeJSON(Of List(Of APLCategory))()
                Catch ex As Exception
                    Logger.LogException_LogOnly(ex, "")
                    Throw New Exception("Failed to download categories", ex)
                End Try

                ' Saving precedes setting DateUpdated, so a failed write also makes the next call
                ' download again.
                SaveAplList()
                DateUpdated = NowLambda()

            Catch ex As Exception
                Logger.LogException_LogOnly(ex, "")
                Throw
            Finally
                Logger.Log("Exit")
            End Try
        End Sub

        ''' <summary>
        ''' Writes to the same paths the cache check reads, products first; a failed product write
        ''' throws before the category file is written.
        ''' </summary>
        Private Sub SaveAplList()
            Try
                Logger.Log("Enter")
                IO.File.WriteAllText(PaymentEnginePath(ProductFileName), ProductList.ToJSON(""))
            Catch ex As Exception
                Logger.LogException_LogOnly(ex, "")
                Throw New Exception("Failed to save " & ProductFileName)
            Finally
                Logger.Log("Exit")
            End Try

            Try
                Logger.Log("Enter")
                IO.File.WriteAllText(PaymentEnginePath(CategoryFileName), CategoriesList.ToJSON(""))
            Catch ex As Exception
                Logger.LogException_LogOnly(ex, "")
                Throw New Exception("Failed to save " & CategoryFileName)
            Finally
                Logger.Log("Exit")
            End Try
        End Sub
    End Class


    ''' <summary>
    ''' One approved product record; every field is a string as read by DeserializeJSON and written
    ''' by ToJSON, so prices and dates are kept as text.
    ''' </summary>
    Public Class APLProduct
        Public RecordIdentificationCode As [String]
        Public RecordSequenceNumber As [String]
        Public MessageType As [String]
        Public UPC_PLUIndicator As [String]
        Public UPC_PLU As [String]
        Public ItemDescription As [String]
        Public CategoryCode As [String]
        Public CategoryDescription As [String]
        Public SubCategoryCode As [String]
        Public SubCategoryDescription As [String]
        Public UnitOfMeasure As [String]
        Public PackageSize As [String]
        Public BenefitQuantity As [String]
        Public BenefitUnitDescription As [String]
        Public ItemPrice As [String]
        Public PriceType As [String]
        Public CardAcceptorIdentificationCode As [String]
        Public DateEffective As [String]
        Public DateEnd As [String]
        Public UPC_UPLDataLength As [String]
        Public PurchaseIndicator As [String]
        Public ManualVoucherIndicator As [String]
    End Class

    Public Class APLCategory
        Public RecordIdentificationCode As [String]
        Public RecordSequenceNumber As [String]
        Public MessageType As [String]
        Public CategoryCode As [String]
        Public CategoryDescription As [String]
        Public SubCategoryCode As [String]
        Public SubCategoryDescription As [String]
        Public BenefitUnitDescription As [String]
    End Class


    ''' <summary>
    ''' One gateway report entry; UpdateApl picks entries by Type to get each download URL.
    ''' </summary>
    Private Class AplSignedUrlItem
        Public Enum UrlType
            Products
            Categories
        End Enum

        Public Type As UrlType
        Public URL As [String]
    End Class
End Module
End Namespace
