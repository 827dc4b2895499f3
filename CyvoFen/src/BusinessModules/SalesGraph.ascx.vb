''' <summary>
''' The sales graph module: the net sales of the user's units (the units in which the user may
''' review sales) by day part in the current week and the four before it, as stacked columns,
''' with the budget, the forecast and the 13-week average as lines (modCyvoFen.GetTrendData).
''' </summary>
Public Class SalesGraph
    Inherits Chart

    Protected TrendDataType As String = "Sales"
    Protected DataViewName As String = "Net"
    Protected Parts As String = "DayParts"

    Protected Overrides Sub Draw()
        Dim units As Collection = GetOrgsWithRights(OrgTypeCodeFromConstant(ORGTYPE_OPERATIONAL_UNIT), RightCodeFromConstant(RIGHTS_REVIEW_SALES_UNIT))
        If units.Count = 0 Then Exit Sub
        Dim dates As DataTable = GetTrendDates(Date.Today, "Week", 4, 0)
        Dim data As DataSet = GetTrendData(TrendDataType, DataViewName, Parts, dates, units, "Week", Date.Today)
        CustomChartImage.DataSource = data
        ScaleY(data)
    End Sub

    ''' <summary>
    ''' The Y range from 0 to five steps of 1, 2, 5 or 10 times a power of ten, the fewest that
    ''' reach the highest column or line, and the table YAxis with a label at each step.
    ''' </summary>
    Private Sub ScaleY(ByVal data As DataSet)
        Dim top As Double = 0
        For Each row As DataRow In data.Tables("Column").Rows
            Dim stack As Double = 0
            For c As Integer = 1 To row.Table.Columns.Count - 1
                stack += DBDbl(row(c))
            Next
            top = Math.Max(top, stack)
        Next
        If Not IsNothing(data.Tables("Line")) Then
            For Each row As DataRow In data.Tables("Line").Rows
                For c As Integer = 1 To row.Table.Columns.Count - 1
                    top = Math.Max(top, DBDbl(row(c)))
                Next
            Next
        End If
        If top <= 0 Then Exit Sub
        Dim power As Double = Math.Pow(10, Math.Floor(Math.Log10(top / 5)))
        Dim [step] As Double = power * 10
        For Each factor As Double In {1, 2, 5}
            If power * factor * 5 >= top Then
                [step] = power * factor
                Exit For
            End If
        Next
        CustomChartImage.YRange = [step] * 5
        Dim axis As DataTable = data.Tables.Add("YAxis")
        axis.Columns.Add("Label", GetType(String))
        axis.Columns.Add("Value", GetType(Double))
        For i As Integer = 1 To 5
            axis.Rows.Add(FormatNumber([step] * i, 0), [step] * i)
        Next
    End Sub

End Class
