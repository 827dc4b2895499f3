''' <summary>
''' Turns a portal module's saved settings into a rendered chart image. DoLayout copies each setting
''' from the module's hashtable onto the embedded CustomChartImage, and BindData keeps the module id
''' in ViewState. The public path properties pass through to that image and swallow any exception.
''' CustomChartImage sets layout defaults in its constructor. CreateSessionImage then renders the
''' chart as a JPEG into session state and replaces its child controls with a single Image tag whose
''' URL carries the session key.
''' </summary>
Public Class CustomChart
    Inherits ASPNET.StarterKit.Portal.PortalModuleControl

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

    Public Event LayoutChanged()

    Public WithEvents CustomChartImage As CustomChartImage

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Put user code to initialize the page here
    End Sub

    Public Sub DoLayout(ByVal ModuleID As Integer)
        ' Each value is looked up by a fixed key name, so a key missing from the module's settings
        ' yields Nothing. A non-numeric FontSize makes CSng throw, and nothing here catches it.
        Dim settings As Hashtable = ASPNET.StarterKit.Portal.Configuration.GetModuleSettings(ModuleID)

        CustomChartImage.TopLeftLabel = CStr(settings.Item("TopLeftLabel"))
        CustomChartImage.TopCenterLabel = CStr(settings.Item("TopCenterLabel"))
        CustomChartImage.TopRightLabel = CStr(settings.Item("TopRightLabel"))
        CustomChartImage.BottomLeftLabel = CStr(settings.Item("BottomLeftLabel"))
        CustomChartImage.BottomCenterLabel = CStr(settings.Item("BottomCenterLabel"))
        CustomChartImage.BottomRightLabel = CStr(settings.Item("BottomRightLabel"))
        CustomChartImage.LeftMargin = IntValue(CStr(settings.Item("LeftMargin")))
        CustomChartImage.RightMargin = IntValue(CStr(settings.Item("RightMargin")))
        CustomChartImage.TopMargin = IntValue(CStr(settings.Item("TopMargin")))
        CustomChartImage.BottomMargin = IntValue(CStr(settings.Item("BottomMargin")))
        CustomChartImage.FontSize = CSng(CStr(settings.Item("FontSize")))
        CustomChartImage.FontFace = CStr(settings.Item("FontFace"))
        CustomChartImage.AxisColor = CStr(settings.Item("AxisColor"))
        CustomChartImage.AxisFontColor = CStr(settings.Item("AxisFontColor"))
        CustomChartImage.MarginsBGColor = CStr(settings.Item("MarginsBGColor"))
        CustomChartImage.ChartBGColor = CStr(settings.Item("ChartBGColor"))
        CustomChartImage.LineChartDefaultColorNames = CStr(settings.Item("LineChartColors"))
        CustomChartImage.ColumnChartDefaultColorNames = CStr(settings.Item("ColumnChartColors"))

        ' These sizes also become the pixel width and height of the Image tag that
        ' CreateSessionImage emits.
        CustomChartImage.Width = IntValue(CStr(settings.Item("ChartWidth")))
        CustomChartImage.Height = IntValue(CStr(settings.Item("ChartHeight")))
        CustomChartImage.HorizontalGap = IntValue(CStr(settings.Item("HorizontalGap")))
    End Sub

    Public Sub BindData(ByVal ModuleID As Integer)
        ' Only the id is recorded here. It lands in ViewState through MId, so it survives
        ' postbacks.
        MId = ModuleID
    End Sub

    ''' <summary>
    ''' Re-raises the editor's notification as this control's own LayoutChanged event.
    ''' </summary>
    Private Sub Editor_LayoutChanged()
        RaiseEvent LayoutChanged()
    End Sub

    Private Property MId() As Integer
        Get
            ' CInt of a missing ViewState entry gives 0, and an unconvertible value falls into the
            ' Catch. Return Nothing for an Integer is also 0, so both cases read as module id 0.
            Try
                Return CInt(ViewState("ModId"))
            Catch ex As Exception

            End Try
            Return Nothing
        End Get
        Set(ByVal Value As Integer)
            ViewState("ModId") = Value
        End Set
    End Property

    Public Property ChartBackgroundImagePath() As String
        Get
            ' If accessing the child image throws, for example when CustomChartImage is Nothing,
            ' the getter returns Nothing and the setter quietly drops the value.
            Try
                Return CustomChartImage.ChartBackgroundImagePath
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
        Set(ByVal Value As String)
            Try
                CustomChartImage.ChartBackgroundImagePath = Value
            Catch ex As Exception

            End Try
        End Set
    End Property

    Public Property LegendImagePath() As String
        Get
            Try
                ' Unlike ChartBackgroundImagePath, the legend wrappers return String.Empty rather
                ' than Nothing when the underlying access fails.
                Return CustomChartImage.LegendImagePath
            Catch
                Return String.Empty
            End Try
        End Get
        Set(ByVal Value As String)
            Try
                CustomChartImage.LegendImagePath = Value
            Catch
            End Try
        End Set
    End Property

    Public Property LegendImageAlign() As String
        Get
            Try
                Return CustomChartImage.LegendImageAlign
            Catch
                Return String.Empty
            End Try
        End Get
        Set(ByVal Value As String)
            Try
                CustomChartImage.LegendImageAlign = Value
            Catch
            End Try
        End Set
    End Property

    Public Property LegendImageVAlign() As String
        Get
            Try
                Return CustomChartImage.LegendImageVAlign
            Catch
                Return String.Empty
            End Try
        End Get
        Set(ByVal Value As String)
            Try
                CustomChartImage.LegendImageVAlign = Value
            Catch
            End Try
        End Set
    End Property
End Class

Public Class CustomChartImage
    Inherits ChartImage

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

    ''' <summary>
    ''' These defaults apply until DoLayout overwrites them with the module's stored settings.
    ''' </summary>
    Public Sub New()
        MyBase.LeftMargin = 50
        MyBase.BottomMargin = 50
        MyBase.MarginsBGColor = "lightyellow"
        MyBase.AxisColor = "maroon"
        MyBase.AxisFontColor = "maroon"
        MyBase.ChartBackgroundImagePath = ""
        MyBase.BottomLeftLabel = ""
        MyBase.BottomCenterLabel = ""
        MyBase.BottomRightLabel = ""
        MyBase.TopLeftLabel = ""
        MyBase.TopCenterLabel = ""
        MyBase.TopRightLabel = ""
        MyBase.FontFace = "Arial Narrow"
        MyBase.FontSize = 9
        MyBase.AutoLayers = True
    End Sub

    Public Sub CreateSessionImage()

        Dim iString As String
        Dim iImage As System.Web.UI.WebControls.Image

        Try

            ' MakeImage comes from ChartImage and draws using whatever layout properties are set
            ' at this point.
            Tracing.Trace("Creating image...", "", Tracing.TraceLevel.Verbose)
            MakeImage()
            Try
                ' The inner Try keeps a failure in building the trace text from stopping the image
                ' from being output.
                Tracing.Trace("Created image: " & Image.Width & "x" & Image.Height, "", Tracing.TraceLevel.Verbose)
            Catch ex As Exception
                modUtil.Unexpected(ex)
            End Try
            ' The stream is stored in session rather than disposed, because the session entry is
            ' what the image URL refers to.
            Dim outstream As New System.IO.MemoryStream()
            Output(outstream, Drawing.Imaging.ImageFormat.Jpeg)

            ' A new GUID per call gives each rendered chart its own session key. Several charts in
            ' one session therefore do not overwrite each other, and the key is Charter_ plus the
            ' img value in the URL.
            iString = System.Guid.NewGuid().ToString()

            Tracing.Trace("Saving image to session variable " & iString, "", Tracing.TraceLevel.Verbose)
            Session("Charter_" & iString) = outstream

            Dim imageUrl As String = "../Charter.aspx?img=" & iString
            Tracing.Trace("Image URL is '" & imageUrl & "', PortalHome is " & modUtil.PortalHome, "", Tracing.TraceLevel.Verbose)

            iImage = New System.Web.UI.WebControls.Image()
            iImage.ImageUrl = imageUrl
            iImage.Width = New Web.UI.WebControls.Unit(Width, Web.UI.WebControls.UnitType.Pixel)
            iImage.Height = New Web.UI.WebControls.Unit(Height, Web.UI.WebControls.UnitType.Pixel)

            ' Clearing first leaves exactly one Image child even if this method runs more than
            ' once.
            Controls.Clear()
            Controls.Add(iImage)

        Catch ex As Exception
            ' Any failure in rendering or storing is passed to modUtil.Unexpected. When it occurs
            ' before the Image is added, the previous child controls are left unchanged.
            modUtil.Unexpected(ex)
        End Try

    End Sub

End Class
