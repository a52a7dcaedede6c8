' Keeps a per-state approved product list and category list in memory, backed by two JSON files on
' disk that are refreshed from downloaded URLs. GetApl fetches or creates a cached instance for
' the merchant state, then calls the request-based UpdateApl. That method checks the file ages
' and, when a file is missing or stale, asks the gateway for download URLs. It passes each URL to
' the URL-based UpdateApl, which overwrites the matching file, and then reloads both lists. All
' refreshes share one lock, so no two instances write the files at once.
Imports ralroRex
Imports ralroRex.xGateway

Namespace PaymentEngine.Ewic
Friend Class Apl
    Private ReadOnly AplState As String, ProductsFileName As String, CategoriesFileName As String
    ''' <summary>
    ''' Starts at Date.MinValue, so the first UpdateApl call always goes on to check the files.
    ''' </summary>
    Private DateUpdated As Date
    ' Shared because differently cased state strings get separate instances over the same files.
    Private Shared ReadOnly UpdateLock As New Object
    Public Property Products As List(Of AplProduct)
    Public Property Categories As List(Of AplCategory)

    Friend ReadOnly Property IsEwicCDPState() As Boolean
        Get
            Return SuportedEwicCDPStates.Contains(Me.AplState, StringComparer.InvariantCultureIgnoreCase)
        End Get
    End Property

    Private ReadOnly SuportedEwicCDPStates() As String = {"MA", "FL", "CO", "NY", "NJ", "LA", "TX"}

    Public Sub New(state As String)
        ' Lowercasing makes the file names case-insensitive; GetApl rejects a blank state before
        ' any construction.
        Me.AplState = state.ToLower()
        Me.ProductsFileName = modPaymentEngine.PaymentEnginePath($"products.{Me.AplState}.json")
        Me.CategoriesFileName = modPaymentEngine.PaymentEnginePath($"categories.{Me.AplState}.json")
        Logger.Log($"State: {Me.AplState}")
    End Sub

    Friend Shared Function GetApl(request As xTransaction.Request) As Apl
        ' A static local, so one dictionary serves the whole process; keys are the raw state
        ' string, so "MA" and "ma" are separate entries over the same files.
        Static aplCache As New Concurrent.ConcurrentDictionary(Of String, Apl)
        Dim state = request.Settings.Internal.Merchant_State
        If state.IsNullOrWhiteSpace Then Throw New MissingRequiredValueException("Merchant State Required")
        Dim cachedApl = aplCache.GetOrAdd(state, Function() New Apl(state))
        ' Runs on every call, cache hit or not; it returns early when the lists were loaded less
        ' than a full day ago.
        cachedApl.UpdateApl(request)

        Return cachedApl
    End Function

    Private Sub UpdateApl(request As xTransaction.Request)
        SyncLock UpdateLock
            Try
                Logger.Log("Enter")
                Dim daysOld As Integer = (solvodexCore.NowLambda - Me.DateUpdated).Days
                ' TimeSpan.Days truncates, so 23h59m gives 0 and skips the refresh, while 24h
                ' gives 1.
                If daysOld = 0 Then Exit Sub
                Dim productsInfo As New IO.FileInfo(Me.ProductsFileName), categoriesInfo As New IO.FileInfo(Me.CategoriesFileName)
                Dim updateRequired As Boolean = Not (productsInfo.Exists AndAlso categoriesInfo.Exists)
                If Not updateRequired Then
                    ' Categories are checked first and products only if categories are fresh; any
                    ' nonzero value forces an update, including a negative one from a future write
                    ' time.
                    daysOld = (solvodexCore.NowLambda - categoriesInfo.LastWriteTime).Days
                    If daysOld = 0 Then
                        daysOld = (solvodexCore.NowLambda - productsInfo.LastWriteTime).Days
                    End If
                    updateRequired = (daysOld <> 0)
                End If
                If updateRequired Then
                    Logger.Log("Updating APL...")
                    Dim r As New Report.Request(New RequestSettings(request.xKey, request.xVersion, request.xSoftwareName, request.xSoftwareVersion)) With {
                        .xCommandType = EnumCommandType.xGetAplUrls, .xEbtwState = Me.AplState
                    }
                    If Not String.IsNullOrEmpty(request.Settings.EwicAplEnvironment) Then
                        r.AdditionalParameters.Add("xewicaplenvironment", request.Settings.EwicAplEnvironment)
                    End If

                    ' The timeout argument is 3 × 15000 = 45000.
                    Dim resp As Report.Response = r.Process("", 3 * 15000)
                    ' The throw is logged and rethrown below, so DateUpdated and the old lists
                    ' stay unchanged and the next call retries.
                    If Not resp.Approved Then Throw New ResponseException(resp.FormattedResponse())
                    Dim aplUrls As List(Of AplUrl) = resp.xReportData.DeserializeJSON(Of List(Of AplUrl))
                    For Each urlInfo In aplUrls
                        ' If the gateway returns only one type, the other file keeps its old
                        ' contents.
                        Me.UpdateApl(urlInfo)
                    Next
                End If
                ' An empty list is used when deserialization yields Nothing; a missing file makes
                ' ReadAllText throw instead.
                Me.Categories = If(IO.File.ReadAllText(Me.CategoriesFileName).DeserializeJSON(Of List(Of AplCategory))(), New List(Of AplCategory))
                Me.Products = If(IO.File.ReadAllText(Me.ProductsFileName).DeserializeJSON(Of List(Of AplProduct))(), New List(Of AplProduct))
                ' Set only after both lists load, so a failed read leaves the instance due for
                ' another attempt.
                Me.DateUpdated = solvodexCore.NowLambda
            Catch ex As Exception
                Logger.LogException_LogOnly(ex)
                Throw
            Finally
                Logger.Log("Exit")
            End Try
        End SyncLock
    End Sub

    Private Sub UpdateApl(urlInfo As AplUrl)
        Try
            Logger.Log("Enter")
            Logger.Log($"AplType: {urlInfo.Type}")
            ' The whole body is downloaded before any write, so a failed download leaves the
            ' existing file intact.
            Dim body = xWeb.DownloadString(urlInfo.URL, "", 60000, "", "", False, False)

            ' A body whose type is neither Products nor Categories is downloaded and then
            ' discarded.
            Select Case urlInfo.Type
                Case AplType.Products
                    IO.File.WriteAllText(Me.ProductsFileName, body)

                Case AplType.Categories
                    IO.File.WriteAllText(Me.CategoriesFileName, body)
            End Select

        Catch ex As Exception
            Logger.LogException_LogOnly(ex)
            Throw
        Finally
            Logger.Log("Exit")
        End Try
    End Sub

End Class

''' <summary>
''' All fields are strings filled by JSON deserialization by name, so no values are parsed or
''' validated here.
''' </summary>
Friend Class AplCategory
    Public RecordIdentificationCode As String
    Public RecordSequenceNumber As String
    Public MessageType As String
    Public CategoryCode As String
    Public CategoryDescription As String
    Public SubCategoryCode As String
    Public SubCategoryDescription As String
    Public BenefitUnitDescription As String
End Class

Friend Class AplProduct
    Public RecordIdentificationCode As String
    Public RecordSequenceNumber As String
    Public MessageType As String
    Public UPC_PLUIndicator As String
    Public UPC_PLU As String
    Public ItemDescription As String
    Public CategoryCode As String
    Public CategoryDescription As String
    Public SubCategoryCode As String
    Public SubCategoryDescription As String
    Public UnitOfMeasure As String
    Public PackageSize As String
    Public BenefitQuantity As String
    Public BenefitUnitDescription As String
    Public ItemPrice As String
    Public PriceType As String
    Public CardAcceptorIdentificationCode As String
    Public DateEffective As String
    Public DateEnd As String
    Public UPC_UPLDataLength As String
    Public PurchaseIndicator As String
    Public ManualVoucherIndicator As String
End Class

''' <summary>
''' Type chooses the file that the downloaded body is written to.
''' </summary>
Friend Class AplUrl
    Public Type As AplType
    Public URL As String
End Class

End Namespace
