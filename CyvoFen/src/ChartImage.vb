' Draws a chart image on top of LayeredImage in three phases. PreDrawLayers paints the border,
' margin, axis and plot backgrounds, works out the plot, X-axis and Y-axis rectangles, and places
' optional background and legend images. DrawLayers runs each chart layer clipped to the plot
' rectangle, handing it the DataSet, Y range, gap and font. PostDrawLayers adds X and Y axis
' labels and corner captions. The later phases read the rectangles that PreDrawLayers stores, so
' it must run first on each draw. ChartImageLayer holds the state shared by layers (colors, table
' mapping, Y scale), and ChartImageXAxisLayer draws one line series per data column.
Imports Microsoft.VisualBasic
Imports System.Drawing

Public Class ChartImage : Inherits LayeredImage

    Private _horizontalGap As Single = 0
    Private _font As Font = Nothing
    Private _chartBGColor As String = "white"
    Private _chartMarginsBGColor As String = "white"
    Private _chartBorderColor As String = "black"
    Private _chartAxisColor As String = "black"
    Private _chartAxisFontColor As String = "black"
    ''' <summary>
    ''' Semicolon-separated lists, parsed by ChartImageLayer.ColorNames when AutoLayers builds
    ''' layers; blank entries such as the trailing one here are dropped, so this yields five colors.
    ''' </summary>
    Private _lineChartDefaultColorNames As String = "purple;red;blue;orange;green;"
    Private _columnChartDefaultColorNames As String = "lightgreen;lightyellow;silver;powderblue"
    Private _chartBorderWidth As Integer = 1
    Private _chartAxisWidth As Integer = 1
    Private _chartLeftMargin As Integer = 20
    Private _chartRightMargin As Integer = 20
    Private _chartTopMargin As Integer = 20
    Private _chartBottomMargin As Integer = 20
    ''' <summary>
    ''' These three rectangles are reset on every PreDrawLayers call and stay empty until the first
    ''' draw.
    ''' </summary>
    Private _chartAreaRect As RectangleF
    Private _xAxisAreaRect As RectangleF
    Private _yAxisAreaRect As RectangleF
    Private _fontFace As String = "Arial Narrow"
    Private _fontSize As Single = 9
    ''' <summary>
    ''' Drawn only when AutoLayers is False; otherwise DrawLayers builds its own temporary layers
    ''' and ignores this collection.
    ''' </summary>
    Private _layers As New Collection
    Private _chartBackgroundImagePath As String = ""
    Private _legendImagePath As String = ""
    Private _legendImageAlign As String = "center"
    Private _legendImageVAlign As String = "middle"
    Private _bottomLeftLabel As String
    Private _bottomCenterLabel As String
    Private _bottomRightLabel As String
    Private _topLeftLabel As String
    Private _topCenterLabel As String
    Private _topRightLabel As String
    Private _leftCenterLabel As String
    Private _dataSource As DataSet
    Private _autoLayers As Boolean = False

    Public XRangeStart As Double
    Public XRangeEnd As Double
    ''' <summary>
    ''' The vertical scale that layers and Y-axis labels map values onto; the YRange setter always
    ''' resets the start to 0.
    ''' </summary>
    Public YRangeStart As Double
    Public YRangeEnd As Double

    Public Sub New()
        ' no op
    End Sub

    Public Property LineChartDefaultColorNames() As String
        Get
            Return _lineChartDefaultColorNames
        End Get
        Set(ByVal value As String)
            _lineChartDefaultColorNames = value
        End Set
    End Property
    Public Property ColumnChartDefaultColorNames() As String
        Get
            Return _columnChartDefaultColorNames
        End Get
        Set(ByVal value As String)
            _columnChartDefaultColorNames = value
        End Set
    End Property

    Public Property DataSource() As DataSet
        Get
            Return _dataSource
        End Get
        Set(ByVal value As DataSet)
            _dataSource = value
        End Set
    End Property
    Public Property AutoLayers() As Boolean
        Get
            Return _autoLayers
        End Get
        Set(ByVal value As Boolean)
            _autoLayers = value
        End Set
    End Property

    Public Property ChartBGColor() As String
        Get
            Return _chartBGColor
        End Get
        Set(ByVal value As String)
            _chartBGColor = value
        End Set
    End Property

#Region " Draw Labels "
    Public Property BottomLeftLabel() As String
        Get
            Return _bottomLeftLabel
        End Get
        Set(ByVal value As String)
            _bottomLeftLabel = value
        End Set
    End Property
    Public Property BottomRightLabel() As String
        Get
            Return _bottomRightLabel
        End Get
        Set(ByVal value As String)
            _bottomRightLabel = value
        End Set
    End Property
    Public Property BottomCenterLabel() As String
        Get
            Return _bottomCenterLabel
        End Get
        Set(ByVal value As String)
            _bottomCenterLabel = value
        End Set
    End Property

    Public Property TopLeftLabel() As String
        Get
            Return _topLeftLabel
        End Get
        Set(ByVal value As String)
            _topLeftLabel = value
        End Set
    End Property
    Public Property TopRightLabel() As String
        Get
            Return _topRightLabel
        End Get
        Set(ByVal value As String)
            _topRightLabel = value
        End Set
    End Property
    Public Property TopCenterLabel() As String
        Get
            Return _topCenterLabel
        End Get
        Set(ByVal value As String)
            _topCenterLabel = value
        End Set
    End Property

    Public Property LeftCenterLabel() As String
        Get
            Return _leftCenterLabel
        End Get
        Set(ByVal value As String)
            _leftCenterLabel = value
        End Set
    End Property
#End Region

#Region " Chart Margins "
    Public Property MarginsBGColor() As String
        Get
            Return _chartMarginsBGColor
        End Get
        Set(ByVal value As String)
            _chartMarginsBGColor = value
        End Set
    End Property
    Public Property BorderColor() As String
        Get
            Return _chartBorderColor
        End Get
        Set(ByVal Value As String)
            _chartBorderColor = Value
        End Set
    End Property
    Public Property AxisColor() As String
        Get
            Return _chartAxisColor
        End Get
        Set(ByVal Value As String)
            _chartAxisColor = Value
        End Set
    End Property
    Public Property AxisFontColor() As String
        Get
            Return _chartAxisFontColor
        End Get
        Set(ByVal Value As String)
            _chartAxisFontColor = Value
        End Set
    End Property

    Public Property BorderWidth() As Integer
        Get
            Return _chartBorderWidth
        End Get
        Set(ByVal value As Integer)
            _chartBorderWidth = value
        End Set
    End Property
    Public Property AxisWidth() As Integer
        Get
            Return _chartAxisWidth
        End Get
        Set(ByVal Value As Integer)
            _chartAxisWidth = Value
        End Set
    End Property
#End Region

    Public Property Font() As Font
        Get
            ' Font is built lazily; if MakeFont fails, _font stays Nothing and the getter returns
            ' Nothing.
            If IsNothing(_font) Then MakeFont()
            Return _font
        End Get
        Set(ByVal Value As Font)
            _font = Value
        End Set
    End Property

    Protected Sub MakeFont()
        ' A failing Font constructor (for example an unknown face) is swallowed, which leaves the
        ' previous _font in place.
        Try
            _font = New Font(FontFace, FontSize, FontStyle.Regular, GraphicsUnit.Point)
        Catch ex As Exception
        End Try
    End Sub

    Public Property FontFace() As String
        Get
            Return _fontFace
        End Get
        Set(ByVal value As String)
            _fontFace = value
            ' Changing the face or size rebuilds the font at once, replacing any Font assigned
            ' directly through the Font property.
            MakeFont()
        End Set
    End Property
    Public Property FontSize() As Single
        Get
            Return _fontSize
        End Get
        Set(ByVal value As Single)
            _fontSize = value
            MakeFont()
        End Set
    End Property

    Public Property LeftMargin() As Integer
        Get
            Return _chartLeftMargin
        End Get
        Set(ByVal value As Integer)
            _chartLeftMargin = value
        End Set
    End Property
    Public Property RightMargin() As Integer
        Get
            Return _chartRightMargin
        End Get
        Set(ByVal value As Integer)
            _chartRightMargin = value
        End Set
    End Property
    Public Property TopMargin() As Integer
        Get
            Return _chartTopMargin
        End Get
        Set(ByVal value As Integer)
            _chartTopMargin = value
        End Set
    End Property
    Public Property BottomMargin() As Integer
        Get
            Return _chartBottomMargin
        End Get
        Set(ByVal value As Integer)
            _chartBottomMargin = value
        End Set
    End Property

    Protected Property ChartAreaRect() As RectangleF
        Get
            Return _chartAreaRect
        End Get
        Set(ByVal value As RectangleF)
            _chartAreaRect = value
        End Set
    End Property
    Protected Property XAxisAreaRect() As RectangleF
        Get
            Return _xAxisAreaRect
        End Get
        Set(ByVal value As RectangleF)
            _xAxisAreaRect = value
        End Set
    End Property
    Protected Property YAxisAreaRect() As RectangleF
        Get
            Return _yAxisAreaRect
        End Get
        Set(ByVal value As RectangleF)
            _yAxisAreaRect = value
        End Set
    End Property

    Public Property HorizontalGap() As Single
        Get
            Return _horizontalGap
        End Get
        Set(ByVal value As Single)
            _horizontalGap = value
        End Set
    End Property

    Public Property ChartBackgroundImagePath() As String
        Get
            Return _chartBackgroundImagePath
        End Get
        Set(ByVal value As String)
            _chartBackgroundImagePath = value
        End Set
    End Property

    Public Property LegendImagePath() As String
        Get
            Return _legendImagePath
        End Get
        Set(ByVal value As String)
            _legendImagePath = value
        End Set
    End Property
    Public Property LegendImageAlign() As String
        Get
            Return _legendImageAlign
        End Get
        Set(ByVal value As String)
            _legendImageAlign = value
        End Set
    End Property
    Public Property LegendImageVAlign() As String
        Get
            Return _legendImageVAlign
        End Get
        Set(ByVal value As String)
            _legendImageVAlign = value
        End Set
    End Property

    ''' <summary>
    ''' Each fill is painted inside the previous one: border color over the whole image, margin
    ''' color inset by the border width, axis color over the plot rectangle within the margins, then
    ''' chart color inset by the axis width. The axis lines are the strip of axis color left
    ''' exposed. With Width 400, margins 20 and axis width 1, the axis fill starts at x 20 and is
    ''' 360 wide. The chart area starts at x 21 and is 400-20-20-2 = 358 wide.
    ''' </summary>
    Protected Overrides Sub PreDrawLayers(ByVal g As Graphics)
        MyBase.PreDrawLayers(g)
        ' With zero border width the margin fill below covers the full image anyway, so the border
        ' fill can be skipped.
        If _chartBorderWidth > 0 Then
            Using b As New SolidBrush(ConvertedColor(_chartBorderColor))
                g.FillRectangle(b, 0, 0, Width, Height)
            End Using
        End If
        Using b As New SolidBrush(ConvertedColor(_chartMarginsBGColor))
            g.FillRectangle(b, _chartBorderWidth, _chartBorderWidth, Width - _chartBorderWidth * 2, Height - _chartBorderWidth * 2)
        End Using
        If _chartAxisWidth > 0 Then
            Using b As New SolidBrush(ConvertedColor(_chartAxisColor))
                g.FillRectangle(b, _chartLeftMargin, _chartTopMargin, Width - _chartLeftMargin - _chartRightMargin, Height - _chartTopMargin - _chartBottomMargin)
            End Using
        End If
        Dim ChartWidth As Integer = Width - _chartLeftMargin - _chartRightMargin - _chartAxisWidth * 2
        Dim ChartHeight As Integer = Height - _chartTopMargin - _chartBottomMargin - _chartAxisWidth * 2
        ChartAreaRect = New RectangleF(_chartLeftMargin + _chartAxisWidth, _chartTopMargin + _chartAxisWidth, ChartWidth, ChartHeight)
        ' The Y-axis area runs from inside the border to the left margin and starts at the top
        ' margin without the axis-width offset. The X-axis area sits under the plot, from Height
        ' minus the bottom margin down to the inner edge of the border.
        YAxisAreaRect = New RectangleF(_chartBorderWidth, _chartTopMargin, _chartLeftMargin - _chartBorderWidth, ChartHeight)
        XAxisAreaRect = New RectangleF(_chartLeftMargin + _chartAxisWidth, Height - _chartBottomMargin, ChartWidth, _chartBottomMargin - _chartBorderWidth)
        Using b As New SolidBrush(ConvertedColor(_chartBGColor))
            g.FillRectangle(b, ChartAreaRect)
        End Using
        ' The path is resolved with Server.MapPath of the current HTTP context, so this only works
        ' inside a web request. Any failure, such as no context or a missing file, is swallowed
        ' and the image is skipped. The image is drawn at natural size with its right edge on the
        ' plot's right edge.
        If _chartBackgroundImagePath <> "" Then
            Try
                Using ChartBackgroundImage As Image = Image.FromFile(System.Web.HttpContext.Current.Server.MapPath(_chartBackgroundImagePath))
                    g.DrawImage(ChartBackgroundImage, ChartAreaRect.Right - ChartBackgroundImage.Width, ChartAreaRect.Top)
                End Using
            Catch ex As Exception
            End Try
        End If
        ' The legend is placed inside the X-axis area. Alignment words are compared in lower case,
        ' and any unrecognised value centers the image.
        If _legendImagePath <> "" Then
            Try
                Using img As Image = Image.FromFile(System.Web.HttpContext.Current.Server.MapPath(LegendImagePath))
                Dim x, y As Integer
                x = 0 : y = 0
                Select Case LCase(LegendImageAlign)
                    Case "left" : x = XAxisAreaRect.Left
                    Case "right" : x = XAxisAreaRect.Left + XAxisAreaRect.Width - img.Width
                    ' Centering example: area left 21, width 358 and a 100-pixel-wide image give x
                    ' = 21 + (358-100)/2 = 150. The Double result is rounded when stored in the
                    ' Integer.
                    Case Else : x = XAxisAreaRect.Left + (XAxisAreaRect.Width - img.Width) / 2
                End Select
                Select Case LCase(LegendImageVAlign)
                    Case "top" : y = XAxisAreaRect.Top
                    Case "bottom" : y = XAxisAreaRect.Top + XAxisAreaRect.Height - img.Height
                    Case Else : y = XAxisAreaRect.Top + (XAxisAreaRect.Height - img.Height) / 2
                End Select
                g.DrawImage(img, x, y)
                End Using
            Catch ex As Exception
            End Try
        End If
    End Sub

#Region " Layers "
    ''' <summary>
    ''' With AutoLayers on, layers are made only for tables named "Column" and "Line". The column
    ''' layer is added first, so lines paint over columns. No DataSource means nothing is drawn.
    ''' </summary>
    Protected Overrides Sub DrawLayers(ByVal g As Graphics)
        MyBase.DrawLayers(g)
        Dim LayersToDraw As Collection
        If AutoLayers = False Then
            LayersToDraw = _layers
        Else
            LayersToDraw = New Collection
            If IsNothing(DataSource) = False Then
                If IsNothing(DataSource.Tables("Column")) = False Then
                    Dim ColumnsLayer As New ColumnChartImageLayer
                    ColumnsLayer.ColorNames = ColumnChartDefaultColorNames
                    LayersToDraw.Add(ColumnsLayer)
                End If
                If IsNothing(DataSource.Tables("Line")) = False Then
                    Dim LineLayer As New LineChartImageLayer
                    LineLayer.ColorNames = LineChartDefaultColorNames
                    LayersToDraw.Add(LineLayer)
                End If
            End If
        End If
        ' Every item must be a ChartImageLayer; the cast happens outside the Try, so any other
        ' item type ends the loop with an exception.
        For Each layer As ChartImageLayer In LayersToDraw
            ' The caller's clip is saved and then narrowed to the plot rectangle, so a layer
            ' cannot paint over the margins. Finally restores the clip even when a layer throws.
            ' The error goes to Unexpected and the next layer still draws.
            Dim rgn As Region = g.Clip
            Try
                g.Clip = New Region(ChartAreaRect)
                layer.DataSource = DataSource
                layer.YRange = YRange
                ' The chart's Single gap is rounded into the layer's Integer property.
                layer.HorizontalGap = HorizontalGap
                layer.Font = Font
                layer.AddLayer(g, ChartAreaRect, Me)
            Catch ex As Exception
                Unexpected(ex)
            Finally
                g.Clip = rgn
            End Try
        Next
    End Sub
    ''' <summary>
    ''' Draws one label per row of the "XAxis" table, using the first column as text, centered in
    ''' equal-width slots across the X-axis area. Example: width 358, 4 rows and gap 5 give slots of
    ''' 358/4 - 5 = 84.5. The first slot starts at 21+5 = 26, and x then advances by Fix(89.5) = 89
    ''' per label. An empty table draws nothing.
    ''' </summary>
    Protected Overridable Sub LabelXAxis(ByVal g As Graphics)
        If IsNothing(DataSource) Then Exit Sub
        Dim tbl As DataTable = DataSource.Tables("XAxis")
        If IsNothing(tbl) Then Exit Sub
        Dim XAxisPortionWidth As Double = XAxisAreaRect.Width
        Dim XAxisPortionHeight As Integer = XAxisAreaRect.Height - HorizontalGap
        Dim NumberOfLabels As Integer = tbl.Rows.Count
        Dim LabelWidth As Single = XAxisPortionWidth / NumberOfLabels - HorizontalGap
        Dim x As Integer = XAxisAreaRect.X + HorizontalGap
        For Each xlbl As DataRow In tbl.Rows
            Dim rect As RectangleF
            Dim s As String = xlbl.Item(0)
            rect = New RectangleF(x, XAxisAreaRect.Y, LabelWidth, XAxisAreaRect.Height)
            Using fmt As New StringFormat, br As New SolidBrush(ConvertedColor(AxisFontColor))
                fmt.Alignment = StringAlignment.Center
                g.DrawString(s, Font, br, rect, fmt)
            End Using
            ' Fix truncates the step to whole pixels because x is an Integer.
            x += CInt(Fix(LabelWidth + HorizontalGap))
        Next
    End Sub
    ''' <summary>
    ''' Places each row of the "YAxis" table (column 0 text, column 1 value) at the height of its
    ''' value within the Y-axis area. The call is skipped when the Y span is under 0.01, which keeps
    ''' the value-to-height division away from zero.
    ''' </summary>
    Protected Overridable Sub LabelYAxis(ByVal g As Graphics)
        If IsNothing(DataSource) Then Exit Sub
        If Math.Abs(YRange) < 0.01 Then Exit Sub
        Dim tbl As DataTable = DataSource.Tables("YAxis")
        If IsNothing(tbl) Then Exit Sub
        Dim YAxisPortionWidth As Double = YAxisAreaRect.Width
        Dim YAxisPortionHeight As Integer = YAxisAreaRect.Height
        Dim LayerHeight As Single = YAxisPortionHeight / tbl.Rows.Count
        Dim NumberOfLabels As Integer = tbl.Rows.Count
        Dim x As Integer = XAxisAreaRect.X + HorizontalGap
        For Each ylbl As DataRow In tbl.Rows
            Dim rect As RectangleF
            Dim s As String = ylbl(0)
            Dim n As Double = ylbl(1)
            ' Values above the top of the scale would fall above the plot, so they get no label.
            If n > YRangeEnd Then Continue For
            ' The percentage is measured from zero, not from YRangeStart. Example: YRange 200,
            ' value 50 and area height 300 give 25%, dw 75, and y 75 pixels above the area's
            ' bottom.
            Dim p As Double = Me.PercentageOfY(n)
            Dim dw As Double = p * YAxisPortionHeight / 100
            Dim y As Double = YAxisAreaRect.Y + YAxisAreaRect.Height - dw
            Dim h As Integer = g.MeasureString(s, Font).Height
            ' The label box is centered vertically on y, uses 90% of the axis width and is
            ' right-aligned, which leaves a small gap before the axis line.
            rect = New RectangleF(YAxisAreaRect.X, y - h / 2, YAxisAreaRect.Width * 0.9, h)
            Using fmt As New StringFormat, br As New SolidBrush(ConvertedColor(AxisFontColor))
                fmt.Alignment = StringAlignment.Far
                fmt.LineAlignment = StringAlignment.Center
                g.DrawString(s, Font, br, rect, fmt)
            End Using
        Next
    End Sub

    ''' <summary>
    ''' All three bottom captions share one box, the X-axis area trimmed to 90% of its height with
    ''' text at its bottom, and differ only in horizontal alignment, so long captions can overlap.
    ''' </summary>
    Protected Overridable Sub DrawLabels(ByVal g As Graphics)
        Dim fmt As New StringFormat, rect As RectangleF
        Dim br As New SolidBrush(ConvertedColor(AxisFontColor))
        rect = New RectangleF(XAxisAreaRect.X, XAxisAreaRect.Y, XAxisAreaRect.Width, XAxisAreaRect.Height * 0.9)
        fmt.LineAlignment = StringAlignment.Far
        fmt.Alignment = StringAlignment.Near
        g.DrawString(BottomLeftLabel, Font, br, rect, fmt)
        fmt.Alignment = StringAlignment.Center
        g.DrawString(BottomCenterLabel, Font, br, rect, fmt)
        fmt.Alignment = StringAlignment.Far
        g.DrawString(BottomRightLabel, Font, br, rect, fmt)
        ' The top captions use a band that starts 10% down into the top margin and fills 90% of
        ' it, shifted down by the border width.
        rect = New RectangleF(XAxisAreaRect.X, BorderWidth + Me.TopMargin * 0.1, XAxisAreaRect.Width, Me.TopMargin * 0.9)
        fmt.LineAlignment = StringAlignment.Near
        fmt.Alignment = StringAlignment.Near
        g.DrawString(TopLeftLabel, Font, br, rect, fmt)
        fmt.Alignment = StringAlignment.Center
        g.DrawString(TopCenterLabel, Font, br, rect, fmt)
        fmt.Alignment = StringAlignment.Far
        g.DrawString(TopRightLabel, Font, br, rect, fmt)
        br.Dispose() : fmt.Dispose()
    End Sub

    ''' <summary>
    ''' Runs after the layers and outside their clip, so the labels can use the margin areas. Order:
    ''' X labels, Y labels, then captions.
    ''' </summary>
    Protected Overrides Sub PostDrawLayers(ByVal g As Graphics)
        MyBase.PostDrawLayers(g)
        LabelXAxis(g)
        LabelYAxis(g)
        DrawLabels(g)
    End Sub

    Public Property Layers() As Collection
        Get
            Return _layers
        End Get
        Set(ByVal value As Collection)
            _layers = value
        End Set
    End Property

    ''' <summary>
    ''' The span of the vertical scale; the setter fixes the start at 0 and takes the value as the
    ''' end.
    ''' </summary>
    Public Property YRange() As Double
        Get
            Return YRangeEnd - YRangeStart
        End Get
        Set(ByVal Val As Double)
            YRangeStart = 0
            YRangeEnd = Val
        End Set
    End Property

    ''' <summary>
    ''' Default property, so chart(v) gives v as a percentage of YRange. Example: YRange 200 and v
    ''' 50 return 25. A zero YRange does not throw for Doubles; it yields infinity or NaN, which is
    ''' why LabelYAxis checks the span first.
    ''' </summary>
    Default Public ReadOnly Property PercentageOfY(ByVal Val As Double) As Double
        Get
            Try
                Return Val * 100 / YRange
            Catch ex As Exception

            End Try
            Return 0
        End Get
    End Property
#End Region

#Region " Colors "
    ''' <summary>
    ''' Accepts HTML color names and hex forms through ColorTranslator; any text it cannot parse
    ''' falls back to black.
    ''' </summary>
    Public Shared ReadOnly Property ConvertedColor(ByVal ColorName As String) As Color
        Get
            Try
                Return ColorTranslator.FromHtml(ColorName)
            Catch ex As Exception
            End Try
            Return Color.Black
        End Get
    End Property
#End Region

End Class

''' <summary>
''' Base for chart layers: holds the palette, the DataSet and the name of the table to draw, and a Y
''' scale that ChartImage copies in through YRange before AddLayer.
''' </summary>
Public Class ChartImageLayer : Inherits ImageLayer

    Public XRangeStart As Double
    Public XRangeEnd As Double
    Public YRangeStart As Double
    Public YRangeEnd As Double

    Private _horizontalGap As Integer
    Private _colors As Collection
    Private _mappingName As String
    Private _dataSource As DataSet = Nothing

    Public Sub New()
        MyBase.New()
        ' The default four-color palette applies until ColorNames or Colors is set.
        Colors = New Collection
        Colors.Add("cyan")
        Colors.Add("lightyellow")
        Colors.Add("lightgray")
        Colors.Add("lightgreen")
    End Sub

    Public Property HorizontalGap() As Integer
        Get
            Return _horizontalGap
        End Get
        Set(ByVal value As Integer)
            _horizontalGap = value
        End Set
    End Property

    Public Property DataSource() As DataSet
        Get
            Return _dataSource
        End Get
        Set(ByVal value As DataSet)
            _dataSource = value
        End Set
    End Property

    Public Property Colors() As Collection
        Get
            Return _colors
        End Get
        Set(ByVal value As Collection)
            _colors = value
        End Set
    End Property

    ''' <summary>
    ''' Reading joins the palette with semicolons; writing replaces it with a new collection.
    ''' </summary>
    Public Property ColorNames As String
        Get
            Dim s As String = ""
            For Each c As String In Colors()
                If s <> "" Then s &= ";"
                s &= c
            Next
            Return s
        End Get
        Set(ByVal value As String)
            Dim c As New Collection
            ' A blank list falls back to red, blue and green, not to the constructor's defaults.
            If Trim(value) = "" Then
                c.Add("red")
                c.Add("blue")
                c.Add("green")
                Colors = c
                Exit Property
            End If
            ' Entries are trimmed and empty ones skipped, so "purple;red;blue;orange;green;" gives
            ' five colors. A list of only separators leaves an empty palette, which makes Color
            ' return black.
            For Each s As String In value.Split(New Char() {";"c})
                s = Trim(s)
                If s = "" Then Continue For
                c.Add(s)
            Next
            Colors = c
        End Set
    End Property

    Public Property MappingName() As String
        Get
            Return _mappingName
        End Get
        Set(ByVal value As String)
            _mappingName = value
        End Set
    End Property

    ''' <summary>
    ''' Looks up a palette entry by 1-based Collection index, wrapping indexes above the count. With
    ''' five colors, index 7 becomes 2. Zero or negative indexes are not wrapped; the Collection
    ''' lookup throws and black is returned.
    ''' </summary>
    Protected Default ReadOnly Property [Color](ByVal Index As Integer) As Color
        Get
            If IsNothing(Colors) Then Return System.Drawing.Color.Black
            If Colors.Count = 0 Then Return System.Drawing.Color.Black
            Do While Index > Colors.Count
                Index -= Colors.Count
            Loop
            Try
                Dim c As String = ""
                Dim clr As Color = System.Drawing.Color.Black
                Dim v As Object = Colors(Index)
                ' Palette entries may be Color values or color names. A Color is returned as-is
                ' and a string is translated from HTML form.
                If v.GetType.IsInstanceOfType(clr) Then
                    Return v
                ElseIf v.GetType.IsInstanceOfType(c) Then
                    Return ColorTranslator.FromHtml(v)
                End If
                Return v
            Catch ex As Exception
            End Try
            Return System.Drawing.Color.Black
        End Get
    End Property

    ''' <summary>
    ''' Wraps the table named by MappingName in a new DataView. An empty or Nothing name returns
    ''' Nothing, since VB compares Nothing as equal to "". Any exception also gives Nothing.
    ''' </summary>
    Public ReadOnly Property DataView() As DataView
        Get
            Try
                If IsNothing(DataSource) Then Return Nothing
                If MappingName = "" Then Return Nothing
                Dim tbl As DataTable = DataSource.Tables(MappingName)
                Return New DataView(tbl)
            Catch ex As Exception
            End Try
            Return Nothing
        End Get
    End Property

    Public Property YRange() As Double
        Get
            Return YRangeEnd - YRangeStart
        End Get
        Set(ByVal Val As Double)
            YRangeStart = 0
            YRangeEnd = Val
        End Set
    End Property

    Public ReadOnly Property PercentageOfY(ByVal Val As Double) As Double
        Get
            Try
                Return Val * 100 / YRange
            Catch ex As Exception

            End Try
            Return 0
        End Get
    End Property
End Class

''' <summary>
''' Draws each data column after the first as a line series: every row becomes a point in an
''' equal-width slot, and HorizontalGap pixels separate the slots and the outer edges.
''' </summary>
Public Class ChartImageXAxisLayer : Inherits ChartImageLayer
    Public Overrides Sub AddLayer(ByVal g As System.Drawing.Graphics, ByVal LayerArea As System.Drawing.RectangleF, ByVal LayeredImage As LayeredImage)
        Try
            Dim dv As DataView = DataView
            If IsNothing(dv) Then Exit Sub
            If dv.Count = 0 Then Exit Sub
            Dim NumberOfBars As Integer = dv.Count
            ' Example: width 358, 4 rows and gap 5 leave 358 - 5*5 = 333 for slots, each 83.25
            ' wide. The first point is centered at left + 5 + 41.625.
            Dim XAxisPortionWidth As Double = LayerArea.Width - HorizontalGap * (NumberOfBars + 1)
            Dim XAxisPortionHeight As Integer = LayerArea.Height
            Dim BarWidth As Single = XAxisPortionWidth / NumberOfBars
            ' Column 0 is skipped, and the column index also picks the pen color, so the first
            ' series gets the first palette entry.
            For table As Integer = 1 To dv.Table.Columns.Count - 1
                Dim xOrig As Double = LayerArea.Left
                Dim fr As Boolean = False
                Dim p0 As New PointF
                Dim pen As New Pen(Me.Color(table), 2)
                xOrig += HorizontalGap
                For Each row As DataRowView In dv
                    Dim r As DataRow = row.Row
                    Try
                        Dim v As Double = DataUtil.DBDbl(r(table))
                        Dim p As Double = PercentageOfY(v)
                        Dim dw As Double = p * XAxisPortionHeight / 100
                        ' The height comes from the value's share of the Y range, measured up from
                        ' the layer's bottom edge and rounded to a whole pixel.
                        Dim y As Integer = LayerArea.Top + LayerArea.Height - dw
                        Dim p1 As PointF = New PointF(xOrig + BarWidth / 2, y)
                        ' Each point is a 4-pixel circle, and a line joins it to the previous
                        ' successful point of the same series.
                        g.DrawEllipse(pen, p1.X - 2, p1.Y - 2, 4, 4)
                        If fr Then g.DrawLine(pen, p0, p1)
                        fr = True
                        p0 = p1
                    Catch ex As Exception
                    End Try
                    xOrig += BarWidth
                    xOrig += HorizontalGap
                Next
                pen.Dispose()
            Next
        Catch ex As Exception
        End Try
    End Sub
End Class
