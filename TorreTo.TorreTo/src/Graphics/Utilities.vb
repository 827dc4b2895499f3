' Loads images from a file or a resource stream when the extension is recognised, rotates an image
' in place, and resizes by redrawing into a new bitmap.
Imports System
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.IO
Namespace Graphics
    Public Class Utilities

        Public Shared Function Load(ByVal FileName As String, Optional ByVal FromResource As Boolean = False) As Image
            ' InStrRev gives the 1-based position of the last dot, and Substring treats that as a
            ' 0-based start, so the text after the dot remains. "photo.JPG" gives 6, then "JPG",
            ' then "jpg". A name with no dot keeps the whole name and usually falls to Case Else.
            Select Case FileName.Substring(InStrRev(FileName, ".")).ToLower
                Case "jpg", "jpeg", "ico", "bmp", "tga", "png"
                    'We Can Handle These Directly
                    If FromResource Then
                        Return Image.FromStream(File.IO.GetResourceStream(FileName))
                    Else
                        Return Image.FromStream(File.IO.GetFileStream(FileName))
                    End If
                Case Else
                    Return Nothing
            End Select
        End Function

        ''' <summary>
        ''' Mutates the image passed in and returns that same instance.
        ''' </summary>
        Public Shared Function Rotate(ByVal Img As Image, ByVal Amount As RotateAmount) As Image
            Select Case Amount
                Case RotateAmount.Rotate90Flip
                    Img.RotateFlip(RotateFlipType.Rotate90FlipNone)
                Case RotateAmount.Rotate180Flip
                    Img.RotateFlip(RotateFlipType.Rotate180FlipNone)
                Case RotateAmount.Rotate270Flip
                    Img.RotateFlip(RotateFlipType.Rotate270FlipNone)
                Case Else
                    Img.RotateFlip(RotateFlipType.RotateNoneFlipNone)
            End Select

            Return Img
        End Function

        Public Shared Function Resize(ByVal Img As Image, ByVal Height As Integer, ByVal Width As Integer) As Image
            Dim bmp1 As Bitmap = New Bitmap(Img)
            Dim bmp2 As Bitmap = New Bitmap(Width, Height)
            Dim oGraphic As Drawing.Graphics = Drawing.Graphics.FromImage(bmp2)

            ' Drawing one pixel past each edge covers the right and bottom border that scaling can
            ' leave partly blank. The overflow is clipped by bmp2's size.
            oGraphic.DrawImage(bmp1, 0, 0, bmp2.Width + 1, bmp2.Height + 1) 'Stretch Fix

            bmp1 = Nothing
            oGraphic = Nothing

            Return bmp2

        End Function

    End Class
End Namespace
