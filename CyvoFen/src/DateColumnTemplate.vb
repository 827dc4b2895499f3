' Renders a grid column as a zero-padded month/day date: InstantiateIn builds each cell for the
' template type given to the constructor, and item cells get their text later in BindData when the
' row is data-bound.
Imports System
Imports System.Web.UI.WebControls
Imports System.Web.UI

Public Class DateColumnTemplate
	Implements ITemplate

	Private templateType As ListItemType
	Private columnName As String

	Sub New(ByVal type As ListItemType, ByVal ColName As String)
		templateType = type
		columnName = ColName
	End Sub

	Sub InstantiateIn(ByVal container As Control) Implements ITemplate.InstantiateIn
		Dim lc As New Literal
		Dim tb As TextBox
		Select Case templateType
			Case ListItemType.Header
				lc.Text = "<B>" & columnName & "</B>"
				container.Controls.Add(lc)
			Case ListItemType.Item
				AddHandler lc.DataBinding, AddressOf BindData
				container.Controls.Add(lc)
			Case ListItemType.EditItem
				tb = New TextBox
				tb.Text = ""
				container.Controls.Add(tb)
			Case ListItemType.Footer
				lc.Text = "<I>Footer</I>"
				container.Controls.Add(lc)
		End Select
	End Sub

	Sub BindData(ByVal sender As Object, ByVal e As EventArgs)
		Try
			Dim dt As DateTime
			Dim r As Object
			Dim lc As Literal
			lc = CType(sender, Literal)
			r = lc.NamingContainer
			' The literal's naming container is the grid item carrying the row; a missing field or
			' a non-date value lands in the catch and leaves the cell empty.
			dt = CDate(DataBinder.Eval(r.DataItem, columnName))
			' Month 3, day 7 renders as 03/07, and the year is dropped.
			lc.Text = CStr(dt.Month).PadLeft(2, "0"c) & "/" & CStr(dt.Day).PadLeft(2, "0"c)
		Catch ex As Exception
			'do nothing
		End Try
	End Sub

End Class
