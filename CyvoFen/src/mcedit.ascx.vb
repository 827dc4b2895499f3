Option Strict Off
Imports Telerik.WebControls
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports ASPNET.StarterKit.Portal

''' <summary>
''' Editor that picks which mailbox the message center shows, saved as the module's "MailBox"
''' setting.
''' </summary>
Public Class MessageCenterEditor
    Inherits System.Web.UI.UserControl
    Implements IEditor
    Protected WithEvents MailboxList As DropDownList

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
    End Sub

    Public Sub BindData(ByVal ModuleConfig As ModuleConfig, ByVal PortalSettings As PortalSettings, ByVal Settings As ModuleSettings) Implements IEditor.BindData
        ModuleID = Settings.ModuleId


        ' Options are filled only on the first request. On postback the list keeps its items and
        ' the user's choice from view state, and Update reads that choice.
        If IsPostBack = False Then

            Dim hSettings As Hashtable = ASPNET.StarterKit.Portal.Configuration.GetModuleSettings(Settings.ModuleId)

            With MailboxList
                MailboxList.Items.Clear()
                MailboxList.Items.Add(New ListItem("Received", "inbox"))
                MailboxList.Items.Add(New ListItem("Sent", "out"))
                MailboxList.Items.Add(New ListItem("Sent or Received", "both"))
                ' Select default option
                .SelectedIndex = 0

                ' The stored setting is lowercased to match the option values. For a missing or
                ' unknown value, IndexOf returns -1, which clears the selection set just above.
                .SelectedIndex = .Items.IndexOf(.Items.FindByValue(LCase(hSettings("MailBox"))))
            End With
        End If

    End Sub

    Public Event Changed(ByVal sender As Object) Implements IEditor.Changed

    Public Sub DoLayout(ByVal ModuleConfig As ModuleConfig, ByVal PortalSettings As PortalSettings, ByVal Settings As ModuleSettings) Implements IEditor.DoLayout
        ModuleID = Settings.ModuleId
    End Sub

    Public Sub Update(ByVal ModuleConfig As ModuleConfig, ByVal PortalSettings As PortalSettings, ByVal Settings As ModuleSettings) Implements IEditor.Update
        ModuleID = Settings.ModuleId

        Dim m_config As New ASPNET.StarterKit.Portal.Configuration()
        ' Saves one of "inbox", "out" or "both".
        m_config.UpdateModuleSetting(Settings.ModuleId, "MailBox", Trim(MailboxList.SelectedItem.Value))
    End Sub
    Private Property ModuleID() As Integer
        Get
            Return ViewState("ModuleID")
        End Get
        Set(ByVal Value As Integer)
            ViewState("ModuleID") = Value
        End Set
    End Property
End Class
