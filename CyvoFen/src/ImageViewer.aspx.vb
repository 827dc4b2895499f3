''' <summary>
''' images/ImageViewer.aspx: a recipe image kept in the recipe database, by its image id (iid), with
''' the content type of its file's extension (itype, e.g. ".jpg").
''' </summary>
Public Class ImageViewer
    Inherits System.Web.UI.Page

    Private Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        Dim image As DataTable = RecipeItem.GetImageData(New Guid(Request.QueryString("iid"))).Tables(0)
        Response.ContentType = MimeMapping.GetMimeMapping("image" & Request.QueryString("itype"))
        Response.BinaryWrite(CType(image.Rows(0)("ImageData"), Byte()))
    End Sub

End Class
