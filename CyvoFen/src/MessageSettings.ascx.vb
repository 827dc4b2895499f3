' Lets a user set a message's posting window, body text and the kind of response recipients may
' give, and exposes these as typed properties. On the first request, Page_Load fills the default
' dates and the response list; on postbacks the controls keep their posted values. ResponseType
' reads the selected list value, and the three Boolean properties each map that value to a flag.
' PostFrom and PostTill turn the date text boxes into Date values and back, using short-date text.
Imports System.Web.HttpContext
Imports System.Web.UI.WebControls
Imports ASPNET.StarterKit.Portal

Public Class MessageSettings
    Inherits System.Web.UI.UserControl

    Protected WithEvents PostFromDate As System.Web.UI.WebControls.TextBox
    Protected WithEvents PostTillDate As System.Web.UI.WebControls.TextBox
    Protected WithEvents MessageBody As System.Web.UI.WebControls.TextBox
    Protected WithEvents ResponseOptions As System.Web.UI.WebControls.DropDownList
#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region
#Region " Code to manage Messaging "

    ''' <summary>
    ''' These codes are stored as the list item values and compared by the three flag properties, so
    ''' each must stay distinct and match the Select Case branches below.
    ''' </summary>
    Const RESPONSE_NONE = ""
    Const RESPONSE_ACK = "ack"
    Const RESPONSE_REPLY = "reply"
    Const RESPONSE_ACKORREPLY = "ackorreply"
    Const RESPONSE_REPLYOPTIONAL = "replyopt"

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' On postback the list items and dates come back from ViewState and the posted form, so
        ' re-filling them here would discard the user's choices.
        If IsPostBack = True Then Exit Sub
        ' The default window opens today and closes fourteen days later, e.g. day 1 through day
        ' 15.
        PostFrom = Date.Today()
        PostTill = Date.Today().AddDays(14)
        ResponseOptions.Items.Clear()
        ' Items are added in display order, and index 0 ("Reply Optional") becomes the default
        ' selection.
        ResponseOptions.Items.Add(New ListItem("Reply Optional", RESPONSE_REPLYOPTIONAL))
        ResponseOptions.Items.Add(New ListItem("No response Allowed", RESPONSE_NONE))
        ResponseOptions.Items.Add(New ListItem("Acknowledge Required", RESPONSE_ACK))
        ResponseOptions.Items.Add(New ListItem("Acknowledge or Reply Required", RESPONSE_ACKORREPLY))
        ResponseOptions.Items.Add(New ListItem("Reply Required", RESPONSE_REPLY))
        ResponseOptions.SelectedIndex = 0
    End Sub

#End Region

#Region " Properties to read date from the controls and parse values. "
    Public ReadOnly Property ResponseType() As String
        Get
            ' SelectedItem is Nothing when the list has no items, so this depends on Page_Load
            ' having filled the list on the first request.
            Return ResponseOptions.SelectedItem.Value
        End Get
    End Property

    Public ReadOnly Property AcknowledgementRequired() As Boolean
        Get
            ' Only "ack" and "ackorreply" require acknowledgement; any unrecognised value falls to
            ' Case Else and gives False.
            Select Case ResponseType()
                Case RESPONSE_NONE, RESPONSE_REPLYOPTIONAL, RESPONSE_REPLY
                    Return False
                Case RESPONSE_ACK, RESPONSE_ACKORREPLY
                    Return True
                Case Else
                    Return False
            End Select
        End Get
    End Property

    Public ReadOnly Property ReplyAllowed() As Boolean
        Get
            ' "ackorreply" allows a reply without requiring one, so it is True here but False in
            ' ReplyRequired.
            Select Case ResponseType()
                Case RESPONSE_NONE, RESPONSE_ACK

                    Return False
                Case RESPONSE_REPLY, RESPONSE_ACKORREPLY, RESPONSE_REPLYOPTIONAL
                    Return True
                Case Else
                    Return False
            End Select
        End Get
    End Property

    Public ReadOnly Property ReplyRequired() As Boolean
        Get
            ' Only the "reply" code makes a reply mandatory.
            Select Case ResponseType()
                Case RESPONSE_NONE, RESPONSE_ACK, RESPONSE_ACKORREPLY, RESPONSE_REPLYOPTIONAL
                    Return False
                Case RESPONSE_REPLY
                    Return True
                Case Else
                    Return False
            End Select
        End Get
    End Property

    Public Property PostFrom() As Date
        Get
            ' If the text does not parse as a date, the property raises a FormatException.
            Try
                Return Date.Parse(PostFromDate.Text)
            Catch ex As Exception
                ' The parse error is kept as the inner exception, so callers can see why parsing
                ' failed.
                Throw New System.FormatException("The start date is not a valid date.", ex)
            End Try
        End Get
        Set(ByVal Value As Date)
            ' FormatDateTime with ShortDate writes the date in the current culture, the same
            ' culture Date.Parse reads in the getter, so a value set here parses back to the same
            ' day.
            PostFromDate.Text = FormatDateTime(Value, DateFormat.ShortDate)
        End Set
    End Property

    Public Property PostTill() As Date
        Get
            Try
                Return Date.Parse(PostTillDate.Text)
            Catch ex As Exception
                ' The message names the end date so that callers can tell which field failed.
                Throw New System.FormatException("The end date is not a valid date.", ex)
            End Try
        End Get
        Set(ByVal Value As Date)
            PostTillDate.Text = FormatDateTime(Value, DateFormat.ShortDate)
        End Set
    End Property
    Public Property MessageText() As String
        Get
            Return MessageBody.Text
        End Get
        Set(ByVal Value As String)
            MessageBody.Text = Value
        End Set
    End Property
#End Region

End Class
