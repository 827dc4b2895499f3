Imports System.Data.SqlClient

Namespace ASPNET.StarterKit.Portal

    ''' <summary>
    ''' What the reports viewer offers: the reports (portal database, table Portal_Reports) and the
    ''' dates, units, districts and regions to run them for (CyvoFen data database). Dates are
    ''' mm/dd/yyyy; a DateData value is "start,end".
    ''' </summary>
    Public Class ReportsViewerDB

        ''' <summary>
        ''' One row per report, in a stable order: Title, URLPrefix (the report server's address
        ''' with the report, up to its query string) and the flags of the dates it takes
        ''' (busestartandenddates, buseenddate, busedatetoproc), of its rollups (bAll, bRegion,
        ''' bDistrict, bUnit) and of its ranges (bDateSelect, bDay, bWeek, bFlashPayPeriod,
        ''' bCommitedPayPeriod, bPeriod, bQuarter).
        ''' </summary>
        Public Function GetReportsViewer() As DataSet
            Return Query(NetSetting("ConnectionString"), "select * from Portal_Reports order by ReportID")
        End Function

        ''' <summary>
        ''' The fiscal weeks begun by today, newest first: EndDate, DateData.
        ''' </summary>
        Public Function GetDateDataForWeeks() As DataSet
            Return Query(CyvoFenConnectionString, "select convert(varchar(10), EndDate, 101) as EndDate, convert(varchar(10), StartDate, 101) + ',' + convert(varchar(10), EndDate, 101) as DateData from viewTrendDateWeeks where StartDate <= getdate() order by WeekSequenceNum desc")
        End Function

        ''' <summary>
        ''' The fiscal periods begun by today, newest first: PeriodYear ("P3 2024"), DateData.
        ''' </summary>
        Public Function GetDateDataForPeriods() As DataSet
            Return Query(CyvoFenConnectionString, "select 'P' + cast(PeriodNum as varchar(2)) + ' ' + cast(FiscalYear as varchar(4)) as PeriodYear, convert(varchar(10), StartDate, 101) + ',' + convert(varchar(10), EndDate, 101) as DateData from viewTrendDatePeriods where StartDate <= getdate() order by PeriodSequenceNum desc")
        End Function

        ''' <summary>
        ''' The fiscal quarters begun by today, newest first: QuarterYear ("Q1 2024"), DateData.
        ''' </summary>
        Public Function GetDateDataForQuarters() As DataSet
            Return Query(CyvoFenConnectionString, "select 'Q' + cast(QuarterNum as varchar(1)) + ' ' + cast(FiscalYear as varchar(4)) as QuarterYear, convert(varchar(10), min(BusinessDate), 101) + ',' + convert(varchar(10), max(BusinessDate), 101) as DateData from tblInfoFiscal group by FiscalYear, QuarterNum having min(BusinessDate) <= getdate() order by FiscalYear desc, QuarterNum desc")
        End Function

        ''' <summary>
        ''' UnitDesc, Unit_Number.
        ''' </summary>
        Public Function GetInfoUnitData() As DataSet
            Return Query(CyvoFenConnectionString, "select Unit_Number + ' ' + isnull(Unit_Shortname, '') as UnitDesc, Unit_Number from Dim_Unit order by Unit_Number")
        End Function

        Public Function GetInfoDistrictData() As DataSet
            Return Query(CyvoFenConnectionString, "select distinct Unit_District from Dim_Unit where Unit_District <> '' order by Unit_District")
        End Function

        Public Function GetInfoRegionData() As DataSet
            Return Query(CyvoFenConnectionString, "select distinct Unit_Region from Dim_Unit where Unit_Region <> '' order by Unit_Region")
        End Function

        Private Function Query(ByVal connectionString As String, ByVal sql As String) As DataSet
            Dim result As New DataSet
            AddTable(result, "Data", sql, New SqlConnection(connectionString))
            Return result
        End Function

    End Class

End Namespace
