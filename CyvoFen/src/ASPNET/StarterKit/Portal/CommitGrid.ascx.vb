Option Explicit On

Imports System.Configuration
Imports System.Data.SqlClient
Imports System.Web
Imports System.Data
Imports System.Web.UI.WebControls

Namespace ASPNET.StarterKit.Portal
    ''' <summary>
    ''' Lists each business unit's latest committed sales and payroll dates and colours them against
    ''' due rules that each module instance stores in Portal_CommitStatus.
    ''' </summary>
    Public MustInherit Class CommitGrid
        Inherits PortalModuleControl

        Protected WithEvents UnitCheckbox As CheckBox
        ''' <summary>
        ''' Days-back limits. If the module has no settings row they stay 0, so any date before
        ''' today is coloured pink.
        ''' </summary>
        Protected iDSRDaysBack, iPayrollDaysBack As Short
        ''' <summary>
        ''' Only TimeOfDay is used. A missing row leaves these at DateTime.MinValue, which is a time
        ''' of midnight.
        ''' </summary>
        Protected dtDSRHrDueIn, dtPayrollHrDueIn As DateTime
        Protected WithEvents myDataGrid As DataGrid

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

        Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
            Dim myCommand As SqlCommand

            ' DataBind, and so ItemDataBound, runs only here. This is why the threshold fields are
            ' needed only on the first load. On postback the grid comes back from view state.
            If Not IsPostBack Then
                Dim sqlConn As New SqlConnection(ConfigurationManager.AppSettings("ConnectionString"))
                Try
                Dim sqlReader As SqlDataReader
                Dim strSQL As String
                sqlConn.Open()
                strSQL = "SELECT TOP 1 DSRDaysBack, DSRHrDueIn, PayrollDaysBack, PayrollHrDueIn"
                strSQL = strSQL & " FROM Portal_CommitStatus"
                strSQL = strSQL & " WHERE ModuleId = @ModuleId"
                myCommand = New SqlCommand(strSQL, sqlConn)
                myCommand.Parameters.AddWithValue("@ModuleId", ModuleId)
                sqlReader = myCommand.ExecuteReader()
                ' With no settings row, the threshold fields keep their defaults.
                If sqlReader.HasRows Then
                    sqlReader.Read()
                    iDSRDaysBack = CShort(IIf(sqlReader.IsDBNull(sqlReader.GetOrdinal("DSRDaysBack")), 0, sqlReader("DSRDaysBack")))
                    iPayrollDaysBack = CShort(IIf(sqlReader.IsDBNull(sqlReader.GetOrdinal("PayrollDaysBack")), 0, sqlReader("PayrollDaysBack")))
                    dtDSRHrDueIn = CDate(IIf(sqlReader.IsDBNull(sqlReader.GetOrdinal("DSRHrDueIn")), Nothing, sqlReader("DSRHrDueIn")))
                    dtPayrollHrDueIn = CDate(IIf(sqlReader.IsDBNull(sqlReader.GetOrdinal("PayrollHrDueIn")), Nothing, sqlReader("PayrollHrDueIn")))
                End If
                sqlReader.Close()
                ' ConnectionString can only be changed while the connection is closed. The same
                ' object is then reused for the second database.
                sqlConn.Close()

                'Bind data to datagrid control
                '-----------------------------
                sqlConn.ConnectionString = ConfigurationManager.AppSettings("CyvofenConnectionString")
                sqlConn.Open()

                ' Three derived tables each hold a unit's latest committed date and the timestamp
                ' of that row. The full outer joins keep units that are missing from torreto,
                ' and ISNULL picks the first unit number present. The final inner join keys on the
                ' sales unit number, so only units with a committed sales date and a Dim_Unit row
                ' reach the grid.
                strSQL = "SELECT   ISNULL(_MaxSalesDates.UNITNUM, ISNULL(_MaxPayrollDates.Unitnum, _MaxPayFlashDates.Unitnum)) AS UnitNum, du.Unit_ShortName,"
                ' Style 101 renders mm/dd/yyyy and style 100 renders "mon dd yyyy hh:miAM". Cells
                ' are compared as text, and ItemDataBound reads them by position, so reordering
                ' columns shifts what gets coloured.
                strSQL &= " Convert(nvarchar,_MaxSalesDates.SalesDate, 101) as SalesDate,"
                strSQL &= " Convert(nvarchar,_MaxPayrollDates.PayrollDate, 101) as PayrollDate,"
                strSQL &= " Convert(nvarchar,_MaxSalesDates.TimeStmp, 100) as SalesLoaded,"
                strSQL &= " Convert(nvarchar,_MaxPayrollDates.TimeStmp, 100) as PayrollLoaded"
                strSQL &= " FROM   "
                strSQL &= " ("
                ' The payroll flash set adds only a unit number fallback. None of its dates are
                ' selected.
                strSQL &= " SELECT     MaxPayrollFlashdate.Unitnum, MaxPayrollFlashdate.PayrollFlashDate, dbo.tblPayrollFlashIntegrity.TimeStmp"
                strSQL &= " FROM         (SELECT     Unitnum, MAX(PayPeriodEndDate) AS PayrollFlashDate"
                strSQL &= " FROM         dbo.tblPayrollFlashIntegrity"
                strSQL &= " WHERE        ([Commit] = 1)"
                strSQL &= " GROUP BY Unitnum) MaxPayrollFlashdate INNER JOIN"
                strSQL &= " dbo.tblPayrollFlashIntegrity ON MaxPayrollFlashdate.Unitnum = dbo.tblPayrollFlashIntegrity.Unitnum AND "
                strSQL &= " MaxPayrollFlashdate.PayrollFlashDate = dbo.tblPayrollFlashIntegrity.PayPeriodEndDate"
                strSQL &= " ) AS   _MaxPayFlashDates FULL OUTER JOIN "
                strSQL &= " ("
                strSQL &= " SELECT     MaxSalesDates.UNITNUM, MaxSalesDates.SalesDate, dbo.tblDSRIntegrity.TimeStmp"
                strSQL &= " FROM         (SELECT     UNITNUM, MAX(SALESDATE) AS SalesDate"
                strSQL &= " FROM         dbo.tblDSRIntegrity"
                strSQL &= " WHERE      (MGRCOMMITTED = '1')"
                strSQL &= " GROUP BY UNITNUM) MaxSalesDates INNER JOIN"
                strSQL &= " dbo.tblDSRIntegrity ON MaxSalesDates.UNITNUM = dbo.tblDSRIntegrity.UNITNUM AND MaxSalesDates.SalesDate = dbo.tblDSRIntegrity.SALESDATE"
                strSQL &= " ) AS _MaxSalesDates "
                strSQL &= " ON _MaxPayFlashDates.Unitnum = _MaxSalesDates.UNITNUM "
                strSQL &= " FULL OUTER JOIN "
                strSQL &= " ("
                strSQL &= " SELECT     MaxPayrollDates.Unitnum, MaxPayrollDates.PayrollDate, dbo.tblPayrollIntegrity.TimeStmp"
                strSQL &= " FROM         (SELECT     Unitnum, MAX(PayPeriodEndDate) AS PayrollDate"
                strSQL &= " FROM         dbo.tblPayrollIntegrity"
                strSQL &= " WHERE        ([Commit] = 1)"
                strSQL &= " GROUP BY Unitnum) MaxPayrollDates INNER JOIN"
                strSQL &= " dbo.tblPayrollIntegrity ON MaxPayrollDates.Unitnum = dbo.tblPayrollIntegrity.Unitnum AND "
                strSQL &= " MaxPayrollDates.PayrollDate = dbo.tblPayrollIntegrity.PayPeriodEndDate"
                strSQL &= " ) AS _MaxPayrollDates "
                strSQL &= " ON _MaxSalesDates.UNITNUM = _MaxPayrollDates.Unitnum"
                strSQL &= " INNER JOIN Dim_Unit as du"
                strSQL &= " ON _MaxSalesDates.Unitnum = du.Unit_Number"
                strSQL &= " ORDER BY ISNULL(_MaxSalesDates.UNITNUM, ISNULL(_MaxPayrollDates.Unitnum, _MaxPayFlashDates.Unitnum))"

                ' The command still points at sqlConn, which now uses the second connection
                ' string. The old @ModuleId parameter must go because the new query has none.
                myCommand.Parameters.Clear()
                myCommand.CommandText = strSQL
                ' ItemDataBound fires per row inside DataBind, so the thresholds must already be
                ' loaded at this point.
                myDataGrid.DataSource = myCommand.ExecuteReader()
                myDataGrid.DataBind()
                myCommand.Dispose()
                sqlConn.Close()
                Finally
                    sqlConn.Dispose()
                End Try

                'Parse and set unit checkbox from session
                Dim cookieValue As String = CStr(HttpContext.Current.Session("UnitCheckboxState"))
                ' An unset session value converts to "" and leaves the checkbox as declared.
                If cookieValue <> "" Then
                    UnitCheckbox.Checked = CBool(cookieValue) 'The session value should be either True or False
                End If

                'Set visibility to active unit status only (if applicable)
                If UnitCheckbox.Checked = True Then
                    ' This must run after DataBind because it walks the bound Items.
                    GetActiveUnits()
                End If

                ' Non-admins cannot see the checkbox, but a True value in the session still
                ' filters their grid.
                If PortalSecurity.IsInRole("Admins") = True Then
                    UnitCheckbox.Visible = True
                Else
                    UnitCheckbox.Visible = False
                End If
            End If
        End Sub


        ''' <summary>
        ''' Hides every row whose unit number in cell 0 matches no row of the user's rights for the
        ''' operational-unit type. Rows are only hidden, never removed, so unchecking can show them
        ''' again.
        ''' </summary>
        Private Sub GetActiveUnits()
            Dim strRoleName As String = RightCodeFromConstant("REVIEW_SALES_UNIT")
            Dim strUnitName As String = OrgTypeCodeFromConstant("OPERATIONAL_UNIT")
            Dim userRightsTable As DataTable = PortalUser.CurrentUser.UserRightsTable
            Dim userRightsView As New DataView(userRightsTable)
            userRightsView.RowFilter = "OrgTypeCode='" & strUnitName & "' and RightsCode='" & strRoleName & "'"

            ' Matching checks every rights row, so this sort has no effect on which rows stay
            ' visible.
            userRightsView.Sort = "OrgCode, OrgName"

            Dim rowIndex As DataGridItem
            For Each rowIndex In myDataGrid.Items
                Dim bAdd As Boolean = False
                Dim rightIndex As DataRowView
                For Each rightIndex In userRightsView
                    ' Column 7 of the rights view must equal the cell text exactly.
                    If rowIndex.Cells(0).Text = rightIndex.Item(7) Then
                        bAdd = True
                    End If
                Next rightIndex
                If bAdd = False Then
                    rowIndex.Visible = False
                End If
            Next rowIndex
        End Sub


        ''' <summary>
        ''' Rules, applied separately to sales (cell 2) and payroll (cell 4). Non-date text,
        ''' including the blank rendered for a NULL, is pink. A date older than today minus DaysBack
        ''' is pink, and a newer one is green. Example: with DaysBack 1 on the 10th, the 8th is pink
        ''' and the 10th is green. On the boundary day (the 9th), yellow means the time in the
        ''' Loaded cell beside it (cell 3 or 5) is later than today's date plus the due time-of-day;
        ''' otherwise it is green.
        ''' </summary>
        Private Sub myDataGrid_ItemDataBound(ByVal sender As Object, ByVal e As DataGridItemEventArgs) Handles myDataGrid.ItemDataBound
            ' test for the ListItemType property of the row being bound
            ' to avoid the Header and Footer rows
            If (e.Item.ItemType <> ListItemType.Header) And _
               (e.Item.ItemType <> ListItemType.Footer) Then

                If IsDate(e.Item.Cells(2).Text) = False Then
                    e.Item.Cells(2).BackColor = Drawing.Color.LightPink
                Else
                    If DateAdd(DateInterval.Day, -iDSRDaysBack, System.DateTime.Now.Date) > CDate(e.Item.Cells(2).Text).Date Then
                        e.Item.Cells(2).BackColor = Drawing.Color.LightPink
                    Else
                        If System.DateTime.Now.Date.AddDays(-iDSRDaysBack) = DateTime.Parse(e.Item.Cells(2).Text).Date Then
                            If IsDate(e.Item.Cells(3).Text) AndAlso DateTime.Parse(e.Item.Cells(3).Text) > System.DateTime.Now.Date.AddTicks(dtDSRHrDueIn.TimeOfDay.Ticks) Then
                                e.Item.Cells(2).BackColor = Drawing.Color.Yellow
                            Else
                                e.Item.Cells(2).BackColor = Drawing.Color.LightGreen
                            End If
                        Else
                            e.Item.Cells(2).BackColor = Drawing.Color.LightGreen
                        End If
                    End If
                End If

                If IsDate(e.Item.Cells(4).Text) = False Then
                    e.Item.Cells(4).BackColor = Drawing.Color.LightPink
                Else
                    If DateAdd(DateInterval.Day, -iPayrollDaysBack, System.DateTime.Now.Date) > CDate(e.Item.Cells(4).Text).Date Then
                        e.Item.Cells(4).BackColor = Drawing.Color.LightPink
                    Else
                        If System.DateTime.Now.Date.AddDays(-iPayrollDaysBack) = DateTime.Parse(e.Item.Cells(4).Text).Date Then
                            If IsDate(e.Item.Cells(5).Text) AndAlso DateTime.Parse(e.Item.Cells(5).Text) > System.DateTime.Now.Date.AddTicks(dtPayrollHrDueIn.TimeOfDay.Ticks) Then
                                e.Item.Cells(4).BackColor = Drawing.Color.Yellow
                            Else
                                e.Item.Cells(4).BackColor = Drawing.Color.LightGreen
                            End If
                        Else
                            e.Item.Cells(4).BackColor = Drawing.Color.LightGreen
                        End If
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Unchecking shows every restored row. The state goes into the session so the next first
        ''' load applies it again.
        ''' </summary>
        Protected Sub UnitCheckBox_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles UnitCheckbox.CheckedChanged
            Dim rowIndex As DataGridItem
            If UnitCheckbox.Checked = False Then
                For Each rowIndex In myDataGrid.Items
                    rowIndex.Visible = True
                Next
            Else
                GetActiveUnits()
            End If

            'Save checkbox state in session
            HttpContext.Current.Session("UnitCheckboxState") = UnitCheckbox.Checked
        End Sub

    End Class
End Namespace
