' Base for drawable layers: it holds a font and a visibility flag, and its AddLayer draws nothing,
' so subclasses override it to paint into the given area.
Imports System.Drawing

Public Class ImageLayer
    Public Font As New Font("Arial", 8, FontStyle.Regular)
    Private _visible As Boolean = True

    Public Property Visible() As Boolean
        Get
            Return _visible
        End Get
        Set(ByVal Value As Boolean)
            _visible = Value
        End Set
    End Property
    Public Overridable Sub AddLayer(ByVal g As Graphics, ByVal LayerArea As RectangleF, ByVal LayeredImage As LayeredImage)


    End Sub

    ''' <summary>
    ''' Text measurements are converted to Integer, and the result is 0 if measuring throws.
    ''' </summary>
    Default ReadOnly Property TextHeight(ByVal g As Graphics, ByVal f As Font, ByVal S As String) As Integer
        Get
            Try
                Return g.MeasureString(S, f).Height
            Catch ex As Exception

            End Try
            Return 0
        End Get
    End Property
    ReadOnly Property TextWidth(ByVal g As Graphics, ByVal f As Font, ByVal S As String) As Integer
        Get
            Try
                Return g.MeasureString(S, f).Width
            Catch ex As Exception

            End Try
            Return 0
        End Get
    End Property

End Class
