' Fills the whole layer area with one colour, BackColor, which is white unless set through the
' constructor or the field; unlike the chart layers, it paints even when Visible is False.
Imports System.Drawing

Public Class SolidColorImageLayer
    Inherits ImageLayer

    Public BackColor As Color = Color.White

    Sub New()
        MyBase.New()
    End Sub
    Sub New(ByVal BackColor As Color)
        Me.New()
        Me.BackColor = BackColor
    End Sub

    Public Overrides Sub AddLayer(ByVal g As System.Drawing.Graphics, ByVal LayerArea As System.Drawing.RectangleF, ByVal LayeredImage As LayeredImage)
        Using LayerBrush As New SolidBrush(Me.BackColor)
            g.FillRectangle(LayerBrush, LayerArea)
        End Using
    End Sub


End Class
