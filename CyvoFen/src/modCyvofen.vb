Imports System.Xml
Imports System.Configuration
Imports System.Web
Imports System.Web.Caching
Imports System.Text
Imports System.Data
Imports System.Data.SqlClient

Partial Public Module modCyvoFen
    ''' <summary>
    ''' Constant names that RightCodeFromConstant can match against the Constant attribute of
    ''' Rights/Right nodes in the global config. The config then supplies the right's Code, so the
    ''' database code can change without touching these values.
    ''' </summary>
    Public Const RIGHTS_REVIEW_SALES_UNIT As String = "REVIEW_SALES_UNIT"
    Public Const RIGHTS_REVIEW_SALES_DISTRICT As String = "REVIEW_SALES_DISTRICT"
    Public Const RIGHTS_REVIEW_SALES_REGION As String = "REVIEW_SALES_REGION"
    Public Const RIGHTS_REVIEW_SALES_NATIONAL As String = "REVIEW_SALES_NATIONAL"
    Public Const RIGHTS_REVIEW_ALERTS_UNIT As String = "REVIEW_ALERTS_UNIT"

    ''' <summary>
    ''' Constant names that OrgTypeCodeFromConstant matches against the Constant attribute of
    ''' OrgTypes/OrgType nodes in the global config to get the org type's Code.
    ''' </summary>
    Public Const ORGTYPE_OPERATIONAL_UNIT As String = "OPERATIONAL_UNIT"
    Public Const ORGTYPE_OPERATIONAL_DISTRICT As String = "OPERATIONAL_DISTRICT"
    Public Const ORGTYPE_OPERATIONAL_REGIONAL As String = "OPERATIONAL_REGIONAL"
    Public Const ORGTYPE_OPERATIONAL_NATIONAL As String = "OPERATIONAL_NATIONAL"

    ''' <summary>
    ''' Module-level, so one loaded configuration document is shared by every request in the
    ''' application until GlobalConfig is called with Refresh.
    ''' </summary>
    Private _globalConfig As XMLDocumentEx
    ''' <summary>
    ''' Module-level cache for TrendDates, shared by all requests. It is replaced only when
    ''' TrendDates is called with ForceRefresh, never by time.
    ''' </summary>
    Private _trendDates As DataSet

    ''' <summary>
    ''' Removes every web cache entry whose key starts with "query:" in any letter case, which
    ''' covers the "Query:" keys built by the data getters below. Other cache entries are left
    ''' alone. Any exception, for example when there is no current HttpContext, is absorbed and the
    ''' method simply returns.
    ''' </summary>
    Public Sub ClearQueryCache()
        Try
            With HttpContext.Current
                Dim c, key As String
                Dim webCache As System.Web.Caching.Cache = .Cache
                Dim keys As Collection = New Collection
                Dim ck As DictionaryEntry
                Dim enm As IDictionaryEnumerator = webCache.GetEnumerator
                ' Matching keys are gathered into a separate collection first and removed in a
                ' second pass, so the cache is not changed while its enumerator is still walking
                ' it.
                Do While enm.MoveNext
                    ck = CType(enm.Current, DictionaryEntry)
                    ' The key is lower-cased before the prefix test because the getters build keys
                    ' as "Query:" with a capital Q.
                    c = LCase(ck.Key)
                    If c <> "" Then
                        If c.StartsWith("query:") Then keys.Add(ck.Key)
                    End If
                Loop
                For Each key In keys
                    webCache.Remove(key)
                Next
            End With
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Stores an item in the ASP.NET cache with an absolute expiry of CacheSeconds from now and no
    ''' sliding expiry. For example, CacheSeconds = 300 drops the item five minutes after insertion
    ''' no matter how often it is read. Insert replaces any existing entry with the same key, so a
    ''' forced refresh overwrites the stale copy.
    ''' </summary>
    Public Sub CacheItem(ByVal CacheKey As String, ByVal Item As Object)
        With HttpContext.Current
            Dim webCache As Caching.Cache = .Cache
            Dim absoluteExpiration As DateTime
            Dim sCacheSeconds As Integer = IntSetting("CacheSeconds")
            ' A CacheSeconds of zero or less turns caching off entirely; the getters then query
            ' the database on every call.
            If sCacheSeconds <= 0 Then
                'do not cache
            Else
                absoluteExpiration = System.DateTime.Now.AddSeconds(sCacheSeconds)
                webCache.Insert(CacheKey, Item, Nothing, absoluteExpiration, System.Web.Caching.Cache.NoSlidingExpiration)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Lazily loads the Weeks and Periods date tables into one DataSet on first use and keeps it in
    ''' _trendDates for the life of the process. Later calls return the same object unless
    ''' ForceRefresh is True, which builds a new DataSet and replaces the shared one.
    ''' </summary>
    Public ReadOnly Property TrendDates(Optional ByVal ForceRefresh As Boolean = False) As DataSet
        Get
            If IsNothing(_trendDates) = False And ForceRefresh = False Then
                Return _trendDates
            End If
            Dim resultSet As New DataSet
            Dim cs As String = NetSetting("CyvoFenConnectionString")
            Dim con As New SqlConnection(cs)
            ' Both tables are loaded through the same connection object into the same DataSet,
            ' under the names Weeks and Periods that callers read back.
            AddTable(resultSet, "Weeks", "select * from viewTrendDateWeeks", con)
            AddTable(resultSet, "Periods", "select * from viewTrendDatePeriods", con)
            _trendDates = resultSet
            Return _trendDates
        End Get
    End Property

    '================================
    ' GetInventoryItems
    '--------------------------------
    ' Gets a distinct list of inv. items from the database.
    ' The query is cached to speed the initial load.
    '--------------------------------
    Public ReadOnly Property GetInventoryItems(ByVal bForceRefresh As Boolean) As DataTable
        Get
            Dim sSQL As String
            Dim webCache As Cache
            Dim sCacheKey As String
            Dim table As DataTable

            ' The SQL text has no parameters, so every caller shares a single cache entry for the
            ' inventory list.
            sSQL = "select distinct(INV_NUMBER) from tblFCOSTN order by INV_NUMBER"
            ' The cache key is "Query:" plus the hash of the SQL text. Identical SQL therefore
            ' maps to the same entry, and the prefix lets ClearQueryCache find and remove it.
            sCacheKey = "Query:" & sSQL.GetHashCode
            With HttpContext.Current
                webCache = .Cache
                ' A forced refresh skips the lookup but still re-caches the new table afterwards,
                ' replacing the old entry.
                If bForceRefresh = False And IsNothing(webCache(sCacheKey)) = False Then
                    Trace("Using cached dataset for inventory items", , TraceLevel.High)
                    Return CType(webCache(sCacheKey), DataTable)
                End If
            End With
            Dim con As New SqlConnection(NetSetting("CyvoFenConnectionString"))
            ' Passing Nothing for the DataSet and using the return value gives a standalone table
            ' rather than one added to a set.
            table = AddTable(Nothing, "InventoryItems", sSQL, con)
            Try
                Trace("Caching table of inventory items", , TraceLevel.High)
                ' A failure while caching is ignored so the caller still gets the freshly queried
                ' table.
                CacheItem(sCacheKey, table)
            Catch ex As Exception

            End Try
            Return table
        End Get
    End Property

    '================================
    ' GetMessageData2
    '--------------------------------
    ' Gets the messages and message responses of the current user.
    ' The query is cached.
    '--------------------------------
    Public ReadOnly Property GetMessageData2(Optional ByVal bForceRefresh As Boolean = False) As DataSet
        Get
            Dim webCache As Cache
            Dim sCacheKey As String
            Dim sSQL As String
            Dim resultSet As DataSet
            Dim table As DataTable
            Dim respType As String
            Dim dir As Integer
            Dim units As Collection = New Collection

            ' The current user's ID is part of the SQL text and therefore of its hash, so each
            ' user gets a separate cached copy of their messages.
            sSQL = "exec GetMessagesForUser @UserID=" & CurrentUserID
            sCacheKey = "Query:" & sSQL.GetHashCode
            With HttpContext.Current
                webCache = .Cache
                If bForceRefresh = False And IsNothing(webCache(sCacheKey)) = False Then
                    Trace("Using cached dataset for message data", , TraceLevel.High)
                    Return CType(webCache(sCacheKey), DataSet)
                End If
            End With

            Trace("Querying database for message data..." & sSQL, , TraceLevel.High)

            ' The ID is read once here so the Direction test below compares every row against the
            ' same value.
            Dim userid As Integer = CurrentUserID
            resultSet = New DataSet
            ' Messages come from the database named by the ConnectionString setting, not the
            ' CyvoFen one used by the reporting getters.
            Dim con As New SqlConnection(NetSetting("ConnectionString"))
            AddTable(resultSet, "Messages", sSQL, con)
            ' Responses are kept when the user is either the poster or the responder, and only
            ' while ShowTillDate has not passed on the database server's clock.
            AddTable(resultSet, "MessageResponses", "select * from MessageResponsesView where (PosterUserID=" & CurrentUserID & " or ResponderUserID=" & CurrentUserID & ") and ShowTillDate >= GETDATE()", con)

            'Decorate the Messages table with columns that we need in order to 
            'properly display (link) the response (acknowledgement)

            table = resultSet.Tables("Messages")
            ' These three columns are added only when data is freshly loaded. Cached DataSets
            ' already carry them, so the decoration must not be repeated on a cached object or the
            ' column adds would fail as duplicates.
            table.Columns.Add(New DataColumn("ResponseType", GetType(String)))
            table.Columns.Add(New DataColumn("Direction", dir.GetType))
            table.Columns.Add(New DataColumn("ShortDate", GetType(String)))

            For Each row As DataRow In table.Rows
                respType = ""
                ' An acknowledgement requirement takes precedence: a message with both
                ' IsAckRequired and IsReplyAllowed set shows "Got it". A message with neither flag
                ' gets an empty ResponseType, meaning no response link.
                If CBool(row("IsAckRequired")) = True Then
                    respType = "Got it"
                ElseIf CBool(row("IsReplyAllowed")) = True Then
                    respType = "Respond"
                End If
                row("ResponseType") = respType
                ' Direction is 1 for messages the current user posted and 0 for messages posted by
                ' others.
                If row("PosterUserID") = userid Then
                    row("Direction") = 1
                Else
                    row("Direction") = 0
                End If
                Try
                    ' ShortDate is month/day without a year or zero padding, so a post in month 3
                    ' on day 5 shows "3/5". A null or unparsable DatePosted throws inside the Try
                    ' and leaves ShortDate empty for that row.
                    row("ShortDate") = CStr(DatePart(DateInterval.Month, CDate(row("DatePosted")))) & "/" & CStr(DatePart(DateInterval.Day, CDate(row("DatePosted"))))
                Catch
                End Try
            Next

            Try
                Trace("Caching dataset", , TraceLevel.High)
                ' The whole DataSet is cached after decoration, so cache hits return rows that
                ' already have ResponseType, Direction and ShortDate.
                CacheItem(sCacheKey, resultSet)
            Catch ex As Exception

            End Try
            Return resultSet
        End Get
    End Property

    ''' <summary>
    ''' Builds the hot list report for a date range and set of units. An optional filter restricts
    ''' it by major category names and/or inventory numbers, each a semicolon-separated list. The
    ''' result holds the query rows with calculated cost, profit and share columns, plus a one-row
    ''' HotList_Totals table. It is cached under the final SQL text.
    ''' </summary>
    Public ReadOnly Property GetHotListData(ByVal StartDate As Date, ByVal EndDate As Date, ByVal Units As Collection, ByVal MajorCategoriesFilter As String, ByVal InventoryItemsFilter As String, Optional ByVal bForceRefresh As Boolean = False) As DataSet
        Get
            ' Units are turned into a single-quoted, comma-separated list for the template's IN
            ' clause.
            Dim unitlist As String = MakeUnitList(Units, True)
            Dim webCache As Cache
            Dim sCacheKey As String
            Dim sSQL As String
            Dim resultSet As DataSet
            Dim table As DataTable

            Dim args As New Collection
            args.Add(New NamedValue("STARTDATE", FormatDateTime(StartDate, DateFormat.ShortDate)))
            args.Add(New NamedValue("ENDDATE", FormatDateTime(EndDate, DateFormat.ShortDate)))
            args.Add(New NamedValue("UNITLIST", unitlist))
            ' The query text comes from the stored "HotList" template. CustomizeQuery replaces the
            ' {#STARTDATE#}, {#ENDDATE#} and {#UNITLIST#} placeholders with the values collected
            ' above.
            sSQL = LoadQuery("HotList")
            sSQL = CustomizeQuery(sSQL, args)

            Dim iFilter As String = ""

            ' The category and item conditions are joined with OR, so a row matches if it is in
            ' any listed category or is any listed item. With categories "Drinks;Snacks" and no
            ' items, the clause becomes (MAJNAME in ('Drinks','Snacks')).
            If MajorCategoriesFilter <> "" Or InventoryItemsFilter <> "" Then
                If Not MajorCategoriesFilter = "" Then
                    iFilter = iFilter & "MAJNAME in (" & GetQuotedDelimitedItems(MajorCategoriesFilter, ";") & ")"
                End If
                If Not InventoryItemsFilter = "" Then
                    If iFilter <> "" Then iFilter = iFilter & " OR "
                    iFilter = iFilter & "INV_NUMBER in (" & GetQuotedDelimitedItems(InventoryItemsFilter, ";") & ")"
                End If
                If iFilter <> "" Then iFilter = "(" & iFilter & ")"
            End If

            ' The {#ITEMFILTER#} placeholder is always consumed. With no filter it is replaced by
            ' nothing; otherwise it is replaced by "AND " plus the parenthesised condition, so the
            ' template must place it where an extra AND condition is valid.
            If iFilter = "" Then
                sSQL = Replace(sSQL, "{#ITEMFILTER#}", "")
            Else
                sSQL = Replace(sSQL, "{#ITEMFILTER#}", "AND " & iFilter)
            End If

            ' The key is taken after the filter is substituted, so each date range, unit list and
            ' filter combination is cached separately.
            sCacheKey = "Query:" & sSQL.GetHashCode
            With HttpContext.Current
                webCache = .Cache
                If bForceRefresh = False And IsNothing(webCache(sCacheKey)) = False Then
                    Trace("Using cached dataset (hotlist)", , TraceLevel.High)
                    Return CType(webCache(sCacheKey), DataSet)
                End If
            End With

            Trace("Querying database for hotlist (hotlist)...", , TraceLevel.High)

            resultSet = New DataSet
            Dim con As New SqlConnection(CyvoFenConnectionString)
            AddTable(resultSet, "HotList", sSQL.ToString, con)
            Trace("Database query complete - updating dataset (hotlist)...", , TraceLevel.High)

            'Decorate the HotList table with calculated columns
            table = resultSet.Tables("HotList")

            ' The calculated columns are added before the totals table is built so that the totals
            ' table mirrors them too.
            table.Columns.Add(New DataColumn("Abbr", GetType(String)))
            Dim cost As Double
            table.Columns.Add(New DataColumn("CostPct", cost.GetType))
            table.Columns.Add(New DataColumn("Profit", cost.GetType))
            table.Columns.Add(New DataColumn("ProfitPct", cost.GetType))
            table.Columns.Add(New DataColumn("OfNetPct", cost.GetType))
            table.Columns.Add(New DataColumn("AvgPrice", cost.GetType))

            ' The totals table copies every column name and type of HotList, including the
            ' calculated ones, and holds a single summary row.
            Dim totaltable As New DataTable("HotList_Totals")
            resultSet.Tables.Add(totaltable)

            For Each col As DataColumn In table.Columns
                Dim newcol As New DataColumn(col.ColumnName, col.DataType)
                totaltable.Columns.Add(newcol)
            Next

            Dim totalrow As DataRow
            totalrow = totaltable.NewRow()
            ' Each column is first set to 0 and then to "", and any assignment the column type
            ' rejects is ignored. Numeric columns end at 0 because "" fails. String columns end at
            ' "" because both succeed and the second wins. Columns accepting neither keep DBNull.
            For Each col As DataColumn In totaltable.Columns
                Try
                    totalrow(col.ColumnName) = 0
                Catch ex As Exception
                End Try
                Try
                    totalrow(col.ColumnName) = ""
                Catch ex As Exception
                End Try
            Next

            totaltable.Rows.Add(totalrow)


            For Each row As DataRow In table.Rows
                ' Abbr is a plain copy of Descr as text.
                row("Abbr") = DBStr(row("Descr"))
                ' CostPct is ExtCost as a percent of NetSales, forced to 0 when either is
                ' negligible so there is no division by a near-zero value. For example, ExtCost 30
                ' and NetSales 120 give 25.
                If IsNegligible(DBDbl(row("ExtCost"))) Or IsNegligible(DBDbl(row("NetSales"))) Then
                    row("CostPct") = 0.0#
                Else
                    row("CostPct") = DBDbl(row("ExtCost")) / DBDbl(row("NetSales")) * 100.0#
                End If
                ' Profit is NetSales minus ExtCost. With the figures above, profit is 90 and
                ' ProfitPct is 75.
                row("Profit") = DBDbl(row("NetSales")) - DBDbl(row("ExtCost"))
                If IsNegligible(DBDbl(row("Profit"))) Or IsNegligible(DBDbl(row("NetSales"))) Then
                    row("ProfitPct") = 0.0#
                Else
                    row("ProfitPct") = 100.0# * DBDbl(row("Profit")) / DBDbl(row("NetSales"))
                End If
                ' The totals accumulate the raw row values through late-bound addition, so
                ' NumSold, ExtCost and NetSales must come back from the query as numeric columns.
                totalrow("NumSold") = totalrow("NumSold") + row("NumSold")
                totalrow("ExtCost") = totalrow("ExtCost") + row("ExtCost")
                totalrow("NetSales") = totalrow("NetSales") + row("NetSales")
                totalrow("Profit") = totalrow("Profit") + row("Profit")
                totalrow("Cost") = totalrow("Cost") + 0
            Next
            ' The total percentages are computed from the summed amounts, not averaged from row
            ' percentages. Rows of 30/120 and 10/80 give 40/200 = 20%, whereas averaging 25% and
            ' 12.5% would give 18.75%.
            If IsNegligible(DBDbl(totalrow("ExtCost"))) Or IsNegligible(DBDbl(totalrow("NetSales"))) Then
                totalrow("CostPct") = 0.0#
            Else
                totalrow("CostPct") = DBDbl(totalrow("ExtCost")) / DBDbl(totalrow("NetSales")) * 100.0#
            End If
            If IsNegligible(DBDbl(totalrow("Profit"))) Or IsNegligible(DBDbl(totalrow("NetSales"))) Then
                totalrow("ProfitPct") = 0.0#
            Else
                totalrow("ProfitPct") = 100.0# * DBDbl(totalrow("Profit")) / DBDbl(totalrow("NetSales"))
            End If
            ' OfNetPct needs the grand total of NetSales, so it can only be filled in a second
            ' pass after all rows have been summed.
            Dim totalsales As Double
            totalsales = DBDbl(totalrow("NetSales"))
            For Each row As DataRow In table.Rows
                If IsNegligible(totalsales) Or IsNegligible(DBDbl(row("NetSales"))) Then
                    row("OfNetPct") = 0.0#
                Else
                    ' Each row's share of total net sales. A row with NetSales 120 out of a total
                    ' of 200 gets 60.
                    row("OfNetPct") = DBDbl(row("NetSales")) / DBDbl(totalsales) * 100.0#
                End If
            Next
            ' For the totals row this is the total divided by itself, so it is 100 whenever total
            ' sales are not negligible and 0 otherwise.
            If IsNegligible(totalsales) Or IsNegligible(DBDbl(totalrow("NetSales"))) Then
                totalrow("OfNetPct") = 0.0#
            Else
                totalrow("OfNetPct") = DBDbl(totalrow("NetSales")) / DBDbl(totalsales) * 100.0#
            End If

            Try
                Trace("Caching dataset (hotlist)", , TraceLevel.High)
                ' The cached DataSet includes the calculated columns and the totals table, so
                ' cache hits skip every calculation above.
                CacheItem(sCacheKey, resultSet)
            Catch
            End Try
            Return resultSet
        End Get
    End Property

    ''' <summary>
    ''' Loads the "Alerts" template for the date range and units, runs it, and adds display columns:
    ''' an image tag for the status and formatted target, actual and difference strings. The result
    ''' is cached under the final SQL text in the same way as the hot list.
    ''' </summary>
    Public ReadOnly Property GetAlertsData(ByVal StartDate As Date, ByVal EndDate As Date, ByVal Units As Collection, Optional ByVal bForceRefresh As Boolean = False) As DataSet
        Get
            Dim unitlist As String = MakeUnitList(Units, True)
            Dim webCache As Cache
            Dim sCacheKey As String
            Dim sSQL As String
            Dim resultSet As DataSet
            Dim table As DataTable

            Dim args As New Collection
            args.Add(New NamedValue("STARTDATE", FormatDateTime(StartDate, DateFormat.ShortDate)))
            args.Add(New NamedValue("ENDDATE", FormatDateTime(EndDate, DateFormat.ShortDate)))
            args.Add(New NamedValue("UNITLIST", unitlist))
            sSQL = LoadQuery("Alerts")
            sSQL = CustomizeQuery(sSQL, args)

            Dim sFilter As String = ""

            ' No item filter is applied here, so the key depends only on dates and units.
            sCacheKey = "Query:" & sSQL.GetHashCode
            With HttpContext.Current
                webCache = .Cache
                If bForceRefresh = False And IsNothing(webCache(sCacheKey)) = False Then
                    Trace("Using cached dataset (alerts)", , TraceLevel.High)
                    Return CType(webCache(sCacheKey), DataSet)
                End If
            End With

            Trace("Querying database for alerts...", , TraceLevel.High)

            resultSet = New DataSet
            Dim con As New SqlConnection(CyvoFenConnectionString)
            AddTable(resultSet, "Alerts", sSQL.ToString, con)
            Trace("Database query complete - updating dataset (alerts)...", , TraceLevel.High)

            table = resultSet.Tables("Alerts")
            table.Columns.Add(New DataColumn("StatusLink", GetType(String)))
            table.Columns.Add(New DataColumn("TargetStr", GetType(String)))
            table.Columns.Add(New DataColumn("ActualStr", GetType(String)))
            table.Columns.Add(New DataColumn("DiffStr", GetType(String)))
            For Each row As DataRow In table.Rows
                ' A non-empty Status becomes an img tag pointing at images/alerts/<Status>.gif. An
                ' empty status gives an empty cell rather than a broken image.
                If DBStr(row("Status")) <> "" Then
                    row("StatusLink") = "<img src='images/alerts/" & DBStr(row("Status")) & ".gif'>"
                Else
                    row("StatusLink") = ""
                End If
                ' Each amount goes through DBDbl and CStr before FormatData. FormatData parses it
                ' back to Double only when the row's data type is numeric and a format string is
                ' given; otherwise the plain converted text is shown.
                row("TargetStr") = FormatData(CStr(DBDbl(row("TargetAmt"))), DBStr(row("TargetDataType")), DBStr(row("TargetFormatString")))
                row("ActualStr") = FormatData(CStr(DBDbl(row("ActualAmt"))), DBStr(row("ActualDataType")), DBStr(row("ActualFormatString")))
                row("DiffStr") = FormatData(CStr(DBDbl(row("DiffAmt"))), DBStr(row("DiffDataType")), DBStr(row("DiffFormatString")))
            Next
            Try
                Trace("Caching dataset (alerts)", , TraceLevel.High)
                CacheItem(sCacheKey, resultSet)
            Catch
            End Try
            Return resultSet
        End Get
    End Property

    ''' <summary>
    ''' Returns Data unchanged unless FormatString is non-empty and DataType is "numeric" in any
    ''' letter case. In that case the text is parsed to Double and formatted with the .NET numeric
    ''' format string, so "1234.5" with "N2" becomes 1,234.50 under a culture that uses those
    ''' separators. Any parse or format error leaves the original text.
    ''' </summary>
    Public ReadOnly Property FormatData(ByVal Data As String, ByVal DataType As String, ByVal FormatString As String) As String
        Get
            Dim res As String = String.Empty
            Try
                ' If Data is Nothing, ToString throws, the error is ignored, and the result stays
                ' an empty string.
                res = Data.ToString
            Catch ex As Exception

            End Try
            If FormatString <> "" Then
                Try
                    Dim s As String = LCase(DataType)
                    Select Case s
                        Case "numeric"

                            Dim d As Double = CDbl(Data)
                            res = d.ToString(FormatString)
                    End Select
                Catch ex As Exception
                End Try
            End If
            Return res
        End Get
    End Property

    ''' <summary>
    ''' Runs PortalGetTrendDates for a trend type, a current date and a number of periods before and
    ''' after it. It returns the dates table with Label overwritten for the current and future
    ''' periods.
    ''' </summary>
    Public ReadOnly Property GetTrendDates(ByVal TrendDate As Date, ByVal TrendType As String, ByVal PeriodsPrior As Integer, ByVal PeriodsAfter As Integer) As DataTable
        Get
            Dim table As DataTable
            Dim sql As String
            Dim con As New SqlConnection(CyvoFenConnectionString)

            ' TrendType has its single quotes doubled because it is placed inside a quoted
            ' literal. The date is sent as a short date string, and the two period counts are
            ' inserted as plain integers.
            sql = "exec PortalGetTrendDates @TrendType='" & Replace(TrendType, "'", "''") & "', @TrendDateCurrent='" & FormatDateTime(TrendDate, DateFormat.ShortDate) & "',@TrendLengthPrior=" & PeriodsPrior & ", @TrendLengthFuture=" & PeriodsAfter
            table = AddTable(Nothing, "Dates", sql, con, False)

            Dim n As Integer
            ' Period 0 is labelled "Current" and positive periods get a leading plus, so period 2
            ' becomes "+2". Rows with a negative Period keep whatever Label the procedure
            ' returned.
            For Each row As DataRow In table.Rows
                n = CInt(row("Period"))
                If n = 0 Then
                    row("Label") = "Current"
                End If
                If n > 0 Then
                    row("Label") = "+" & CStr(n)
                End If
            Next
            Return table
        End Get
    End Property

    ''' <summary>
    ''' Builds the data for a trend chart over the periods in DatesTable. The result has three
    ''' tables. XAxis is a copy of the dates. "Column" holds one row per period with one value per
    ''' part, or a single Labor value. "Line" holds one row per period with Budget, Forecast and,
    ''' when it can be found, a 13-period Average comparison line.
    ''' </summary>
    Public ReadOnly Property GetTrendData(ByVal TrendDataType As String, ByVal DataViewName As String, ByVal Parts As String, ByVal DatesTable As DataTable, ByVal Units As Collection, ByVal PeriodType As String, ByVal DateToProc As Date, Optional ByVal bForceRefresh As Boolean = False) As DataSet
        Get

            Dim laborOrderByLaborCenter As Boolean
            Dim laborPercentageSumByLaborCenter As Boolean
            Dim laborPercentageByLaborCenter As Boolean
            Dim unitlist As String = MakeUnitList(Units, True)
            Dim unitlistNQ As String = MakeUnitList(Units, False)
            Dim table, dt, trendTable As DataTable
            Dim sql As String
            Dim vName As String
            Dim viewName As String
            Dim args As New Collection
            Dim dv As DataView
            Dim row, lrow, outRow As DataRow
            Dim drow As DataRowView
            Dim pname, period_sdate, period_edate, period_where As String
            Dim partsTable As DataTable
            Dim resultSet, outputDataSet As DataSet
            Dim partsList As Collection
            Dim dataIdx As Integer
            Dim displaycols As Integer
            Dim html As String
            displaycols = 1

            vName = LCase(DataViewName)

            Dim bLabor As Boolean
            ' Labor trends follow special rules. The "productivity" and "percentage" views take
            ' their values per period from stored procedures instead of summing trend views. Only
            ' "percentage" is broken out by labor center.
            bLabor = LCase(TrendDataType) = "labor"
            If LCase(TrendDataType) = "labor" Then laborOrderByLaborCenter = True
            ' With labor productivity this flag alone is set, giving a single Labor column. With
            ' labor percentage both flags are set, giving one column per part.
            laborPercentageSumByLaborCenter = bLabor And (vName = "productivity" Or vName = "percentage")
            laborPercentageByLaborCenter = bLabor And vName = "percentage"

            resultSet = New DataSet
            outputDataSet = New DataSet
            Dim cs As String = CyvoFenConnectionString
            Dim con As New SqlConnection(cs)
            ' The caller's table is copied because a DataTable can belong to only one DataSet, and
            ' renaming it to XAxis would otherwise change the caller's object.
            dt = DatesTable.Copy
            dt.TableName = "XAxis"
            resultSet.Tables.Add(dt)

            ' The part names come from the view viewTrend plus the Parts name, and each becomes a
            ' column in the output.
            partsTable = AddTable(Nothing, "Parts", "select * from " & QuoteSqlName("viewTrend" & Parts), con)
            partsList = New Collection
            For Each row In partsTable.Rows
                Try
                    ' The part name is also used as the collection key, so a repeated part throws
                    ' on Add, is skipped, and the list stays distinct in first-seen order.
                    partsList.Add(row("Part"), CStr(row("Part")))
                Catch ex As Exception

                End Try
            Next
            sql = ""

            ' The data view name is built from the three names. TrendDataType "Sales",
            ' DataViewName "Amount" and Parts "Category" give [viewTrendSalesAmountByCategory].
            viewName = QuoteSqlName("viewTrend" & TrendDataType & DataViewName & "By" & Parts)
            dv = New DataView(DatesTable)
            dataIdx = 0
            ' Sorting by Period fixes the order of the dates, and every later loop over dv relies
            ' on that same order. Index 0 is always the earliest period, so the D<index> names
            ' line up across the column definitions, the queries and the read-back.
            dv.Sort = "Period"
            dataIdx = 0
            trendTable = New DataTable

            Try

                ' One Double column is made per part and period, named D<period index>_<part>.
                ' With parts A and B and three periods this gives D0_A, D1_A, D2_A, D0_B, D1_B and
                ' D2_B.
                For Each pname In partsList
                    dataIdx = 0
                    For Each drow In dv
                        trendTable.Columns.Add(New DataColumn("D" & dataIdx & "_" & pname, GetType(Double)))
                        dataIdx = dataIdx + 1
                    Next
                Next

                ' All values for all parts are gathered into this single row. Each per-part query
                ' fills only its own columns.
                outRow = trendTable.NewRow

                ' One SELECT is issued per part. It contains one scalar subquery per period, each
                ' summing Data for that part over the inclusive date range and the chosen units.
                For Each pname In partsList
                    sql = "select "
                    dataIdx = 0

                    For Each drow In dv
                        period_sdate = FormatDateTime(CDate(drow("StartDate")), DateFormat.ShortDate)
                        period_edate = FormatDateTime(CDate(drow("EndDate")), DateFormat.ShortDate)
                        period_where = "(SalesDate >= '" & period_sdate & "' And SalesDate <= '" & period_edate & "')"
                        sql = sql & vbCrLf & "D" & dataIdx & "_" & pname & "=(SELECT SUM(Data) from " & viewName & " where Part='" & Replace(pname, "'", "''") & "' AND " & period_where & " AND UNITNUM in (" & unitlist & ")),"
                        dataIdx = dataIdx + 1
                    Next
                    'remove the last ","
                    sql = sql.Substring(0, sql.Length - 1)

                    ' The generated SQL is appended to output.sql.txt in the system temp folder,
                    ' using VB file number 1, before it is run.
                    FileOpen(1, IO.Path.Combine(IO.Path.GetTempPath(), "output.sql.txt"), OpenMode.Append)
                    Print(1, sql & vbCrLf & vbCrLf)
                    FileClose(1)

                    ' Each part's query returns one row whose column names match the trendTable
                    ' columns for that part, so values are copied across by name.
                    table = AddTable(Nothing, "Data", sql, con)
                    lrow = table.Rows(0)
                    For Each column As DataColumn In table.Columns
                        outRow(column.ColumnName) = lrow(column.ColumnName)
                    Next
                Next
                trendTable.Rows.Add(outRow)

            Catch ex As Exception
                ' A failure while building or running the per-part queries sends an alert e-mail
                ' with the last SQL text and is then rethrown to the caller.
                SendAlert("Error retrieving trend data", "Query=" & sql & vbCrLf & "Exception=" & ex.Message)
                Throw ex
            End Try

            ' These two variables are used only for their types, String and Double, when the
            ' result columns are declared.
            Dim lvalue As String = "tmp"
            Dim nvalue As Double = 0.0#
            dt = New DataTable("Column")
            dt.Columns.Add(New DataColumn("Label", lvalue.GetType))
            ' The Column table has a Label column plus one single Labor column for labor
            ' productivity, or otherwise one Double column per part.
            If laborPercentageSumByLaborCenter = True And laborPercentageByLaborCenter = False Then
                dt.Columns.Add(New DataColumn("Labor", nvalue.GetType))
            Else

                For Each pname In partsList
                    dt.Columns.Add(New DataColumn(pname, nvalue.GetType))
                Next
            End If
            ' trendTable holds exactly one row at this point, the one filled by the per-part
            ' queries.
            lrow = trendTable.Rows(0)
            dataIdx = 0
            'Loop through dates
            For Each drow In dv
                ' Rows are added in sorted period order. Period 0 is labelled "Current" and other
                ' periods show their number, for example -1 or 2.
                Dim newrow As DataRow = dt.NewRow
                dt.Rows.Add(newrow)
                Dim Period As Integer = CInt(CStr(drow("Period")))
                If Period = 0 Then newrow("Label") = "Current" Else newrow("Label") = Period

                ' For labor percentage and productivity, each period's value is fetched from a
                ' stored procedure with that period's start and end dates. Percentage calls one
                ' procedure per labor center, passing the part name as the abbreviation.
                ' Productivity makes one call into the Labor column.
                If laborPercentageSumByLaborCenter = True Then
                    Try
                        Dim psdate, pedate As String
                        psdate = FormatDateTime(CDate(drow("StartDate")), DateFormat.ShortDate)
                        pedate = FormatDateTime(CDate(drow("EndDate")), DateFormat.ShortDate)
                        Dim labcols As New Collection
                        Dim partName As String
                        Dim percentSql As String
                        If laborPercentageByLaborCenter = True Then
                            For Each partName In partsList
                                labcols.Add(partName, Nothing, Nothing, Nothing)
                            Next
                        Else
                            labcols.Add("Labor", Nothing, Nothing, Nothing)
                        End If

                        For Each col As String In labcols
                            percentSql = ""

                            If LCase(DataViewName) = "percentage" Then
                                percentSql = "exec GetLaborPercentActualByLaborCenterNum @unitlist='" & unitlistNQ & "',@LaborCenterNum=0,@LaborCenterAbbr='" & col & "', @startdate='" & psdate & "', @enddate='" & pedate & "'"
                            Else
                                percentSql = "exec GetLaborProdActual @unitlist='" & unitlistNQ & "', @startdate='" & psdate & "', @enddate='" & pedate & "'"
                            End If
                            '4/16/2008 REQ#2240
                            'Labor productivity variance on Trends
                            'REQUEST:in the periods when you compare prior year,productivity is no longer
                            'comparing the same week of labor to sales. I.e. for the currently selected period
                            'everybody is comparing labor to sales for that week...but when you select
                            'period the "offset" changes and that type of comparison is off. This is also affecting
                            'the last column. For example, for the current week, August 158.3% and July 156% (3rd column,
                            'since in this case four periods are being shown) are the only comparisons that are accurate,
                            'all of the others are jumbled (only sometimes changhing by a few %).
                            Try
                                Dim tmpTable As DataTable
                                FileOpen(1, IO.Path.Combine(IO.Path.GetTempPath(), "output.sql.txt"), OpenMode.Append)
                                Print(1, percentSql & vbCrLf & vbCrLf)
                                FileClose(1)
                                ' Only the first column of the first returned row is used.
                                ' Percentage values are multiplied by 100, so 0.284 is shown as
                                ' 28.4. A failed call leaves that cell empty without stopping the
                                ' other columns.
                                tmpTable = AddTable(Nothing, "tmp", percentSql, con)
                                Dim r As DataRow
                                r = tmpTable.Rows(0)
                                Dim p As Double
                                p = DBDbl(r(0))
                                If LCase(DataViewName) = "percentage" Then p = p * 100
                                newrow(col) = p
                            Catch ex As Exception
                            End Try
                        Next
                    Catch ex As Exception
                    End Try
                Else
                    ' For other trends each part's value is read back from the D<index>_<part>
                    ' column. dataIdx advances once per period in the same sorted order used when
                    ' the columns were created.
                    For Each pname In partsList
                        newrow(pname) = DBDbl(lrow("D" & dataIdx & "_" & pname))
                    Next
                End If
                dataIdx = dataIdx + 1
            Next
            resultSet.Tables.Add(dt)

            ' Any error from here on is absorbed. The caller then still receives XAxis and Column
            ' but may get no Line table.
            Try
                Try
                    Dim c As Integer
                    ' Negative values in the data columns are clamped to 0. The loop starts at
                    ' column index 1 so the Label column is skipped.
                    For Each newrow As DataRow In dt.Rows
                        For c = 1 To dt.Columns.Count - 1
                            If DBDbl(newrow(c)) < 0 Then newrow(c) = 0
                        Next
                    Next
                Catch ex As Exception
                End Try

                sql = "select "

                ' Budget, Forecast and Average are each read from a view named viewTrend plus the
                ' type, the view name and the comparison name. Each is summed per period without a
                ' part filter, into columns such as D0_Budget and D0_Forecast.
                Dim periods() As String = {"Budget", "Forecast", "Average"}
                Dim pr As String
                Dim ppname As String
                Dim ppsdate, ppedate As String

                dataIdx = 0

                For Each drow In dv
                    ppsdate = FormatDateTime(CDate(drow("StartDate")), DateFormat.ShortDate)
                    ppedate = FormatDateTime(CDate(drow("EndDate")), DateFormat.ShortDate)
                    period_where = "(SalesDate >= '" & ppsdate & "' And SalesDate <= '" & ppedate & "')"
                    For Each pr In periods
                        ppname = QuoteSqlName("viewTrend" & TrendDataType & DataViewName & pr)
                        sql = sql & vbCrLf & "D" & dataIdx & "_" & pr & "=(SELECT SUM(Data) from " & ppname & " where " & period_where & " AND UNITNUM in (" & unitlist & ")),"
                    Next
                    dataIdx = dataIdx + 1
                Next

                'remove the last ","
                sql = sql.Substring(0, sql.Length - 1)

                FileOpen(1, IO.Path.Combine(IO.Path.GetTempPath(), "output.sql.txt"), OpenMode.Append)
                Print(1, sql & vbCrLf & vbCrLf)
                FileClose(1)

                ' Labor percentage and productivity skip this combined query, because their Budget
                ' and Forecast values come from procedures per period below. trendTable then keeps
                ' the earlier parts row, which that branch never reads.
                If bLabor = True And (vName = "percentage" Or vName = "productivity") Then
                Else
                    trendTable = AddTable(Nothing, "Data", sql, con)
                End If

                ' A separate 13-period average query is chosen from the trend type, the period
                ' type and, for labor, the view name. Sales have day and week variants; labor has
                ' one per view for day and week. A "period" type, or any other combination, gets
                ' no average.
                Dim avgQuery As String = ""
                pr = LCase(PeriodType)
                Dim procDate As String = FormatDateTime(DateToProc, DateFormat.ShortDate)
                Dim bShowAvg As Boolean = False
                Dim avgValue As Double = 0.0
                Dim logEntry As New System.Text.StringBuilder

                logEntry.Append("Retrieving trend data - type is " & TrendDataType & "..." & vbCrLf)

                Trace("Retrieving trend data - type is " & TrendDataType & "...", , TraceLevel.High)
                Select Case LCase(TrendDataType)
                    Case "sales"
                        Select Case pr
                            Case "day"
                                avgQuery = "exec Get13AvgSalesSameDayActual @unitlist='" & unitlistNQ & "',@datetoproc='" & procDate & "'"
                            Case "week"
                                avgQuery = "exec Get13AvgSalesWeeklyActual @unitlist='" & unitlistNQ & "',@datetoproc='" & procDate & "'"
                            Case "period"

                        End Select
                    Case "labor"
                        bLabor = True
                        Select Case pr
                            Case "day"
                                Select Case LCase(DataViewName)
                                    Case "hours"
                                        avgQuery = "exec Get13AvgHoursSameDayActual @unitlist='" & unitlistNQ & "',@datetoproc='" & procDate & "'"
                                    Case "cost"
                                        avgQuery = "exec Get13AvgDollarsSameDayActual @unitlist='" & unitlistNQ & "',@datetoproc='" & procDate & "'"
                                    Case "percentage"
                                        avgQuery = "exec Get13AvgPercentSameDayActual @unitlist='" & unitlistNQ & "',@datetoproc='" & procDate & "'"
                                    Case "productivity"
                                        avgQuery = "exec Get13AvgProdSameDayActual @unitlist='" & unitlistNQ & "',@datetoproc='" & procDate & "'"
                                End Select
                            Case "week"
                                Select Case LCase(DataViewName)
                                    Case "hours"
                                        avgQuery = "exec Get13AvgHoursWeeklyActual @unitlist='" & unitlistNQ & "',@datetoproc='" & procDate & "'"
                                    Case "cost"
                                        avgQuery = "exec Get13AvgDollarsWeeklyActual @unitlist='" & unitlistNQ & "',@datetoproc='" & procDate & "'"
                                    Case "percentage"
                                        avgQuery = "exec Get13AvgPercentWeeklyActual @unitlist='" & unitlistNQ & "',@datetoproc='" & procDate & "'"
                                    Case "productivity"
                                        avgQuery = "exec Get13AvgProdWeeklyActual @unitlist='" & unitlistNQ & "',@datetoproc='" & procDate & "'"
                                End Select
                            Case "period"
                        End Select
                End Select
                ' The average is shown only when a query was chosen and it ran successfully. Any
                ' failure in the block below turns it off.
                bShowAvg = avgQuery <> ""
                Try
                    Trace("Avg query: " & avgQuery, , TraceLevel.High)
                    logEntry.Append("Avg query: " & avgQuery & vbCrLf)
                    ' The average is a single figure taken from the first cell of the result,
                    ' multiplied by 100 for percentage views. The same value is then written into
                    ' every period's row, so it draws as a flat line.
                    partsTable = AddTable(Nothing, "tmp", avgQuery, con)
                    Dim v As Double = DBDbl(partsTable.Rows(0)(0))
                    If LCase(DataViewName) = "percentage" Then v = v * 100
                    avgValue = v
                    Trace("Avg value: " & avgValue, , TraceLevel.High)
                    logEntry.Append("Avg value: " & avgValue & vbCrLf)
                    html = logEntry.ToString
                Catch ex As Exception
                    bShowAvg = False
                End Try

                ' The Line table has Label plus Budget, Forecast and Average Double columns.
                ' Average is removed again later if no average value was found.
                dt = New DataTable("Line")
                dt.Columns.Add(New DataColumn("Label", lvalue.GetType))

                For Each pname In periods
                    dt.Columns.Add(New DataColumn(pname, nvalue.GetType))
                Next

                lrow = trendTable.Rows(0)
                dataIdx = 0
                'Loop through dates
                For Each drow In dv
                    ' Rows follow the same sorted period order and labels as the Column table, so
                    ' both tables line up row for row on the chart.
                    Dim newrow As DataRow = dt.NewRow
                    dt.Rows.Add(newrow)
                    Dim Period As Integer = CInt(CStr(drow("Period")))
                    If Period = 0 Then newrow("Label") = "Current" Else newrow("Label") = Period
                    '4/3/2008 REQ#2240
                    'Labor productivity variance on Trends
                    'Labor productivity trend report
                    'REQUEST:when Prior Yr data is selected, the numbers seem correct but there is an overlapping resolution issue on the y-axis labels
                    'that needs to be fixed, sur Also, in the Prior Year comparison the same period last year productivity is being at least
                    'skewed and at worst incorrectlydisplayed.
                    'You can find the same period last year productivity a couple of options: you could do an ad-hoc query on Labor
                    'percentage (Cost), but that's a resource-intensive query and so we've built a stored procedure to handle the earlier saleslabor/comp
                    'productivity calculation:

                    'SP name: GetLaborProdActual
                    'Arguments:		@unitlist
                    '                                    @startdate
                    '                                     @enddate
                    'Example of how to execute SP from query analyzer:
                    'exec GetLaborProdActual @unitnum='2184', @startdate='1/1/2007', @enddate='12/31/2007'
                    If bLabor = True And (laborPercentageByLaborCenter = True Or laborPercentageSumByLaborCenter = True) Then
                        Dim avgsql As String = ""
                        Dim avgsql2 As String = ""
                        Dim bsdate, bedate As String
                        bsdate = FormatDateTime(CDate(drow("StartDate")), DateFormat.ShortDate)
                        bedate = FormatDateTime(CDate(drow("EndDate")), DateFormat.ShortDate)
                        ' The percentage view calls the labor percent budget and forecast
                        ' procedures; otherwise the productivity ones are called. Both take the
                        ' unquoted unit list and this period's start and end dates.
                        If LCase(DataViewName) = "percentage" Then
                            'if this is for a single "column" in labor
                            avgsql = "exec GetLaborPercentBudget @unitlist='" & unitlistNQ & "', @startdate='" & bsdate & "', @enddate='" & bedate & "'"
                            avgsql2 = "exec GetLaborPercentForecast @unitlist='" & unitlistNQ & "', @startdate='" & bsdate & "', @enddate='" & bedate & "'"
                        Else
                            avgsql = "exec GetLaborProdBudget @unitlist='" & unitlistNQ & "', @startdate='" & bsdate & "', @enddate='" & bedate & "'"
                            avgsql2 = "exec GetLaborProdForecast @unitlist='" & unitlistNQ & "', @startdate='" & bsdate & "', @enddate='" & bedate & "'"
                        End If
                        Try
                            Dim tmpTable As DataTable
                            ' Budget and forecast are fetched in separate Try blocks, so a failure
                            ' in one leaves only that cell empty. Percentage values are again
                            ' multiplied by 100.
                            tmpTable = AddTable(Nothing, "tmp", avgsql, con)
                            Dim r As DataRow
                            r = tmpTable.Rows(0)
                            Dim p As Double
                            p = DBDbl(r(0))
                            If LCase(DataViewName) = "percentage" Then p = p * 100
                            newrow("Budget") = p
                        Catch ex As Exception
                        End Try
                        Try
                            Dim tmpTable As DataTable
                            tmpTable = AddTable(Nothing, "tmp", avgsql2, con)
                            Dim r As DataRow
                            r = tmpTable.Rows(0)
                            Dim p As Double
                            p = DBDbl(r(0))
                            If LCase(DataViewName) = "percentage" Then p = p * 100
                            newrow("Forecast") = p
                        Catch
                        End Try
                    Else
                        ' Other trends copy D<index>_Budget, D<index>_Forecast and
                        ' D<index>_Average from the combined query's single row.
                        For Each pname In periods
                            newrow(pname) = DBDbl(lrow("D" & dataIdx & "_" & pname))
                        Next
                    End If
                    ' The lower-case name still finds the Average column, because DataRow column
                    ' lookup falls back to a case-insensitive match.
                    If bShowAvg Then newrow("average") = avgValue
                    dataIdx = dataIdx + 1
                Next
                ' When no average could be found the whole Average column is dropped, so the chart
                ' shows no empty line.
                If bShowAvg = False Then
                    Try
                        dt.Columns.Remove("average")
                    Catch
                    End Try
                End If
                resultSet.Tables.Add(dt)
            Catch
            End Try

            Return resultSet

        End Get
    End Property

    ''' <summary>
    ''' Turns a delimited list into a comma-separated list of SQL string literals. Each item is
    ''' trimmed, empty items are dropped, and embedded single quotes are doubled. Only the first
    ''' character of Delimiter is used. For example, " A; B's ;;C" with ";" gives 'A','B''s','C',
    ''' and a blank input gives an empty string.
    ''' </summary>
    Private ReadOnly Property GetQuotedDelimitedItems(ByVal ItemListString As String, Optional ByVal Delimiter As String = ",") As String
        Get
            ItemListString = Trim(ItemListString)
            If ItemListString = "" Then Return ""
            Dim tokens As String() = ItemListString.Split(CChar(Delimiter))
            Dim sb As New System.Text.StringBuilder()
            Dim n As Integer = 0
            For Each t As String In tokens
                t = Trim(t)
                If t <> "" Then
                    If n > 0 Then sb.Append(",")
                    sb.Append("'" & Replace(t, "'", "''") & "'")
                    n = n + 1
                End If
            Next
            Return sb.ToString
        End Get
    End Property

    ''' <summary>
    ''' Wraps a name in square brackets for use as a SQL identifier and doubles any closing bracket
    ''' inside it, so a]b becomes [a]]b].
    ''' </summary>
    Private Function QuoteSqlName(ByVal Name As String) As String
        Return "[" & Replace(Name, "]", "]]") & "]"
    End Function

    ''' <summary>
    ''' Holds the most recently built DSRFlash SQL. Being module-level, it is shared across
    ''' requests, and the last caller's query wins.
    ''' </summary>
    Private m_query As String
    Public ReadOnly Property TestQuery() As String
        Get
            Return m_query
        End Get
    End Property

    ''' <summary>
    ''' Builds the DSR flash report: one row per unit, with sales, labor and over/short figures from
    ''' the "DSRFlash" template. Each row gains a drill-down link and percentage-change columns, and
    ''' a one-row DSRFlash_Totals table sums the units. The whole DataSet is cached under the
    ''' customised SQL.
    ''' </summary>
    Public ReadOnly Property GetDSRFlashData(ByVal StartDate As Date, ByVal EndDate As Date, ByVal Units As Collection, ByVal glTitle As String, Optional ByVal bForceRefresh As Boolean = False) As DataSet
        Get
            Dim unitlist As String = MakeUnitList(Units, True)
            Dim webCache As Caching.Cache
            Dim resultSet As DataSet
            Dim table, table2 As DataTable
            Dim sql, sql2 As String
            Dim args As New Collection
            Dim row, totalrow As DataRow

            'add parameters to the query args collectoin
            args.Add(New NamedValue("STARTDATE", FormatDateTime(StartDate, DateFormat.ShortDate)))
            ' GLTITLE joins the date and unit arguments, so the template can also contain a
            ' {#GLTITLE#} placeholder.
            args.Add(New NamedValue("ENDDATE", FormatDateTime(EndDate, DateFormat.ShortDate)))
            args.Add(New NamedValue("UNITLIST", unitlist))
            args.Add(New NamedValue("GLTITLE", glTitle))

            sql = LoadQuery("DSRFlash")
            sql = CustomizeQuery(sql, args)
            ' The query is recorded before the cache check, so TestQuery shows the SQL of the last
            ' call even when that call was served from the cache.
            m_query = sql
            Dim cacheKey As String = "Query:" & sql.GetHashCode
            With HttpContext.Current
                webCache = .Cache
                If bForceRefresh = False And IsNothing(webCache(cacheKey)) = False Then
                    Trace("Using cached dataset (dsrflash)", , TraceLevel.High)
                    Return CType(webCache(cacheKey), DataSet)
                End If
            End With

            Trace("Querying database...(dsrflash) " & sql, , TraceLevel.High)

            resultSet = New DataSet
            Dim con As New SqlConnection(CyvoFenConnectionString)
            ' The subquery finds the lowest WeekSequenceNum for the start date's business date.
            ' The outer query then picks the row of that week flagged WeekEnd = 1, and its
            ' BusinessDate is used in the drill-down link.
            sql2 = "select * from tblInfoFiscal where WeekEnd=1 and WeekSequenceNum=(select min(WeeksequenceNum) from tblInfoFiscal as Fisc2 where BusinessDate='" & FormatDateTime(StartDate, DateFormat.ShortDate) & "')"
            Dim lyStartDate As Date = Nothing
            ' If the fiscal lookup fails or returns no rows, lyStartDate keeps its default Date
            ' value and the report is still built.
            Try
                table2 = AddTable(Nothing, "tmp", sql2, con)
                lyStartDate = CDate(table2.Rows(0)("BusinessDate"))
            Catch ex As Exception

            End Try

            AddTable(resultSet, "DSRFlash", sql.ToString, con)
            Trace("Database query complete - updating dataset (dsrflash)...", , TraceLevel.High)


            table = resultSet.Tables("DSRFlash")
            table.Columns.Add(New DataColumn("UnitLink", GetType(String)))
            Dim sales As Double
            Dim saleslw As Double
            Dim saleswtd As Double
            Dim salesly As Double
            Dim saleslywtd As Double
            Dim salespwtd As Double
            Dim laborsale As Double
            Dim laborsalewtd As Double
            ' The six Double columns hold percentages. SalesChange and SalesChangeLY compare Sales
            ' with last week and last year. SalesChangeLW and SalesChangeLYWTD compare
            ' week-to-date sales with the prior and last-year week-to-date figures. LaborPct and
            ' LaborPctWTD hold labor dollars as a percent of sales.
            table.Columns.Add(New DataColumn("SalesChange", saleslw.GetType))
            table.Columns.Add(New DataColumn("SalesChangeLY", saleslw.GetType))
            table.Columns.Add(New DataColumn("SalesChangeLW", saleslw.GetType))
            table.Columns.Add(New DataColumn("SalesChangeLYWTD", saleslw.GetType))
            table.Columns.Add(New DataColumn("LaborPct", saleslw.GetType))
            table.Columns.Add(New DataColumn("LaborPctWTD", saleslw.GetType))

            Dim totaltable As New DataTable("DSRFlash_Totals")
            resultSet.Tables.Add(totaltable)

            For Each col As DataColumn In table.Columns
                Dim newcol As New DataColumn(col.ColumnName, col.DataType)
                totaltable.Columns.Add(newcol)
            Next

            totalrow = totaltable.NewRow()
            ' The totals row starts as "" for strings and 0 for the listed numeric types. Any
            ' other column type starts as DBNull.
            For Each col As DataColumn In totaltable.Columns
                Select Case col.DataType.ToString.ToLower
                    Case "system.string"
                        totalrow(col.ColumnName) = String.Empty
                    Case "system.double", "system.single", "system.int16", "system.int32", "system.decimal"
                        totalrow(col.ColumnName) = 0
                    Case Else
                        totalrow(col.ColumnName) = DBNull.Value
                End Select
            Next

            totaltable.Rows.Add(totalrow)
            totalrow("Sales") = 0
            totalrow("SalesLW") = 0
            totalrow("SalesWTD") = 0
            totalrow("SalesPWTD") = 0
            totalrow("SalesLW") = 0
            totalrow("SalesLY") = 0
            totalrow("SalesWTD") = 0
            totalrow("SalesPWTD") = 0
            totalrow("CompSales") = 0
            totalrow("CompSalesWTD") = 0
            totalrow("OverShort") = 0
            totalrow("OverShortWTD") = 0
            For Each row In table.Rows
                Dim plink As String
                If IsNothing(lyStartDate) = False Then
                    ' The link calls a client-side salesDetail function with the unit number and
                    ' the fiscal date found above, and the unit number is shown as the link text.
                    plink = "javascript:salesDetail('" & _
                    DBStr(row("UnitNum")) & "','" & FormatDateTime(lyStartDate, DateFormat.GeneralDate) & "')"
                    'configure a DSR drilldown link
                    row("UnitLink") = "<a href=" & Quoted(plink) & ">" & DBStr(row("UnitNum")) & "</a>"
                Else
                    row("UnitLink") = DBStr(row("UnitNum"))
                End If
                sales = DBDbl(row("Sales"))
                saleslw = DBDbl(row("SalesLW"))
                saleswtd = DBDbl(row("SalesWTD"))
                salesly = DBDbl(row("SalesLY"))
                salespwtd = DBDbl(row("SalesPWTD"))
                saleslywtd = DBDbl(row("SalesLYWTD"))
                laborsale = DBDbl(row("LaborDollars"))
                laborsalewtd = DBDbl(row("LaborDollarsWTD"))
                ' Each percentage is set only when its base is not negligible; otherwise the cell
                ' stays null. For example, Sales 110 against SalesLW 100 gives a SalesChange of
                ' 10.
                If Not IsNegligible(saleslw) Then
                    row("SalesChange") = 100.0# * (sales - saleslw) / saleslw
                End If
                If Not IsNegligible(salesly) Then
                    row("SalesChangeLY") = 100.0# * (sales - salesly) / salesly
                End If
                If Not IsNegligible(sales) Then
                    row("LaborPct") = 100.0# * laborsale / sales
                End If
                If Not IsNegligible(salespwtd) Then
                    row("SalesChangeLW") = 100.0# * (saleswtd - salespwtd) / salespwtd
                End If
                If Not IsNegligible(saleslywtd) Then
                    row("SalesChangeLYWTD") = 100.0# * (saleswtd - saleslywtd) / saleslywtd
                End If
                If Not IsNegligible(saleswtd) Then
                    ' "LaborPCTWTD" differs in letter case from the declared LaborPctWTD, and
                    ' DataRow lookup resolves it case-insensitively to the same column.
                    row("LaborPCTWTD") = 100.0# * laborsalewtd / saleswtd
                End If
                ' Totals add each row's values through DBDbl. The summed columns must exist in the
                ' query result, and the totals row must start at a number.
                totalrow("Sales") += DBDbl(row("Sales"))
                totalrow("SalesLW") += DBDbl(row("SalesLW"))
                totalrow("SalesLY") += DBDbl(row("SalesLY"))
                totalrow("SalesWTD") += DBDbl(row("SalesWTD"))
                totalrow("SalesPWTD") += DBDbl(row("SalesPWTD"))
                totalrow("SalesLYWTD") += DBDbl(row("SalesLYWTD"))
                totalrow("LaborDollars") += DBDbl(row("LaborDollars"))
                totalrow("LaborDollarsWTD") += DBDbl(row("LaborDollarsWTD"))
                totalrow("CompSales") += DBDbl(row("CompSales"))
                totalrow("CompSalesWTD") += DBDbl(row("CompSalesWTD"))
                totalrow("OverShort") += DBDbl(row("OverShort"))
                totalrow("OverShortWTD") += DBDbl(row("OverShortWTD"))
            Next
            'add total row
            sales = DBDbl(totalrow("Sales"))
            ' The totals row's percentages are computed from the summed figures, using the same
            ' formulas and negligible-base guards as the rows, rather than averaging the unit
            ' percentages.
            saleslw = DBDbl(totalrow("SalesLW"))
            saleswtd = DBDbl(totalrow("SalesWTD"))
            salesly = DBDbl(totalrow("SalesLY"))
            salespwtd = DBDbl(totalrow("SalesPWTD"))
            saleslywtd = DBDbl(totalrow("SalesLYWTD"))
            laborsale = DBDbl(totalrow("LaborDollars"))
            laborsalewtd = DBDbl(totalrow("LaborDollarsWTD"))
            If Not IsNegligible(saleslw) Then
                totalrow("SalesChange") = (sales - saleslw) / saleslw * 100.0#
            End If
            If Not IsNegligible(salesly) Then
                totalrow("SalesChangeLY") = (sales - salesly) / salesly * 100.0
            End If
            If Not IsNegligible(sales) Then
                totalrow("LaborPct") = laborsale / sales * 100.0#
            End If
            If Not IsNegligible(salespwtd) Then
                totalrow("SalesChangeLW") = (saleswtd - salespwtd) / salespwtd * 100.0
            End If
            If Not IsNegligible(saleslywtd) Then
                totalrow("SalesChangeLYWTD") = (saleswtd - saleslywtd) / saleslywtd * 100.0
            End If
            If Not IsNegligible(saleswtd) Then
                totalrow("LaborPCTWTD") = laborsalewtd / saleswtd * 100.0
            End If
            Try
                Trace("Caching dataset (dsrflash)", , TraceLevel.High)
                CacheItem(cacheKey, resultSet)
            Catch
            End Try
            Return resultSet
        End Get
    End Property


    '=====================================
    ' CyvoFenConnectionString (readonly)
    '-------------------------------------
    ' Returns the connection string for the SQL database.
    'OBSOLETE - use NetSetting("CyvoFenConnectionString")
    '-------------------------------------
    Public ReadOnly Property CyvoFenConnectionString() As String
        Get
            ' Reads the same CyvoFenConnectionString setting that several methods here read
            ' directly.
            Return NetSetting("CyvoFenConnectionString")
        End Get
    End Property

    '=====================================
    ' MakeUnitList (readonly)
    '-------------------------------------
    ' Returns a comma-delimited list of unit numbers
    ' Input is a collection of strings
    Public ReadOnly Property MakeUnitList(ByVal Units As Collection, Optional ByVal Quoted As Boolean = True) As String
        Get
            ' Joins the unit strings with commas and doubles any single quote. Each item is
            ' wrapped in single quotes when Quoted is True. Units "12" and "O'Hare" give
            ' '12','O''Hare' quoted and 12,O''Hare unquoted. An empty collection gives an empty
            ' string, and every item must convert to String.
            Dim out As String = ""
            Dim unit As String
            For Each unit In Units
                If out <> "" Then out = out & ","
                If Quoted = True Then out = out & "'" & Replace(unit, "'", "''") & "'" Else out = out & Replace(unit, "'", "''")
            Next
            Return out
        End Get
    End Property

    '=====================================
    ' CustomizeQuery (readonly)
    '-------------------------------------
    ' Customizes a query template with information in
    ' the arguments collection. This collection is 
    ' simply a list of name-value pairs
    ' (case insensitive)
    '-------------------------------------
    Public ReadOnly Property CustomizeQuery(ByVal Query As String, ByVal Args As Collection) As String
        Get
            ' Each argument's name is upper-cased and its value replaces every {#NAME#}
            ' placeholder. String.Replace is case-sensitive, so the name may be given in any case
            ' but the placeholder in the template must be upper-case. Values go in verbatim, and
            ' placeholders with no matching argument are left in the text.
            Dim out As String = Query
            Dim arg As NamedValue
            For Each arg In Args
                out = out.Replace("{#" & UCase(arg.Name) & "#}", arg.Value)
            Next
            Return out
        End Get
    End Property

    '=====================================
    ' GlobalConfig (readonly)
    '-------------------------------------
    ' Returns an instance of XMLDocumentEx
    ' encapsulating the global configuration
    ' information (in a file under the config dir)
    ' We keep a static instance of the document loaded
    ' to speed access to options
    '-------------------------------------
    Public ReadOnly Property GlobalConfig(Optional ByVal Refresh As Boolean = False) As XMLDocumentEx
        Get
            ' The config is read from config/Cyvofen.config under the application path on first
            ' use or when Refresh is True. A load failure throws, so a successful call always
            ' returns a loaded document. A failed refresh leaves the previously loaded document in
            ' place.
            If Refresh = True Or IsNothing(_globalConfig) = True Then
                Dim doc As New XMLDocumentEx("", "")
                Dim path As String
                With HttpContext.Current
                    path = .Server.MapPath(.Request.ApplicationPath & "/config/Cyvofen.config")
                    If doc.LoadEx(path) = True Then
                        _globalConfig = doc
                    Else
                        Throw New Exception("Cannot load global configuration")
                    End If
                End With
            End If
            Return _globalConfig
        End Get
    End Property

    '=====================================
    ' OrgTypeCodeFromConstant
    '-------------------------------------
    ' Returns the org type code for the supplied
    ' constant (from the global config)
    '-------------------------------------
    Public ReadOnly Property OrgTypeCodeFromConstant(ByVal OrgTypeConstant As String) As String
        Get
            Dim doc As XMLDocumentEx = GlobalConfig()
            If IsNothing(doc) = True Then
                Return ""
            Else
                ' The constant is placed inside a single-quoted XPath literal. The Code value of
                ' the first matching OrgType node is returned, or an empty string when there is no
                ' match.
                Dim nd As XmlNode = doc.GetNode(doc.GetRootNode, "OrgTypes/OrgType[@Constant='" & OrgTypeConstant & "']")
                If IsNothing(nd) = True Then
                    Return ""
                Else
                    Return CStr(doc(nd, "Code"))
                End If
            End If
        End Get
    End Property

    '=====================================
    ' RightCodeFromConstant
    '-------------------------------------
    ' Returns the Right code for the supplied
    ' constant (from the global config)
    '-------------------------------------
    Public ReadOnly Property RightCodeFromConstant(ByVal RightConstant As String) As String
        Get
            Dim doc As XMLDocumentEx = GlobalConfig()
            If IsNothing(doc) = True Then
                Return ""
            Else
                ' Same lookup as OrgTypeCodeFromConstant, but over Rights/Right nodes.
                Dim nd As XmlNode = doc.GetNode(doc.GetRootNode, "Rights/Right[@Constant='" & RightConstant & "']")
                If IsNothing(nd) = True Then
                    Return ""
                Else
                    Return CStr(doc(nd, "Code"))
                End If
            End If
        End Get
    End Property

    '======================================
    ' GetOrgsWithRights (ReadOnly)
    '--------------------------------------
    ' Returns a collection of OrgCodes for Orgs
    ' which have the right specified (by code)
    ' for the org type specified (by code)
    '--------------------------------------
    Public ReadOnly Property GetOrgsWithRights(ByVal OrgTypeCode As String, ByVal RightsCode As String) As Collection
        Get
            ' Filters the current user's rights table to rows matching both codes and returns
            ' their OrgCodes, ordered by OrgCode and then OrgName. The OrgCode is also the
            ' collection key, so an org that appears in several matching rows is added once, and
            ' the first one is kept.
            Dim c As New Collection
            Dim table As DataTable
            Dim view As DataView

            table = CurrentUser.UserRightsTable
            view = New DataView(table)
            ' Both codes are placed inside single-quoted literals in the DataView filter
            ' expression.
            view.RowFilter = "OrgTypeCode='" & OrgTypeCode & "' and RightsCode='" & RightsCode & "'"
            view.Sort = "OrgCode, OrgName"
            Dim r As DataRowView
            For Each r In view
                Try
                    c.Add(r("OrgCode"), CStr(r("OrgCode")))
                Catch ex As Exception

                End Try
            Next
            Return c
        End Get
    End Property

    '======================================
    ' CreateMessage (Public)
    '--------------------------------------
    ' Creates a message with the specified 
    ' properties, and returns its id
    '--------------------------------------
    Public Function CreateMessage(ByVal Subject As String, ByVal Body As String, _
                                  ByVal PostFromDate As DateTime, ByVal PostTillDate As DateTime, _
                                  ByVal IsAckRequired As Boolean, ByVal IsReplyAllowed As Boolean, _
                                  ByVal IsReplyRequired As Boolean) As Integer
        ' Returns the new message's ID from the procedure's return value. Any exception is
        ' absorbed, so a result of 0 is the only sign of failure.
        Dim id As Integer = 0
        Dim proc As New StoredProcEx
        Try
            proc.AddSQLParameter("@UserID", CurrentUserID, ParameterDirection.Input)
            proc.AddSQLParameter("@Subject", Subject, 0, ParameterDirection.Input)
            proc.AddSQLParameter("@Body", Body, 0, ParameterDirection.Input)
            ' The show-from and show-till dates are sent as strings in the current culture's
            ' default date format. Text parameters are added through the overload that takes a
            ' size argument, here 0.
            proc.AddSQLParameter("@ShowFromDate", CStr(PostFromDate), 0, ParameterDirection.Input)
            proc.AddSQLParameter("@ShowTillDate", CStr(PostTillDate), 0, ParameterDirection.Input)
            proc.AddSQLParameter("@IsAckRequired", IsAckRequired, ParameterDirection.Input)
            proc.AddSQLParameter("@IsReplyAllowed", IsReplyAllowed, ParameterDirection.Input)
            proc.AddSQLParameter("@IsReplyRequired", IsReplyRequired, ParameterDirection.Input)
            proc.Exec("sp_Message_Create")
            id = proc.Retval
        Catch ex As Exception
            'USE BEST JUDGEMENT of the caller to decide if this is an error condition or not
        End Try
        ' The procedure object is closed whether or not the call succeeded, because the exception
        ' is caught above.
        DataUtil.SafeClose(proc)
        Return id
    End Function

    '======================================
    ' CreateMessageResponse (Public)
    '--------------------------------------
    ' Creates a message response object
    ' and returns its id
    '--------------------------------------
    Public Function CreateMessageResponse(ByVal MessageId As Integer, ByVal Subject As String, ByVal Body As String) As Integer
        ' Creates a response by the current user to the given message and returns the procedure's
        ' return value. The result is 0 if anything fails.
        Dim id As Integer = 0
        Dim proc As New StoredProcEx
        Try
            proc.AddSQLParameter("@MessageID", MessageId, ParameterDirection.Input)
            proc.AddSQLParameter("@UserID", CurrentUserID, ParameterDirection.Input)
            proc.AddSQLParameter("@Subject", Subject, 0, ParameterDirection.Input)
            proc.AddSQLParameter("@Body", Body, 0, ParameterDirection.Input)
            proc.Exec("sp_MessageResponse_Create")
            id = proc.Retval
        Catch ex As Exception
            'USE BEST JUDGEMENT of the caller to decide if this is an error condition or not
        End Try
        DataUtil.SafeClose(proc)
        Return id
    End Function
    Public Function EditMessage(ByVal messageID As Integer, ByVal Body As String) As Integer
        ' Replaces a message's body and returns the procedure's return value, or 0 if the call
        ' fails.
        Dim id As Integer = 0
        Dim proc As New StoredProcEx
        Try
            proc.AddSQLParameter("@MessageID", messageID, ParameterDirection.Input)
            proc.AddSQLParameter("@Body", Body, 0, ParameterDirection.Input)
            proc.Exec("sp_Message_Edit")
            id = proc.Retval
        Catch ex As Exception
            'USE BEST JUDGEMENT of the caller to decide if this is an error condition or not
        End Try
        DataUtil.SafeClose(proc)
        Return id
    End Function

    '======================================
    ' CreatMessageRecipient (Public)
    '--------------------------------------
    ' Creates a MessageRecipient object and 
    ' returns its id
    '--------------------------------------
    Public Function CreateMessageRecipient(ByVal MessageId As Integer, ByVal RecipientUserID As Integer, _
                                           ByVal OrgID As Integer, ByVal OrgRoleID As Integer, ByVal IsReplyRequired As Boolean, _
                                           ByVal IsReplyAllowed As Boolean, ByVal IsAckRequired As Boolean) As Integer
        ' Adds one recipient, identified by user, org and org role, with that recipient's own
        ' reply and acknowledgement flags. It returns the procedure's return value, or 0 on any
        ' failure.
        Dim id As Integer = 0
        Dim proc As New StoredProcEx
        Try
            proc.AddSQLParameter("@MessageID", MessageId, ParameterDirection.Input)
            proc.AddSQLParameter("@RecipientUserID", RecipientUserID, ParameterDirection.Input)
            proc.AddSQLParameter("@OrgID", OrgID, ParameterDirection.Input)
            proc.AddSQLParameter("@OrgRoleID", OrgRoleID, ParameterDirection.Input)
            proc.AddSQLParameter("@IsReplyRequired", IsReplyRequired, ParameterDirection.Input)
            proc.AddSQLParameter("@IsReplyAllowed", IsReplyAllowed, ParameterDirection.Input)
            proc.AddSQLParameter("@IsAckRequired", IsAckRequired, ParameterDirection.Input)
            proc.Exec("sp_MessageRecipient_Create")
            id = proc.Retval
        Catch ex As Exception
            'USE BEST JUDGEMENT of the caller to decide if this is an error condition or not
        End Try
        DataUtil.SafeClose(proc)
        Return id
    End Function

    '======================================
    ' DeleteMessage (Public)
    '--------------------------------------
    ' Deletes a Message object
    '--------------------------------------
    Public Function DeleteMessage(ByVal MessageId As Integer) As Boolean
        ' Returns True unless the procedure call threw. Any result the procedure itself reports is
        ' not inspected.
        Dim failed As Boolean = False
        Dim proc As New StoredProcEx
        Try
            proc.AddSQLParameter("@MessageID", MessageId, ParameterDirection.Input)
            proc.Exec("sp_Message_Delete")
        Catch ex As Exception
            failed = True
            'USE BEST JUDGEMENT of the caller to decide if this is an error condition or not
        End Try
        DataUtil.SafeClose(proc)
        Return failed = False
    End Function

    '======================================
    ' HotList node accessors (Public)
    '--------------------------------------
    ' ModuleID = the module id
    Public ReadOnly Property HotListNames(ByVal ModuleID As Integer) As Collection
        Get
            ' Lists the Name value of every HotLists/HotList node in the module's hot list config.
            ' A module with no saved config yields an empty collection, because HotListConfig
            ' returns an empty skeleton document.
            Dim doc As XMLDocumentEx = HotListConfig(ModuleID)
            Dim lists As XmlNodeList = doc.GetNodes(doc.GetRootNode(), "HotLists/HotList")
            Dim c As New Collection
            For Each ndHotList As XmlNode In lists
                c.Add(doc(ndHotList, "Name"))
            Next
            Return c
        End Get
    End Property

    Public Property HotListConfig(ByVal ModuleID As Integer) As XMLDocumentEx
        Get
            ' Each module has its own file, HotList<ModuleID>.config, in the HotLists folder under
            ' ConfigDir. The file is re-read from disk on every access, with no caching.
            Dim path As String = ConfigDir & "\HotLists\HotList" & ModuleID & ".config"
            Trace("[hotlist] Loading config - moduleid = " & ModuleID & " " & path, , TraceLevel.Verbose)
            Dim doc As New XMLDocumentEx("", "")
            If doc.LoadEx(path) = True Then
                Return doc
            Else
                ' When the file is missing or fails to load, a new skeleton document is returned
                ' in memory. It is written to disk only if a setter saves it.
                doc = New XMLDocumentEx("<HotListConfig><HotLists/></HotListConfig>", "")
                Trace("[hotlist] Load failed - creating new configuration - moduleid = " & ModuleID & " " & path, , TraceLevel.Verbose)
                Return doc
            End If
        End Get
        Set(ByVal Value As XMLDocumentEx)
            Try
                ' CreateDirectory does nothing when the folder already exists; any other error is
                ' ignored and saving is still attempted.
                System.IO.Directory.CreateDirectory(ConfigDir & "\HotLists")
            Catch ex As Exception

            End Try
            Dim path As String = ConfigDir & "\HotLists\HotList" & ModuleID & ".config"
            Trace("[hotlist] Saving config - moduleid = " & ModuleID & " " & path, , TraceLevel.Verbose)
            Value.SaveEx(path)
        End Set
    End Property

    Public Property HotListCategoriesFilter(ByVal ModuleID As Integer, ByVal HotListName As String) As String
        Get
            ' Returns the Categories value of the named hot list, or "" when HotListNode finds no
            ' node for that name.
            Dim doc As XMLDocumentEx = HotListConfig(ModuleID)
            Dim node As XmlNode = HotListNode(doc, HotListName, False)
            If IsNothing(node) = True Then
                Return ""
            Else
                Return CStr(doc(node, "Categories"))
            End If
        End Get
        Set(ByVal Value As String)
            ' Setting a filter reloads the whole file, changes one value and writes the whole
            ' document back. Every write is therefore a full read-modify-write of the module's
            ' file.
            Dim doc As XMLDocumentEx = HotListConfig(ModuleID)
            doc(HotListNode(doc, HotListName, True), "Categories") = Value
            HotListConfig(ModuleID) = doc
        End Set
    End Property

    Public Property HotListItemsFilter(ByVal ModuleID As Integer, ByVal HotListName As String) As String
        Get
            ' Items holds the inventory-number filter that GetHotListData takes as
            ' InventoryItemsFilter.
            Dim doc As XMLDocumentEx = HotListConfig(ModuleID)
            Dim node As XmlNode = HotListNode(doc, HotListName, False)
            If IsNothing(node) = True Then
                Return ""
            Else
                Return CStr(doc(node, "Items"))
            End If
        End Get
        Set(ByVal Value As String)
            Dim doc As XMLDocumentEx = HotListConfig(ModuleID)
            doc(HotListNode(doc, HotListName, True), "Items") = Value
            HotListConfig(ModuleID) = doc
        End Set
    End Property

    Public Property HotListSortExpression(ByVal ModuleID As Integer, ByVal HotListName As String) As String
        Get
            ' Returns the stored SortExpression, or "" when the named hot list has no node.
            Dim doc As XMLDocumentEx = HotListConfig(ModuleID)
            Dim node As XmlNode = HotListNode(doc, HotListName, False)
            If IsNothing(node) = True Then
                Return ""
            Else
                Return CStr(doc(node, "SortExpression"))
            End If
        End Get
        Set(ByVal Value As String)
            Dim doc As XMLDocumentEx = HotListConfig(ModuleID)
            doc(HotListNode(doc, HotListName, True), "SortExpression") = Value
            HotListConfig(ModuleID) = doc
        End Set
    End Property

    '======================================
    ' UpdateRight (Public)
    '--------------------------------------
    '======================================
    Public Sub UpdateRight(ByVal OrgRightID As Integer, ByVal Name As String, ByVal Description As String, ByVal RightsCode As String, ByVal IsInferrable As Boolean)
        ' Rights, roles, org types and orgs live in the database named by the ConnectionString
        ' setting. The rights code is trimmed before saving, and any error is absorbed, so the
        ' caller cannot tell whether the update happened.
        Dim proc As New StoredProcEx(NetSetting("ConnectionString"))
        Try
            proc.AddSQLParameter("@OrgRightID", OrgRightID, ParameterDirection.Input)
            proc.AddSQLParameter("@Name", Name, 0, ParameterDirection.Input)
            proc.AddSQLParameter("@Description", Description, 0, ParameterDirection.Input)
            proc.AddSQLParameter("@RightsCode", Trim(RightsCode), 0, ParameterDirection.Input)
            proc.AddSQLParameter("@IsInferrable", IsInferrable, ParameterDirection.Input)
            proc.Exec("sp_OrgRight_Update")
        Catch ex As Exception
            'USE BEST JUDGEMENT of the caller to decide if this is an error condition or not
        End Try
        DataUtil.SafeClose(proc)
    End Sub

    '======================================
    ' UpdateRole (Public)
    '--------------------------------------
    '======================================
    Public Sub UpdateRole(ByVal OrgRoleID As Integer, ByVal Name As String, ByVal Description As String, ByVal RoleCode As String, ByVal IsInferrable As Boolean)
        ' Same pattern as UpdateRight, for roles: the role code is trimmed and errors are
        ' absorbed.
        Dim proc As New StoredProcEx(NetSetting("ConnectionString"))
        Try
            proc.AddSQLParameter("@OrgRoleID", OrgRoleID, ParameterDirection.Input)
            proc.AddSQLParameter("@Name", Name, 0, ParameterDirection.Input)
            proc.AddSQLParameter("@Description", Description, 0, ParameterDirection.Input)
            proc.AddSQLParameter("@RoleCode", Trim(RoleCode), 0, ParameterDirection.Input)
            proc.AddSQLParameter("@IsInferrable", IsInferrable, ParameterDirection.Input)
            proc.Exec("sp_OrgRole_Update")
        Catch ex As Exception
            'USE BEST JUDGEMENT of the caller to decide if this is an error condition or not
        End Try
        DataUtil.SafeClose(proc)
    End Sub

    '======================================
    ' UpdateOrgType (Public)
    '--------------------------------------
    '======================================
    Public Sub UpdateOrgType(ByVal OrgTypeID As Integer, ByVal Name As String, ByVal Description As String, ByVal OrgTypeCode As String)
        ' Updates an org type's name, description and trimmed code, absorbing any error.
        Dim proc As New StoredProcEx(NetSetting("ConnectionString"))
        Try
            proc.AddSQLParameter("@OrgtypeID", OrgTypeID, ParameterDirection.Input)
            proc.AddSQLParameter("@Name", Name, 0, ParameterDirection.Input)
            proc.AddSQLParameter("@Description", Description, 0, ParameterDirection.Input)
            proc.AddSQLParameter("@OrgTypeCode", Trim(OrgTypeCode), 0, ParameterDirection.Input)
            proc.Exec("sp_OrgType_Update")
        Catch ex As Exception
            'USE BEST JUDGEMENT of the caller to decide if this is an error condition or not
        End Try
        DataUtil.SafeClose(proc)
    End Sub

    '======================================
    ' DeleteOrgType (Public)
    '--------------------------------------
    '======================================
    Public Sub DeleteOrgType(ByVal OrgTypeID As Integer)
        ' Deletes the org type through its stored procedure and absorbs any error.
        Dim proc As New StoredProcEx(NetSetting("ConnectionString"))
        Try
            proc.AddSQLParameter("@OrgTypeID", OrgTypeID, ParameterDirection.Input)
            proc.Exec("sp_OrgType_Delete")
        Catch ex As Exception
            'USE BEST JUDGEMENT of the caller to decide if this is an error condition or not
        End Try
        DataUtil.SafeClose(proc)
    End Sub

    '======================================
    ' AddUnit (Public)
    '--------------------------------------
    '======================================
    Public Sub AddUnit(ByVal OrgID As Integer, ByVal UnitNum As String, ByVal UnitShortName As String, ByVal Description As String, ByVal Unit_Comp_Date As String, ByVal CompanyCode As Integer)

        ' The unit's region and district are looked up from the org hierarchy first. They are
        ' included in the insert only when a unit org row is found.
        Dim data As DataRow = GetOrgRegionDistrict(OrgID)
        Dim cmdstr As String
        Dim con As SqlConnection
        Dim cmd As SqlCommand

        If Not data Is Nothing Then

            ' Unit_Key is the org ID, which ties the reporting unit row to the org record. Every
            ' text value has its single quotes doubled, and empty region or district values are
            ' stored as empty strings.
            cmdstr = "insert into Dim_Unit(Unit_Key, Unit_Number, Unit_Description, Unit_Shortname, Unit_Region, Unit_District, Unit_Comp_Date, CompanyCode) VALUES (" & OrgID & ",'" & Replace(UnitNum, "'", "''") & "','" & Replace(Description, "'", "''") & "','" & Replace(UnitShortName, "'", "''") & "','" & Replace(data("Region") & "", "'", "''") & "','" & Replace(data("District") & "", "'", "''") & "','" & Replace(Unit_Comp_Date, "'", "''") & "'," & CompanyCode & ")"
        Else

            cmdstr = "insert into Dim_Unit(Unit_Key, Unit_Number, Unit_Description, Unit_Shortname, Unit_Comp_Date,CompanyCode) VALUES (" & OrgID & ",'" & Replace(UnitNum, "'", "''") & "','" & Replace(Description, "'", "''") & "','" & Replace(UnitShortName, "'", "''") & "','" & Replace(Unit_Comp_Date, "'", "''") & "'," & CompanyCode & ")"
        End If

        ' The insert runs on the CyvoFen database with no Try block, so any error from the insert
        ' reaches the caller.
        con = New SqlConnection(NetSetting("CyvoFenConnectionString"))
        cmd = New SqlClient.SqlCommand(cmdstr, con)
        con.Open()
        cmd.ExecuteNonQuery()
        cmd = Nothing
        con.Close()
        con = Nothing

    End Sub

    '======================================
    ' UpdateUnit (Public)
    '--------------------------------------
    '======================================
    Public Sub UpdateUnit(ByVal OrgID As Integer, ByVal UnitNum As String, ByVal UnitShortName As String, ByVal Description As String, ByVal Unit_Comp_Date As String, ByVal CompanyCode As Integer, ByVal Unit_Close_Date As String)
        ' Both the constructor and Exec are given the CyvoFen connection string, because units
        ' live there rather than in the org database.
        Dim proc As New StoredProcEx(NetSetting("CyvoFenConnectionString"))
        Try
            proc.AddSQLParameter("@OrgID", OrgID, ParameterDirection.Input)
            proc.AddSQLParameter("@UnitNum", UnitNum, 0, ParameterDirection.Input)
            proc.AddSQLParameter("@UnitShortName", UnitShortName, 0, ParameterDirection.Input)
            proc.AddSQLParameter("@Description", Description, 0, ParameterDirection.Input)
            proc.AddSQLParameter("@Unit_Comp_Date", Unit_Comp_Date, 0, ParameterDirection.Input)
            proc.AddSQLParameter("@CompanyCode", CompanyCode, ParameterDirection.Input)
            proc.AddSQLParameter("@Unit_Close_Date", Unit_Close_Date, 0, ParameterDirection.Input)
            proc.Exec("sp_Unit_Update", NetSetting("CyvoFenConnectionString"))
        Catch ex As Exception
            'USE BEST JUDGEMENT of the caller to decide if this is an error condition or not
        End Try
        DataUtil.SafeClose(proc)
    End Sub

    '======================================
    ' UpdateUnitDistrictRegion (Public)
    '--------------------------------------
    ' Updates the district and region of a unit, or of
    ' all units below the given organization
    '--------------------------------------
    Public Sub UpdateUnitDistrictRegion(ByVal UnitOrgId As Integer)
        ' If the ID is itself a unit in dim_unit, only that unit is updated. Otherwise it is
        ' treated as a parent org, and every unit under it gets its region and district refreshed.
        Dim sql As String = "Select * from dim_unit where unit_key=" & UnitOrgId
        Dim con As SqlConnection = New SqlConnection(NetSetting("CyvoFenConnectionString"))
        Dim cmd As SqlCommand = New SqlCommand(sql, con)
        con.Open()
        Dim reader As SqlDataReader = cmd.ExecuteReader
        If reader.Read Then
            ' The reader is closed before the update commands run, because a SqlConnection without
            ' multiple active result sets cannot execute another command while a reader is open.
            reader.Close()
            Dim drOrgData As DataRow
            drOrgData = GetOrgRegionDistrict(CStr(UnitOrgId))
            If Not drOrgData Is Nothing Then
                sql = "update dim_unit set Unit_Region = '" & Replace(drOrgData("Region") & "", "'", "''") & "', Unit_District='" & Replace(drOrgData("District") & "", "'", "''") & "' where unit_key=" & UnitOrgId
            Else
                ' A unit with no unit-type org row has its region and district cleared to empty
                ' strings.
                sql = "update dim_unit set Unit_Region = '', Unit_District='' where unit_key=" & UnitOrgId
            End If
            cmd = New SqlCommand(sql, con)
            cmd.ExecuteNonQuery()
            drOrgData = Nothing
        Else
            reader.Close()
            ' GetOrgUnits returns member unit IDs as strings, and each one is inserted directly
            ' into the update's where clause.
            For Each unit As String In GetOrgUnits(UnitOrgId)
                Dim unitrd As DataRow
                unitrd = GetOrgRegionDistrict(unit)
                If Not unitrd Is Nothing Then
                    sql = "update dim_unit set Unit_Region = '" & Replace(unitrd("Region") & "", "'", "''") & "', Unit_District='" & Replace(unitrd("District") & "", "'", "''") & "' where unit_key=" & unit
                Else
                    sql = "update dim_unit set Unit_Region = '', Unit_District='' where unit_key=" & unit
                End If
                cmd = New SqlCommand(sql, con)
                cmd.ExecuteNonQuery()
            Next
        End If
        reader = Nothing
        cmd = Nothing
        con.Close()
        con = Nothing

    End Sub

    '======================================
    ' DeleteUnit (Public)
    '--------------------------------------
    ' 
    '======================================
    Public Sub DeleteUnit(ByVal OrgID As Integer)

        ' Removes the unit's reporting row by its key, with no Try block, so errors reach the
        ' caller.
        Dim sql As String = "Delete from Dim_Unit where Unit_Key=" & OrgID

        Dim con As SqlConnection = New SqlConnection(NetSetting("CyvoFenConnectionString"))
        Dim cmd As SqlCommand = New SqlCommand(sql, con)
        con.Open()
        cmd.ExecuteNonQuery()
        cmd = Nothing
        con.Close()
        con = Nothing
    End Sub

    '======================================
    ' GetOrgRegionDistrict function
    '--------------------------------------
    'Parameters: Org Id
    'Return Values: DataRow with Region, District and Unit data
    'Note: Function returns Nothing in case no row found
    '======================================

    Public Function GetOrgRegionDistrict(ByVal OrgId As String) As DataRow
        ' Climbs two levels of OrgMemberOrgsView: the unit's parent code becomes District and that
        ' parent's parent code becomes Region, with ISNULL turning a missing level into "". Only
        ' orgs whose type code is 'Unit' match, so any other org ID yields Nothing.
        Dim _strSql As String = "select ISNULL(og_2.ParentOrgCode,'') as Region, ISNULL(og_1.ParentOrgCode,'') as District, Orgs.OrgCode as Unit, Orgs.OrgId as [ID] FROM Orgs LEFT OUTER JOIN OrgMemberOrgsView og_1 " & _
        vbTab & "ON og_1.ChildOrgCode=Orgs.OrgCode LEFT OUTER JOIN OrgMemberOrgsView og_2 " & _
        vbTab & "ON og_2.ChildOrgCode=og_1.ParentOrgCode Where Orgs.OrgId='" & Replace(OrgId, "'", "''") & "' AND Orgs.OrgTypeID=(Select OrgTypeId From OrgTypes Where OrgTypeCode='Unit')"

        Dim resultSet As DataSet = New DataSet()
        Dim connection As SqlConnection = New SqlConnection(NetSetting("ConnectionString"))

        AddTable(resultSet, "Links", _strSql, connection)

        ' Only the first matching row is returned.
        If resultSet.Tables(0).Rows.Count > 0 Then
            Return resultSet.Tables(0).Rows(0)
        End If

        Return Nothing

    End Function

    Public Function GetOrgUnits(ByVal OrgId As Integer) As Collection
        Dim col As New Collection
        ' Selects the member orgs of type 'Unit' from OrgAllMemberOrgsView for the given parent.
        Dim sql As String = "SELECT MemberOrgID, MemberOrgTypeCode FROM OrgAllMemberOrgsView WHERE (ParentOrgID = " & OrgId & ") AND (MemberOrgTypeCode='Unit')"
        Dim resultSet As DataSet
        Dim connection As SqlConnection
        Dim row As DataRow

        resultSet = New DataSet()
        connection = New SqlConnection(NetSetting("ConnectionString"))

        AddTable(resultSet, "Units", sql, connection)

        ' Each unit's MemberOrgID is returned as a string; with no matching units the collection
        ' is empty.
        If resultSet.Tables("Units").Rows.Count > 0 Then
            For Each row In resultSet.Tables(0).Rows
                col.Add(CStr(row(0)))
            Next
            Return col
        End If

        Return col

    End Function

    '======================================
    ' UpdateOrganization (Public)
    '--------------------------------------
    '======================================
    Public Sub UpdateOrganization(ByVal OrgID As Integer, ByVal Name As String, ByVal Description As String, ByVal OrgCode As String)
        ' Updates an org's name, description and trimmed code, absorbing any error.
        Dim proc As New StoredProcEx(NetSetting("ConnectionString"))
        Try
            proc.AddSQLParameter("@OrgID", OrgID, ParameterDirection.Input)
            proc.AddSQLParameter("@Name", Name, 0, ParameterDirection.Input)
            proc.AddSQLParameter("@Description", Description, 0, ParameterDirection.Input)
            proc.AddSQLParameter("@OrgCode", Trim(OrgCode), 0, ParameterDirection.Input)
            proc.Exec("sp_Org_Update")
        Catch ex As Exception
            'USE BEST JUDGEMENT of the caller to decide if this is an error condition or not
        End Try
        DataUtil.SafeClose(proc)
    End Sub

    '======================================
    ' DeleteRight (Public)
    '--------------------------------------
    '======================================
    Public Sub DeleteRight(ByVal OrgRightID As Integer)
        ' Deletes an org right through its stored procedure, absorbing any error.
        Dim proc As New StoredProcEx(NetSetting("ConnectionString"))
        Try
            proc.AddSQLParameter("@OrgRightID", OrgRightID, ParameterDirection.Input)
            proc.Exec("sp_OrgRight_Delete")
        Catch ex As Exception
            'USE BEST JUDGEMENT of the caller to decide if this is an error condition or not
        End Try
        DataUtil.SafeClose(proc)
    End Sub

    '======================================
    ' DeleteOrganization (Public)
    '--------------------------------------
    '======================================
    Public Sub DeleteOrganization(ByVal OrgID As Integer)
        ' Unlike the other delete methods, a failure here is also written to the trace at high
        ' level with the exception message.
        Dim proc As New StoredProcEx(NetSetting("ConnectionString"))
        Try
            proc.AddSQLParameter("@OrgID", OrgID, ParameterDirection.Input)
            proc.Exec("sp_Org_Delete")
        Catch ex As Exception
            'USE BEST JUDGEMENT of the caller to decide if this is an error condition or not
            Trace("BAD SQL", ex.Message.ToString, TraceLevel.High)
        End Try
        DataUtil.SafeClose(proc)
    End Sub

    '======================================
    ' DeleteOrgRole (Public)
    '--------------------------------------
    '======================================
    Public Sub DeleteOrgRole(ByVal OrgRoleID As Integer)
        ' Deletes an org role through its stored procedure, absorbing any error.
        Dim proc As New StoredProcEx(NetSetting("ConnectionString"))
        Try
            proc.AddSQLParameter("@OrgRoleID", OrgRoleID, ParameterDirection.Input)
            proc.Exec("sp_OrgRole_Delete")
        Catch ex As Exception
            'USE BEST JUDGEMENT of the caller to decide if this is an error condition or not
        End Try
        DataUtil.SafeClose(proc)
    End Sub

    '======================================
    ' SendAlert (Public)
    '--------------------------------------
    ' Called by functions not passing up an important error, but where the
    ' error is uniformly worth an alert e.g. if a package does not load,
    ' send an alert. Makes it less likely that lazy programmers will swallow
    ' errors silently.
    '--------------------------------------
    Public Sub SendAlert(ByVal Subject As String, ByVal Body As String)
        Try
            Dim mail As System.Net.Mail.MailMessage
            ' The subject is prefixed with the PortalLocation setting in brackets, or with the
            ' machine name when that setting is empty, so alerts from different servers can be
            ' told apart. Sender and recipient come from settings.
            mail = New System.Net.Mail.MailMessage(NetSetting("AlertsFromAddress"), NetSetting("AlertsToAddress"), "[" & IIf(NetSetting("PortalLocation") <> "", NetSetting("PortalLocation"), System.Environment.MachineName) & "] " & Subject, Body)
            mail.IsBodyHtml = False
            ' Any failure, including a bad address or an SMTP error, is absorbed. Sending an alert
            ' therefore never throws to the caller, which matters inside GetTrendData's error
            ' handler before it rethrows.
            Send(mail)
        Catch ex As Exception
            'absorb
        End Try
    End Sub

    '======================================
    ' Send (Public)
    '--------------------------------------
    ' Sends an e-mail with the appropriate
    ' sender and recipient.
    '======================================
    Public Function Send(ByVal MailMessage As System.Net.Mail.MailMessage) As Boolean

        Try

            'Create the Client class
            Dim NetMail As System.Net.Mail.SmtpClient
            ' The SMTP server name comes from the SMTPServer setting, and a new client is created
            ' for each message.
            NetMail = New System.Net.Mail.SmtpClient(NetSetting("SMTPServer"))
            Dim emailBCC As String = NetSetting("EmailBCCAddress")

            ' The configured BCC address is added to the caller's own MailMessage object. Passing
            ' the same message twice adds it twice.
            If emailBCC <> "" Then
                MailMessage.Bcc.Add(emailBCC)
            End If

            'Send the mail message.
            NetMail.Send(MailMessage)
            ' The function returns True after a successful send. Any failure is rethrown, so it
            ' never returns False.
            Send = True
        Catch ex As Exception
            Throw ex
        End Try

    End Function

End Module
