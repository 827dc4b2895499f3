Imports System.Drawing
Imports System.Globalization
Imports System.Text.RegularExpressions

''' <summary>
''' The portal started with the business sample data (BusinessData.sql): the admin manages the
''' units 1001, 1002 and 1003 of district D1 in region R1.
''' </summary>
Public Class BusinessSite
    Inherits PortalSite

    Public Sub New()
        For Each batch As String In Regex.Split(File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "Portal", "BusinessData.sql")), "^GO\s*$", RegexOptions.Multiline)
            If batch.Trim() <> "" Then Sql(batch)
        Next
    End Sub

End Class

''' <summary>
''' The business data modules on the Home tab, in the admin's browser session: commit grid, daily
''' sales flash, sales and labor graphs, sales hot list with its editor, alerts, reports viewer and
''' contacts.
''' </summary>
Public Class BusinessTests
    Implements IClassFixture(Of BusinessSite)

    Private ReadOnly _site As BusinessSite
    Private Shared ReadOnly Today As String = Date.Today.ToString("MM/dd/yyyy", CultureInfo.InvariantCulture)

    Public Sub New(ByVal site As BusinessSite)
        _site = site
    End Sub

    Private Function SignIn() As Browser
        Return Browser.SignIn(_site, "admin", "admin")
    End Function

    ''' <summary>
    ''' A module's part of the page, from its title to the next module's.
    ''' </summary>
    Private Shared Function Part(ByVal page As String, ByVal title As String) As String
        Return Regex.Match(page, ">" & Regex.Escape(title) & "</span>.*?(?=class=""ModuleTitle""|</form>)", RegexOptions.Singleline).Value
    End Function

    Private Function CyvoFen(ByVal command As String) As Object
        Return _site.Sql("USE cyvofen; " & command)
    End Function

    <Fact>
    Public Sub CommitGridColoursALateUnitUnlikeTheUnitsOnTime()
        Dim grid As String = Part(SignIn().Page, "Commit Status")
        ' 1001's sales of yesterday, the last day due, were loaded after the due time.
        Assert.Contains("<td>1001</td><td>Harbor</td><td style=""background-color:Yellow;"">", grid)
        Assert.Contains("<td>1002</td><td>Mill Street</td><td style=""background-color:LightGreen;"">" & Today & "<", grid)
        Assert.Matches("<td>1003</td><td>Airport</td><td style=""background-color:LightPink;"">[^<]*</td><td>[^<]*</td><td style=""background-color:LightPink;"">", grid)
    End Sub

    <Fact>
    Public Sub DailySalesFlashShowsEachUnitsFiguresAndTheirTotal()
        Dim flash As String = Part(SignIn().Page, "Daily Sales Flash")
        Dim total As Double = 0
        For Each unit As String In {"1001", "1002", "1003"}
            Dim sales As Double = CDbl(CyvoFen("SELECT AMOUNT FROM tblDSR WHERE UNITNUM = '" & unit & "' AND GLTITLE = 'Net Sales' AND SALESDATE = '" & Today & "'"))
            Assert.Matches(">" & unit & "</td><td[^>]*>" & Regex.Escape(sales.ToString("N2", CultureInfo.InvariantCulture)) & "</td>", flash)
            total += sales
        Next
        Assert.Matches("&nbsp;</td><td[^>]*>" & Regex.Escape(total.ToString("N2", CultureInfo.InvariantCulture)) & "</td>", flash)
    End Sub

    <Fact>
    Public Sub AlertsListTheDaysOverTarget()
        Dim alerts As String = Part(SignIn().Page, "Alerts")
        Assert.Matches("red\.gif'></td><td[^>]*>1003</td><td[^>]*>" & Today & "</td><td[^>]*>Labor %</td><td[^>]*>30\.0</td><td[^>]*>[3-9]\d\.\d</td>", alerts)
        Assert.DoesNotContain(">1001</td>", alerts)
    End Sub

    ''' <summary>
    ''' The height in pixels of the chart's last column (the current week), counted up from the
    ''' plot's bottom near the column's right edge, where no line crosses. The module's settings
    ''' make the chart 420 x 240 with margins 55, 10, 22 and 36: the plot runs from x 56 and down
    ''' to y 202, and its five columns of 61 with gaps of 8 put the last from x 340 to 400.
    ''' </summary>
    Private Shared Function CurrentColumnHeight(ByVal b As Browser, ByVal chart As String) As Integer
        Dim image As String = Regex.Match(Part(b.Page, chart), "Charter\.aspx\?img=[^""]+").Value
        Using bmp As New Bitmap(New MemoryStream(b.Download(image)))
            Dim height As Integer = 0
            Do
                Dim c As Color = bmp.GetPixel(395, 201 - height)
                If c.R > 245 AndAlso c.G > 245 AndAlso c.B > 245 Then Return height
                height += 1
            Loop While height < 178
            Return height
        End Using
    End Function

    <Fact>
    Public Sub SalesAndLaborGraphsDrawColumnsThatFollowTheData()
        Dim b As Browser = SignIn()
        Dim sales As Integer = CurrentColumnHeight(b, "Sales Graph")
        Dim labor As Integer = CurrentColumnHeight(b, "Labor Graph")
        Assert.InRange(sales, 5, 100)
        Assert.InRange(labor, 5, 100)
        Dim weekStart As String = "(SELECT MIN(BusinessDate) FROM tblInfoFiscal WHERE WeekSequenceNum = (SELECT WeekSequenceNum FROM tblInfoFiscal WHERE BusinessDate = '" & Today & "'))"
        CyvoFen("UPDATE tblSales SET NetSales = NetSales * 3 WHERE SALESDATE >= " & weekStart & "; UPDATE tblLabor SET Hours = Hours * 3 WHERE SALESDATE >= " & weekStart)
        Try
            b.Get("DesktopDefault.aspx")
            Assert.InRange(CurrentColumnHeight(b, "Sales Graph"), sales * 3 - 3, sales * 3 + 3)
            Assert.InRange(CurrentColumnHeight(b, "Labor Graph"), labor * 3 - 3, labor * 3 + 3)
        Finally
            CyvoFen("UPDATE tblSales SET NetSales = NetSales / 3 WHERE SALESDATE >= " & weekStart & "; UPDATE tblLabor SET Hours = Hours / 3 WHERE SALESDATE >= " & weekStart)
        End Try
    End Sub

    ''' <summary>
    ''' The item numbers in the hot list, in order.
    ''' </summary>
    Private Shared Function HotListItems(ByVal page As String) As String()
        Return Regex.Matches(Part(page, "Sales Hot List"), ">([A-Z]\d{3})</td>").Cast(Of Match).Select(Function(m) m.Groups(1).Value).ToArray()
    End Function

    <Fact>
    Public Sub HotListShowsTheItemsOfTheEditorsCategoriesInItsSort()
        Dim b As Browser = SignIn()
        Assert.Equal({"B100", "D100", "E100", "E200", "S100", "S200"}, HotListItems(b.Page).OrderBy(Function(i) i).ToArray())
        Dim sold As Object = CyvoFen("SELECT SUM(NUMSOLD) FROM tblFCOSTN WHERE SALESDATE = '" & Today & "'")
        Assert.Matches("&nbsp;</td><td[^>]*>&nbsp;</td><td[^>]*>" & sold.ToString() & "</td>", Part(b.Page, "Sales Hot List"))

        Dim settings As String = "Admin/modulesettings.aspx?tabid=1&mid=" & _site.Sql("SELECT ModuleID FROM Modules WHERE ModuleTitle = 'Sales Hot List'").ToString()
        b.Get(settings)
        b.PostBack(settings, "Create the default lists")
        b.PostBack(settings, "", "HotListNames", "List1")
        Assert.Contains("value=""OfNetPct DESC""", b.Page)
        Dim update As String = Regex.Match(b.Page, "__doPostBack\(&#39;([^&]*btnUpdateHotList)&#39;").Groups(1).Value
        b.PostBack(settings, "", "__EVENTTARGET", update, "HotListNames", "List1", "Categories\$1", "Desserts", "Categories\$2", "Entrees", "SortExpression", "NetSales")
        b.Get("DesktopDefault.aspx")
        Assert.Contains("<option selected=""selected"" value=""Top Sellers"">", b.Page)
        Assert.Equal({"D100", "E200", "E100"}, HotListItems(b.Page))
    End Sub

    <Fact>
    Public Sub ReportsViewerBuildsTheReportServersUrlFromTheChosenRollupAndDates()
        Dim b As Browser = SignIn()
        Dim rollup As String = Regex.Match(b.Page, "name=""([^""]*\$Rollup)""").Groups(1).Value
        b.PostBack("DesktopDefault.aspx", "", "__EVENTTARGET", rollup, rollup, "Unit:1002")
        b.PostBack("DesktopDefault.aspx", "Run Report")
        Dim url As String = Regex.Unescape(Regex.Match(b.Page, "popupwindow\('([^']*)'\)").Groups(1).Value)
        Assert.Equal("http://reports.invalid/ReportServer?/Sales/Summary&rs:Command=Render&startdate=" & Today & "&enddate=" & Today &
            "&reporttype=unit&reporton=1002&reportheadertext=For Unit 1002 " & Today & " To " & Today & "&rc:Parameters=False", url)

        ' A report for a rollup that the user holds no right for can't be run.
        Dim report As String = Regex.Match(b.Page, "name=""([^""]*\$cmbReport)""").Groups(1).Value
        b.PostBack("DesktopDefault.aspx", "", "__EVENTTARGET", report, report, "http://reports.invalid/ReportServer?/Sales/National")
        Assert.Contains(">National Sales</option>", b.Page)
        Assert.DoesNotContain("Run Report", Part(b.Page, "Reports Viewer"))
    End Sub

    <Fact>
    Public Sub ContactsListTheModulesContacts()
        Dim contacts As String = Part(SignIn().Page, "Contacts")
        Assert.Contains("<td>Ann Baker</td><td>District Manager</td><td>ann@example.com</td>", contacts)
        Assert.Contains("<td>Carl Diaz</td>", contacts)
        Assert.DoesNotContain("Other Module", contacts)
    End Sub

End Class
