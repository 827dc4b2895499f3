Imports System
Imports System.Configuration
Imports System.Collections
Imports System.Web.UI
Imports System.Web.UI.WebControls

Imports ASPNET.StarterKit.Portal


Public Class CustomGridEditor
    Inherits System.Web.UI.UserControl
    Implements IEditor

    Protected WithEvents btnUpdate As System.Web.UI.WebControls.LinkButton
    Protected WithEvents GridWidth As System.Web.UI.WebControls.TextBox
    Protected WithEvents GridHeight As System.Web.UI.WebControls.TextBox
    Protected WithEvents GridWidthZoomed As System.Web.UI.WebControls.TextBox
    Protected WithEvents GridHeightZoomed As System.Web.UI.WebControls.TextBox

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Public Event Initializing()

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        RaiseEvent Initializing()
    End Sub


    Private Sub Page_Init(sender As System.Object, e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

    ' Raise an event to inform the parent portal container that
    ' the modules layout has been changed (eg. the modules height
    ' was increased and could result in the location of modules
    ' on other panes changing. The portal container must therefore
    ' update the layout
    Event LayoutChanged()
    Event UpdateConfig(sender As System.Object)

    Private Sub Page_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
    End Sub


    Public Sub BindData(ModuleID As Integer)

        Dim item As Hashtable
        Me.ModuleID = ModuleID
        item = ASPNET.StarterKit.Portal.Configuration.GetModuleSettings(ModuleID)

        ' Stored values pass through IntValue, so the boxes show the same whole-number form that
        ' Update saves.
        GridWidth.Text = modUtil.IntValue(CStr(item("GridWidth")))
        GridHeight.Text = modUtil.IntValue(CStr(item("GridHeight")))
        GridWidthZoomed.Text = modUtil.IntValue(CStr(item("GridWidthZoomed")))
        GridHeightZoomed.Text = modUtil.IntValue(CStr(item("GridHeightZoomed")))
    End Sub


    Private Sub Update()
        Dim config = New ASPNET.StarterKit.Portal.Configuration
        config.UpdateModuleSetting(ModuleID, "GridWidth", modUtil.IntValue(GridWidth.Text))
        config.UpdateModuleSetting(ModuleID, "GridHeight", modUtil.IntValue(GridHeight.Text))
        config.UpdateModuleSetting(ModuleID, "GridWidthZoomed", modUtil.IntValue(GridWidthZoomed.Text))
        config.UpdateModuleSetting(ModuleID, "GridHeightZoomed", modUtil.IntValue(GridHeightZoomed.Text))

        ' Listeners are told about the new settings before the layout refresh, so they can reload
        ' the module first.
        RaiseEvent UpdateConfig(Me)
        ' Raise an event to inform the parent portal container that
        ' the module has been updated. The portal container can then
        ' reload the module so that any changes in the module's
        ' content are immediately reflected in the portals layout
        Try
            ' Handler exceptions are swallowed so a failing layout refresh cannot undo or abort a
            ' save that has already been written.
            RaiseEvent LayoutChanged()
        Catch

        End Try
    End Sub

#Region "Properties"

    ''' <summary>
    ''' The ID is kept in view state so it survives the postback between binding and saving.
    ''' </summary>
    Private Property ModuleID() As Integer
        Get
            Try
                Return ViewState("ModId")
            Catch ex As Exception

            End Try
            ' A missing or unconvertible view state value yields zero.
            Return 0
        End Get
        Set(Value As Integer)
            ViewState("ModId") = Value
        End Set
    End Property

    ''' <summary>
    ''' Default indexer, so the control can be indexed directly by the row suffix.
    ''' </summary>
    Default Public ReadOnly Property CustomPropertyRow(Index As String) As HtmlControls.HtmlTableRow
        Get
            Try
                ' Returns Nothing when no control has that ID or it is not a table row.
                Return CType(Me.FindControl("CustomPropertyRow" & Index), HtmlControls.HtmlTableRow)
            Catch ex As Exception

            End Try
            Return Nothing
        End Get
    End Property


    ReadOnly Property CustomPropertyLabel(Index As String) As Label
        Get
            Try
                Return CType(Me.FindControl("CustomPropertyLabel" & Index), Label)
            Catch ex As Exception

            End Try
            Return Nothing
        End Get
    End Property

    ReadOnly Property CustomProperty(Index As Integer) As TextBox
        Get
            Try

                Return CType(Me.FindControl("CustomProperty" & Index), TextBox)

            Catch ex As Exception

            End Try
            Return Nothing
        End Get
    End Property

#End Region

#Region "IEditor Implementation"
    Public Sub BindData(ModuleConfig As ModuleConfig, PortalSettings As PortalSettings, Settings As ModuleSettings) Implements IEditor.BindData
        BindData(Settings.ModuleId)
    End Sub

    Public Sub DoLayout(ModuleConfig As ModuleConfig, PortalSettings As PortalSettings, Settings As ModuleSettings) Implements IEditor.DoLayout
        ' Only the ID is recorded here; the text boxes are not rebound, so values typed by the
        ' user are kept.
        ModuleID = Settings.ModuleId
    End Sub

    ''' <summary>
    ''' The ID is taken from the settings passed in, so the save targets this module even if the
    ''' view state holds a different ID.
    ''' </summary>
    Public Sub Update(ModuleConfig As ModuleConfig, PortalSettings As PortalSettings, Settings As ModuleSettings) Implements IEditor.Update
        ModuleID = Settings.ModuleId
        Update()

    End Sub

    Public Event Changed As IEditor.ChangedEventHandler Implements IEditor.Changed


#End Region

End Class
