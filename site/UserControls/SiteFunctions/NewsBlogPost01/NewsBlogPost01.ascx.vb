''' <summary>One news/blog post: header link, published text, category, text, comment count, permalink and share buttons.</summary>
Public Class NewsBlogPost01
    Inherits UserControl
    Public Property Post As QuasaDex.Handlers.SiteFunctions.Controls.NewsBlog
    Protected Body, ShareHolder As PlaceHolder

    Private Sub Me_Init(sender As Object, e As EventArgs) Handles Me.Init
        If Post.Post IsNot Nothing Then Body.Controls.Add(Post.Post)
        If Post.Share IsNot Nothing Then ShareHolder.Controls.Add(Post.Share)
    End Sub
End Class
