''' <summary>
''' A recipe's video in the recipe viewer's image viewer (DesktopModules/VideoDisplayControl.ascx):
''' its title over a player for the file's content type.
''' </summary>
Public Class VideoDisplayControl
    Inherits System.Web.UI.UserControl

    Protected WithEvents ltPlayer As Global.System.Web.UI.WebControls.Literal

    Public Property MediaContentType As String = String.Empty
    Public Property RecipeMediaTitle As String = String.Empty
    Public Property DisplayHeight As Integer
    Public Property DisplayWidth As Integer
    Public Property MediaFilePath As String = String.Empty

    ''' <summary>
    ''' The content type of a file extension such as ".mp4".
    ''' </summary>
    Public Function GetContentFromExtension(ByVal extension As String) As String
        Return MimeMapping.GetMimeMapping("media" & extension)
    End Function

    ''' <summary>
    ''' Writes the title and the player: a video element for video and audio, else an object.
    ''' </summary>
    Public Sub SetDisplayFromContentType()
        Dim player As String = "<object data=""{0}"" type=""{1}"" width=""{2}"" height=""{3}""></object>"
        If MediaContentType.StartsWith("video/") OrElse MediaContentType.StartsWith("audio/") Then
            player = "<video controls=""controls"" width=""{2}"" height=""{3}""><source src=""{0}"" type=""{1}"" /></video>"
        End If
        ltPlayer.Text = String.Format("<h3 class=""RecipeMediaTitle"">{0}</h3>", RecipeMediaTitle) &
            String.Format(player, HttpUtility.HtmlAttributeEncode(MediaFilePath), MediaContentType, DisplayWidth, DisplayHeight)
    End Sub

End Class
