''' <summary>
''' The alerts module: the days of the user's units whose figures are over their targets.
''' </summary>
Public Class Alerts
    Inherits BusinessGrid

    Protected Overrides ReadOnly Property ReportFile() As String
        Get
            Return "config/reports/Alerts.config"
        End Get
    End Property

    Protected Overrides Function GetData(ByVal StartDate As Date, ByVal EndDate As Date, ByVal Units As Collection) As DataSet
        Return GetAlertsData(StartDate, EndDate, Units)
    End Function

End Class
