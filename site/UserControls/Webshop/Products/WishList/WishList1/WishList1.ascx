<%@ Control Language="VB" %>
<script runat="server">
    ' Wishlist: a member's add link (?wishlist=add) goes to ProductHandler.SaveWishlist; otherwise the info text.
    Public Property ProductId As Integer
    Public Property WishListInfo As String = ""
    Public Property WishListAdd As String = ""

    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        If ProductId > 0 AndAlso WishListAdd.Length > 0 AndAlso HttpContext.Current.Request.QueryString("wishlist") = "add" Then
            Call New QuasaDex.Handlers.Webshop.ProductHandler With {.ProductId = ProductId}.SaveWishlist()
        End If
    End Sub
</script>
<div id="wishlist1" class="WishList"><%= WishListInfo %><% If WishListAdd.Length > 0 Then %><a href="?wishlist=add"><%= WishListAdd %></a><% End If %></div>
