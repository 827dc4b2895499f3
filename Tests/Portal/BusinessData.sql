-- Sample data for the business modules' tests: region R1 with district D1 and the units 1001,
-- 1002 and 1003, whose manager is the admin user; the fiscal calendar (weeks Monday to Sunday)
-- and the units' days from 120 days back to today; commits, contacts and reports. Two batches:
-- the portal database's, then the CyvoFen data database's.
INSERT INTO OrgTypes (Name, OrgTypeCode, OrgMembersType) VALUES ('Unit', 'Unit', 0)
INSERT INTO OrgTypes (Name, OrgTypeCode, OrgMembersType) VALUES ('District', 'District', 1)
INSERT INTO OrgTypes (Name, OrgTypeCode, OrgMembersType) VALUES ('Region', 'Region', 2)
INSERT INTO Orgs (OrgTypeID, Name, OrgCode) VALUES (3, 'North', 'R1')
INSERT INTO Orgs (OrgTypeID, Name, OrgCode) VALUES (2, 'Lakeside', 'D1')
INSERT INTO Orgs (OrgTypeID, Name, OrgCode) VALUES (1, 'Harbor', '1001')
INSERT INTO Orgs (OrgTypeID, Name, OrgCode) VALUES (1, 'Mill Street', '1002')
INSERT INTO Orgs (OrgTypeID, Name, OrgCode) VALUES (1, 'Airport', '1003')
INSERT INTO OrgMemberOrgs (OrgID, MemberOrgID) SELECT 1, 2 UNION ALL SELECT 2, 3 UNION ALL SELECT 2, 4 UNION ALL SELECT 2, 5
INSERT INTO OrgRights (OrgTypeID, Name, RightsCode) VALUES (1, 'Review unit sales', 'ReviewSalesUnit')
INSERT INTO OrgRights (OrgTypeID, Name, RightsCode) VALUES (2, 'Review district sales', 'ReviewSalesDistrict')
INSERT INTO OrgRights (OrgTypeID, Name, RightsCode) VALUES (3, 'Review region sales', 'ReviewSalesRegion')
INSERT INTO OrgRoles (OrgTypeID, Name, RoleCode) VALUES (1, 'Unit Manager', 'UM')
INSERT INTO OrgRoles (OrgTypeID, Name, RoleCode) VALUES (2, 'District Manager', 'DM')
INSERT INTO OrgRoles (OrgTypeID, Name, RoleCode) VALUES (3, 'Region Manager', 'RM')
INSERT INTO OrgRoleRights (OrgRoleID, OrgRightID) SELECT 1, 1 UNION ALL SELECT 2, 2 UNION ALL SELECT 3, 3
INSERT INTO UserOrgRoles (UserID, OrgID, OrgRoleID) SELECT 1, 1, 3 UNION ALL SELECT 1, 2, 2 UNION ALL SELECT 1, 3, 1 UNION ALL SELECT 1, 4, 1 UNION ALL SELECT 1, 5, 1
INSERT INTO Contacts (ModuleID, Name, Role, Email, Contact1, Contact2)
SELECT ModuleID, 'Ann Baker', 'District Manager', 'ann@example.com', '555-0101', '' FROM Modules WHERE ModuleTitle = 'Contacts'
UNION ALL SELECT ModuleID, 'Carl Diaz', 'Payroll', 'carl@example.com', '555-0102', 'ext. 12' FROM Modules WHERE ModuleTitle = 'Contacts'
INSERT INTO Contacts (ModuleID, Name, Role, Email, Contact1, Contact2) VALUES (999, 'Other Module', '', '', '', '')
INSERT INTO Portal_Reports (Title, URLPrefix, busestartandenddates, bAll, bRegion, bDistrict, bUnit, bDateSelect, bWeek, bPeriod)
VALUES ('Sales Summary', 'http://reports.invalid/ReportServer?/Sales/Summary&rs:Command=Render', 1, 1, 1, 1, 1, 1, 1, 1)
INSERT INTO Portal_Reports (Title, URLPrefix, busestartandenddates, bAll, bDateSelect)
VALUES ('National Sales', 'http://reports.invalid/ReportServer?/Sales/National', 1, 1, 1)
INSERT INTO Portal_Reports (Title, URLPrefix, busedatetoproc, bUnit, bDay)
VALUES ('Daily Labor', 'http://reports.invalid/ReportServer?/Labor/Daily&rs:Command=Render', 1, 1, 1)
GO
USE cyvofen
INSERT INTO Dim_Unit (Unit_Key, Unit_Number, Unit_Description, Unit_Shortname, Unit_Region, Unit_District, Unit_Comp_Date, CompanyCode)
SELECT 3, '1001', 'Harbor restaurant', 'Harbor', 'R1', 'D1', '2020-01-01', 1
UNION ALL SELECT 4, '1002', 'Mill Street restaurant', 'Mill Street', 'R1', 'D1', '2020-01-01', 1
UNION ALL SELECT 5, '1003', 'Airport restaurant', 'Airport', 'R1', 'D1', NULL, 1
INSERT INTO tblNameMaj (Name) SELECT 'Entrees' UNION ALL SELECT 'Sides' UNION ALL SELECT 'Beverages' UNION ALL SELECT 'Desserts'
INSERT INTO tblAlertTargets (AlertName, Measure, TargetAmt, DataType, FormatString)
SELECT 'Labor %', 'LaborPct', 30, 'numeric', '0.0' UNION ALL SELECT 'Over/Short', 'OverShort', 5, 'numeric', '0.00'
DECLARE @today datetime, @d datetime, @n int
SET @today = DATEADD(day, DATEDIFF(day, 0, GETDATE()), 0)
SET @d = DATEADD(day, -120, @today)
WHILE @d <= DATEADD(day, 14, @today)
BEGIN
    SET @n = DATEDIFF(day, '2000-01-03', @d)
    INSERT INTO tblInfoFiscal (BusinessDate, FiscalYear, QuarterNum, PeriodNum, WeekSequenceNum, WeekEnd)
    VALUES (@d, YEAR(@d), CASE WHEN (DATEPART(dayofyear, @d) - 1) / 91 > 3 THEN 4 ELSE (DATEPART(dayofyear, @d) - 1) / 91 + 1 END,
        CASE WHEN (DATEPART(dayofyear, @d) - 1) / 28 > 12 THEN 13 ELSE (DATEPART(dayofyear, @d) - 1) / 28 + 1 END, @n / 7, CASE WHEN @n % 7 = 6 THEN 1 ELSE 0 END)
    SET @d = DATEADD(day, 1, @d)
END
-- Sales: 1002 sells 1.2 times 1001, 1003 0.8 times; labor: 1003 as much as 1002 (over 30 %).
INSERT INTO tblSales (UNITNUM, SALESDATE, DayPart, NetSales)
SELECT u.UNITNUM, f.BusinessDate, p.DayPart, ROUND((p.Base + (DATEDIFF(day, '2000-01-03', f.BusinessDate) % 7) * 20 + f.WeekSequenceNum % 3 * 40) * u.SalesFactor, 2)
FROM tblInfoFiscal f,
    (SELECT '1001' AS UNITNUM, 1.0 AS SalesFactor UNION ALL SELECT '1002', 1.2 UNION ALL SELECT '1003', 0.8) u,
    (SELECT 'Breakfast' AS DayPart, 300 AS Base UNION ALL SELECT 'Lunch', 800 UNION ALL SELECT 'Dinner', 1200) p
WHERE f.BusinessDate <= @today
INSERT INTO tblLabor (UNITNUM, SALESDATE, LaborCenterNum, LaborCenter, Hours, Dollars)
SELECT u.UNITNUM, f.BusinessDate, c.Num, c.Center, c.Hours * u.LaborFactor, ROUND(c.Hours * u.LaborFactor * c.Wage, 2)
FROM tblInfoFiscal f,
    (SELECT '1001' AS UNITNUM, 0.8 AS LaborFactor UNION ALL SELECT '1002', 1.0 UNION ALL SELECT '1003', 1.0) u,
    (SELECT 1 AS Num, 'FOH' AS Center, 24 AS Hours, 12 AS Wage UNION ALL SELECT 2, 'BOH', 20, 14 UNION ALL SELECT 3, 'MGT', 8, 25) c
WHERE f.BusinessDate <= @today
INSERT INTO tblPlan (UNITNUM, SALESDATE, PlanType, Sales, LaborHours, LaborDollars)
SELECT UNITNUM, SALESDATE, p.PlanType, SUM(NetSales) * p.Factor, 0, 0 FROM tblSales, (SELECT 'Budget' AS PlanType, 0.95 AS Factor UNION ALL SELECT 'Forecast', 1.05) p
GROUP BY UNITNUM, SALESDATE, p.PlanType, p.Factor
UPDATE tblPlan SET LaborHours = (SELECT SUM(Hours) FROM tblLabor l WHERE l.UNITNUM = tblPlan.UNITNUM AND l.SALESDATE = tblPlan.SALESDATE),
    LaborDollars = (SELECT SUM(Dollars) FROM tblLabor l WHERE l.UNITNUM = tblPlan.UNITNUM AND l.SALESDATE = tblPlan.SALESDATE)
INSERT INTO tblDSR (UNITNUM, SALESDATE, GLTITLE, AMOUNT)
SELECT UNITNUM, SALESDATE, 'Net Sales', SUM(NetSales) FROM tblSales GROUP BY UNITNUM, SALESDATE
INSERT INTO tblDSR (UNITNUM, SALESDATE, GLTITLE, AMOUNT)
SELECT UNITNUM, SALESDATE, 'Over/Short', CASE WHEN UNITNUM = '1002' AND DATEDIFF(day, '2000-01-03', SALESDATE) % 7 = 3 THEN -7.5 ELSE 0.25 END
FROM tblDSR WHERE GLTITLE = 'Net Sales'
INSERT INTO tblFCOSTN (UNITNUM, SALESDATE, INV_NUMBER, DESCR, MAJNAME, NUMSOLD, COST, EXTCOST, NETSALES)
SELECT u.UNITNUM, f.BusinessDate, i.Item, i.Descr, i.Major, i.Qty * u.SalesFactor + DATEDIFF(day, '2000-01-03', f.BusinessDate) % 7,
    i.Cost, (i.Qty * u.SalesFactor + DATEDIFF(day, '2000-01-03', f.BusinessDate) % 7) * i.Cost, (i.Qty * u.SalesFactor + DATEDIFF(day, '2000-01-03', f.BusinessDate) % 7) * i.Price
FROM tblInfoFiscal f,
    (SELECT '1001' AS UNITNUM, 10 AS SalesFactor UNION ALL SELECT '1002', 12 UNION ALL SELECT '1003', 8) u,
    (SELECT 'E100' AS Item, 'Burger' AS Descr, 'Entrees' AS Major, 4 AS Qty, 2.50 AS Cost, 8.00 AS Price
     UNION ALL SELECT 'E200', 'Chicken Plate', 'Entrees', 2, 3.75, 10.50
     UNION ALL SELECT 'S100', 'Fries', 'Sides', 5, 0.60, 3.00
     UNION ALL SELECT 'S200', 'Salad', 'Sides', 1, 1.20, 4.50
     UNION ALL SELECT 'B100', 'Soda', 'Beverages', 6, 0.25, 2.00
     UNION ALL SELECT 'D100', 'Pie', 'Desserts', 1, 0.90, 3.50) i
WHERE f.BusinessDate <= @today
-- Commits: 1001 up to yesterday, each loaded at 11:00 the next day (after the 10:00 due time),
-- 1002 up to today, 1003 up to five days back (late), both loaded at 6:00 the next day; payroll
-- periods end every 14 days, 1003's last one committed is a period older.
INSERT INTO tblDSRIntegrity (UNITNUM, SALESDATE, MGRCOMMITTED, TimeStmp)
SELECT u.UNITNUM, f.BusinessDate, '1', DATEADD(hour, u.LoadedHours, f.BusinessDate)
FROM tblInfoFiscal f, (SELECT '1001' AS UNITNUM, 1 AS DaysBack, 35 AS LoadedHours UNION ALL SELECT '1002', 0, 30 UNION ALL SELECT '1003', 5, 30) u
WHERE f.BusinessDate <= DATEADD(day, -u.DaysBack, @today)
INSERT INTO tblPayrollIntegrity (Unitnum, PayPeriodEndDate, [Commit], TimeStmp)
SELECT u.UNITNUM, f.BusinessDate, 1, DATEADD(day, 2, f.BusinessDate)
FROM tblInfoFiscal f, (SELECT '1001' AS UNITNUM, 0 AS DaysBack UNION ALL SELECT '1002', 0 UNION ALL SELECT '1003', 15) u
WHERE f.WeekEnd = 1 AND f.WeekSequenceNum % 2 = 0 AND f.BusinessDate <= DATEADD(day, -u.DaysBack, @today)
INSERT INTO tblPayrollFlashIntegrity (Unitnum, PayPeriodEndDate, [Commit], TimeStmp)
SELECT Unitnum, PayPeriodEndDate, 1, TimeStmp FROM tblPayrollIntegrity
GO
