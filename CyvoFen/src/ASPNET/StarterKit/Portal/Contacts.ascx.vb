Namespace ASPNET.StarterKit.Portal
    Public MustInherit Class Contacts
        Inherits PortalModuleControl

        Protected WithEvents myDataGrid As System.Web.UI.WebControls.DataGrid

#Region " Web Form Designer Generated Code "

        'This call is required by the Web Form Designer.
        <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

        End Sub

        Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
            'CODEGEN: This method call is required by the Web Form Designer
            'Do not modify it using the code editor.
            InitializeComponent()
        End Sub

#End Region

        ''' <summary>
        ''' Rebinds on every request, postbacks included, so the grid always reflects the current
        ''' contacts for this module instance.
        ''' </summary>
        Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
            Dim contactsDB As New ContactsDB()
            myDataGrid.DataSource = contactsDB.GetContacts(ModuleId)
            myDataGrid.DataBind()
        End Sub

    End Class
End Namespace
