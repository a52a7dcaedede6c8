' Builds a gateway reporting request from a settings object or from defaults, posts it and turns
' the reply into a Response whose report data can be read as a table, view, JSON, XML or CSV.
' Process checks the four required fields, copies the object's properties into a dictionary and
' posts it. It retries on timeouts and, when a row cap is set, pages by moving the begin date
' forward. The QuickReportAPL methods run the "report:ebtwapl" command, look up a download URL by
' type and fetch that document. With Option Compare Text, every string "=" and "<>" here ignores
' case.
Option Compare Text

Imports System.Linq.Expressions
Imports System.Web
Imports ralroRex.xGateway.Enums
Imports ralroRex.xGateway.Models.System

Namespace xGateway.Report

    ''' -----------------------------------------------------------------------------
    ''' <exclude />
    ''' -----------------------------------------------------------------------------
    Public Class Request
        Inherits xGatewayBaseReport

        ''' <summary>
        ''' Zero means one post whose reply is returned untouched; any other value turns on paging
        ''' in Process and caps the rows returned at this count.
        ''' </summary>
        Public xMaxTransactions As Integer


        Public Sub xBeginDate_Set(ByVal beginDate As DateTime)
            xBeginDate_Set(beginDate, False)
        End Sub

        ''' <summary>
        ''' Time of day is kept unless secondsToZero is set. Example: 14:23:47 is written as
        ''' "14:23:00".
        ''' </summary>
        Public Sub xBeginDate_Set(ByVal beginDate As DateTime, Optional secondsToZero As Boolean = False)
            Dim format = "yyyy-MM-dd HH:mm:ss"
            If secondsToZero Then
                ' The format is 19 characters long, so the first 17 end at "mm:". "00" is not a
                ' date specifier, so it is copied into the output as literal text.
                format = Mid(format, 1, format.Length - 2) & "00"
            End If
            xBeginDate = beginDate.ToString(format)
        End Sub

        Public Sub xEndDate_Set(ByVal endDate As DateTime)
            xEndDate_Set(endDate, False)
        End Sub

        ''' <summary>
        ''' Same scheme as xBeginDate_Set, but the seconds become a literal "59". Example: 14:23:07
        ''' is written as "14:23:59", which makes the end minute inclusive.
        ''' </summary>
        Public Sub xEndDate_Set(ByVal endDate As DateTime, Optional secondsTo59 As Boolean = False)
            Dim format = "yyyy-MM-dd HH:mm:ss"
            If secondsTo59 Then
                format = Mid(format, 1, format.Length - 2) & "59"
            End If
            xEndDate = endDate.ToString(format)
        End Sub


        ''' <summary>
        ''' Calls the parameterless constructor first, so machine and user names are filled before
        ''' the credentials are copied from settings.
        ''' </summary>
        Public Sub New(ByVal settings As RequestSettings)
            Me.New()
            xKey = settings.xKey
            xVersion = settings.xVersion
            xSoftwareName = settings.xSoftwareName
            xSoftwareVersion = settings.xSoftwareVersion
        End Sub

        Public Sub New()
            xComputerName = solvodexCore.ComputerName()
            xUserName = solvodexCore.Username()
        End Sub

        ''' <summary>
        ''' Converts the host string with Host_eHost and hands over to the eHost overload. An
        ''' exception from the conversion comes back as an error Response rather than being thrown.
        ''' </summary>
        Public Function Process(Optional ByVal host As String = "",
                               Optional ByVal timeout As Int32 = 45000) As Response
            Try
                Logger.Log("Enter")
                Return Process(Host_eHost(host), timeout)
            Catch ex As Exception
                Logger.LogException_LogOnly(ex, "")
                Return New Response(ExceptionResponse(ex))
            Finally
                Logger.Log("Exit")
            End Try
        End Function

        Public Function Process(ByVal host As eHost,
                               Optional ByVal timeout As Int32 = 45000) As Response
            Try
                Logger.Log("Enter")

                ' Comparing with "" also catches fields that are Nothing, since VB treats Nothing
                ' as equal to "" in string comparisons.
                If xKey = "" Then Throw New Exception("Required: xKey")
                If xVersion = "" Then Throw New Exception("Required: xVersion")
                If xSoftwareName = "" Then Throw New Exception("Required: xSoftwareName")
                If xSoftwareVersion = "" Then Throw New Exception("Required: xSoftwareVersion")

                ' The posted fields are a snapshot of this object's properties taken here. Later
                ' paging changes only this dictionary and never the object's own xBeginDate.
                Dim request As solvodexDictionary = New solvodexDictionary(Me, solvodexDictionary.EnumListTypes.Properties)
                ' Only the posted copy gets the " (IS: ...)" suffix; the xSoftwareVersion property
                ' is left as set.
                request("xSoftwareVersion") = solvodexCore.F("{0} (IS: {1})", request("xSoftwareVersion"), "2.40.2207.2824")

                Dim response As Response
                Dim table As DataTable = Nothing
                Dim ctr As Int32 = 0
                While True
                    ' ctr is checked before it is incremented, so there are four attempts in all.
                    ' Each retry waits 500 ms, and the fifth pass through the loop throws.
                    If ctr > 3 Then Throw New Exception("Operation Timed Out (3A)")

                    If ctr > 0 Then Threading.Thread.Sleep(500)
                    ctr += 1

                    Logger.Log("Start Report " & ctr)

                    Try
                        ' A TimeoutException from this post, or from any paging post below, is
                        ' caught at the foot of the loop and starts a new attempt. Any other
                        ' exception is rethrown to the outer handler.
                        response = New Response(xWeb.Post(request, UrlReport(host), timeout, Nothing, True, "", False))
                        Logger.Log(response.FormattedResponse())

                        Logger.Log("xMaxTransactions: " & xMaxTransactions)
                        Logger.Log("xRecordsReturned: " & response.xRecordsReturned)
                        Logger.Log("xReportingMaxTransactions: " & response.xReportingMaxTransactions)

                        If xMaxTransactions <> 0 Then
                            If table Is Nothing Then
                                ' xReportData_DataTable gives an empty table when there is no
                                ' report data, so table is never Nothing after this point.
                                table = response.xReportData_DataTable
                            Else
                                table.Merge(response.xReportData_DataTable)
                            End If
                            ' Asks for another page only while the last reply was full (records
                            ' returned equals the server's per-reply maximum) and the cap is not
                            ' yet reached. Example: cap 250 with pages of 100 gives 100, then 200,
                            ' then 300 rows, and the loop stops there.
                            While response.xRecordsReturned > 0 AndAlso response.xRecordsReturned = response.xReportingMaxTransactions AndAlso table.Rows.Count < xMaxTransactions
                                ' The next page starts one second after the last row's
                                ' xEnteredDate. This assumes rows arrive ordered by that column
                                ' and that none share the boundary second.
                                request("xBeginDate") = solvodexCore.NzDate(table.Rows(table.Rows.Count - 1)("xEnteredDate"), Nothing).AddSeconds(1).ToString("yyyy-MM-dd HH:mm:ss")

                                response = New Response(xWeb.Post(request, UrlReport(host), timeout, Nothing, True, "", False))
                                Logger.Log(response.FormattedResponse())
                                table.Merge(response.xReportData_DataTable)
                            End While

                            If table.Rows.Count > xMaxTransactions Then
                                ' Walks backward so RemoveAt does not shift rows still to be
                                ' checked. In the example above, rows 299 down to 250 are removed,
                                ' which leaves 250.
                                For index = table.Rows.Count - 1 To 0 Step -1
                                    If index > xMaxTransactions - 1 Then table.Rows.RemoveAt(index)
                                Next
                            End If

                            'Probably shouldn't do this. Users might check data dimensions
                            response.xRecordsReturned = table.Rows.Count
                            ' The merged rows replace the reply's report data, so the caller sees
                            ' one combined result. xReportingMaxTransactions is overwritten with
                            ' the caller's cap.
                            response.xReportData = solvodexExtensions.ToJSON(table)
                            response.xReportingMaxTransactions = xMaxTransactions
                        End If

                        Exit While
                    Catch ex As TimeoutException
                        Logger.LogException_LogOnly(ex, "")
                    Catch ex As Exception
                        Throw Logger.LogException_LogOnly(ex, "")
                    End Try
                End While
                Logger.Log("End Report")
                Logger.Log(response.FormattedResponse())
                Return response
            Catch ex As Exception
                ' Validation failures, retry exhaustion and rethrown errors all end up here and
                ' are returned as a Response built by ExceptionResponse, not thrown.
                Logger.LogException_LogOnly(ex, "")
                Dim response = New Response(ExceptionResponse(ex))
                Logger.Log(response.FormattedResponse())
                Return response
            Finally
                Logger.Log("Exit")
            End Try
        End Function


        Public Function QuickReportAPLProducts_XML() As String
            Try
                Logger.Log("Enter")
                Dim result = QuickReportAPL_JSON("products")
                ' The doubled braces escape the format, giving the text {"Products": as a prefix.
                Dim startAt = solvodexCore.F("{{""{0}"":", "Products")
                ' If the downloaded JSON does not already start with that prefix (compared in
                ' lower case), it is wrapped under a Products key. Example: a bare [..] array
                ' becomes {"Products":[..]}, which gives the XML document a named root.
                If Not result.ToLower.StartsWith(startAt.ToLower) Then result = startAt & result & "}"
                Return result.JsonToXDocument("Products").ToString
            Catch ex As Exception
                Throw Logger.LogException_LogOnly(ex, "")
            Finally
                Logger.Log("Exit")
            End Try
        End Function

        ''' <summary>
        ''' Converts the downloaded JSON straight to a DataTable and then to CSV. The three ToCsv
        ''' arguments are the same ones used by Response.xReportData_CSV.
        ''' </summary>
        Public Function QuickReportAPLProducts_CSV() As String
            Try
                Logger.Log("Enter")
                Return QuickReportAPL_JSON("products").JsonToDataTable(Nothing, Nothing).ToCsv(True, False, """")
            Catch ex As Exception
                Throw Logger.LogException_LogOnly(ex, "")
            Finally
                Logger.Log("Exit")
            End Try
        End Function

        Public Function QuickReportAPLProducts_JSON() As String
            Try
                Logger.Log("Enter")
                'Returns just the Json - no mods
                Return QuickReportAPL_JSON("products")
            Catch ex As Exception
                Throw Logger.LogException_LogOnly(ex, "")
            Finally
                Logger.Log("Exit")
            End Try
        End Function

        Public Function QuickReportAPLCategories_XML() As String
            Try
                Logger.Log("Enter")
                Dim result = QuickReportAPL_JSON("categories")
                ' Same wrapping as the products XML method, with the key "Categories".
                Dim startAt = solvodexCore.F("{{""{0}"":", "Categories")
                If Not result.ToLower.StartsWith(startAt.ToLower) Then result = startAt & result & "}"
                Return result.JsonToXDocument("Categories").ToString
            Catch ex As Exception
                Throw Logger.LogException_LogOnly(ex, "")
            Finally
                Logger.Log("Exit")
            End Try
        End Function

        Public Function QuickReportAPLCategories_CSV() As String
            Try
                Logger.Log("Enter")
                Return QuickReportAPL_JSON("categories").JsonToDataTable(Nothing, Nothing).ToCsv(True, False, """")
            Catch ex As Exception
                Throw Logger.LogException_LogOnly(ex, "")
            Finally
                Logger.Log("Exit")
            End Try
        End Function

        Public Function QuickReportAPLCategories_JSON() As String
            Try
                Logger.Log("Enter")
                'Returns just the Json - no mods
                Return QuickReportAPL_JSON("categories")
            Catch ex As Exception
                Throw Logger.LogException_LogOnly(ex, "")
            Finally
                Logger.Log("Exit")
            End Try
        End Function

        ''' <summary>
        ''' Overwrites xCommand on this object, so a later Process call on the same instance still
        ''' sends "report:ebtwapl".
        ''' </summary>
        Private Function QuickReportAPL_JSON(ByVal type As String) As String
            Try
                Logger.Log("Enter")
                xCommand = "report:ebtwapl"
                ' Process reports failures through the Response rather than throwing, which is why
                ' xError is checked here and raised as an exception.
                Dim response = Me.Process("", 45000)
                If response.xError <> "" Then
                    Throw New Exception_Info(response.FormattedResponse)
                End If
                If response.xRecordsReturned = 0 Then
                    Throw New Exception_Info(String.Format("Unable to obtain {0} (No Records)", type.ToLower))
                End If
                ' Maps the reply's Type column to its URL column. An empty or missing lookup
                ' result for the requested type is raised as an error.
                Dim dictionary = New solvodexDictionary(response.xReportData_DataTable, "Type", "URL")
                Dim url = dictionary.TryGetValue(type)
                If url = "" Then
                    Throw New Exception_Info(String.Format("Unable to obtain {0} (URL)", type.ToLower))
                End If
                ' Downloads the document that the URL points to, with its own 60-second timeout,
                ' separate from the 45-second report post.
                Return xWeb.DownloadString(url, "", 60000, "", "", "", False)
            Catch ex As Exception
                Throw Logger.LogException_LogOnly(ex, "")
            Finally
                Logger.Log("Exit")
            End Try
        End Function

    End Class

    ''' <summary>
    ''' Holds one gateway reply. The constructor fills its properties from a reply dictionary, and
    ''' the xReportData_ properties re-parse xReportData on every read.
    ''' </summary>
    Public Class Response
        Implements IymwDictionary

        'Standard Response (not client specific)
        Public Property ListType As solvodexDictionary.EnumListTypes = solvodexDictionary.EnumListTypes.Properties Implements IymwDictionary.ListType
        '
        ' Metadata containing additional parameters returned from the website through the xAdditionalParameter tag
        Public Property AdditionalParameters As solvodexDictionary = New solvodexDictionary Implements IymwDictionary_Core.AdditionalParameters
        '
        Public Property xResult As String
        Public Property xStatus As String
        Public Property xError As String
        Public Property xRefNum As String
        Public Property xReportData As String = ""
        Public Property xReportingMaxTransactions As Int32
        Public Property xRecordsReturned As Int32
        Public Property xReceipt As String
        Public Property xAdditionalData As String


        Public Sub New()
        End Sub

        Public Sub New(ByVal response As solvodexDictionary)
            ' ToClass copies matching keys from the reply dictionary onto this instance's
            ' properties. AdditionalParameters is passed in as well.
            response.ToClass(Of Response)(Me, AdditionalParameters, solvodexDictionary.EnumListTypes.Properties)
        End Sub

        Public Function FormattedResponse() As String
            ' Builds the text as status, then the error part from IIfNotNull, then the reference
            ' number in parentheses.
            Return solvodexCore.F("{0}{1} ({2})", xStatus, solvodexCore.IIfNotNull(": ", xError, ""), xRefNum)
        End Function

        Public Function Approved() As Boolean
            ' Under Option Compare Text this also matches "approved" or "SUCCESS".
            Return xStatus = "Approved" Or xStatus = "Success"
        End Function


        <xNonSerialized()> Public ReadOnly Property xReportData_DataTable() As DataTable
            Get
                ' A blank xReportData gives an empty DataTable instead of a parse attempt. Process
                ' relies on this when it merges pages.
                If xReportData = "" Then Return New DataTable
                Return xReportData.JsonToDataTable(Nothing, Nothing)
            End Get
        End Property

        <xNonSerialized()> Public ReadOnly Property xReportData_DataView() As DataView
            Get
                Return New DataView(xReportData_DataTable)
            End Get
        End Property

        <xNonSerialized()> Public ReadOnly Property xReportData_JSON() As String
            Get
                ' Passes the report JSON through JsonFix with "Rows" and "Table". Both XML views
                ' are built from this result, not from the raw xReportData.
                Return xReportData.JsonFix("Rows", "Table")
            End Get
        End Property

        <xNonSerialized()> Public ReadOnly Property xReportData_XDocument() As XDocument
            Get
                Return xReportData_JSON.JsonToXDocument("")
            End Get
        End Property

        <xNonSerialized()> Public ReadOnly Property xReportData_XML() As String
            Get
                Return xReportData_JSON.JsonToXDocument("").ToString
            End Get
        End Property

        <xNonSerialized()> Public ReadOnly Property xReportData_CSV() As String
            Get
                Return xReportData_DataTable.ToCsv(True, False, """")
            End Get
        End Property

        ''' <summary>
        ''' Exposes property names as strings taken from expression trees, so each value follows a
        ''' rename of its property. For example, N.xStatus holds "xStatus".
        ''' </summary>
        Public NotInheritable Class N

            ''' <summary>
            ''' The lambda is converted to an expression tree and its body's member is read. Each
            ''' line below repeats this with the matching property and type.
            ''' </summary>
            Public Shared ReadOnly AdditionalParameters As String = DirectCast(CType(Function(x As Response) x.AdditionalParameters, Expression(Of Func(Of Response, solvodexDictionary))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly xResult As String = DirectCast(CType(Function(x As Response) x.xResult, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly xStatus As String = DirectCast(CType(Function(x As Response) x.xStatus, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly xError As String = DirectCast(CType(Function(x As Response) x.xError, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly xRefNum As String = DirectCast(CType(Function(x As Response) x.xRefNum, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly xReportData As String = DirectCast(CType(Function(x As Response) x.xReportData, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly xReportingMaxTransactions As String = DirectCast(CType(Function(x As Response) x.xReportingMaxTransactions, Expression(Of Func(Of Response, Integer))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly xRecordsReturned As String = DirectCast(CType(Function(x As Response) x.xRecordsReturned, Expression(Of Func(Of Response, Integer))).Body, MemberExpression).Member.Name
            Public Shared ReadOnly xReceipt As String = DirectCast(CType(Function(x As Response) x.xReceipt, Expression(Of Func(Of Response, String))).Body, MemberExpression).Member.Name

        End Class

    End Class

End Namespace
