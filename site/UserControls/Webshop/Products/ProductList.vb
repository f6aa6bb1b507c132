Imports QuasaDex.Handlers.Webshop
Imports QuasaDex.DataTypes.Webshop

Namespace Shop
    ''' <summary>The product list layouts (List, ListResponsive, Box, DetailedListing): one page of ProductsList with image (a popup of the full image where ImageModal), name, art.no, price, the extra fields of ShowExtrafields, availability and buy button, the sort choice and page links; the layout and BoxType name the list's class.</summary>
    Public Class ProductList
        Inherits UserControl
        Public Property LanguageId As Integer
        Public Property IsMobile As Boolean
        Public Property ItemsPerSite As Integer
        Public Property ButtonType As Category.tButtonType
        Public Property ProductsList As New List(Of Product)
        Public Property AllowNavigation As Boolean
        Public Property hProductList As QuasaDex.Handlers.Webshop.Controls.ProductLists
        Public Property ShowPrice As Boolean = True
        Public Property ShowArtno As Boolean
        Public Property AvailabilityType As Integer
        Public Property ShowExtrafields As List(Of Category.Extrafields)
        Public Property BoxType As Integer
        Public Property ImageModal As Boolean

        Protected Overrides Sub CreateChildControls()
            ' The sort choice comes first when a list handler is set.
            If hProductList IsNot Nothing Then Controls.Add(hProductList.SortChoice)
            ' Paging applies only with AllowNavigation and a positive ItemsPerSite; otherwise
            ' everything fits on one page. The size is at least 1, so the division below never
            ' uses 0.
            Dim size = If(ItemsPerSite > 0 AndAlso AllowNavigation, ItemsPerSite, Math.Max(ProductsList.Count, 1))
            ' For example, 25 products with size 10 give 3 pages, and an empty list gives 1.
            Dim pages = Math.Max(1, CInt(Math.Ceiling(ProductsList.Count / size)))
            ' Request("page") is clamped to 1..pages: page=9 with 3 pages shows 3, and a
            ' non-numeric value shows 1.
            Dim pageNo = If(IsNumeric(HttpContext.Current.Request("page")), Math.Min(Math.Max(CInt(HttpContext.Current.Request("page")), 1), pages), 1)
            ' The class comes from the control's file name; for example, a Box.ascx control with
            ' BoxType 2 gets "ProductList ProductListBox ProductListBox2".
            Controls.Add(New LiteralControl(String.Format("<div class=""ProductList ProductList{0}{1}"">", IO.Path.GetFileNameWithoutExtension(AppRelativeVirtualPath), If(BoxType > 0, " ProductListBox" & BoxType, ""))))
            For Each p In ProductsList.Skip((pageNo - 1) * size).Take(size)
                Dim h As New ProductHandler(p) With {.LanguageId = LanguageId, .IsMobile = IsMobile}
                ' With ImageModal the image link gets the extra class and rel and points to the
                ' full image; otherwise it points to the product page. Only the name is encoded.
                Controls.Add(New LiteralControl(String.Format("<div class=""ProductItem""><a class=""ProductImage{4}"" href=""{5}""><img src=""{6}"" alt="""" /></a><a href=""{0}"">{1}</a> {2} <span class=""Price"">{3}</span> ",
                    h.Url, HttpUtility.HtmlEncode(h.Name), If(ShowArtno, h.ArtNo, ""), If(ShowPrice, h.PriceWithCurrencySign, ""),
                    If(ImageModal, " product_detailedlisting"" rel=""product_detailedlisting", ""), If(ImageModal, h.ImageMain(ProductHandler.tImageType.Full), h.Url), h.ImageMain())))
                ' Lists only extra fields that have text in this language and a non-empty value
                ' for this product. A Nothing ShowExtrafields counts as empty.
                For Each f In If(ShowExtrafields, New List(Of Category.Extrafields)).FindAll(Function(x) x.ExtrafieldsTextList.Exists(Function(t) t.LanguageId = LanguageId) AndAlso h.ExtraFieldsText(x.ExtrafieldsId).Length > 0)
                    Controls.Add(New LiteralControl(String.Format("<span class=""Extrafield Extrafield{0}"">{1}: {2}</span> ", f.ExtrafieldsId, f.ExtrafieldsTextList.Find(Function(t) t.LanguageId = LanguageId).Text, h.ExtraFieldsText(f.ExtrafieldsId))))
                Next
                Controls.Add(h.Availability)
                ' The buy link appears only when the button type is neither None nor MoreInfo and
                ' the product can be bought. It passes the product id and minimum order to the
                ' client AddToCart.
                If ButtonType <> Category.tButtonType.None AndAlso ButtonType <> Category.tButtonType.MoreInfo AndAlso h.AvailableForPurchase Then
                    Controls.Add(New LiteralControl(String.Format("<a class=""BuyButton"" href=""javascript:AddToCart({0},{1},'')"">+</a>", p.ProductId, h.MinOrder)))
                End If
                Controls.Add(New LiteralControl("</div>"))
            Next
            If AllowNavigation AndAlso pages > 1 Then
                For i = 1 To pages
                    ' Page links keep the URL-encoded filter and the sort, with & written as
                    ' &amp;.
                    Controls.Add(New LiteralControl(If(i = pageNo, String.Format(" <b>{0}</b>", i),
                        String.Format(" <a class=""PageLink"" href=""?filter={0}&amp;sort={1}&amp;page={2}"">{2}</a>", HttpUtility.UrlEncode(HttpContext.Current.Request("filter")), HttpContext.Current.Request("sort"), i))))
                Next
            End If
            Controls.Add(New LiteralControl("</div>"))
        End Sub
    End Class
End Namespace
