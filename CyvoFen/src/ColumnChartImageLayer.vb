' Draws a stacked column chart: each row of the layer's DataView becomes one column, and each
' table column after the first adds a segment stacked upward from the bottom of the layer area.
' Segment heights are the row values turned into a percentage of the Y range by PercentageOfY,
' then scaled to the layer height. A black block the height of the row total is painted first,
' slightly wider than the column, and the coloured segments are painted over it. Each segment is
' labelled with its column name when the text fits.
Imports System.Data
Imports System.Drawing

Public Class ColumnChartImageLayer
    Inherits ChartImageLayer

    Public Sub New()
        MyBase.New()
        Me.MappingName = "Column"
    End Sub

    Public Overrides Sub AddLayer(ByVal g As System.Drawing.Graphics, ByVal LayerArea As System.Drawing.RectangleF, ByVal LayeredImage As LayeredImage)

        If Not Me.Visible Then Exit Sub
        ' Nothing is drawn when the Y range is within 0.01 of zero, whether positive or negative.
        If Math.Abs(Me.YRange) < 0.01 Then Exit Sub

        Dim dv As DataView = Me.DataView
        If IsNothing(dv) Then Exit Sub
        If dv.Count = 0 Then Exit Sub

        Dim colCount As Integer = dv.Count

        ' There is one gap before each column and one after the last, so n rows need n+1 gaps; for
        ' example width 300, gap 10 and 4 rows leave 250, giving columns 62.5 wide.
        Dim totalChartWidth As Double = LayerArea.Width - (Me.HorizontalGap * (colCount + 1))
        Dim yval As Double
        Dim totalChartHeight As Integer = LayerArea.Height
        Dim columnWidth As Single = totalChartWidth / colCount
        Dim columnRect As RectangleF
        Dim drv As DataRowView
        Dim barColor As Color
        Dim labelRect As RectangleF
        Dim hOffset As Double = LayerArea.Left
        hOffset += Me.HorizontalGap
        Dim ci As Integer
        For Each drv In dv
            Dim vPosArray As New Collection
            Dim vPosNames As New Collection
            Dim dr As DataRow = drv.Row
            Dim stackTotal As Double = 0
            Dim y As Double = LayerArea.Top + LayerArea.Height
            Dim yperc As Double
            ci = 0
            ' Column 0 is never stacked; segments come from column 1 onward.
            For ci = 1 To dv.Table.Columns.Count - 1
                ' A cell that fails to convert or scale adds neither a rectangle nor a name, so
                ' the two collections stay paired.
                Try
                    Dim val As Double = DataUtil.DBDbl(dr.Item(ci))
                    yperc = Me.PercentageOfY(val)
                    yval = totalChartHeight * yperc / 100

                    ' The segment rises from the current top y; with a 200-pixel area and 25
                    ' percent, yval is 50, and the next segment starts 50 pixels higher.
                    columnRect = New RectangleF(hOffset, y - yval, columnWidth, yval)
                    vPosArray.Add(columnRect)
                    vPosNames.Add(dv.Table.Columns(ci).ColumnName)
                    y -= yval
                    stackTotal += val
                Catch ex As Exception

                End Try
            Next
            yperc = Me.PercentageOfY(stackTotal)
            yval = totalChartHeight * yperc / 100

            columnRect = New RectangleF(hOffset, y - yval, columnWidth, yval)
            ' Widened by one pixel on each side and raised by one pixel, so a black edge shows
            ' around the stack.
            labelRect = New RectangleF(hOffset - 1, LayerArea.Top + LayerArea.Height - yval - 1, columnWidth + 2, yval)
            Using b As New SolidBrush(System.Drawing.Color.Black)
                g.FillRectangle(b, labelRect)
            End Using
            For ci = 1 To vPosArray.Count
                ' The colour follows the segment's position in the collection, not its table
                ' column, so a skipped cell shifts the colours of the segments after it.
                barColor = Me.Color(ci)
                columnRect = vPosArray.Item(ci)
                Using b As New SolidBrush(barColor)
                    g.FillRectangle(b, columnRect)
                End Using

                Dim S As String = vPosNames.Item(ci)
                Dim ys As Integer = Me.TextHeight(g, Me.Font, S)
                Dim xs As Integer = Me.TextWidth(g, Me.Font, S)
                ' Labels are drawn only when the measured text is strictly narrower and shorter
                ' than the segment.
                If xs < columnRect.Width And ys < columnRect.Height Then
                    Using sf As New StringFormat, b As New SolidBrush(System.Drawing.Color.Black)
                        sf.Alignment = StringAlignment.Center
                        sf.LineAlignment = StringAlignment.Center
                        g.DrawString(S, Me.Font, b, columnRect, sf)
                    End Using
                End If

            Next
            hOffset += columnWidth
            hOffset += HorizontalGap
        Next

    End Sub
End Class
