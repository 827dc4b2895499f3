''' <summary>
''' Sends a chart image that CustomChartImage kept in the session as "Charter_" plus the id in the
''' query value img, as JPEG, once.
''' </summary>
Public Class Charter
    Inherits System.Web.UI.Page

    Private Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Dim key As String = "Charter_" & Request.QueryString("img")
        Dim image As IO.MemoryStream = TryCast(Session(key), IO.MemoryStream)
        If IsNothing(image) Then
            Response.StatusCode = 404
            Response.End()
        End If
        Session.Remove(key)
        Response.ContentType = "image/jpeg"
        image.WriteTo(Response.OutputStream)
        Response.End()
    End Sub

End Class
