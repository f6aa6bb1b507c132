Imports QuasaDex.Handlers.Webshop

Namespace Shop
    ''' <summary>Product page (Product1.ascx): everything the ProductHandler offers, with a buy button calling AddToCart.</summary>
    Public Class Product1
        Inherits UserControl
        Public Property ProductHandler As ProductHandler

        ''' <summary>
        ''' Builds the page as one flat run of literals and handler controls, and the opening div
        ''' tags are split across several literals, so each Add and Controls.Add must keep this
        ''' order for the markup to nest correctly.
        ''' </summary>
        Protected Overrides Sub CreateChildControls()
            Dim h = ProductHandler
            Add("<div class=""Product""><h1 class=""ProductName"">{0}</h1><div class=""ArtNo""><span class=""lblArtNo"">{1}</span></div><div class=""Manufacturer"">{2}</div><div id=""productGallery""><img src=""{3}"" alt="""" /></div><div class=""Price piPrice"">",
                HttpUtility.HtmlEncode(h.Name), h.ArtNo, HttpUtility.HtmlEncode(h.Manufacturer), h.ImageMain())
            Controls.Add(h.PriceControl)
            Add("</div><div class=""piAvailability"">")
            Controls.Add(h.Availability)
            Add("</div>")
            Controls.Add(h.Attribute)
            Controls.Add(h.ProductAlternative)
            ' The buy script is written only for a product that can be bought and is not
            ' display-only. AttributeJavascript is placed inside BuyProduct so it can set sReturn,
            ' and a value of 'false' stops the AddToCart call.
            If h.AvailableForPurchase AndAlso Not h.OnlyShow Then
                Add("<script type=""text/javascript"">var __CartProductId = {1}, __CartMinOrder = {2};function BuyProduct(){{var sReturn = '';{0}if(sReturn != 'false'){{AddToCart(__CartProductId,__CartMinOrder,sReturn);}}}}</script><div class=""piBuy""><a class=""BuyButton"" href=""javascript:BuyProduct()"">+</a></div>", h.AttributeJavascript, h.ProductId, h.MinOrder)
            End If
            ' Optional sections are added in this fixed order, and any that the handler leaves as
            ' Nothing are skipped.
            For Each c In {h.ExtraFieldsControl, h.ProductDescription, h.CategoryLinksControl, h.Review(True), h.AskUsControl,
                           h.InterestNotificationControl, h.WishlistControl, h.ShareControl, h.OthersHavePurchased, h.WeRecommend, h.Extradiv7}
                If c IsNot Nothing Then Controls.Add(c)
            Next
            Add("</div>")
        End Sub

        ''' <summary>
        ''' Html is a String.Format template, so literal braces must be doubled, as the buy script
        ''' does with {{ and }}.
        ''' </summary>
        Private Sub Add(Html As String, ParamArray Values() As Object)
            Controls.Add(New LiteralControl(String.Format(Html, Values)))
        End Sub
    End Class
End Namespace
