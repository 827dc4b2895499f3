' Produces a bitmap by running PreDrawLayers, DrawLayers and PostDrawLayers, in that order, on one
' Graphics; all three are empty here and are meant to be overridden. The image drawn on is the
' existing Image or, if there is none, a new bitmap sized by the stored width and height. Output
' then writes the current Image to a file or a stream.
Imports System.IO
Imports System.Drawing
Imports System.Drawing.Text
Imports System.Drawing.Imaging

Public Class LayeredImage
    Inherits ASPNET.StarterKit.Portal.PortalModuleControl

    Private _image As Bitmap = Nothing

    Sub New()

    End Sub
    Sub New(ByVal Width As Integer, ByVal Height As Integer)
        MyBase.New()
        Me.Image = New Bitmap(Width, Height)
    End Sub
    Property Image() As Bitmap
        Get
            Return _image
        End Get
        Set(ByVal Value As Bitmap)
            _image = Value
        End Set
    End Property
    ''' <summary>
    ''' Any exception is handed to modUtil.Unexpected, and the image in use is still stored and
    ''' returned.
    ''' </summary>
    Function MakeImage() As Bitmap

        Dim newImage As Image = Me.Image
        Try
            If IsNothing(Me.Image) Then
                newImage = New Bitmap(_width, _height)

            End If
            Dim g As Graphics
            g = Graphics.FromImage(newImage)


            Me.PreDrawLayers(g)
            Me.DrawLayers(g)
            Me.PostDrawLayers(g)
            g.Dispose()
        Catch ex As Exception
            modUtil.Unexpected(ex)
        End Try

        _image = newImage
        Return newImage
    End Function

    Dim _width As Integer = 200
    ''' <summary>
    ''' While an image exists, its own size is reported; the stored value only applies to the next
    ''' bitmap that MakeImage creates.
    ''' </summary>
    Property Width() As Integer
        Get
            If IsNothing(Me.Image) Then
                Return _width
            End If
            Return Me.Image.Width
        End Get
        Set(ByVal Value As Integer)
            ' Values below 1 are clamped, so 0 or -5 become 1.
            If Value < 1 Then
                Value = 1
            End If
            _width = Value
        End Set
    End Property
    Dim _height As Integer = 100
    Property Height() As Integer
        Get
            If IsNothing(Me.Image) Then
                Return _height
            End If
            Return Me.Image.Height
        End Get
        Set(ByVal Value As Integer)
            If Value < 1 Then
                Value = 1
            End If
            _height = Value
        End Set
    End Property

    Protected Overridable Sub PreDrawLayers(ByVal g As Graphics)
    End Sub
    Protected Overridable Sub DrawLayers(ByVal g As Graphics)
    End Sub
    Protected Overridable Sub PostDrawLayers(ByVal g As Graphics)
    End Sub

    Overridable Sub Output(ByVal FileName As String, ByVal ImageFormat As System.Drawing.Imaging.ImageFormat)
        ' An empty name writes nothing; Image must already be set, by MakeImage or otherwise.
        If FileName = "" Then
            Exit Sub
        End If
        Me.Image.Save(FileName, ImageFormat)
    End Sub
    Overridable Sub Output(ByVal OutStream As Stream, ByVal ImageFormat As System.Drawing.Imaging.ImageFormat)
        If IsNothing(OutStream) Then
            Exit Sub
        End If
        Me.Image.Save(OutStream, ImageFormat)

    End Sub

End Class
