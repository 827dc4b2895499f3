' Lets a portal user pick a report, an organisational rollup they hold rights for, and a date
' range, then opens the report in a popup window. On first load the report list and a parallel
' hidden list of date-passing modes are filled from ReportsViewerDB, and the first report's
' choices are built by calling the report handler directly. Each selection handler cascades
' downward: a report change rebuilds the rollup and range lists, and a range change rebuilds the
' date lists. Every path ends in RefreshReportURL, which writes the finished URL into
' Session("ReportViewer.Url"). The run button recomputes that URL and, when it is not empty,
' injects a script into the javaInject literal that opens it.
Imports System
Imports System.Web
Imports System.Web.Security
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HTMLControls
Imports ASPNET.StarterKit.Portal
Imports Microsoft.VisualBasic

''' <summary>
''' The dropdowns cmbReport, cmbDateToPass, Rollup, cmbRange, cmbDate1 and cmbDate2 form a chain
''' where each choice limits the next, and each list is rebuilt only when an earlier choice changes,
''' not on every postback.
''' </summary>
Public Class ReportsViewer
    Inherits PortalModuleControl

    ''' <summary>
    ''' Report definitions, one row per report, with URLPrefix, Title and the boolean flag columns
    ''' read below. It is a plain field, so it holds nothing from an earlier request and is fetched
    ''' again by RefreshRDS, by cmbReport_SelectedIndexChanged and by the week branch of
    ''' cmbRange_SelectedIndexChanged.
    ''' </summary>
    Public rds As DataSet

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()

    End Sub

#End Region

    ''' <summary>
    ''' Builds the report list only on the first request; on postbacks the dropdowns keep their
    ''' items and only the two resets at the top run.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Hidden on every request so a popup script written by an earlier btRunReport_Click is not
        ' sent, and run again, on the next postback.
        Me.FindControl("javaInject").Visible = False
        ' Re-enabled here each time; only cmbReport_SelectedIndexChanged turns it off, when the
        ' chosen report leaves Rollup empty.
        btRunReport.Enabled = True
        Dim r As DataRow
        If Not IsPostBack Then
            RefreshRDS()
            ' Item text is the report title and item value its URLPrefix, which RefreshReportURL
            ' uses as the start of the report URL and the report handler uses to find the row
            ' again.
            cmbReport.DataSource = rds
            cmbReport.DataTextField = "Title"
            cmbReport.DataValueField = "URLPrefix"
            cmbReport.DataBind()

            ' cmbDateToPass gets exactly one item per row, in the same order as cmbReport, so the
            ' two lists can be kept in step by index.
            If rds.Tables(0).Rows.Count > 0 Then
                cmbDateToPass.Items.Clear()
                For i As Int16 = 0 To rds.Tables(0).Rows.Count - 1
                    r = rds.Tables(0).Rows(i)
                    ' Flags are tested in priority order, so a row with both the start-and-end
                    ' flag and the end-date flag set becomes SAED. A row with none of the three
                    ' set gets an empty item, for which RefreshReportURL builds no URL.
                    If r("busestartandenddates") = True Then
                        Me.cmbDateToPass.Items.Add("SAED")
                    ElseIf r("buseenddate") = True Then
                        Me.cmbDateToPass.Items.Add("ED")
                    ElseIf r("busedatetoproc") = True Then
                        Me.cmbDateToPass.Items.Add("DTP")
                    Else
                        Me.cmbDateToPass.Items.Add("")
                    End If
                Next
            End If

            ' Calling the change handler directly fills Rollup, cmbRange and the date lists for
            ' the first report, which is selected by default, since no change event fires on the
            ' first request.
            If cmbReport.Items.Count > 0 Then
                Me.cmbReport_SelectedIndexChanged(sender, e)
            End If
        End If

    End Sub

    Private Sub RefreshRDS()
        Dim rd As New ReportsViewerDB
        rds = rd.GetReportsViewer
    End Sub

    ''' <summary>
    ''' Rebuilds the rollup and range choices for the selected report, then recomputes the URL.
    ''' </summary>
    Private Sub cmbReport_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbReport.SelectedIndexChanged
        Dim strNatlRightCode, strOpRegRightCode, strOpDistRightCode, strOpUnitRightCode, strNatlOrgTypeCode, strOpRegOrgTypeCode, strOpDistOrgTypeCode, strOpUnitOrgTypeCode As String
        Dim i As Int16
        Dim r2 As New ReportsViewerDB
        ' Fetched again because the field is empty on a postback; the data set is disposed once
        ' its rows have been read.
        rds = r2.GetReportsViewer

        If Me.cmbReport.SelectedIndex > -1 Then
            ' Keeps the hidden date-mode list on the same index as the report, which relies on
            ' both having been filled from the same rows in the same order.
            Me.cmbDateToPass.SelectedIndex = Me.cmbReport.SelectedIndex

            For i = 0 To rds.Tables(0).Rows.Count - 1
                ' The row is found by URLPrefix rather than by index; if two rows shared a prefix,
                ' each match would clear and refill the lists, so the last one would win.
                If cmbReport.SelectedValue = rds.Tables(0).Rows(i)("URLPrefix") Then
                    ' setup the Rollup drop down and levels
                    strNatlRightCode = RightCodeFromConstant("REVIEW_SALES_NATIONAL")
                    strOpRegRightCode = RightCodeFromConstant("REVIEW_SALES_REGION")
                    strOpDistRightCode = RightCodeFromConstant("REVIEW_SALES_DISTRICT")
                    strOpUnitRightCode = RightCodeFromConstant("REVIEW_SALES_UNIT")

                    strNatlOrgTypeCode = OrgTypeCodeFromConstant("OPERATIONAL_NATIONAL")
                    strOpRegOrgTypeCode = OrgTypeCodeFromConstant("OPERATIONAL_REGIONAL")
                    strOpDistOrgTypeCode = OrgTypeCodeFromConstant("OPERATIONAL_DISTRICT")
                    strOpUnitOrgTypeCode = OrgTypeCodeFromConstant("OPERATIONAL_UNIT")

                    Rollup.Items.Clear()

                    ' Rollup entries are added in the fixed order National, Regional, District,
                    ' Unit, and within each level only for organisations where the current user
                    ' holds that level's right.
                    With rds.Tables(0).Rows(i)
                        If .Item("bAll") = True Then
                            Me.AddRollup(strNatlRightCode, "National", strNatlOrgTypeCode)
                        End If
                        If .Item("bRegion") = True Then
                            Me.AddRollup(strOpRegRightCode, "Regional", strOpRegOrgTypeCode)
                        End If
                        If .Item("bDistrict") = True Then
                            Me.AddRollup(strOpDistRightCode, "District", strOpDistOrgTypeCode)
                        End If
                        If .Item("bUnit") = True Then
                            Me.AddRollup(strOpUnitRightCode, "Unit", strOpUnitOrgTypeCode)
                        End If
                    End With

                    ' range
                    cmbRange.Items.Clear()
                    ' The value codes DR, D, W, FPP, CPP, P and Q are what
                    ' cmbRange_SelectedIndexChanged and RefreshReportURL switch on; FPP and CPP
                    ' share the same visible text.
                    With rds.Tables(0).Rows(i)
                        If .Item("bDateSelect") = True Then
                            cmbRange.Items.Add(New ListItem("Date Range", "DR"))
                        End If

                        If .Item("bDay") = True Then
                            cmbRange.Items.Add(New ListItem("Day", "D"))
                        End If

                        If .Item("bWeek") = True Then
                            cmbRange.Items.Add(New ListItem("Week Ending", "W"))
                        End If

                        If .Item("bFlashPayPeriod") = True Then
                            cmbRange.Items.Add(New ListItem("Pay Period Ending", "FPP"))
                        End If

                        If .Item("bCommitedPayPeriod") = True Then
                            cmbRange.Items.Add(New ListItem("Pay Period Ending", "CPP"))
                        End If

                        If .Item("bPeriod") = True Then
                            cmbRange.Items.Add(New ListItem("Period", "P"))
                        End If

                        If .Item("bQuarter") = True Then
                            cmbRange.Items.Add(New ListItem("Quarter", "Q"))
                        End If

                        If cmbRange.Items.Count > 0 Then
                            Me.cmbRange.Visible = True
                            Me.lblRange.Text = "By:"
                            ' Fills the date lists for the first range item, which is selected by
                            ' default after the rebuild.
                            Me.cmbRange_SelectedIndexChanged(sender, e)
                        Else
                            ' With no range flags the date controls are hidden and the labels
                            ' blanked; their old items remain in the lists.
                            Me.cmbRange.Visible = False
                            Me.lblRange.Text = ""
                            Me.cmbDate1.Visible = False
                            Me.cmbDate2.Visible = False

                            Me.lblDate1.Text = ""
                            Me.lblDate2.Text = ""
                        End If
                    End With
                End If
            Next
        End If

        rds.Dispose()
        ' if there is no rollup then turn off run button
        If Rollup.Items.Count = 0 Then
            btRunReport.Enabled = False
        End If

        ' Runs even when no row matched, so the session URL is recomputed for the current
        ' selections.
        RefreshReportURL()

    End Sub

    ''' <summary>
    ''' Adds one Rollup item per row of the current user's rights table matching both the org type
    ''' and the right code, sorted by OrgCode then OrgName. The value is OrgTypeCode:OrgCode in both
    ''' branches, for example type X and code 12 give X:12, which RefreshReportURL splits at the
    ''' colon; only the shown text depends on the ShowOrgName setting.
    ''' </summary>
    Private Sub AddRollup(ByVal RightsCode As String, ByVal Name As String, ByVal OrgTypeCode As String)
        Try
            Dim dt As DataTable = PortalUser.CurrentUser.UserRightsTable
            Dim dv As DataView = New DataView(dt)
            ' If no row matches, nothing is added; when every level adds nothing the caller
            ' disables the run button.
            dv.RowFilter = "OrgTypeCode='" & OrgTypeCode & "' and RightsCode='" & RightsCode & "'"
            dv.Sort = "OrgCode, OrgName"

            Dim drv As DataRowView
            For Each drv In dv
                If NetBoolSetting("ShowOrgName") Then
                    Dim lit As New ListItem(Name & ": " & drv("OrgName"), OrgTypeCode & ":" & drv("OrgCode"))
                    Me.Rollup.Items.Add(lit)
                Else
                    Dim lit2 As New ListItem(Name & " " & drv("OrgCode"), OrgTypeCode & ":" & drv("OrgCode"))
                    Me.Rollup.Items.Add(lit2)
                End If
            Next
        Catch ex As Exception
            ' Any exception is handed to Unexpected; items added before it stay in Rollup.
            Unexpected(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds cmbDate1 and cmbDate2 for the chosen range code, then recomputes the URL. Day-based
    ''' lists are generated from today's date, while week, period and quarter lists come from
    ''' ReportsViewerDB, whose DateData values RefreshReportURL splits as start,end pairs.
    ''' </summary>
    Private Sub cmbRange_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbRange.SelectedIndexChanged
        Dim rd As New ReportsViewerDB
        Dim strSelectedRange As String
        Dim d As DateTime
        Dim dEnd, i As Integer
        Dim strDate As String
        Dim li1, li2 As ListItem

        Dim DaysFuture As Integer
        ' Window sizes come from NetSetting: days back default to 90 and days ahead to 0, and an
        ' empty setting uses the default.
        If NetSetting("NumDaysInDateSelector") <> "" Then
            dEnd = NetSetting("NumDaysInDateSelector")
        Else
            dEnd = 90
        End If

        If NetSetting("NumDaysFutureInDateSelector") <> "" Then
            DaysFuture = NetSetting("NumDaysFutureInDateSelector")
        Else
            DaysFuture = 0
        End If
        ' Negated so the loops run from the future into the past: with 2 days ahead and 90 back, i
        ' goes from -2 to 90, giving 93 entries from today plus 2 down to today minus 90.
        Dim dStart2 As Integer = DaysFuture * -1


        strSelectedRange = Me.cmbRange.SelectedValue

        Select Case strSelectedRange
            Case "DR"
                ' Date Range.  Need start & end dates
                Me.lblDate1.Text = "Start Date:"
                Me.lblDate2.Text = "End Date:"
                Me.lblDate1.Visible = True
                Me.lblDate2.Visible = True
                Me.cmbDate1.Visible = True
                Me.cmbDate2.Visible = True

                Me.cmbDate1.Items.Clear()
                Me.cmbDate2.Items.Clear()

                For i = dStart2 To dEnd
                    d = Date.Today
                    d = d.AddDays(-1 * i)
                    strDate = FormatDateTime(d, DateFormat.ShortDate)
                    ' Each value repeats the date as start,end so a split would give equal dates;
                    ' the DR branch of RefreshReportURL reads the shown text of both lists
                    ' instead.
                    Me.cmbDate1.Items.Add(New ListItem(strDate, FormatDateTime(d, DateFormat.ShortDate) & "," & FormatDateTime(d, DateFormat.ShortDate)))
                    Me.cmbDate2.Items.Add(New ListItem(strDate, FormatDateTime(d, DateFormat.ShortDate) & "," & FormatDateTime(d, DateFormat.ShortDate)))
                Next
                ' Today is selected by comparing each parsed date with today's short-date string;
                ' with 0 days ahead today is already the first item, so this matters only when
                ' future dates are listed.
                For Each li1 In cmbDate1.Items
                    If CDate(li1.Text) = Now.ToShortDateString Then
                        cmbDate1.SelectedIndex = cmbDate1.Items.IndexOf(li1)
                    End If
                Next
                For Each li2 In cmbDate2.Items
                    If CDate(li2.Text) = Now.ToShortDateString Then
                        cmbDate2.SelectedIndex = cmbDate2.Items.IndexOf(li2)
                    End If
                Next
            Case "D"
                ' Day.  Need a single date
                Me.lblDate1.Text = "Day:"
                Me.lblDate1.Visible = True
                Me.lblDate2.Visible = False
                Me.cmbDate1.Visible = True
                Me.cmbDate2.Visible = False

                Me.cmbDate1.Items.Clear()
                Me.cmbDate2.Items.Clear()

                For i = dStart2 To dEnd
                    d = Date.Today
                    d = d.AddDays(-1 * i)
                    strDate = FormatDateTime(d, DateFormat.ShortDate)

                    Me.cmbDate1.Items.Add(New ListItem(strDate, FormatDateTime(d, DateFormat.ShortDate) & "," & FormatDateTime(d, DateFormat.ShortDate)))
                Next
                ' Same selection of today as in the date range case, for the single list.
                For Each li1 In cmbDate1.Items
                    If CDate(li1.Text) = Now.ToShortDateString Then
                        cmbDate1.SelectedIndex = cmbDate1.Items.IndexOf(li1)
                    End If
                Next

            Case "W"
                ' Week Ending.   Pick a particular date to get the week of the year

                Me.lblDate1.Text = "Week Ending:"
                Me.lblDate1.Visible = True
                Me.lblDate2.Visible = False
                Me.cmbDate1.Visible = True
                Me.cmbDate2.Visible = False

                Me.cmbDate1.Items.Clear()
                ' Week rows show EndDate and carry DateData as the value that RefreshReportURL
                ' splits.
                Me.cmbDate1.DataSource = rd.GetDateDataForWeeks
                Me.cmbDate1.DataTextField = "EndDate"
                Me.cmbDate1.DataValueField = "DateData"
                Me.cmbDate1.DataBind()
                rds = rd.GetReportsViewer
            Case "FPP" ' flash pay period

                Me.lblDate1.Text = "Pay Period Ending:"
                Me.lblDate1.Visible = True
                Me.lblDate2.Visible = False
                Me.cmbDate1.Visible = True
                Me.cmbDate2.Visible = False

                ' No items are added for either pay-period code, so cmbDate1 stays empty;
                ' RefreshReportURL then finds no second date part, throws, and its handler hides
                ' the run button.
                Me.cmbDate1.Items.Clear()
                Me.cmbDate2.Items.Clear()
            Case "CPP" ' committed pay period 
                Me.lblDate1.Text = "Pay Period Ending:"
                Me.lblDate1.Visible = True
                Me.lblDate2.Visible = False
                Me.cmbDate1.Visible = True
                Me.cmbDate2.Visible = False

                Me.cmbDate1.Items.Clear()
                Me.cmbDate2.Items.Clear()

            Case "P"

                ' Period

                Me.lblDate1.Text = "Period"
                Me.lblDate1.Visible = True
                Me.lblDate2.Visible = False
                Me.cmbDate1.Visible = True
                Me.cmbDate2.Visible = False

                Me.cmbDate1.Items.Clear()
                ' Periods and quarters show their own text column but share the DateData value
                ' column, read as start,end by RefreshReportURL.
                Me.cmbDate1.DataSource = rd.GetDateDataForPeriods
                Me.cmbDate1.DataTextField = "PeriodYear"
                Me.cmbDate1.DataValueField = "DateData"
                Me.cmbDate1.DataBind()

            Case "Q"

                ' Quarter

                Me.lblDate1.Text = "Quarter"
                Me.lblDate1.Visible = True
                Me.lblDate2.Visible = False
                Me.cmbDate1.Visible = True
                Me.cmbDate2.Visible = False

                Me.cmbDate1.Items.Clear()
                Me.cmbDate1.DataSource = rd.GetDateDataForQuarters
                Me.cmbDate1.DataTextField = "QuarterYear"
                Me.cmbDate1.DataValueField = "DateData"
                Me.cmbDate1.DataBind()

        End Select
        RefreshReportURL()
    End Sub

    ''' <summary>
    ''' Date and rollup changes only need the URL recomputed; the lists themselves stay as they are.
    ''' </summary>
    Private Sub cmbDate1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbDate1.SelectedIndexChanged
        RefreshReportURL()
    End Sub
    Private Sub cmbDate2_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbDate2.SelectedIndexChanged
        RefreshReportURL()
    End Sub
    Private Sub Rollup_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Rollup.SelectedIndexChanged
        RefreshReportURL()
    End Sub

    ''' <summary>
    ''' Escapes the characters that end or change a query value (%, &amp;, #, +); the rest stays
    ''' as it is.
    ''' </summary>
    Private Shared Function QueryValue(ByVal value As String) As String
        ' Percent is replaced first so the percent signs added by later replacements are not
        ' escaped again: A&B becomes A%26B, whereas escaping percent last would turn it into
        ' A%2526B.
        Return value.Replace("%", "%25").Replace("&", "%26").Replace("#", "%23").Replace("+", "%2B")
    End Function

    ''' <summary>
    ''' Builds the report URL from the current selections and stores it in
    ''' Session("ReportViewer.Url") for btRunReport_Click. Any exception, such as a rollup or date
    ''' value without its second part, skips the store, so the session keeps its previous value, and
    ''' hides the run button.
    ''' </summary>
    Public Sub RefreshReportURL()
        Dim strReportURLPrefix,
            strReportURL,
            strParameters,
            strReportType,
            strReportOn,
            strDate1,
            strDate2,
            strDateToPass,
            strHeaderDateText As String

        Dim aRollup As String()
        Dim sParameters As String()
        Dim strAmp As String

        Try

            strReportURL = String.Empty
            strReportURLPrefix = String.Empty
            ' Appended as the last query item of every URL built below.
            strParameters = "rc:Parameters=False"
            strReportType = String.Empty
            strReportOn = String.Empty
            strDate1 = String.Empty
            strDate2 = String.Empty
            strDateToPass = String.Empty
            strHeaderDateText = String.Empty

            strAmp = "&"

            strReportURLPrefix = Me.cmbReport.SelectedValue

            ' Split the rollup
            aRollup = Split(Me.Rollup.SelectedValue, ":")
            ' Set the ReportType
            Select Case LCase(aRollup(0))
                ' The report type is set only when the first part, lowercased, is one of these
                ' four words; any other org type code leaves it empty.
                Case "national"
                    strReportType = "all"
                Case "region"
                    strReportType = "region"
                Case "district"
                    strReportType = "district"
                Case "unit"
                    strReportType = "unit"
            End Select

            ' Set the ReportOn
            Select Case LCase(aRollup(0))
                ' Every rollup other than national passes its second part, the org code; a value
                ' with no colon has no second part and throws, ending in the catch.
                Case "national"
                    strReportOn = "all"
                Case Else
                    strReportOn = aRollup(1)
            End Select
            ' The header starts from the rollup's shown text, for example For Unit 45, and the
            ' date text is appended below.
            strHeaderDateText = "For " & Rollup.SelectedItem.ToString

            Select Case Me.cmbRange.SelectedValue
                ' A date range takes the shown text of both lists, and the end date also becomes
                ' the date to pass.
                Case "DR"
                    strDate1 = Me.cmbDate1.SelectedItem.ToString
                    strDate2 = Me.cmbDate2.SelectedItem.ToString
                    strDateToPass = Me.cmbDate2.SelectedItem.ToString
                    strHeaderDateText = strHeaderDateText & " " & strDate1 & " To " & strDate2
                Case Else
                    ' sParameters holds the date values: (0) is the start date and (1) is the end date.
                    sParameters = Split(Me.cmbDate1.SelectedValue, ",")
                    strDate1 = sParameters(0)
                    strDate2 = sParameters(1)
                    strDateToPass = sParameters(1)
                    Select Case Me.cmbRange.SelectedValue
                        ' With rollup Unit 45 and a week range the header becomes For Unit 45,
                        ' Week Ending followed by the chosen item's shown text.
                        Case "W"
                            strHeaderDateText = strHeaderDateText & ", Week Ending " & Me.cmbDate1.SelectedItem.ToString
                        Case "P"
                            strHeaderDateText = strHeaderDateText & ", Period " & Me.cmbDate1.SelectedItem.ToString
                        Case "Q"
                            strHeaderDateText = strHeaderDateText & ", Quarter " & Me.cmbDate1.SelectedItem.ToString
                        Case Else
                            strHeaderDateText = strHeaderDateText & ", " & Me.cmbDate1.SelectedItem.ToString
                    End Select
            End Select

            ' The mode comes from the hidden list kept on the report's index: SAED passes both
            ' dates, ED only the end date, DTP the single date to pass. Only reporton and the
            ' header text go through QueryValue; the prefix, dates and report type are added as
            ' they are.
            If Me.cmbDateToPass.SelectedItem.ToString = "SAED" Then
                strReportURL = strReportURLPrefix &
                                strAmp & "startdate=" & strDate1 &
                                strAmp & "enddate=" & strDate2 &
                               strAmp & "reporttype=" & strReportType &
                               strAmp & "reporton=" & QueryValue(strReportOn) &
                               strAmp & "reportheadertext=" & QueryValue(strHeaderDateText) &
                               strAmp & strParameters

            ElseIf Me.cmbDateToPass.SelectedItem.ToString = "ED" Then
                strReportURL = strReportURLPrefix &
                               strAmp & "enddate=" & strDate2 &
                                strAmp & "reporttype=" & strReportType &
                               strAmp & "reporton=" & QueryValue(strReportOn) &
                               strAmp & "reportheadertext=" & QueryValue(strHeaderDateText) &
                               strAmp & strParameters
            ElseIf Me.cmbDateToPass.SelectedItem.ToString = "DTP" Then
                strReportURL = strReportURLPrefix &
                               strAmp & "datetoproc=" & strDateToPass &
                                strAmp & "reporttype=" & strReportType &
                               strAmp & "reporton=" & QueryValue(strReportOn) &
                               strAmp & "reportheadertext=" & QueryValue(strHeaderDateText) &
                               strAmp & strParameters


            End If

            ' An empty item in cmbDateToPass matches no branch, so an empty URL is stored and
            ' btRunReport_Click opens nothing.
            Session("ReportViewer.Url") = strReportURL
            ' Leaves the literal without script after each recompute; only btRunReport_Click fills
            ' it.
            CType(Me.FindControl("javaInject"), Literal).Text = ""
            Me.FindControl("javaInject").Visible = False
            btRunReport.Visible = True
        Catch ex As Exception
            btRunReport.Visible = False
        End Try
    End Sub

    ''' <summary>
    ''' Appends one item per unit row to the given list without clearing it first; text is UnitDesc
    ''' and value is unit, a comma, then Unit_Number, comma-separated unlike Rollup's colon values.
    ''' The data set is disposed once the items are copied.
    ''' </summary>
    Public Sub BindUnits(ByVal cmbTarget As DropDownList, ByVal reports As ReportsViewerDB)
        Dim rUnit As DataRow
        Dim dsUnit As System.Data.DataSet
        dsUnit = reports.GetInfoUnitData

        If dsUnit.Tables(0).Rows.Count > 0 Then
            For i As Int16 = 0 To dsUnit.Tables(0).Rows.Count - 1
                rUnit = dsUnit.Tables(0).Rows(i)
                cmbTarget.Items.Add(New ListItem(rUnit("UnitDesc"), "unit," & rUnit("Unit_Number")))
            Next

        End If
        dsUnit.Dispose()
    End Sub
    ''' <summary>
    ''' Same pattern for districts: district 7 is shown as District-7 with the value district,7.
    ''' </summary>
    Public Sub BindDistricts(ByVal cmbTarget As DropDownList, ByVal reports As ReportsViewerDB)
        Dim rUnit As DataRow
        Dim dsUnit As System.Data.DataSet
        dsUnit = reports.GetInfoDistrictData

        If dsUnit.Tables(0).Rows.Count > 0 Then
            For i As Int16 = 0 To dsUnit.Tables(0).Rows.Count - 1
                rUnit = dsUnit.Tables(0).Rows(i)
                cmbTarget.Items.Add(New ListItem("District-" & rUnit("Unit_District"), "district," & rUnit("Unit_District")))
            Next

        End If
        dsUnit.Dispose()
    End Sub
    ''' <summary>
    ''' Same pattern for regions: region 3 is shown as Region-3 with the value region,3.
    ''' </summary>
    Public Sub BindRegions(ByVal cmbTarget As DropDownList, ByVal reports As ReportsViewerDB)
        Dim rUnit As DataRow
        Dim dsUnit As System.Data.DataSet
        dsUnit = reports.GetInfoRegionData

        If dsUnit.Tables(0).Rows.Count > 0 Then
            For i As Int16 = 0 To dsUnit.Tables(0).Rows.Count - 1
                rUnit = dsUnit.Tables(0).Rows(i)
                cmbTarget.Items.Add(New ListItem("Region-" & rUnit("Unit_Region"), "region," & rUnit("Unit_Region")))
            Next
        End If
        dsUnit.Dispose()
    End Sub

    ''' <summary>
    ''' Recomputes the URL first so the popup uses the current selections, and writes the script
    ''' only when the stored URL is not empty.
    ''' </summary>
    Private Sub btRunReport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btRunReport.Click
        RefreshReportURL()
        If Session("ReportViewer.Url") <> "" Then
            Me.FindControl("javaInject").Visible = True
            ' The URL is JavaScript-string encoded because it sits inside a single-quoted literal;
            ' the window is sized to the available screen less 26 pixels in width and 50 in
            ' height, and Page_Load hides the literal again on the next request.
            CType(Me.FindControl("javaInject"), Literal).Text =
            "<script language=""Javascript"">" & vbCrLf &
            "function popupwindow(url)" & vbCrLf &
            "{" & vbCrLf &
            "var w = screen.availWidth - 26;" & vbCrLf &
            "var h = screen.availHeight - 50;" & vbCrLf &
            "window.open(url,'_blank','width=' + w + ',height=' + h + ',top=5,left=6,status=no,toolbar=no,scrollbars=yes,menubar=no,location=no, resizable=yes, state=1');" & vbCrLf &
            "}" & vbCrLf &
            " popupwindow('" & HttpUtility.JavaScriptStringEncode(CStr(Session("ReportViewer.Url"))) & "');" & vbCrLf &
            "</script>"
        End If
    End Sub
End Class
