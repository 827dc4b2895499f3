' Builds the response column of a message grid: each item cell holds four link buttons and a
' literal, all sharing one DataBinding handler. BindData runs once per control, recomputes the
' same visibility rules from the row's message fields and the current user, and then configures
' only the control whose ID matches. Buttons start hidden, so a row that fails to bind shows none
' of them. The command name and message ID set on each button are what a grid command handler
' receives.
Imports System
Imports System.Web.UI.WebControls
Imports System.Web.UI

Public Class MessageAckColumnTemplate
	Implements ITemplate

	Private templateType As ListItemType
	Private columnName As String

	Sub New(ByVal type As ListItemType, ByVal ColName As String)
		templateType = type
		columnName = ColName
	End Sub

	Sub InstantiateIn(ByVal container As Control) Implements ITemplate.InstantiateIn
		Dim lc As New Literal
		Dim btnAck As New LinkButton
		Dim btnReply As New LinkButton
		Dim btnDelete As New LinkButton
		Dim btnEdit As New LinkButton
		Dim tb As TextBox
		Dim lc2 As Literal ' just to provide a space
		' BindData matches on these IDs, lowercased, to decide which control it is handling;
		' renaming one here needs the same change there.
		lc.ID = "literal_1"
		btnAck.ID = "btnAck"
		btnAck.Text = "Got It"
		btnAck.Visible = False
		btnReply.ID = "btnReply"
		btnReply.Text = "Respond"
		btnReply.Visible = False
		btnDelete.ID = "btnDelete"
		btnDelete.Text = "Delete"
		btnDelete.Visible = False
		btnEdit.ID = "btnEdit"
		btnEdit.Text = "Edit"
		btnEdit.Visible = False
		lc2 = New Literal
		lc2.Text = "&nbsp;"
		lc2.Visible = True
		Select Case templateType
			Case ListItemType.Header
				lc.Text = "<B>Response</B>"
				container.Controls.Add(lc)
			Case ListItemType.Item
				AddHandler lc.DataBinding, AddressOf BindData
				AddHandler btnAck.DataBinding, AddressOf BindData
				AddHandler btnReply.DataBinding, AddressOf BindData
				AddHandler btnDelete.DataBinding, AddressOf BindData
				AddHandler btnEdit.DataBinding, AddressOf BindData
				container.Controls.Add(btnAck)
				container.Controls.Add(lc)
				container.Controls.Add(btnReply)
				container.Controls.Add(lc2)
				container.Controls.Add(btnEdit)
				container.Controls.Add(lc2)
				container.Controls.Add(btnDelete)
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
			Dim boolAckVisible As Boolean, boolReplyVisible As Boolean, boolDeleteVisible As Boolean, boolEditVisible As Boolean
			Dim boolReplyAllowed As Boolean
			Dim sColID As String
			Dim idParent As Control
			Dim idParent2 As Object
			Dim intCurrentUserID As Integer
			Dim intMessageID As Integer, intPosterUserID As Integer
			Dim boolIAmPoster As Boolean, boolCanAck As Boolean, boolCanReply As Boolean

			sColID = CType(sender, Control).ID

			idParent = CType(sender.NamingContainer, Control)
			idParent2 = sender.NamingContainer.DataItem

			intCurrentUserID = PortalUser.CurrentUserID
			intMessageID = CInt(DataBinder.Eval(idParent2, "MessageID"))
			intPosterUserID = CInt(DataBinder.Eval(idParent2, "PosterUserID"))
			' A message can be acknowledged only when the row both requires an acknowledgement and
			' permits this user to give one; the two reply flags pair the required and the allowed
			' setting with the same CanReply field.
			boolCanAck = CBool(DataBinder.Eval(idParent2, "IsAckRequired") And DataBinder.Eval(idParent2, "CanAck"))
			boolCanReply = CBool(DataBinder.Eval(idParent2, "IsReplyRequired") And DataBinder.Eval(idParent2, "CanReply"))
			boolReplyAllowed = CBool(DataBinder.Eval(idParent2, "IsReplyAllowed") And DataBinder.Eval(idParent2, "CanReply"))

			boolIAmPoster = (intPosterUserID = PortalUser.CurrentUserID)

			' A user ID of 0 hides every button. The poster gets Edit and Delete; other users get
			' Got It only when a reply is not required, so a required reply takes the
			' acknowledgement's place.
			boolAckVisible = (Not intCurrentUserID = 0) And (Not boolIAmPoster) And (boolCanAck) And (Not boolCanReply)
			boolReplyVisible = (Not intCurrentUserID = 0) And (Not boolIAmPoster) And ((boolReplyAllowed) Or (boolCanReply))
			boolDeleteVisible = (Not intCurrentUserID = 0) And (boolIAmPoster)
			boolEditVisible = (Not intCurrentUserID = 0) And (boolIAmPoster)

			If LCase(sColID) = "btnack" Then
				With CType(sender, LinkButton)
					.Visible = boolAckVisible
					.CommandArgument = CStr(intMessageID)
					.CommandName = "ack"
				End With
			End If

			If LCase(sColID) = "btnreply" Then
				With CType(sender, LinkButton)
					.Visible = boolReplyVisible
					.CommandArgument = CStr(intMessageID)
					.CommandName = "reply"
				End With
			End If

			If LCase(sColID) = "btndelete" Then
				With CType(sender, LinkButton)
					.Visible = boolDeleteVisible
					.CommandArgument = CStr(intMessageID)
					.CommandName = "delete"
				End With
			End If
			If LCase(sColID) = "btnedit" Then
				With CType(sender, LinkButton)
					.Visible = boolEditVisible
					.CommandArgument = CStr(intMessageID)
					.CommandName = "edit"
				End With
			End If

			If LCase(sColID) = "literal_1" Then
				With CType(sender, Literal)
					' The break stacks the two buttons; both show only when the row allows
					' acknowledgement, does not require a reply, but still allows one.
					If boolAckVisible And boolReplyVisible Then
						.Text = "<BR>"
					End If
				End With
			End If

		Catch ex As Exception
			'do nothing
		End Try
	End Sub

End Class
