' Draws a line chart over the same slot layout as the column chart. Each table column after the
' first becomes a line in its own colour, with one point per DataView row placed at the centre of
' that row's slot. Each point gets a small circle and is joined to the previous plotted point.
' Errors anywhere in drawing are swallowed, leaving whatever was drawn so far.
Imports System.Data
Imports System.Drawing

Public Class LineChartImageLayer
    Inherits ChartImageLayer

    Public Sub New()
        MyBase.New()
        Me.MappingName = "Line"
        Me.ColorNames = "red;blue;orange;green;purple;"
    End Sub
    Public Overrides Sub AddLayer(ByVal g As System.Drawing.Graphics, ByVal LayerArea As System.Drawing.RectangleF, ByVal LayeredImage As LayeredImage)

        Try

            If Not Me.Visible Then Exit Sub
            ' Unlike the column layer, this test is signed, so a negative Y range also draws
            ' nothing.
            If Me.YRange < 0.01 Then Exit Sub

            Dim dv As DataView = Me.DataView
            If IsNothing(dv) Then Exit Sub
            If dv.Count = 0 Then Exit Sub

            Dim colCount As Integer = dv.Count

            Dim totalChartWidth As Double = LayerArea.Width - (Me.HorizontalGap * (colCount + 1))
            Dim yval As Double
            Dim totalChartHeight As Integer = LayerArea.Height
            ' Stored as Integer, so the slot width is rounded; 62.5 becomes 62, and later points
            ' drift from the column chart's slots.
            Dim columnWidth As Integer = totalChartWidth / colCount
            Dim drv As DataRowView
            Dim ci As Integer
            For ci = 1 To dv.Table.Columns.Count - 1

                Dim hOffset As Double = LayerArea.Left
                ' This stays False until the first point, so no line leads into the first point; a
                ' cell that fails leaves lastP unchanged, so the line bridges over it.
                Dim needPath As Boolean = False
                Dim lastP As New PointF()
                Using pen As New Pen(Me.Color(ci), 2)
                hOffset += Me.HorizontalGap
                For Each drv In dv
                    Dim dr As DataRow = drv.Row
                    Try
                        Dim val As Double = DataUtil.DBDbl(dr.Item(ci))
                        Dim yperc As Double = Me.PercentageOfY(val)
                        yval = totalChartHeight * yperc / 100

                        Dim y As Integer = CInt(LayerArea.Top + LayerArea.Height - yval)
                        Dim p As New PointF(hOffset + columnWidth / 2, y)
                        ' The circle is 2 by 2 and centred on the point.
                        g.DrawEllipse(pen, p.X - 1, p.Y - 1, 2, 2)
                        If needPath Then
                            g.DrawLine(pen, lastP, p)
                        End If
                        needPath = True
                        lastP = p

                    Catch ex As Exception

                    End Try

                    ' The offset moves on even when the cell failed, which keeps later points in
                    ' their own slots.
                    hOffset += columnWidth
                    hOffset += HorizontalGap

                Next
                End Using

            Next

        Catch ex As Exception

        End Try

    End Sub
End Class
