-- CyvoFen data database (appSetting "CyvoFenConnectionString"): the version table that the
-- portal's start checks read, and the units.

CREATE TABLE tblVersion (
    version float NOT NULL
)
GO
INSERT INTO tblVersion (version) VALUES (1.1)
GO
-- The units (restaurants); Unit_Key is the unit's organisation (OrgID) in the portal database.
CREATE TABLE Dim_Unit (
    Unit_Key int NOT NULL PRIMARY KEY,
    Unit_Number nvarchar(20) NULL,
    Unit_Description nvarchar(100) NULL,
    Unit_Shortname nvarchar(50) NULL,
    Unit_Region nvarchar(50) NULL,
    Unit_District nvarchar(50) NULL,
    Unit_Comp_Date datetime NULL,
    Unit_Close_Date datetime NULL,
    CompanyCode int NULL
)
GO
-- Business data (the business modules): the fiscal calendar, the daily sales,
-- labor, item sales and the commits of each unit, the plan figures, and the alert targets; the
-- trend views and procedures that modCyvoFen's GetTrendDates and GetTrendData name; sp_Unit_Update.
-- Unit lists reach the procedures as '1001,1002'.

-- The fiscal calendar, one row per business day: weeks are numbered in sequence, WeekEnd marks
-- a week's last day.
CREATE TABLE tblInfoFiscal (
    BusinessDate datetime NOT NULL PRIMARY KEY,
    FiscalYear int NOT NULL,
    QuarterNum int NOT NULL,
    PeriodNum int NOT NULL,
    WeekSequenceNum int NOT NULL,
    WeekEnd bit NOT NULL DEFAULT 0
)
GO
-- A unit's daily sales report by general ledger title (e.g. 'Net Sales', 'Over/Short').
CREATE TABLE tblDSR (
    UNITNUM nvarchar(20) NOT NULL,
    SALESDATE datetime NOT NULL,
    GLTITLE nvarchar(50) NOT NULL,
    AMOUNT money NOT NULL
)
GO
-- A unit's daily net sales by day part.
CREATE TABLE tblSales (
    UNITNUM nvarchar(20) NOT NULL,
    SALESDATE datetime NOT NULL,
    DayPart nvarchar(20) NOT NULL,
    NetSales money NOT NULL
)
GO
-- A unit's daily labor by labor center.
CREATE TABLE tblLabor (
    UNITNUM nvarchar(20) NOT NULL,
    SALESDATE datetime NOT NULL,
    LaborCenterNum int NOT NULL,
    LaborCenter nvarchar(20) NOT NULL,
    Hours float NOT NULL,
    Dollars money NOT NULL
)
GO
-- A unit's planned day: PlanType 'Budget' or 'Forecast'.
CREATE TABLE tblPlan (
    UNITNUM nvarchar(20) NOT NULL,
    SALESDATE datetime NOT NULL,
    PlanType nvarchar(10) NOT NULL,
    Sales money NOT NULL,
    LaborHours float NOT NULL,
    LaborDollars money NOT NULL
)
GO
-- The menu's major categories, and a unit's daily sales of each inventory item.
CREATE TABLE tblNameMaj (
    Name nvarchar(50) NOT NULL PRIMARY KEY
)
GO
CREATE TABLE tblFCOSTN (
    UNITNUM nvarchar(20) NOT NULL,
    SALESDATE datetime NOT NULL,
    INV_NUMBER nvarchar(20) NOT NULL,
    DESCR nvarchar(50) NOT NULL,
    MAJNAME nvarchar(50) NOT NULL,
    NUMSOLD int NOT NULL,
    COST money NOT NULL,
    EXTCOST money NOT NULL,
    NETSALES money NOT NULL
)
GO
-- Commits: a unit manager commits a day's sales, and a pay period's payroll (flash or final).
CREATE TABLE tblDSRIntegrity (
    UNITNUM nvarchar(20) NOT NULL,
    SALESDATE datetime NOT NULL,
    MGRCOMMITTED nvarchar(1) NOT NULL DEFAULT '0',
    TimeStmp datetime NULL
)
GO
CREATE TABLE tblPayrollIntegrity (
    Unitnum nvarchar(20) NOT NULL,
    PayPeriodEndDate datetime NOT NULL,
    [Commit] bit NOT NULL DEFAULT 0,
    TimeStmp datetime NULL
)
GO
CREATE TABLE tblPayrollFlashIntegrity (
    Unitnum nvarchar(20) NOT NULL,
    PayPeriodEndDate datetime NOT NULL,
    [Commit] bit NOT NULL DEFAULT 0,
    TimeStmp datetime NULL
)
GO
-- Alert targets: a unit's day whose Measure (see viewAlertMeasures) is over TargetAmt is an
-- alert; DataType and FormatString format the amounts (modCyvoFen.FormatData).
CREATE TABLE tblAlertTargets (
    AlertName nvarchar(50) NOT NULL,
    Measure nvarchar(20) NOT NULL,
    TargetAmt float NOT NULL,
    DataType nvarchar(20) NOT NULL,
    FormatString nvarchar(20) NULL
)
GO
CREATE VIEW viewAlertMeasures AS
SELECT s.UNITNUM, s.SALESDATE, 'LaborPct' AS Measure,
    100.0 * (SELECT SUM(l.Dollars) FROM tblLabor l WHERE l.UNITNUM = s.UNITNUM AND l.SALESDATE = s.SALESDATE) / NULLIF(s.Sales, 0) AS Amount
FROM (SELECT UNITNUM, SALESDATE, SUM(NetSales) AS Sales FROM tblSales GROUP BY UNITNUM, SALESDATE) s
UNION ALL
SELECT UNITNUM, SALESDATE, 'OverShort', ABS(AMOUNT) FROM tblDSR WHERE GLTITLE = 'Over/Short'
GO
-- The fiscal weeks and periods with their first and last days.
CREATE VIEW viewTrendDateWeeks AS
SELECT WeekSequenceNum, MIN(BusinessDate) AS StartDate, MAX(BusinessDate) AS EndDate
FROM tblInfoFiscal GROUP BY WeekSequenceNum
GO
CREATE VIEW viewTrendDatePeriods AS
SELECT FiscalYear * 13 + PeriodNum AS PeriodSequenceNum, FiscalYear, PeriodNum, MIN(BusinessDate) AS StartDate, MAX(BusinessDate) AS EndDate
FROM tblInfoFiscal GROUP BY FiscalYear, PeriodNum
GO
-- The trend's periods around @TrendDateCurrent: Period 0 is the current one, before it -1, -2...
-- @TrendType is Day, Week or Period.
CREATE PROCEDURE PortalGetTrendDates
    @TrendType varchar(10),
    @TrendDateCurrent datetime,
    @TrendLengthPrior int,
    @TrendLengthFuture int
AS
SET NOCOUNT ON
DECLARE @current int
IF @TrendType = 'Day'
    SELECT CONVERT(varchar(10), BusinessDate, 101) AS Label, DATEDIFF(day, @TrendDateCurrent, BusinessDate) AS Period, BusinessDate AS StartDate, BusinessDate AS EndDate
    FROM tblInfoFiscal
    WHERE BusinessDate >= DATEADD(day, -@TrendLengthPrior, @TrendDateCurrent) AND BusinessDate <= DATEADD(day, @TrendLengthFuture, @TrendDateCurrent)
    ORDER BY BusinessDate
ELSE IF @TrendType = 'Period'
BEGIN
    SELECT @current = FiscalYear * 13 + PeriodNum FROM tblInfoFiscal WHERE BusinessDate = @TrendDateCurrent
    SELECT 'P' + CAST(PeriodNum AS varchar(2)) + ' ' + CAST(FiscalYear AS varchar(4)) AS Label, PeriodSequenceNum - @current AS Period, StartDate, EndDate
    FROM viewTrendDatePeriods
    WHERE PeriodSequenceNum >= @current - @TrendLengthPrior AND PeriodSequenceNum <= @current + @TrendLengthFuture
    ORDER BY PeriodSequenceNum
END
ELSE
BEGIN
    SELECT @current = WeekSequenceNum FROM tblInfoFiscal WHERE BusinessDate = @TrendDateCurrent
    SELECT CONVERT(varchar(10), EndDate, 101) AS Label, WeekSequenceNum - @current AS Period, StartDate, EndDate
    FROM viewTrendDateWeeks
    WHERE WeekSequenceNum >= @current - @TrendLengthPrior AND WeekSequenceNum <= @current + @TrendLengthFuture
    ORDER BY WeekSequenceNum
END
GO
-- Trend views, named viewTrend<Parts> (the parts), viewTrend<Type><View>By<Parts> (a unit's day
-- by part) and viewTrend<Type><View>Budget/Forecast/Average (a unit's day): net sales by day
-- part, labor hours by labor center. Average is the day's share of the unit's 13-week average.
CREATE VIEW viewTrendDayParts AS
SELECT DISTINCT DayPart AS Part FROM tblSales
GO
CREATE VIEW viewTrendSalesNetByDayParts AS
SELECT DayPart AS Part, SALESDATE AS SalesDate, UNITNUM, NetSales AS Data FROM tblSales
GO
CREATE VIEW viewTrendSalesNetBudget AS
SELECT SALESDATE AS SalesDate, UNITNUM, Sales AS Data FROM tblPlan WHERE PlanType = 'Budget'
GO
CREATE VIEW viewTrendSalesNetForecast AS
SELECT SALESDATE AS SalesDate, UNITNUM, Sales AS Data FROM tblPlan WHERE PlanType = 'Forecast'
GO
CREATE VIEW viewTrendSalesNetAverage AS
SELECT d.SALESDATE AS SalesDate, d.UNITNUM,
    (SELECT SUM(s.NetSales) FROM tblSales s WHERE s.UNITNUM = d.UNITNUM AND s.SALESDATE >= DATEADD(day, -91, d.SALESDATE) AND s.SALESDATE < d.SALESDATE) / 91 AS Data
FROM (SELECT DISTINCT UNITNUM, SALESDATE FROM tblSales) d
GO
CREATE VIEW viewTrendLaborCenters AS
SELECT DISTINCT LaborCenter AS Part FROM tblLabor
GO
CREATE VIEW viewTrendLaborHoursByLaborCenters AS
SELECT LaborCenter AS Part, SALESDATE AS SalesDate, UNITNUM, Hours AS Data FROM tblLabor
GO
CREATE VIEW viewTrendLaborHoursBudget AS
SELECT SALESDATE AS SalesDate, UNITNUM, LaborHours AS Data FROM tblPlan WHERE PlanType = 'Budget'
GO
CREATE VIEW viewTrendLaborHoursForecast AS
SELECT SALESDATE AS SalesDate, UNITNUM, LaborHours AS Data FROM tblPlan WHERE PlanType = 'Forecast'
GO
CREATE VIEW viewTrendLaborHoursAverage AS
SELECT d.SALESDATE AS SalesDate, d.UNITNUM,
    (SELECT SUM(l.Hours) FROM tblLabor l WHERE l.UNITNUM = d.UNITNUM AND l.SALESDATE >= DATEADD(day, -91, d.SALESDATE) AND l.SALESDATE < d.SALESDATE) / 91 AS Data
FROM (SELECT DISTINCT UNITNUM, SALESDATE FROM tblLabor) d
GO
-- Labor percentage (labor dollars of the sales) and productivity (sales per labor hour) of the
-- units in @unitlist from @startdate to @enddate: actual, budget and forecast. A labor center
-- is chosen by its number, or with @LaborCenterNum 0 by its abbreviation.
CREATE PROCEDURE GetLaborPercentActualByLaborCenterNum
    @unitlist varchar(1000),
    @LaborCenterNum int,
    @LaborCenterAbbr varchar(20),
    @startdate datetime,
    @enddate datetime
AS
SET NOCOUNT ON
SELECT (SELECT SUM(Dollars) FROM tblLabor WHERE CHARINDEX(',' + UNITNUM + ',', ',' + @unitlist + ',') > 0 AND SALESDATE >= @startdate AND SALESDATE <= @enddate
        AND (LaborCenterNum = @LaborCenterNum OR (@LaborCenterNum = 0 AND LaborCenter = @LaborCenterAbbr)))
    / NULLIF((SELECT SUM(NetSales) FROM tblSales WHERE CHARINDEX(',' + UNITNUM + ',', ',' + @unitlist + ',') > 0 AND SALESDATE >= @startdate AND SALESDATE <= @enddate), 0) AS LaborPercent
GO
CREATE PROCEDURE GetLaborProdActual
    @unitlist varchar(1000),
    @startdate datetime,
    @enddate datetime
AS
SET NOCOUNT ON
SELECT (SELECT SUM(NetSales) FROM tblSales WHERE CHARINDEX(',' + UNITNUM + ',', ',' + @unitlist + ',') > 0 AND SALESDATE >= @startdate AND SALESDATE <= @enddate)
    / NULLIF((SELECT SUM(Hours) FROM tblLabor WHERE CHARINDEX(',' + UNITNUM + ',', ',' + @unitlist + ',') > 0 AND SALESDATE >= @startdate AND SALESDATE <= @enddate), 0) AS LaborProductivity
GO
CREATE PROCEDURE GetLaborPercentBudget
    @unitlist varchar(1000),
    @startdate datetime,
    @enddate datetime
AS
SET NOCOUNT ON
SELECT SUM(LaborDollars) / NULLIF(SUM(Sales), 0) AS LaborPercent FROM tblPlan
WHERE PlanType = 'Budget' AND CHARINDEX(',' + UNITNUM + ',', ',' + @unitlist + ',') > 0 AND SALESDATE >= @startdate AND SALESDATE <= @enddate
GO
CREATE PROCEDURE GetLaborPercentForecast
    @unitlist varchar(1000),
    @startdate datetime,
    @enddate datetime
AS
SET NOCOUNT ON
SELECT SUM(LaborDollars) / NULLIF(SUM(Sales), 0) AS LaborPercent FROM tblPlan
WHERE PlanType = 'Forecast' AND CHARINDEX(',' + UNITNUM + ',', ',' + @unitlist + ',') > 0 AND SALESDATE >= @startdate AND SALESDATE <= @enddate
GO
CREATE PROCEDURE GetLaborProdBudget
    @unitlist varchar(1000),
    @startdate datetime,
    @enddate datetime
AS
SET NOCOUNT ON
SELECT SUM(Sales) / NULLIF(SUM(LaborHours), 0) AS LaborProductivity FROM tblPlan
WHERE PlanType = 'Budget' AND CHARINDEX(',' + UNITNUM + ',', ',' + @unitlist + ',') > 0 AND SALESDATE >= @startdate AND SALESDATE <= @enddate
GO
CREATE PROCEDURE GetLaborProdForecast
    @unitlist varchar(1000),
    @startdate datetime,
    @enddate datetime
AS
SET NOCOUNT ON
SELECT SUM(Sales) / NULLIF(SUM(LaborHours), 0) AS LaborProductivity FROM tblPlan
WHERE PlanType = 'Forecast' AND CHARINDEX(',' + UNITNUM + ',', ',' + @unitlist + ',') > 0 AND SALESDATE >= @startdate AND SALESDATE <= @enddate
GO
-- 13-week averages for the units in @unitlist before @datetoproc: of the same weekday
-- (SameDay: the 13 days 7, 14 ... 91 days before) or of a week (Weekly: the 91 days before,
-- divided by 13). Sales, labor hours, labor dollars, labor percentage and productivity.
CREATE PROCEDURE Get13AvgSalesSameDayActual
    @unitlist varchar(1000),
    @datetoproc datetime
AS
SET NOCOUNT ON
SELECT SUM(NetSales) / 13 AS Average FROM tblSales
WHERE CHARINDEX(',' + UNITNUM + ',', ',' + @unitlist + ',') > 0 AND SALESDATE >= DATEADD(day, -91, @datetoproc) AND SALESDATE < @datetoproc
    AND DATEDIFF(day, SALESDATE, @datetoproc) % 7 = 0
GO
CREATE PROCEDURE Get13AvgSalesWeeklyActual
    @unitlist varchar(1000),
    @datetoproc datetime
AS
SET NOCOUNT ON
SELECT SUM(NetSales) / 13 AS Average FROM tblSales
WHERE CHARINDEX(',' + UNITNUM + ',', ',' + @unitlist + ',') > 0 AND SALESDATE >= DATEADD(day, -91, @datetoproc) AND SALESDATE < @datetoproc
GO
CREATE PROCEDURE Get13AvgHoursSameDayActual
    @unitlist varchar(1000),
    @datetoproc datetime
AS
SET NOCOUNT ON
SELECT SUM(Hours) / 13 AS Average FROM tblLabor
WHERE CHARINDEX(',' + UNITNUM + ',', ',' + @unitlist + ',') > 0 AND SALESDATE >= DATEADD(day, -91, @datetoproc) AND SALESDATE < @datetoproc
    AND DATEDIFF(day, SALESDATE, @datetoproc) % 7 = 0
GO
CREATE PROCEDURE Get13AvgHoursWeeklyActual
    @unitlist varchar(1000),
    @datetoproc datetime
AS
SET NOCOUNT ON
SELECT SUM(Hours) / 13 AS Average FROM tblLabor
WHERE CHARINDEX(',' + UNITNUM + ',', ',' + @unitlist + ',') > 0 AND SALESDATE >= DATEADD(day, -91, @datetoproc) AND SALESDATE < @datetoproc
GO
CREATE PROCEDURE Get13AvgDollarsSameDayActual
    @unitlist varchar(1000),
    @datetoproc datetime
AS
SET NOCOUNT ON
SELECT SUM(Dollars) / 13 AS Average FROM tblLabor
WHERE CHARINDEX(',' + UNITNUM + ',', ',' + @unitlist + ',') > 0 AND SALESDATE >= DATEADD(day, -91, @datetoproc) AND SALESDATE < @datetoproc
    AND DATEDIFF(day, SALESDATE, @datetoproc) % 7 = 0
GO
CREATE PROCEDURE Get13AvgDollarsWeeklyActual
    @unitlist varchar(1000),
    @datetoproc datetime
AS
SET NOCOUNT ON
SELECT SUM(Dollars) / 13 AS Average FROM tblLabor
WHERE CHARINDEX(',' + UNITNUM + ',', ',' + @unitlist + ',') > 0 AND SALESDATE >= DATEADD(day, -91, @datetoproc) AND SALESDATE < @datetoproc
GO
CREATE PROCEDURE Get13AvgPercentSameDayActual
    @unitlist varchar(1000),
    @datetoproc datetime
AS
SET NOCOUNT ON
SELECT (SELECT SUM(Dollars) FROM tblLabor WHERE CHARINDEX(',' + UNITNUM + ',', ',' + @unitlist + ',') > 0 AND SALESDATE >= DATEADD(day, -91, @datetoproc) AND SALESDATE < @datetoproc AND DATEDIFF(day, SALESDATE, @datetoproc) % 7 = 0)
    / NULLIF((SELECT SUM(NetSales) FROM tblSales WHERE CHARINDEX(',' + UNITNUM + ',', ',' + @unitlist + ',') > 0 AND SALESDATE >= DATEADD(day, -91, @datetoproc) AND SALESDATE < @datetoproc AND DATEDIFF(day, SALESDATE, @datetoproc) % 7 = 0), 0) AS Average
GO
CREATE PROCEDURE Get13AvgPercentWeeklyActual
    @unitlist varchar(1000),
    @datetoproc datetime
AS
SET NOCOUNT ON
SELECT (SELECT SUM(Dollars) FROM tblLabor WHERE CHARINDEX(',' + UNITNUM + ',', ',' + @unitlist + ',') > 0 AND SALESDATE >= DATEADD(day, -91, @datetoproc) AND SALESDATE < @datetoproc)
    / NULLIF((SELECT SUM(NetSales) FROM tblSales WHERE CHARINDEX(',' + UNITNUM + ',', ',' + @unitlist + ',') > 0 AND SALESDATE >= DATEADD(day, -91, @datetoproc) AND SALESDATE < @datetoproc), 0) AS Average
GO
CREATE PROCEDURE Get13AvgProdSameDayActual
    @unitlist varchar(1000),
    @datetoproc datetime
AS
SET NOCOUNT ON
SELECT (SELECT SUM(NetSales) FROM tblSales WHERE CHARINDEX(',' + UNITNUM + ',', ',' + @unitlist + ',') > 0 AND SALESDATE >= DATEADD(day, -91, @datetoproc) AND SALESDATE < @datetoproc AND DATEDIFF(day, SALESDATE, @datetoproc) % 7 = 0)
    / NULLIF((SELECT SUM(Hours) FROM tblLabor WHERE CHARINDEX(',' + UNITNUM + ',', ',' + @unitlist + ',') > 0 AND SALESDATE >= DATEADD(day, -91, @datetoproc) AND SALESDATE < @datetoproc AND DATEDIFF(day, SALESDATE, @datetoproc) % 7 = 0), 0) AS Average
GO
CREATE PROCEDURE Get13AvgProdWeeklyActual
    @unitlist varchar(1000),
    @datetoproc datetime
AS
SET NOCOUNT ON
SELECT (SELECT SUM(NetSales) FROM tblSales WHERE CHARINDEX(',' + UNITNUM + ',', ',' + @unitlist + ',') > 0 AND SALESDATE >= DATEADD(day, -91, @datetoproc) AND SALESDATE < @datetoproc)
    / NULLIF((SELECT SUM(Hours) FROM tblLabor WHERE CHARINDEX(',' + UNITNUM + ',', ',' + @unitlist + ',') > 0 AND SALESDATE >= DATEADD(day, -91, @datetoproc) AND SALESDATE < @datetoproc), 0) AS Average
GO
-- A unit's details, by its organisation (modCyvoFen.UpdateUnit).
CREATE PROCEDURE sp_Unit_Update
    @OrgID int,
    @UnitNum nvarchar(20),
    @UnitShortName nvarchar(50),
    @Description nvarchar(100),
    @Unit_Comp_Date varchar(30),
    @CompanyCode int,
    @Unit_Close_Date varchar(30)
AS
UPDATE Dim_Unit SET Unit_Number = @UnitNum, Unit_Shortname = @UnitShortName, Unit_Description = @Description,
    Unit_Comp_Date = NULLIF(@Unit_Comp_Date, ''), CompanyCode = @CompanyCode, Unit_Close_Date = NULLIF(@Unit_Close_Date, '')
WHERE Unit_Key = @OrgID
GO
