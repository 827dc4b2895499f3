' Edits a chart module's settings. BindData copies seven stored settings from
' Configuration.GetModuleSettings into text boxes and a checkbox. Update writes the same seven
' keys back, one UpdateModuleSetting call each, and then raises LayoutChanged. The module id is
' kept in ViewState so that Update, running on a later postback, knows which module to write. The
' IEditor members only delegate: BindData and Update call the private overloads, and DoLayout
' records the id.
Imports ASPNET.StarterKit.Portal
Imports System.Web.UI.WebControls

Public Class CustomChartEditor
    Inherits System.Web.UI.UserControl
    Implements IEditor


#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents CustomSettings As System.Web.UI.WebControls.TextBox
    Protected WithEvents ZoomWidth As System.Web.UI.WebControls.TextBox
    Protected WithEvents ZoomHeight As System.Web.UI.WebControls.TextBox
    Protected WithEvents DisplayLegend As System.Web.UI.WebControls.CheckBox
    Protected WithEvents ChartText As System.Web.UI.WebControls.TextBox
    Protected WithEvents ChartWidth As System.Web.UI.WebControls.TextBox
    Protected WithEvents ChartHeight As System.Web.UI.WebControls.TextBox
    Protected WithEvents btnUpdate As System.Web.UI.WebControls.LinkButton
    Protected WithEvents Tr13 As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents Td25 As System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents Td26 As System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents Tr14 As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents Td27 As System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents Td28 As System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents Tr15 As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents Td29 As System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents Td30 As System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents Tr16 As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents Td31 As System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents Td32 As System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents Tr17 As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents Td33 As System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents Td34 As System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents Tr18 As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents Td35 As System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents Td36 As System.Web.UI.HtmlControls.HtmlTableCell

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region
    Public Event Changed As IEditor.ChangedEventHandler Implements IEditor.Changed
    ''' <summary>
    ''' Raised by Update once all settings are saved.
    ''' </summary>
    Public Event LayoutChanged()

    'Should populate the supplied control with the current content settings
    Public Sub BindData(ByVal ModuleID As Integer)
        ' The id is stored first, so a later Update on postback writes to the same module.
        Me.ModuleID = ModuleID
        Dim Settings As Hashtable = Configuration.GetModuleSettings(ModuleID)

        CustomSettings.Text = CType(Settings("CustomSettings"), String)
        ' The zoomed and normal width and height go through IntValue before being shown, while
        ' CustomSettings and ChartText are shown exactly as stored.
        ZoomWidth.Text = CType(IntValue(CType(Settings("ChartWidthZoomed"), String)), String)
        ZoomHeight.Text = CType(IntValue(CType(Settings("ChartHeightZoomed"), String)), String)
        ChartText.Text = CType(Settings("ChartText"), String)
        ' The legend flag is read through BoolValue, the same function Update uses when it saves
        ' the flag.
        DisplayLegend.Checked = BoolValue(CType(Settings("ChartDisplayLegend"), String))
        ChartWidth.Text = CType(IntValue(CType(Settings("ChartWidth"), String)), String)
        ChartHeight.Text = CType(IntValue(CType(Settings("ChartHeight"), String)), String)
    End Sub

    'This function is run only when the user clicks the update button that is added to the moduletitle.ascx built-in control
    Private Sub Update()
        Dim config As New Configuration

        config.UpdateModuleSetting(ModuleID, "CustomSettings", CustomSettings.Text)
        config.UpdateModuleSetting(ModuleID, "ChartWidthZoomed", ZoomWidth.Text)
        config.UpdateModuleSetting(ModuleID, "ChartHeightZoomed", ZoomHeight.Text)
        config.UpdateModuleSetting(ModuleID, "ChartText", ChartText.Text)
        ' The checkbox state becomes the string "True" or "False" via CType, passes through
        ' BoolValue, and the result is stored as a string, so BindData can read it back with
        ' BoolValue.
        config.UpdateModuleSetting(ModuleID, "ChartDisplayLegend", CType(BoolValue(CType(DisplayLegend.Checked, String)), String))
        config.UpdateModuleSetting(ModuleID, "ChartWidth", ChartWidth.Text)
        config.UpdateModuleSetting(ModuleID, "ChartHeight", ChartHeight.Text)

        ' Any exception from a LayoutChanged handler is swallowed, so the settings already saved
        ' stay saved.
        Try
            RaiseEvent LayoutChanged()
        Catch
        End Try
    End Sub

    'property to temporarily save the moduleid in viewstate, to be used by the update module
    Private Property ModuleID() As Integer
        Get
            ' An absent ViewState entry converts to 0, and the Catch also returns 0 if the stored
            ' value cannot be converted to an Integer.
            Try
                Return CType(ViewState("ModId"), Integer)
            Catch ex As Exception
            End Try
            Return 0
        End Get
        Set(ByVal Value As Integer)
            ' ViewState carries the id across postbacks; fields on the control do not survive from
            ' one request to the next.
            ViewState("ModId") = Value
        End Set
    End Property

    ''' <summary>
    ''' Only the module id is taken from Settings; ModuleConfig and PortalSettings are not used.
    ''' </summary>
    Sub BindData(ByVal ModuleConfig As ModuleConfig, ByVal PortalSettings As PortalSettings, ByVal Settings As ModuleSettings) Implements IEditor.BindData
        BindData(Settings.ModuleId)
    End Sub

    Sub DoLayout(ByVal ModuleConfig As ModuleConfig, ByVal PortalSettings As PortalSettings, ByVal Settings As ModuleSettings) Implements IEditor.DoLayout
        ' Records the id without loading any values, so Update can still save to this module when
        ' BindData did not run in the request.
        ModuleID = Settings.ModuleId
    End Sub

    Sub Update(ByVal ModuleConfig As ModuleConfig, ByVal PortalSettings As PortalSettings, ByVal Settings As ModuleSettings) Implements IEditor.Update
        Update()
    End Sub

End Class
