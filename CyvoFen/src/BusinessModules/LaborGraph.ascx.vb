''' <summary>
''' The labor graph module: the labor hours of the user's units by labor center in the current
''' week and the four before it, with the budget, the forecast and the 13-week average.
''' </summary>
Public Class LaborGraph
    Inherits SalesGraph

    Public Sub New()
        TrendDataType = "Labor"
        DataViewName = "Hours"
        Parts = "LaborCenters"
    End Sub

End Class
