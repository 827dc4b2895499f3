''' <summary>
''' The daily sales flash module: each of the user's units' net sales, labor and over/short, with
''' last week's, last year's and the week to date's, and their totals.
''' </summary>
Public Class DailySalesFlash
    Inherits BusinessGrid

    Protected Overrides ReadOnly Property ReportFile() As String
        Get
            Return "config/reports/DSRFlash.config"
        End Get
    End Property

    Protected Overrides Function GetData(ByVal StartDate As Date, ByVal EndDate As Date, ByVal Units As Collection) As DataSet
        Return GetDSRFlashData(StartDate, EndDate, Units, "Net Sales")
    End Function

End Class
