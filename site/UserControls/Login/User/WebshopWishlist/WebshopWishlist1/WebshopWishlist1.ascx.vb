''' <summary>WebshopWishlist1.ascx: the products on the member's wishlist, each with a link and a remove button.</summary>
Public Class WishlistBox
    Inherits UserControl

    Public Property LanguageId As Integer
    Public Property ProductList As List(Of QuasaDex.Handlers.Webshop.ProductHandler)
    Protected Products As Repeater

    Private Sub Wishlist_Load(sender As Object, e As EventArgs) Handles Me.Load
        Products.DataSource = ProductList
        Products.DataBind()
    End Sub

    Protected Sub DoRemove(sender As Object, e As RepeaterCommandEventArgs)
        Call New QuasaDex.DataTypes.Webshop.MemberWishlist With {.ProductId = CInt(e.CommandArgument)}.Delete()
        Response.Redirect(Request.RawUrl)
    End Sub
End Class
