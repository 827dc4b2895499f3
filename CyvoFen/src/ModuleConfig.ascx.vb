' Hosts the module edit page: a tab strip holding the general and security editors, plus an
' optional editor loaded for the module's type. Each load takes the module and tab ids from the
' query string into ViewState and checks edit rights. It then loads the type-specific editor
' through DoLayout and, on the first request only, fills every editor from the module's settings.
' Apply pushes the editors' values into the same ModuleSettings object, saves it through
' Configuration.UpdateModule, and then rebinds. GetModule finds that object by ModuleID among the
' active tab's modules.
Imports System.Web
Imports System.Web.UI
Imports System.Web.HttpContext
Imports System.Web.Security
Imports ASPNET.StarterKit.Portal


Public Class ModuleConfig
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Loaded again by DoLayout on every request, because dynamically loaded controls do not
    ''' survive postbacks; BindData and ApplyChanges skip it when it is Nothing.
    ''' </summary>
    Protected ModuleEditorCustomizer As IEditor
#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents TabStrip1 As Telerik.WebControls.RadTabStrip
    Public WithEvents General As ModuleEdit_General
    Public WithEvents Security As ModuleEdit_Security
    Public WithEvents CustomGridEditor As CustomGridEditor
    Public WithEvents CustomChartEditor As CustomChartEditor
    Public WithEvents HotListEditor As HotListEditor
    Public WithEvents MessageCenterEditor As MessageCenterEditor

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()


        ' The editors sit inside the tab strip's naming container, so they are found through
        ' TabStrip1. CType gives Nothing when a control is absent and throws when it has another
        ' type.
        General = CType(TabStrip1.FindControl("General"), ModuleEdit_General)
        Security = CType(TabStrip1.FindControl("Security"), ModuleEdit_Security)
        Me.CustomGridEditor = CType(TabStrip1.FindControl("CustomGridEditor"), CustomGridEditor)
        Me.CustomChartEditor = CType(TabStrip1.FindControl("CustomChartEditor"), CustomChartEditor)
        Me.HotListEditor = CType(TabStrip1.FindControl("HotListEditor"), HotListEditor)
        Me.MessageCenterEditor = CType(TabStrip1.FindControl("MessageCenterEditor"), MessageCenterEditor)

    End Sub


#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Both panels start hidden on every request, and only the Apply or Close handler, which
        ' runs after Load, shows one again.
        ApplyPanel.Visible = False
        ClosePanel.Visible = False
        Me.EnableViewState = True
        Dim nextTab

        Me.DataBind()
        ' The id is kept in ViewState, so postbacks that lack "mid" still use the first request's
        ' module; a non-numeric value makes Int32.Parse throw.
        If Not Request.Params("mid") Is Nothing Then
            ModuleID = Int32.Parse(Request.Params("mid"))
        End If

        ' verify permissions
        If Not PortalSecurity.IsInRoles("Admins") Then
            ' Admins skip this check; anyone else is redirected when no module id is known or edit
            ' rights are missing.
            If ModuleID = 0 OrElse Not PortalSecurity.HasEditPermissions(ModuleID) Then Response.Redirect("~/Admin/EditAccessDenied.aspx")
        End If

        If Not Request.Params("tabid") Is Nothing Then
            TabID = Int32.Parse(Request.Params("tabid"))
        End If

        ' The security tab is shown only to Admins.
        MakeTabVisible("tbModule")
        If PortalSecurity.IsInRoles("Admins") Then MakeTabVisible("tbSecurity")

        ' DoLayout must run before BindData and before the Apply handler, since both use the
        ' customizer it loads.
        DoLayout()

        For Each nextTab In Me.TabStrip1.TabCollection
            If nextTab.enabled = False Then
            End If
        Next


        If Not Page.IsPostBack Then
            BindData()
        Else
            Try
                ' The index saved by TabStrip1_TabClick restores the tab the user was on; any
                ' error while reading or casting it is ignored.
                If Not ViewState("TabStrip1:SelectedTab") Is Nothing Then
                    TabStrip1.SelectedIndex = CType(ViewState("TabStrip1:SelectedTab"), Integer)
                End If
            Catch
            Finally

            End Try


        End If


    End Sub
    ''' <summary>
    ''' Any exception from the tab lookup is ignored, so this call leaves the strip unchanged when
    ''' it fails.
    ''' </summary>
    Sub MakeTabVisible(ByVal TabTitle As String)

        Try
            TabStrip1.TabCollection(TabTitle).Enabled = True
            TabStrip1.TabCollection(TabTitle).Visible = True
        Catch exx As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Builds the edit-control path from the file name of the module's DesktopSrc and loads it as
    ''' the IEditor. For example, "DesktopModules/Foo.ascx" becomes
    ''' "../editcontrols/modedit_Foo.ascx". Any exception is caught, leaving the page without a
    ''' customizer.
    ''' </summary>
    Private Sub DoLayout()
        Try
        Dim pSettings As PortalSettings = CType(HttpContext.Current.Items("PortalSettings"), PortalSettings)
        ' Outer Tab object, mimics TabDesigner_aspx.vb

        Dim objModule As Object = GetModule()

        If Not objModule Is Nothing Then
            Dim mSettings As ModuleSettings = CType(objModule, ModuleSettings)

            ' the edit selection determines which tab (ModeEditor) we display here
            Dim BaseControlPath As String = mSettings.DesktopSrc
            Dim ctlCount As Integer = BaseControlPath.LastIndexOf("/")

            ' A slash at index 0, or no slash (-1), leaves the whole path in place before the
            ' prefix is added.
            If ctlCount > 0 Then
                BaseControlPath = BaseControlPath.Substring(ctlCount + 1)
            End If


            BaseControlPath = "../editcontrols/modedit_" & BaseControlPath
            Try
                ' A control that is not an IEditor makes the cast throw, and the inner Catch then
                ' leaves the customizer unset.
                Me.ModuleEditorCustomizer = CType(LoadControl(BaseControlPath), IEditor)
                If Not IsNothing(Me.ModuleEditorCustomizer) Then
                    Me.ModuleEditorCustomizer.DoLayout(Me, pSettings, mSettings)
                End If
            Catch ex As Exception
            End Try
        End If
    Exit Sub
    Catch


    End Try
    End Sub

    ''' <summary>
    ''' General and Security always bind. Only a failure in the customizer's BindData is reported by
    ''' alert; errors from the first two propagate.
    ''' </summary>
    Private Sub BindData()
        Dim pSettings As PortalSettings = CType(HttpContext.Current.Items("PortalSettings"), PortalSettings)
        Dim objModule As Object = GetModule()

        ' Outer Tab object, mimics TabDesigner_aspx.vb

        If Not objModule Is Nothing Then

            Dim mSettings As ModuleSettings = CType(objModule, ModuleSettings)
            General.BindData(pSettings, mSettings)                  ' read module settings into general tab

            Security.BindData(pSettings, mSettings)                 ' read roles into security tab

            Try
                ' let the control for this module type customize the edit page
                If Not IsNothing(Me.ModuleEditorCustomizer) Then
                    Me.ModuleEditorCustomizer.BindData(Me, pSettings, mSettings)
                End If
            Catch ex As Exception
                modCyvoFen.SendAlert("ModEdit Screwed up", ex.Message.ToString)
            End Try

        End If


    End Sub
    ''' <summary>
    ''' Stored as an Integer but read back through a String cast and IntValue.
    ''' </summary>
    Public Property ModuleID() As Integer
        Get
            Return IntValue(CType(ViewState("ModuleID"), String))
        End Get
        Set(ByVal Value As Integer)
            ViewState("ModuleID") = Value
        End Set
    End Property

    Public Property TabID() As Integer
        Get
            Return IntValue(CType(ViewState("TabID"), String))
        End Get
        Set(ByVal Value As Integer)
            ViewState("TabID") = Value
        End Set
    End Property

    ''' <summary>
    ''' Searches the active tab's modules in order and returns the first one whose ModuleId matches.
    ''' When none match, the function ends without Return and so gives Nothing.
    ''' </summary>
    Public Function GetModule() As ModuleSettings

        Dim pSettings As PortalSettings = CType(HttpContext.Current.Items("PortalSettings"), PortalSettings)

        ' Iterate through modules
        Dim objModules As ArrayList = pSettings.ActiveTab.Modules

        Dim objModule As ModuleSettings
        For Each objModule In objModules
            If objModule.ModuleId = ModuleID Then
                Return objModule ' module found, exit method returning this module
            End If
        Next
    End Function

    ''' <summary>
    ''' Any exception from ApplyChanges, such as an unparsable cache time in General.Update, is sent
    ''' as an alert instead of reaching the page.
    ''' </summary>
    Private Sub ApplyButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ApplyButton.Click
        ' A cache time that is blank or not a whole number stops the whole apply; its validator shows why.
        If Not Page.IsValid Then Exit Sub

        Try
            ApplyChanges()
            ' The apply panel is shown only when ApplyChanges completes.
            ApplyPanel.Visible = True
        Catch ex As Exception
            modCyvoFen.SendAlert("ModEdit Screwed up", ex.Message.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' The editors update the shared ModuleSettings object in memory first. UpdateModule then saves
    ''' its fields, and BindData re-reads them so the form shows what was saved. General.Update also
    ''' writes the "Zoomable" setting directly before this save.
    ''' </summary>
    Private Sub ApplyChanges()
        Dim pSettings As PortalSettings = CType(HttpContext.Current.Items("PortalSettings"), PortalSettings)
        Dim objModule As Object = GetModule()

        ' Outer Tab object, mimics TabDesigner_aspx.vb

        If Not objModule Is Nothing Then

            Dim mSettings As ModuleSettings = CType(objModule, ModuleSettings)
            General.Update(pSettings, mSettings)
            Security.Update(pSettings, mSettings)

            If Not IsNothing(Me.ModuleEditorCustomizer) Then
                Me.ModuleEditorCustomizer.Update(Me, pSettings, mSettings)
            End If

            Dim config As New ASPNET.StarterKit.Portal.Configuration()
            config.UpdateModule(ModuleID, _
                mSettings.ModuleOrder, _
                mSettings.PaneName, _
                mSettings.ModuleTitle, _
                mSettings.CacheTime, _
                mSettings.AuthorizedEditRoles, mSettings.ShowMobile, mSettings.AuthorizedAccessRights, mSettings.IsFrame)
            BindData()
        End If

    End Sub

    ''' <summary>
    ''' The default property lets callers, such as the customizer that receives Me, write
    ''' config("id"). FindControl searches only this control's naming container.
    ''' </summary>
    Default ReadOnly Property GetEditControl(ByVal ControlID As String) As Control
        Get
            Dim Ctl As Control
            Try
                Ctl = Me.FindControl(ControlID)
            Catch
                Ctl = Nothing
            End Try
            Return Ctl
        End Get
    End Property

    Protected Overrides Sub OnPreRender(ByVal e As EventArgs)
    End Sub

    Private Sub TabStrip1_TabClick(ByVal sender As Object, ByVal args As Telerik.WebControls.TabStripEventArgs) Handles TabStrip1.TabClick
        ' The index is kept in ViewState so Page_Load can restore the selected tab on the next
        ' postback.
        If ViewState("TabStrip1:SelectedTab") Is Nothing Then
            ViewState.Add("TabStrip1:SelectedTab", TabStrip1.SelectedIndex)
        Else
            ViewState("TabStrip1:SelectedTab") = TabStrip1.SelectedIndex
        End If

    End Sub

    Protected WithEvents ApplyButton As System.Web.UI.WebControls.LinkButton
    Protected WithEvents CloseButton As System.Web.UI.WebControls.LinkButton

    Private Sub CloseButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CloseButton.Click
        ' Only shows the close panel; nothing is saved here.
        ClosePanel.Visible = True
    End Sub

    Protected ClosePanel As System.Web.UI.WebControls.Panel

    Protected ApplyPanel As System.Web.UI.WebControls.Panel
End Class
