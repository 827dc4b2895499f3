' Renders a caption as an image. The border colour fills the whole bitmap, the background colour
' fills the area inside the border, and the caption is centred vertically and aligned horizontally
' by Alignment. The result can be rotated or flipped and is written to a stream, a file or both,
' in ImageFormat, which is GIF unless set. The public properties hold all the settings, and the
' Create overloads all lead to the stream-and-file version.
Imports System.IO
Imports System.Drawing
Imports System.Drawing.Text
Imports System.Drawing.Imaging

Public Class TextImage
    Private _caption As String = ""
    Private _width As Integer = 200
    Private _height As Integer = 26
    Private _borderWidth As Integer = 1
    Private _color As Color = Color.Black
    Private _borderColor As Color = Color.Black
    Private _backgroundColor As Color = Color.Transparent
    Private _backgroundImage As Image = Nothing
    Private _alignment As StringAlignment = StringAlignment.Center
    Private _imageFormat As ImageFormat = ImageFormat.Gif
    Private _font As New Font("Arial", 9, FontStyle.Regular)
    Private _bFlipX As Boolean = False
    Private _bFlipY As Boolean = False
    Private _indent As Integer = 0
    Private _rotateFlip As RotateFlipType = RotateFlipType.RotateNoneFlipNone


    Public Property Caption() As String
        Get
            Return _caption
        End Get
        Set(ByVal Value As String)
            _caption = Value
        End Set
    End Property
    Public Property Indent() As Integer
        Get
            Return _indent
        End Get
        Set(ByVal Value As Integer)
            _indent = Value
        End Set
    End Property
    Public Property Width() As Integer
        Get
            Return _width
        End Get
        Set(ByVal Value As Integer)
            _width = Value
        End Set
    End Property
    Public Property Height() As Integer
        Get
            Return _height
        End Get
        Set(ByVal Value As Integer)
            _height = Value
        End Set
    End Property
    Public Property BorderWidth() As Integer
        Get
            Return _borderWidth
        End Get
        Set(ByVal Value As Integer)
            _borderWidth = Value
        End Set
    End Property
    Public Property Color() As Color
        Get
            Return _color
        End Get
        Set(ByVal Value As Color)
            _color = Value
        End Set
    End Property
    Public Property BorderColor() As Color
        Get
            Return _borderColor
        End Get
        Set(ByVal Value As Color)
            _borderColor = Value
        End Set
    End Property
    Public Property BackgroundColor() As Color
        Get
            Return _backgroundColor
        End Get
        Set(ByVal Value As Color)
            _backgroundColor = Value
        End Set
    End Property
    Public Property Alignment() As StringAlignment
        Get
            Return _alignment
        End Get
        Set(ByVal Value As StringAlignment)
            _alignment = Value
        End Set
    End Property
    Public Property ImageFormat() As ImageFormat
        Get
            Return _imageFormat
        End Get
        Set(ByVal Value As ImageFormat)
            _imageFormat = Value
        End Set
    End Property

    Public Property Font() As Font
        Get
            Return _font
        End Get
        Set(ByVal Value As Font)
            _font = Value
        End Set
    End Property

    Public Property BackgroundImage() As Image
        Get
            Return _backgroundImage
        End Get
        Set(ByVal Value As Image)
            _backgroundImage = Value
        End Set
    End Property

    Public Property RotateFlip() As RotateFlipType
        Get
            Return _rotateFlip
        End Get
        Set(ByVal Value As RotateFlipType)
            _rotateFlip = Value
        End Set
    End Property


    ''' <summary>
    ''' Sets the caption and format on the object, so they persist for later calls, then writes to
    ''' the stream only.
    ''' </summary>
    Function Create(ByVal Caption As String, ByVal OutStream As Stream, ByVal ImageFormat As ImageFormat) As Boolean
        Me.Caption = Caption
        Me.ImageFormat = ImageFormat
        Return Create(OutStream)
    End Function
    Function Create(ByVal OutStream As Stream) As Boolean
        Return Create(OutStream, "")
    End Function
    ''' <summary>
    ''' Passes no stream, so only the file is written.
    ''' </summary>
    Function Create(ByVal FileName As String) As Boolean
        Return Create(Nothing, FileName)
    End Function
    Function Create(ByVal OutStream As Stream, ByVal FileName As String) As Boolean

        ' Without a background image, a new Width by Height bitmap is made and stored as
        ' BackgroundImage; with one, its size overrides Width and Height. Either way the drawing
        ' goes onto that stored bitmap, so a second Create paints over the first result and takes
        ' its size.
        If IsNothing(Me.BackgroundImage) Then
            Me.BackgroundImage = New System.Drawing.Bitmap(Me.Width, Me.Height)
        Else
            Me.Height = Me.BackgroundImage.Height
            Me.Width = Me.BackgroundImage.Width
        End If
        Using g As Graphics = Graphics.FromImage(Me.BackgroundImage)
        ' The border colour covers the whole image first; the background then covers all but a
        ' BorderWidth band at each edge, so with 200 by 26 and a border width of 1, the inner fill
        ' is 198 by 24 at (1,1).
        If Me.BorderWidth > 0 Then

            Using borderBrush As New SolidBrush(Me.BorderColor)
                g.FillRectangle(borderBrush, 0, 0, Me.Width, Me.Height)
            End Using
        End If
        Using backBrush As New SolidBrush(Me.BackgroundColor)
            g.FillRectangle(backBrush, Me.BorderWidth, Me.BorderWidth, Me.Width - (2 * Me.BorderWidth), Me.Height - (2 * Me.BorderWidth))
        End Using

        Using sf As New StringFormat
        sf.Alignment = Me.Alignment
        sf.LineAlignment = StringAlignment.Center
        Using textBrush As New SolidBrush(Me.Color)
            ' The text box starts at Indent and keeps the full height, so the caption is centred
            ' vertically and aligned within the space to the right of the indent.
            g.DrawString(Me.Caption, Me.Font, textBrush, New RectangleF(Me.Indent, 0, Me.Width - Me.Indent, Me.Height), sf)
        End Using
        End Using

        ' Applied after drawing, so the finished image is turned; a 90 or 270 degree turn swaps
        ' the bitmap's size, while Width and Height keep the old values.
        If Me.RotateFlip <> System.Drawing.RotateFlipType.RotateNoneFlipNone Then
            Me.BackgroundImage.RotateFlip(Me.RotateFlip)
        End If
        ' The stream and the file are independent: both are written when both are given, and
        ' neither is written when the stream is Nothing and the name is empty.
        If Not IsNothing(OutStream) Then
            Me.BackgroundImage.Save(OutStream, Me.ImageFormat)
        End If
        If FileName <> "" Then
            Me.BackgroundImage.Save(FileName, Me.ImageFormat)

        End If

        End Using

        ' Returns True on every path that completes; failures propagate as exceptions.
        Return True
    End Function
End Class
