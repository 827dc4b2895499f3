''' <summary>
''' The chart module: its chart, sized, labelled and coloured by the module's settings.
''' </summary>
Public Class Chart
    Inherits CustomChart

    Private Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        DoLayout(ModuleId)
        BindData(ModuleId)
        Draw()
        CustomChartImage.CreateSessionImage()
    End Sub

    ''' <summary>
    ''' Gives the chart its data before it is drawn.
    ''' </summary>
    Protected Overridable Sub Draw()
    End Sub

End Class
