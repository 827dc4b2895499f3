' Posts a new message from the compose view. btnPost_Click checks the message text and the
' recipient list, creates the message with the options from MessageSettings, then adds one
' recipient record per row of the RecipientSelector table under the new id. ErrorMessage reports
' the outcome: Page_Load resets it to empty red text on each request, and only success turns it
' blue and shows PostedPanel.
#Region " Imports "
Imports Microsoft
Imports Microsoft.VisualBasic.Strings
Imports Microsoft.VisualBasic.Information

Imports System.ComponentModel
Imports System.Web.UI.WebControls
Imports System.Drawing
Imports ASPNET.StarterKit.Portal

Imports modCyvoFen
#End Region

Public Class MessageCenterComposer
    Inherits System.Web.UI.UserControl

#Region " Web Form Designer Generated Code "

    Protected WithEvents btnPost As System.Web.UI.WebControls.Button
    Protected WithEvents TabStrip1 As Telerik.WebControls.RadTabStrip
    Protected WithEvents MessageSettings As MessageSettings
    Protected WithEvents ErrorMessage As System.Web.UI.WebControls.Label
    Protected WithEvents RecipientSelector As RecipientSelector
    Protected PostedPanel As System.Web.UI.WebControls.Panel

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

#End Region

#Region " Page_Init, Page_Load "
    Private Sub Page_Init(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Init
        'CODEGEN: This call is required by the ASP.NET Web Form Designer.
        InitializeComponent()

        ' Both fields are pointed at the controls found inside TabStrip1, so btnPost_Click reads
        ' the instances nested in the tab strip.
        MessageSettings = TabStrip1.FindControl("MessageSettings")

        RecipientSelector = TabStrip1.FindControl("RecipientSelector")
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ErrorMessage.Text = ""
        ErrorMessage.ForeColor = Color.Red

    End Sub

#End Region

    Private Sub btnPost_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPost.Click


        If MessageSettings.MessageText = "" Then
            ErrorMessage.Text = "Please provide a message"
            Exit Sub
        End If

        Dim dtRecipients As DataTable = RecipientSelector.Recipients

        ' A missing table and an empty one give the same message, and nothing is created.
        If IsNothing(dtRecipients) Then
            ErrorMessage.Text = "Please add at least one recipient"
            Exit Sub
        End If

        If dtRecipients.Rows.Count < 1 Then
            ErrorMessage.Text = "Please add at least one recipient"
            Exit Sub

        End If

        Dim MsgID As Integer
        Dim NewMode As String = ""


        Dim urlString As String = MessageSettings.MessageText

        MsgID = 0


        With MessageSettings

            ' Any exception here clears the id, so the check below reports that the message was
            ' not posted.
            Try
                MsgID = CreateMessage("", .MessageText, .PostFrom, .PostTill, .AcknowledgementRequired, .ReplyAllowed, .ReplyRequired)

                Dim dr As DataRow
                For Each dr In dtRecipients.Rows
                    ' Each row needs RecipientUserID, OrgID and OrgRoleID values that convert to
                    ' Integer; a failed conversion is caught below and reported as not posted.
                    Dim UserID As Integer = dr("RecipientUserID")
                    Dim OrgID As Integer = dr("OrgID")
                    Dim OrgRoleID As Integer = dr("OrgRoleID")

                    CreateMessageRecipient(MsgID, UserID, OrgID, OrgRoleID, .ReplyRequired, .ReplyAllowed, .AcknowledgementRequired)
                Next
            Catch
                MsgID = 0
            End Try

            ' A zero id returned by CreateMessage itself also stops here.
            If MsgID = 0 Then

                ErrorMessage.Text = "Your message was NOT posted"
                Exit Sub

            End If


        End With

        ErrorMessage.ForeColor = Color.Blue
        ErrorMessage.Text = "Message Posted"
        PostedPanel.Visible = True

    End Sub


End Class
