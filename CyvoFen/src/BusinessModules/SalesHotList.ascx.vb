''' <summary>
''' The sales hot list module: the items that the user's units sold, with their totals, for the
''' hot list chosen in the module's list. A hot list (HotListEditor) keeps the major categories
''' and items it shows and its sort.
''' </summary>
Public Class SalesHotList
    Inherits BusinessGrid

    Protected WithEvents HotLists As DropDownList

    Protected Overrides ReadOnly Property ReportFile() As String
        Get
            Return "config/reports/HotList.config"
        End Get
    End Property

    Protected Overrides Sub FillLists()
        For Each name As String In HotListNames(ModuleId)
            HotLists.Items.Add(name)
        Next
        HotLists.Visible = HotLists.Items.Count > 0
    End Sub

    Protected Overrides Function GetData(ByVal StartDate As Date, ByVal EndDate As Date, ByVal Units As Collection) As DataSet
        Return GetHotListData(StartDate, EndDate, Units, HotListCategoriesFilter(ModuleId, HotLists.SelectedValue), HotListItemsFilter(ModuleId, HotLists.SelectedValue))
    End Function

    Protected Overrides ReadOnly Property DefaultSort() As String
        Get
            Return HotListSortExpression(ModuleId, HotLists.SelectedValue)
        End Get
    End Property

    Private Sub HotLists_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles HotLists.SelectedIndexChanged
        ShowData()
    End Sub

End Class
