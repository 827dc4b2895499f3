' Serves a caption as a JPEG image written directly to the response. Page_Load runs overridable
' steps in a fixed order: DoWork, then PreCreateImage fills TextImage from the caption and
' optional rf values, then PrepareResponse sets the content type, and finally TextImage.Create
' writes to the output stream before Response.End stops the page. Every exception is swallowed.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.IO

Public Class Imager
    Inherits System.Web.UI.Page

    Protected TextImage As New TextImage

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            DoWork()

            PreCreateImage()
            PrepareResponse(Response)

            TextImage.Create(TextImage.Caption, Response.OutputStream, ImageFormat.Jpeg)
            Response.End()
        Catch ex As Exception
        End Try
    End Sub

    Protected Overridable Sub PreCreateImage()
        With TextImage
            .Caption = Request("caption")
            .Width = 150
            .Height = 26
            .Color = Color

            Dim rf As String = Request("rf")
            ' A numeric rf is cast to RotateFlipType; for example, rf=1 gives Rotate90FlipNone.
            If Not rf = String.Empty AndAlso IsNumeric(rf) Then
                Try
                    .RotateFlip = CType(rf, RotateFlipType)
                Catch ex As Exception
                    'do nothing
                End Try
            End If
        End With
    End Sub

    Protected Overridable Sub PrepareResponse(ByVal Reponse As System.Web.HttpResponse)
        Response.ContentType = "image/jpg"
    End Sub

    Protected Overridable Sub DoWork()

    End Sub

    ''' <summary>
    ''' Default text colour, which PreCreateImage passes to TextImage unless a subclass changes it.
    ''' </summary>
    Private _color As Color = Color.White
    Public Property Color() As Color
        Get
            Return _color
        End Get
        Set(ByVal Value As Color)
            _color = Value
        End Set
    End Property
End Class
