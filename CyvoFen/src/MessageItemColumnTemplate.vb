' Renders a message column whose item cell shows the encoded message text followed by a table of
' that message's responses. A Literal and a PlaceHolder share BindData, which tells them apart by
' type: the literal gets the row's column value, and the placeholder reads responses from a
' DataSet kept in session state under "MessageData" and filters them by the row's MessageID.
' Responses with an empty body are listed together as read acknowledgements; the others get one
' table row each.
Imports System
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Web.UI

Public Class MessageItemColumnTemplate
	Implements ITemplate

	Private templateType As ListItemType
	Private columnName As String

	Sub New(ByVal type As ListItemType, ByVal ColName As String)
		templateType = type
		columnName = ColName
	End Sub

	Sub InstantiateIn(ByVal container As Control) Implements ITemplate.InstantiateIn
		Dim lc As New Literal
		Dim ph2 As New PlaceHolder
		Dim tb As TextBox
		Select Case templateType
			Case ListItemType.Header
				lc.Text = "<B>" & columnName & "</B>"
				container.Controls.Add(lc)
			Case ListItemType.Item
				AddHandler lc.DataBinding, AddressOf BindData
				AddHandler ph2.DataBinding, AddressOf BindData
				container.Controls.Add(lc)
				container.Controls.Add(ph2)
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
			Dim lcLinkBtn As Literal
			Dim phLinkBtn As PlaceHolder
			Dim d As String
			Dim r As Object
			Dim ds As DataSet
			Dim dt As DataTable
			Dim dv As DataView
			Dim MessageID As Integer
			Dim objParent As Object
			Dim Table As HtmlTable
			Dim d2 As String
			Dim Row As HtmlTableRow
			Dim CellMain As HtmlTableCell
			Dim intCount As Integer
			Dim drvResponse As DataRowView
			Dim hyper As HyperLink
			Dim MessageResponseID As Integer
			Dim ResponderUserID As Integer
			Dim intResponseCount As Integer
			Dim [class] As String
			Dim drvResponse2 As DataRowView
			Dim hyper2 As HyperLink
			Dim dt2 As DateTime
			Dim responseDate As String
			lcLinkBtn = New Literal
			' The test is true when sender is a Literal, so the placeholder skips this branch and
			' takes the next one.
			If sender.GetType().IsInstanceOfType(lcLinkBtn) Then
				lcLinkBtn = CType(sender, Literal)
				r = lcLinkBtn.NamingContainer
				d = CStr(DataBinder.Eval(r.DataItem, columnName))
				' The text is encoded so that message text renders as text and not as markup, but for the
				' "<br />" line breaks that replies and edits store.
				lcLinkBtn.Text = System.Web.HttpUtility.HtmlEncode(d).Replace("&lt;br /&gt;", "<br />") & "<BR>"
			End If
			phLinkBtn = New PlaceHolder
			If sender.GetType().IsInstanceOfType(phLinkBtn) Then
				' The session must already hold the DataSet with a "MessageResponses" table;
				' otherwise the exception is swallowed and the placeholder stays empty.
				ds = CType(System.Web.HttpContext.Current.Session("MessageData"), DataSet)
				phLinkBtn = CType(sender, PlaceHolder)
				objParent = phLinkBtn.NamingContainer
				MessageID = CInt(DataBinder.Eval(objParent.DataItem, "MessageID"))
				'Response
				dt = ds.Tables("MessageResponses")
				dv = New DataView(dt)
				dv.RowFilter = ""

				' The count covers responses to every message; when none match this MessageID the
				' table is still added but holds no rows.
				If dt.Rows.Count > 0 Then
					Table = New HtmlTable
					Table.Attributes.Add("Class", "RespTable")
					Table.Attributes.Add("cellspacing", "0")

					' An empty Body marks a response that only records reading; these readers
					' share a single cell, separated by semicolons after the first.
					dv.RowFilter = "MessageID=" & CStr(MessageID) & " and Body = ''"
					If dv.Count > 0 Then
						Row = AddHtmlTableRow(Table, "Ack")
						CellMain = AddHtmlTableCell(Row, "", "", "", "", "30px")
						CellMain.Controls.Add(New LiteralControl("<b>Read:&nbsp;</b> "))

						CellMain = AddHtmlTableCell(Row, "", "", "", "3", "")
						d2 = ""
						intCount = 0
						For Each drvResponse In dv
							If intCount <> 0 Then
								CellMain.Controls.Add(New LiteralControl(";&nbsp;"))
							End If

							MessageResponseID = CInt(drvResponse.Item("MessageResponseID"))
							ResponderUserID = CInt(drvResponse.Item("ResponderUserID"))
							hyper = New HyperLink
							hyper.Text = System.Web.HttpUtility.HtmlEncode(CStr(drvResponse.Item("ResponderName")))
							hyper.CssClass = "Ack"
							' The link runs the client function doReply with responder ID, message
							' ID and response ID; the name is HTML-encoded while these integers go
							' in as they are.
							hyper.NavigateUrl = "javascript:doReply(" & ResponderUserID & "," & CStr(MessageID) & "," & MessageResponseID & ");"
							hyper.Target = "_self"
							CellMain.Controls.Add(hyper)

							intCount = intCount + 1
						Next
					End If

					dv.RowFilter = "MessageID=" & CStr(MessageID) & " and Body <> ''"
					If dv.Count > 0 Then
						intResponseCount = 0
						For Each drvResponse2 In dv
							[class] = "Response"
							' Row classes alternate from zero: the first and third responses use
							' Response, the second and fourth use ResponseAlt.
							If intResponseCount Mod 2 <> 0 Then
								[class] = "ResponseAlt"
							End If

							MessageResponseID = CInt(drvResponse2.Item("MessageResponseID"))
							ResponderUserID = CInt(drvResponse2.Item("ResponderUserID"))

							Row = AddHtmlTableRow(Table, [class])
							CellMain = AddHtmlTableCell(Row, "", "", "", "", "30px")
							CellMain.Controls.Add(New LiteralControl("<b>Resp.&nbsp;</b> "))
							CellMain = AddHtmlTableCell(Row, "", "", "", "", "")
							hyper2 = New HyperLink
							hyper2.Text = System.Web.HttpUtility.HtmlEncode(CStr(drvResponse2.Item("ResponderName")))
							hyper2.CssClass = [class]
							hyper2.NavigateUrl = "javascript:doReply(" & ResponderUserID & "," & CStr(MessageID) & "," & MessageResponseID & ");"
							hyper2.Target = "_self"
							CellMain.Controls.Add(hyper2)

							CellMain = AddHtmlTableCell(Row, "", "", "", "", "")
							' Same encoding as the message text, letting stored "<br />" breaks
							' through.
							CellMain.Controls.Add(New LiteralControl(System.Web.HttpUtility.HtmlEncode(CStr(drvResponse2.Item("Body"))).Replace("&lt;br /&gt;", "<br />")))

							dt2 = CDate(drvResponse2.Item("ResponseDate"))
							' Unlike the date column, no padding here: month 3, day 7 shows as
							' 3/7.
							responseDate = CStr(dt2.Month) & "/" & CStr(dt2.Day)
							CellMain = AddHtmlTableCell(Row, "", "", "", "", "")
							CellMain.Controls.Add(New LiteralControl(responseDate))

							intResponseCount = intResponseCount + 1
						Next
					End If

					phLinkBtn.Controls.Add(Table)
				End If
			End If

		Catch ex As Exception
			'do nothing
		End Try
	End Sub

End Class
