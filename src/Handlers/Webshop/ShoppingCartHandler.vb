Imports Functions3DG

Namespace Handlers.Webshop
Public Class ShoppingCartHandler
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Language id used for text lookups, the page URL lookup and each ProductHandler, and written
    ''' as a number literal into every generated script. It must be set before any URL, markup or
    ''' script property is read.
    ''' </summary>
    Private _LanguageId As Integer
    Public Property LanguageId() As Integer
        Get
            Return _LanguageId
        End Get
        Set(ByVal value As Integer)
            _LanguageId = value
        End Set
    End Property

    ''' <summary>
    ''' Selects which webshop page, mobile or not, BaseUrl resolves, and is passed on to each
    ''' ProductHandler. In Basic mode it also adds a notification call to the add-to-cart success
    ''' callback.
    ''' </summary>
    Private _IsMobile As Boolean = False
    Public Property IsMobile() As Boolean
        Get
            Return _IsMobile
        End Get
        Set(ByVal value As Boolean)
            _IsMobile = value
        End Set
    End Property

    ''' <summary>
    ''' Shared page data. ShoppingcartEmbedded skips its flag step when this is Nothing, but
    ''' ShoppingCartControlSite in full mode and the Advanced branch of ShoppingcartEmbedded(True)
    ''' write to it directly, so it must be set for those.
    ''' </summary>
    Private _GlobalData As DataTypes.GlobalData
    Public Property GlobalData() As DataTypes.GlobalData
        Get
            Return _GlobalData
        End Get
        Set(ByVal value As DataTypes.GlobalData)
            _GlobalData = value
        End Set
    End Property
    ''' <summary>
    ''' Country passed to ProductHandler only in ShoppingCartControlSite, CartValues and
    ''' SetRowPrices, where a CountrySpecificVAT of 0 or more replaces the standard VAT split. The
    ''' embedded cart and allCartData never pass it.
    ''' </summary>
    Private _CountryId As Integer
    Public Property CountryId() As Integer
        Get
            Return _CountryId
        End Get
        Set(ByVal value As Integer)
            _CountryId = value
        End Set
    End Property

    ''' <summary>
    ''' Optional per-type text overrides. ShoppingcartLinks and the jsCoButtontext script take the
    ''' first entry of the matching eTextType and fall back to the standard webshop text when the
    ''' list is Nothing or has no match.
    ''' </summary>
    Private _buttonText As List(Of structText) = Nothing
    Public Property buttonText() As List(Of structText)
        Get
            Return _buttonText
        End Get
        Set(ByVal value As List(Of structText))
            _buttonText = value
        End Set
    End Property
    Public Enum eTextType
        checkout = 1
        cart = 2
    End Enum
    ''' <summary>
    ''' One override entry: Type decides whether Text replaces the cart link text or the checkout
    ''' text.
    ''' </summary>
    Public Structure structText
        Private _Type As eTextType
        Public Property Type() As eTextType
            Get
                Return _Type
            End Get
            Set(ByVal value As eTextType)
                _Type = value
            End Set
        End Property

        Private _Text As String
        Public Property Text() As String
            Get
                Return _Text
            End Get
            Set(ByVal value As String)
                _Text = value
            End Set
        End Property
    End Structure
    ''' <summary>
    ''' Chooses between the two embedded cart variants. Basic renders rows into #shopcart_products;
    ''' Advanced renders into .shopcart-base and adds the slide-out list panel filled from JSON.
    ''' </summary>
    Public Enum eCartType
        Basic = 0
        Advanced = 1
    End Enum
    ''' <summary>
    ''' Layout choice for ShoppingCartControlSite. Stripped loads one of the stripped user controls,
    ''' and any other value, Full included, loads the full cart control.
    ''' </summary>
    Public Enum tCart
        Full = 0
        Stripped = 100
    End Enum
    ''' <summary>
    ''' Starts as Basic; ShoppingcartFeed switches it to Advanced from the adv field. It is read
    ''' both when building markup and when building scripts, so the server response and the script
    ''' on the page must agree on it.
    ''' </summary>
    Protected Friend Property cartType As eCartType = eCartType.Basic

    ''' <summary>
    ''' Builds the URL prefix from the language text of the first webshop page whose mobile flag
    ''' matches _IsMobile, dropping "~" and appending "/". For example, a page URL of "~/shop"
    ''' yields "/shop/"; with no such page the prefix is just "/".
    ''' </summary>
    Private Function BaseUrl() As String
        Dim links As New DataTypes.Page()
        Dim returnValue As String
        If links.Pages.Exists(Function(x) x.TypeID = DataTypes.Page.tType.Webshop And x.IsMobile = _IsMobile) Then
            returnValue = New DataTypes.PageText().PageTexts.Find(Function(n) n.PageId = links.Pages.Find(Function(x) x.TypeID = DataTypes.Page.tType.Webshop And x.IsMobile = _IsMobile).PageId And n.Language = _LanguageId).URL.Replace("~", "") & "/"
        Else
            returnValue = "/"
        End If
        Return returnValue
    End Function
    ''' <summary>
    ''' Cart page address: prefix, the language-specific cart name from UrlStandard, a dot and the
    ''' primary extension from AppInfo. The remove-item script compares location.pathname with this
    ''' exact string to decide whether to reload.
    ''' </summary>
    Public ReadOnly Property URL_ShoppingCart() As String
        Get
            Dim url As New DataTypes.UrlStandard() With {.LanguageId = _LanguageId}
            Return BaseUrl() & url.ShoppingCart & "." & AppInfo.TopLevelExtensionPrimary
        End Get
    End Property
    ''' <summary>
    ''' Checkout address, built the same way. Besides the links, it is compared with
    ''' location.pathname in the scripts and with the full raw request URL in
    ''' ShoppingCartControlSite to pick the checkout stripped control.
    ''' </summary>
    Public ReadOnly Property URL_Checkout() As String
        Get
            Dim url As New DataTypes.UrlStandard() With {.LanguageId = _LanguageId}
            Return BaseUrl() & url.CheckOut & "." & AppInfo.TopLevelExtensionPrimary
        End Get
    End Property

    ''' <summary>
    ''' Builds the client script for adding to the cart. AddToCart posts action addtocart to
    ''' shoppingcart.system.xml, and ShoppingcartFeed answers with ShoppingcartEmbedded(False)
    ''' markup that replaces the inner container written by ShoppingcartEmbedded(True). In Advanced
    ''' mode the script also defines showcart_adv and update_base_cart and builds the list panel.
    ''' That panel's checkout link calls jsCoButtontext, which only ShoppingcartEmbedded(True) in
    ''' Advanced mode writes into HeadScript.
    ''' </summary>
    Protected Friend ReadOnly Property JavascriptAddToCart() As String
        Get
            Dim dt As New DataTypes.TextsStandard() With {.LanguageId = _LanguageId}
            Dim strJs As String = vbNewLine & "<script type=""text/javascript"">"
            strJs &= "function AddToCart(strProductId, strAmount, strAttribute) {"
            ' The target container is replaced by a loading image at once and keeps it until the
            ' success or error callback replaces its content.
            strJs &= "$('#shopcart_products').empty().append($('<img />').attr('class','shopcart_loading').attr('alt','Loading...').attr('src','/files/css/loading.gif'));"
            strJs &= "$.ajax({"
            strJs &= "url: 'shoppingcart.system.xml', "
            strJs &= "type: 'post', "
            strJs &= "dataType: 'html', "
            strJs &= "data: {"
            strJs &= "a: 'addtocart', "
            ' adv makes ShoppingcartFeed switch to Advanced before rendering, so the returned
            ' markup fits the .shopcart-base block that the success callback replaces.
            If cartType = eCartType.Advanced Then
                strJs &= "adv: 'true', "
            End If
            ' The language is fixed at render time; the feed reads it back from lang and fails
            ' with "Language missing!" without it.
            strJs &= "lang: " & _LanguageId & ", "
            strJs &= "product: strProductId, "
            strJs &= "amount: strAmount, "
            strJs &= "attribute: strAttribute"
            strJs &= "}, "
            strJs &= "success: function(doc) {"
            ' Basic replaces only the inner product list. Advanced replaces the base block and
            ' calls showcart_adv(true), which opens the panel and reloads its contents from the
            ' advlst JSON.
            Select Case cartType
                Case eCartType.Basic
                    strJs &= "$('#shopcart_products').empty().html(doc); "
                    If _IsMobile Then
                        strJs &= "$.jnotify('" & dt.Text(TextsStandardEnum.Standard.Webshop, 296) & "', 2500);"
                    End If
                Case eCartType.Advanced
                    strJs &= "$('.shopcart-base').empty().html(doc); "
                    strJs &= "showcart_adv(true); "
            End Select
            strJs &= "}, "
            ' Errors go to the same container the success branch would fill, showing only "ERROR!
            ' " since the status text sits inside a script comment.
            strJs &= "error: function(jqXHR, textStatus, errorThrown) { $('" & If(cartType = eCartType.Basic, "#shopcart_products", ".shopcart-base") & "').empty().text('ERROR! ' /* + textStatus + ' ' + errorThrown */ ); }"
            strJs &= "});"
            strJs &= "}"

            ' Every .BuyCountInput field gets a keydown filter. Keys in the listed codes, Ctrl
            ' with code 65, and codes 35 to 39 pass untouched; any other key is blocked when Shift
            ' is held or when it lies outside both digit ranges.
            strJs &= "$(document).ready(function() { "
            strJs &= "$('.BuyCountInput').keydown(function(event) { "
            strJs &= "if ( $.inArray(event.keyCode,[46,8,9,27,13]) !== -1 || "
            strJs &= "(event.keyCode == 65 && event.ctrlKey === true) || "
            strJs &= "(event.keyCode >= 35 && event.keyCode <= 39)) { "
            strJs &= "return; "
            strJs &= "} "
            strJs &= "else { "
            'Ensure that it is a number and stop the keypress
            strJs &= "if (event.shiftKey || (event.keyCode < 48 || event.keyCode > 57) && (event.keyCode < 96 || event.keyCode > 105 )) { "
            strJs &= "event.preventDefault(); "
            strJs &= "} "
            strJs &= "} "
            strJs &= "}); "
            ' Makes .shopcart-opener toggle the panel. Only when no .shopcart-list exists yet does
            ' it prepend one to #container, with a placeholder count and sum. data-fl="true" marks
            ' the panel as not yet filled, so the first showcart_adv call loads it.
            If cartType = eCartType.Advanced Then
                strJs &= "$('.shopcart-opener').css('cursor','pointer').on('click',function(e){ showcart_adv(false); }); "
                strJs &= "if($('.shopcart-list').length == 0){$('#container').prepend($('<div class=""shopcart-list"" />').attr('data-fl','true').append($('<div class=""shopcart-list-close"" />').append($('<i class=""fa fa-times"" aria-hidden=""true""></i>').css('cursor','pointer').click(function(){showcart_adv(false);}))).append($('<div class=""shopcart-list-head"" />').html('<span class=""shopcart-list-head-count-num"">-</span> <span class=""shopcart-list-head-count-text"">" & LCase(dt.Text(TextsStandardEnum.Standard.Webshop, 17)) & "</span>')).append($('<div class=""shopcart-list-products"" />').text('')).append($('<div class=""shopcart-list-sum"" />').html('<span class=""shopcart-list-sum-text"">" & dt.Text(TextsStandardEnum.Standard.Webshop, 16) & ":</span> <span class=""shopcart-list-sum-num"">0 kr</span>')).append($('<div class=""shopcart-list-checkout"" />').append($('<a />').attr('href','" & Me.URL_Checkout & "').text(jsCoButtontext()))).append($('<div class=""shopcart-list-close-wtext"" />').append($('<a />').attr('href','#').text('" & dt.Text(370, TextsStandardEnum.Standard.Webshop) & "').click(function(e){e.preventDefault();showcart_adv(false);}))));}"
            End If
            strJs &= "}); "
            ' In showcart_adv(update, noopen), a pending data-fl forces update once. The panel
            ' opens when update is set or it is closed, and closes otherwise: showcart_adv(false)
            ' toggles it, and any call with noopen true closes it. With update set it fetches the
            ' advlst JSON, whose field names come from cartDataMain and cartDataProduct.
            If cartType = eCartType.Advanced Then
                strJs &= "function showcart_adv(update,noopen){"
                strJs &= "if($('.shopcart-list').attr('data-fl') == 'true'){update=true;$('.shopcart-list').attr('data-fl','false');}"
                strJs &= "if((update || $('.shopcart-list.shopcart-list-open').length == 0) && noopen != true){$('.shopcart-list').addClass('shopcart-list-open');$('.shopcart-opener').addClass('shopcart-opener-open');}else{$('.shopcart-list').removeClass('shopcart-list-open');$('.shopcart-opener').removeClass('shopcart-opener-open');}"
                strJs &= "if(update){"
                strJs &= "$.ajax({"
                strJs &= "url: 'shoppingcart.system.xml', "
                strJs &= "type: 'post', "
                strJs &= "dataType: 'json', "
                strJs &= "data: {"
                strJs &= "a: 'advlst', "
                strJs &= "adv: 'true', "
                strJs &= "lang: " & _LanguageId
                strJs &= "}, "
                strJs &= "success: function(doc) {"
                strJs &= "$('.shopcart-list-head-count-num').text(doc.amt);"
                strJs &= "$('.shopcart-list-sum-num').html(doc.sum);"
                strJs &= "$('.shopcart-list-products').empty();"
                ' Each product becomes an item div: data-cart holds the cart row id and data-prod
                ' the product id; the delete link posts the cart id as removefromcart.
                strJs &= "$(doc.products).each(function(){"
                strJs &= "var _this = this;"
                strJs &= "var _pObj = $('<div />').addClass('shopcart-list-products-item').attr('data-cart',this.id).attr('data-prod',this.productid).append("
                strJs &= "$('<div />').addClass('shopcart-list-products-item-image').append($('<img />').attr('src',this.image))"
                strJs &= ").append("
                strJs &= "$('<div />').addClass('shopcart-list-products-item-text').append($('<div />').addClass('shopcart-list-products-item-text-name').append($('<a />').attr('href',this.url).text(this.name))).append($('<div />').addClass('shopcart-list-products-item-text-attributes')).append($('<div />').addClass('shopcart-list-products-item-text-unit').text(this.unit)).append($('<div />').addClass('shopcart-list-products-item-text-sum').html(this.sum))"
                strJs &= ").append("
                ' After a removal, on the checkout or cart page the whole page reloads. Elsewhere
                ' the panel and the base block are refreshed through showcart_adv(true) and
                ' update_base_cart.
                strJs &= "$('<div />').addClass('shopcart-list-products-item-change').append($('<div />').addClass('shopcart-list-products-item-change-delete').append($('<a />').attr('href','#').html('" & dt.Text(369, TextsStandardEnum.Standard.Webshop) & "').click(function(e){e.preventDefault();$.ajax({url: 'shoppingcart.system.xml', type: 'post', dataType: 'html', data: {a: 'removefromcart', lang: " & _LanguageId & ", cartid: _this.id}, success: function(doc) {if(location.pathname == '" & URL_Checkout & "' || location.pathname == '" & URL_ShoppingCart & "'){window.location.reload(false);}else{showcart_adv(true);update_base_cart();}},error: function(jqXHR, textStatus, errorThrown) { alert('ERROR! ' + textStatus + ' ' + errorThrown ); }});})))"
                strJs &= ");"
                ' Attributes arrive as a list of names, already cut at ";" by allCartData, and
                ' each is shown in its own div.
                strJs &= "$(this.attribute).each(function(){$(_pObj).find('.shopcart-list-products-item-text-attributes').append($('<div />').addClass('shopcart-list-products-item-text-attributes-item').text(this))});"

                strJs &= "$('.shopcart-list-products').append(_pObj);"
                strJs &= "});"
                strJs &= "}, "
                strJs &= "error: function(jqXHR, textStatus, errorThrown) { $('.shopcart-list-products').empty().text('ERROR! ' /* + textStatus + ' ' + errorThrown */ ); }"
                strJs &= "});"
                ' If the page is scrolled below the panel's top, it animates back up so the opened
                ' list is in view.
                strJs &= "if($(window).scrollTop() > $('.shopcart-list').offset().top){$('html,body').animate({ scrollTop: $('.shopcart-list').offset().top }, 'slow');}"
                strJs &= "}"
                strJs &= "}"
                ' update_base_cart reloads the .shopcart-base markup through action embedded with
                ' adv true; an exception thrown while sending is swallowed.
                strJs &= "function update_base_cart(){try{ $.ajax({url: 'shoppingcart.system.xml', type: 'POST', dataType: 'html', data: {a: 'embedded', lang: " & LanguageId & ", adv: 'true'}, success: function(doc) {$('.shopcart-base').empty().html(doc); }, error: function(jqXHR, textStatus, errorThrown) { $('.shopcart-base').empty().text('ERROR!'); }});}catch(err){}}"
            End If
            strJs &= "</script>" & vbNewLine
            dt = Nothing
            Return strJs
        End Get
    End Property

    ''' <summary>
    ''' Script for the full and checkout cart controls, handed to them through their JavascriptCode
    ''' property. RemoveFromCart and ChangeAmount post synchronously, then call update_fixed_cart.
    ''' That function reloads the page on the checkout URL; otherwise it refreshes the embedded
    ''' cart, using Advanced markup only when showcart_adv exists on the page.
    ''' </summary>
    Protected Friend ReadOnly Property JavascriptChangeAmountRemoveInCart() As String
        Get
            Dim strJs As String = "<script type=""text/javascript"">"
            ' __advc becomes the adv field as the string "true" or "false", and only "true" makes
            ' the feed render Advanced markup. showcart_adv(true,true) then reloads the panel
            ' contents and leaves it closed.
            strJs &= "function update_fixed_cart(){try{ if(location.pathname == '" & URL_Checkout & "'){window.location.reload(false);}var __advc = (typeof showcart_adv == 'function' ? true : false);$.ajax({url: 'shoppingcart.system.xml', type: 'POST', dataType: 'html', data: {a: 'embedded', lang: " & LanguageId & ", adv: String(__advc)}, success: function(doc) {if(__advc){$('.shopcart-base').empty().html(doc);showcart_adv(true,true);}else{$('#shopcart_products').empty().html(doc);} }, error: function(jqXHR, textStatus, errorThrown) { $('#shopcart_products').empty().text('ERROR!'); }});}catch(err){}}"
            ' Starting the spinner may throw where the spin plugin or spinjsopts is absent; that
            ' error is only logged, so the request is still sent.
            strJs &= "function RemoveFromCart(iCartId) {try {$('.ShoppingCartList').spin(spinjsopts);} catch(err) { console.log(err.message); }$.ajax({url: 'shoppingcart.system.xml',type: 'post',async: false,dataType: 'html', data: {a: 'removefromcart', lang: " & _LanguageId & ", cartid: iCartId}, success: function(doc) {update_fixed_cart();}, error: function(jqXHR, textStatus, errorThrown) { alert('ERROR! ' + textStatus + ' ' + errorThrown ); }});}"
            ' The feed accepts amount 0 for changecart, since it only rejects values below 0;
            ' addtocart needs at least 1.
            strJs &= "function ChangeAmount(iCartId, iAmount) {try {$('.ShoppingCartList').spin(spinjsopts);} catch(err) { console.log(err.message); }$.ajax({url: 'shoppingcart.system.xml',type: 'post',async: false,dataType: 'html', data: {a: 'changecart', lang: " & _LanguageId & ", cartid: iCartId, amount: iAmount}, success: function(doc) {update_fixed_cart();}, error: function(jqXHR, textStatus, errorThrown) { alert('ERROR! ' + textStatus + ' ' + errorThrown ); }});}"
            strJs &= "</script>"
            Return strJs
        End Get
    End Property

    ''' <summary>
    ''' Renders the small cart as an HTML string, rows newest first. With MainObject True it wraps
    ''' the rows in the outer containers and links; with False it returns only the inner part that
    ''' the AJAX calls swap in. An exception returns a message with the last intStep instead of
    ''' throwing, so callers always get a string to write.
    ''' </summary>
    Public ReadOnly Property ShoppingcartEmbedded(Optional ByVal MainObject As Boolean = False) As String
        Get
            Dim intStep As Integer = 0
            Try
                intStep = 10
                ' Sets the GlobalData flags for the cart script, jQuery and, in Advanced mode, the
                ' advanced cart script; without GlobalData this step is skipped and rendering goes
                ' on.
                If Not _GlobalData Is Nothing Then
                    _GlobalData.ShoppingCartJavascript = True
                    _GlobalData.jQuery = True
                    If cartType = eCartType.Advanced Then _GlobalData.ShoppingCartJavascriptAdvanced = True
                End If

                intStep = 20
                Dim s As New DataTypes.Webshop.Settings(True)
                Dim t As New DataTypes.TextsStandard() With {.LanguageId = _LanguageId}
                Dim dblSum As Double = 0
                Dim dblSumEx As Double = 0
                Dim dblSumVat As Double = 0

                Dim strData As String = ""

                intStep = 100
                ' In Basic mode the header, the optional top links and an opening
                ' #shopcart_products are written here and closed at step 510. In Advanced mode
                ' only the .shopcart-base opener div is opened. These ids and classes must match
                ' the selectors in JavascriptAddToCart.
                If MainObject Then
                    intStep = 110
                    If cartType = eCartType.Basic Then
                        strData &= "<div id=""ShoppingCartContainer"">"
                        strData &= "<div id=""shopcart_header"">" & t.Text(TextsStandardEnum.Standard.Webshop, 13) & "</div>"
                        If s.ShoppingCartLayout = DataTypes.Webshop.Settings.eShoppingCartLayout.LinksTop Then strData &= ShoppingcartLinks
                        strData &= "<div id=""shopcart_products"">"
                    ElseIf cartType = eCartType.Advanced Then
                        strData &= String.Format("<div class=""shopcart-base shopcart-opener"">")
                    End If
                End If

                intStep = 200
                Dim intAmount As Integer = 0
                Dim intProductsShown As Integer = 0
                ' Joins the cart rows of the current guid with their loaded products. A cart row
                ' whose product is not in CartProducts drops out of the join and is neither shown
                ' nor summed.
                Dim qCart = From cart In CartList() Join prod In CartProducts On cart.ProductId Equals prod.ProductId Order By cart.CartDate Descending

                For Each rw In qCart
                    Dim prd As New ProductHandler(rw.prod) With {.LanguageId = _LanguageId, .IsMobile = _IsMobile}
                    Dim dblPriceIncVat, dblPriceExclVat, dblVatSum As Double
                    ' Row price from ProductHandler's default indexer for the amount and
                    ' attribute. VATstandard decides whether it is read as including or excluding
                    ' VAT, and either way it is split into an excluding-VAT part and a VAT part.
                    dblPriceIncVat = prd(rw.cart.Amount, rw.cart.Attribute)
                    dblPriceExclVat = 0
                    dblVatSum = 0
                    If prd.VATstandard = ProductHandler.tVAT.Include Then
                        dblPriceExclVat = prd.VATremove(dblPriceIncVat)
                        dblVatSum = dblPriceIncVat - dblPriceExclVat
                    Else
                        dblPriceExclVat = dblPriceIncVat
                        dblVatSum = prd.VATadd(dblPriceExclVat) - dblPriceExclVat
                    End If

                    dblSum += dblPriceIncVat
                    dblSumEx += dblPriceExclVat
                    dblSumVat += dblVatSum

                    ' intAmount counts units, not rows: rows of 3 and 2 give 5 in the count
                    ' summary. intProductsShown is the 1-based row position.
                    intAmount += rw.cart.Amount
                    intProductsShown += 1
                    If cartType = eCartType.Basic Then
                        ' ShowShoppingCart 100 renders every row. A value n of 1 or more renders a
                        ' row only while its position is at most n, so 3 with five rows renders
                        ' the three newest; 0 or less renders none.
                        If s.ShowShoppingCart = 100 OrElse s.ShowShoppingCart >= 1 And s.ShowShoppingCart >= intProductsShown Then
                            strData &= "<div id=""shopcart_products_" & intProductsShown & """ class=""divShopcart_product"">"
                            strData &= "<span class=""shopcart_productname""><a href=""" & prd.Url & """>" & prd.Name & "</a> "
                            ' Attribute holds comma-separated entries, and only the text before
                            ' each ";" is shown. "Red;4,Large;9" becomes "(Red, Large) ", with the
                            ' Substring removing the last ", ".
                            If rw.cart.Attribute.Length > 0 Then
                                strData &= "("
                                For Each attrSplit In rw.cart.Attribute.Split(",")
                                    strData &= System.Web.HttpUtility.HtmlEncode(attrSplit.Split(";")(0)) & ", "
                                Next
                                strData = strData.Substring(0, strData.Length - 2)
                                strData &= ") "
                            End If
                            strData &= "</span> "
                            strData &= "<span class=""shopcart_productinfo"">"
                            strData &= "    <span class=""shopcart_productamount"">" & rw.cart.Amount & " " & prd.Unit & "</span> "
                            strData &= "    <span class=""shopcart_productprice"">" & prd.PriceDisplay(dblPriceExclVat, dblVatSum, True, "shopcart_PriceInclVAT", "shopcart_PriceExclVAT") & "</span> "
                            strData &= "</span>"
                            strData &= "</div>"
                        End If
                    End If
                    prd = Nothing
                Next

                ' An empty Basic cart shows the empty text when rows are enabled. Otherwise the
                ' unit count appears when rows are hidden (ShowShoppingCart 0) or fewer rows are
                ' allowed than exist, e.g. a limit of 3 with five rows.
                If cartType = eCartType.Basic AndAlso qCart.Count() < 1 AndAlso s.ShowShoppingCart >= 1 Then
                    strData &= "<div id=""shopcart_empty"">" & t.Text(TextsStandardEnum.Standard.Webshop, 14) & "</div>"
                ElseIf s.ShowShoppingCart < qCart.Count() OrElse s.ShowShoppingCart = 0 Then
                    strData &= "<div id=""shopcart_products_count"">"
                    strData &= "<span class=""shopcart_products_count_number"">" & intAmount & "</span> <span class=""shopcart_products_count_text"">" & LCase(t.Text(TextsStandardEnum.Standard.Webshop, 17)) & "</span>"
                    strData &= "</div>"
                End If
                qCart = Nothing

                ' The total line is always written, even for an empty cart, from the summed
                ' excluding-VAT and VAT parts, using a ProductHandler with no product.
                strData &= "<div id=""shopcart_amount""><span class=""shopcart_amount_sumhead"">" & t.Text(TextsStandardEnum.Standard.Webshop, 16) & ": </span>" & (New ProductHandler() With {.LanguageId = _LanguageId, .IsMobile = _IsMobile}).PriceDisplay(dblSumEx, dblSumVat, True, "shopcart_PriceInclVAT", "shopcart_PriceExclVAT") & "</div>"

                intStep = 500
                If MainObject Then
                    intStep = 510
                    If cartType = eCartType.Basic Then
                        strData &= "</div>"
                        If s.ShoppingCartLayout = DataTypes.Webshop.Settings.eShoppingCartLayout.LinksBottom Then strData &= ShoppingcartLinks
                    ElseIf cartType = eCartType.Advanced Then
                        ' Defines jsCoButtontext in the page head, returning the checkout override
                        ' or the standard text inside single quotes. The Advanced panel script
                        ' calls it, so ShoppingcartEmbedded(True) must run on every page that uses
                        ' that script.
                        _GlobalData.HeadScript &= "<script>function jsCoButtontext() {return '" & If(buttonText IsNot Nothing AndAlso buttonText.Exists(Function(n) n.Type = eTextType.checkout), buttonText.Find(Function(n) n.Type = eTextType.checkout).Text, t.Text(TextsStandardEnum.Standard.Webshop, 15)) & "';}</script>"
                    End If
                    strData &= "</div>"
                End If

                intStep = 550

                s = Nothing
                t = Nothing
                dblSum = 0

                Return strData
            Catch exData As Exception
                ' Returned rather than thrown, so the page or the feed writes it into the output;
                ' intStep shows how far rendering got.
                Return "Unable to get shoppingcart (Handlers.Webshop.ShoppingCartHandler.ShoppingcartEmbedded) [" & intStep & "] " & exData.Message
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Default property, so a handler instance can be indexed directly with the MainObject flag.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal MainObject As Boolean) As String
        Get
            Return ShoppingcartEmbedded(MainObject)
        End Get
    End Property

    ''' <summary>
    ''' Cart and checkout link block, placed by Basic mode above or below the rows according to
    ''' ShoppingCartLayout. The link texts come from buttonText when a matching entry exists.
    ''' </summary>
    Private ReadOnly Property ShoppingcartLinks() As String
        Get
            Dim t As New DataTypes.TextsStandard() With {.LanguageId = _LanguageId}
            Dim strContinue As String = If(buttonText IsNot Nothing AndAlso buttonText.Exists(Function(n) n.Type = eTextType.cart), buttonText.Find(Function(n) n.Type = eTextType.cart).Text, t.Text(TextsStandardEnum.Standard.Webshop, 13))
            Dim strCheckout As String = If(buttonText IsNot Nothing AndAlso buttonText.Exists(Function(n) n.Type = eTextType.checkout), buttonText.Find(Function(n) n.Type = eTextType.checkout).Text, t.Text(TextsStandardEnum.Standard.Webshop, 15))
            Dim strData As String = ""
            strData &= "<div id=""shopcart_links""><div id=""shopcart_link_shoppingcart""><a href=""" & URL_ShoppingCart & """>" & strContinue & "</a></div><div id=""shopcart_link_checkout""><a href=""" & URL_Checkout & """>" & strCheckout & "</a></div></div>"
            t = Nothing
            Return strData
        End Get
    End Property

    ''' <summary>
    ''' Display row handed to the cart user control as a list through its ItemList property. Amount
    ''' is the number and unit as text, AmountInteger the plain number, and AmountError marks a row
    ''' that failed a check.
    ''' </summary>
    Public Structure ShoppingCartStructure
        Public Property CartId As Integer
        Public Property ArtNo As String
        Public Property URL As String
        Public Property Name As String
        Public Property Availability As System.Web.UI.Control
        Public Property Amount As String
        Public Property AmountInteger As Integer
        Public Property Price As String
        Public Property Extratext As String
        Public Property AmountError As Boolean
    End Structure

    ''' <summary>
    ''' Loads the cart page user control and fills it through reflection, so each control must
    ''' expose the property names used here. A missing one makes GetProperty return Nothing, the
    ''' SetValue call then throws, and the error is rethrown with intStep. Rows are priced with the
    ''' country VAT, checked for availability, minimum order and package size, and sorted by name.
    ''' </summary>
    Public ReadOnly Property ShoppingCartControlSite(Optional ByVal CartType As tCart = tCart.Full) As Web.UI.Control
        Get
            Dim intStep As Integer = 0
            Dim s As New DataTypes.Webshop.Settings(True)
            Try
                intStep = 10
                Dim dblSum As Double = 0
                Dim dblSumEx As Double = 0
                Dim dblSumVat As Double = 0
                Dim objData As New Web.UI.UserControl()

                Dim t As New DataTypes.TextsStandard() With {.LanguageId = _LanguageId}

                Dim blnShowAvailability As Boolean = False
                Dim blnShowAvailabilityError As Boolean = False
                Dim blnShowReseller As Boolean = False
                Dim blnShowResellerError As Boolean = False
                Dim blnShowBelowMinimumError As Boolean = False

                intStep = 50

                Select Case CartType
                    Case tCart.Stripped
                        ' The checkout stripped control is chosen when the site is responsive and
                        ' the full raw request URL equals URL_Checkout exactly. It also receives
                        ' the change and remove script; the other stripped controls receive none.
                        If s.Responsive AndAlso Functions3DG.URL.GetFullRawURL = URL_Checkout Then
                            objData = LoadControl("~/UserControls/Webshop/Shoppingcart/ShoppingcartStripped03/ShoppingcartStripped03.ascx")
                            objData.GetType.GetProperty("JavascriptCode").SetValue(objData, JavascriptChangeAmountRemoveInCart, Nothing)
                        ElseIf s.Responsive Then
                            objData = LoadControl("~/UserControls/Webshop/Shoppingcart/ShoppingcartStripped02/ShoppingcartStripped02.ascx")
                        Else
                            objData = LoadControl("~/UserControls/Webshop/Shoppingcart/ShoppingcartStripped01/ShoppingcartStripped01.ascx")
                        End If
                    Case Else
                        ' Full mode writes to _GlobalData directly, so GlobalData must be set. It
                        ' sets the jQuery and SpinJs flags, and the control's script calls .spin
                        ' when changing or removing rows.
                        _GlobalData.jQuery = True
                        _GlobalData.SpinJs = True
                        If s.Responsive Then
                            objData = LoadControl("~/UserControls/Webshop/Shoppingcart/Shoppingcart02/Shoppingcart02.ascx")
                        Else
                            objData = LoadControl("~/UserControls/Webshop/Shoppingcart/Shoppingcart01/Shoppingcart01.ascx")
                        End If
                        objData.GetType.GetProperty("JavascriptCode").SetValue(objData, JavascriptChangeAmountRemoveInCart, Nothing)

                        'Set properties for standard shoppingcart only (not for stripped)
                        'AvailablityShow=1 (show availability from stock). Check availability for all products and set boolean blnShowAvailabilityError if amount of products in cart>availablity from stock=not available. Only for standard shoppingcart.
                        If s.AvailabilityShow = 1 Then blnShowAvailability = True

                        'Reseller (password protection)
                        If s.IsFunctionAllowed(13) AndAlso (New LoginHandler())(DataTypes.SiteFunctions.PasswordProtection.tFromFunction.WebshopReseller) Then blnShowReseller = True
                End Select

                intStep = 100
                objData.GetType.GetProperty("LanguageId").SetValue(objData, _LanguageId, Nothing)
                objData.GetType.GetProperty("IsMobile").SetValue(objData, _IsMobile, Nothing)
                objData.GetType.GetProperty("ArtNoShow").SetValue(objData, s.ShowArtNo, Nothing)
                ' Only AvailabilityShow 0 sets the control's AvailabilityShow to False; other
                ' values leave the control's own default.
                If s.AvailabilityShow = 0 Then objData.GetType.GetProperty("AvailabilityShow").SetValue(objData, False, Nothing)

                Dim l As New List(Of ShoppingCartStructure)
                intStep = 150
                ' Unlike the embedded cart, this join is unordered; the list is sorted by display
                ' name after the loop.
                Dim qCart = From cart In CartList() Join prod In CartProducts On cart.ProductId Equals prod.ProductId

                For Each rw In qCart
                    Dim objHandler As New ProductHandler(rw.prod) With {.LanguageId = _LanguageId, .IsMobile = _IsMobile, .CountryId = CountryId}
                    Dim cl As New ShoppingCartStructure()

                    cl.CartId = rw.cart.CartId
                    cl.ArtNo = objHandler.ArtNo
                    cl.Name = objHandler.Name
                    cl.URL = objHandler.Url
                    cl.Availability = objHandler.Availability
                    cl.Amount = rw.cart.Amount & " " & objHandler.Unit
                    cl.AmountInteger = rw.cart.Amount
                    ' Same attribute parsing as the embedded cart, appended to Name, so the
                    ' attribute names also become part of the sort key.
                    If rw.cart.Attribute.Length > 0 Then
                        cl.Name &= " ("
                        For Each attrSplit In rw.cart.Attribute.Split(",")
                            cl.Name &= attrSplit.Split(";")(0) & ", "
                        Next
                        cl.Name = cl.Name.Substring(0, cl.Name.Length - 2)
                        cl.Name &= ")"
                    End If

                    'Row prices
                    Dim dblPriceIncVat As Double = objHandler(rw.cart.Amount, rw.cart.Attribute)
                    Dim dblPriceExclVat As Double = 0
                    Dim dblVatSum As Double = 0
                    ' A country VAT of 0 or more replaces the standard rate on the excluding-VAT
                    ' price: 100 at 25 gives VAT 25, and in the including branch a total of 125. A
                    ' negative value keeps the product's own VATremove/VATadd split.
                    If objHandler.CountrySpecificVAT >= 0 Then
                        If objHandler.VATstandard = ProductHandler.tVAT.Include Then
                            dblPriceExclVat = objHandler.VATremove(dblPriceIncVat)
                            dblVatSum = dblPriceExclVat * (1 + objHandler.CountrySpecificVAT / 100) - dblPriceExclVat
                            dblPriceIncVat = dblPriceExclVat + dblVatSum
                        Else
                            dblPriceExclVat = dblPriceIncVat
                            dblVatSum = dblPriceExclVat * (1 + objHandler.CountrySpecificVAT / 100) - dblPriceExclVat
                        End If
                    Else
                        If objHandler.VATstandard = ProductHandler.tVAT.Include Then
                            dblPriceExclVat = objHandler.VATremove(dblPriceIncVat)
                            dblVatSum = dblPriceIncVat - dblPriceExclVat
                        Else
                            dblPriceExclVat = dblPriceIncVat
                            dblVatSum = objHandler.VATadd(dblPriceExclVat) - dblPriceExclVat
                        End If
                    End If

                    dblSum += dblPriceIncVat
                    dblSumEx += dblPriceExclVat
                    dblSumVat += dblVatSum

                    'Price
                    cl.Price = objHandler.PriceDisplay(dblPriceExclVat, dblVatSum, True, "PriceInclVAT", "PriceExclVAT")

                    'Extratext
                    cl.Extratext = ""
                    ' The package size note is added only for products with ShowSizeRetailPackage
                    ' set.
                    If objHandler.ShowSizeRetailPackage = True Then cl.Extratext &= "" & t.Text(TextsStandardEnum.Standard.Webshop, 218) & " " & objHandler.SizeRetailPackage & "" & objHandler.Unit & " "

                    'Error config
                    cl.AmountError = False
                    ' Each failing check marks the row and raises its own flag, so one row can
                    ' trigger several messages. The availability check runs only when
                    ' AvailabilityShow is 1, and the package check only when the reseller
                    ' condition above held.
                    If blnShowAvailability AndAlso Not objHandler.AvailableForPurchase(rw.cart.Amount) Then
                        cl.AmountError = True
                        blnShowAvailabilityError = True
                    End If
                    If objHandler.MinOrder > rw.cart.Amount Then
                        cl.AmountError = True
                        blnShowBelowMinimumError = True
                    End If
                    If blnShowReseller AndAlso Not objHandler.SizeRetailPackageOk(rw.cart.Amount) Then
                        cl.AmountError = True
                        blnShowResellerError = True
                    End If

                    l.Add(cl)
                    objHandler = Nothing
                Next
                qCart = Nothing
                ' Sorts by Name including the attribute suffix; String.CompareTo compares using
                ' the current culture.
                l.Sort(Function(a, b) a.Name.CompareTo(b.Name))
                objData.GetType.GetProperty("ItemList").SetValue(objData, l, Nothing)
                objData.GetType.GetProperty("PriceSummary").SetValue(objData, (New ProductHandler() With {.LanguageId = _LanguageId, .IsMobile = _IsMobile}).PriceDisplay(dblSumEx, dblSumVat, True, "PriceInclVAT", "PriceExclVAT"), Nothing)

                ' Messages are joined with "<br />" in a fixed order: availability, below minimum,
                ' package size. The result is an empty string when no row failed.
                Dim strError As String = ""
                If blnShowAvailabilityError Then strError &= t.Text(TextsStandardEnum.Standard.Webshop, 146)
                If blnShowBelowMinimumError Then
                    If strError.Length > 0 Then strError &= "<br />"
                    strError &= t.Text(TextsStandardEnum.Standard.Webshop, 306)
                End If
                If blnShowResellerError Then
                    If strError.Length > 0 Then strError &= "<br />"
                    strError &= t.Text(TextsStandardEnum.Standard.Webshop, 219)
                End If
                objData.GetType.GetProperty("ErrorText").SetValue(objData, strError, Nothing)

                Return objData
            Catch ex As Exception
                ' Unlike ShoppingcartEmbedded, this throws, keeping the original exception as the
                ' inner exception.
                Throw New Exception("Unable to create cart (Handlers.Webshop.ShoppingCartHandler.ShoppingCartControlSite) [" & intStep & "] " & ex.Message, ex)
            Finally
                s = Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Sums each row's default-indexer price, using ProductHandler without language or country.
    ''' Returns True only when the total is strictly below OrdervalueMinCurrent, compared late-bound
    ''' since the limit is an Object; an empty cart sums to 0.
    ''' </summary>
    Protected Friend ReadOnly Property IsSumBelowMinimum(OrdervalueMinCurrent As Object) As Boolean
        Get
            Dim dblSum As Double = 0
            Dim qCart = From cart In CartList() Join prod In CartProducts On cart.ProductId Equals prod.ProductId
            For Each rw In qCart
                dblSum += (New ProductHandler(rw.prod))(rw.cart.Amount, rw.cart.Attribute)
            Next
            qCart = Nothing
            If dblSum < OrdervalueMinCurrent Then Return True Else Return False
        End Get
    End Property

    ''' <summary>
    ''' Returns True at the first row that fails a check: the same checks as ShoppingCartControlSite
    ''' plus IsAllowed. Returns False only when every row passes or the cart is empty.
    ''' </summary>
    Protected Friend ReadOnly Property HasStockError() As Boolean
        Get
            Dim intStep As Integer = 0
            Dim s As New DataTypes.Webshop.Settings(True)
            Try
                Dim blnShowAvailability As Boolean = If(s.AvailabilityShow = 1, True, False)
                Dim blnShowResellerError As Boolean = False
                If s.IsFunctionAllowed(13) AndAlso (New LoginHandler())(DataTypes.SiteFunctions.PasswordProtection.tFromFunction.WebshopReseller) Then blnShowResellerError = True
                For Each rw In From cart In CartList() Join prod In CartProducts On cart.ProductId Equals prod.ProductId
                    Dim p As New ProductHandler(rw.prod)
                    If Not p.IsAllowed Then Return True
                    If blnShowAvailability AndAlso Not p.AvailableForPurchase(rw.cart.Amount) Then Return True
                    If p.MinOrder > rw.cart.Amount Then Return True
                    If blnShowResellerError AndAlso Not p.SizeRetailPackageOk(rw.cart.Amount) Then Return True
                    p = Nothing
                Next
                Return False
            Catch ex As Exception
                Throw New Exception("Unable to check cart (Handlers.Webshop.ShoppingCartHandler.HasStockError) [" & intStep & "] " & ex.Message, ex)
            Finally
                s = Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' JSON shape for the advlst action. Newtonsoft writes these property names as they are, and
    ''' showcart_adv reads doc.amt, doc.sum and doc.products, so renaming a property breaks the
    ''' panel.
    ''' </summary>
    Protected Friend Structure cartDataMain
        Public Property amt As Integer
        Public Property sum As String
        Public Property products As List(Of cartDataProduct)
    End Structure
    ''' <summary>
    ''' One product in that JSON. id is the cart row id used by the panel's delete link, productid
    ''' lands in data-prod, and attribute is the list of names shown.
    ''' </summary>
    Protected Friend Structure cartDataProduct
        Public Property id As Integer
        Public Property productid As Integer
        Public Property name As String
        Public Property url As String
        Public Property attribute As List(Of String)
        Public Property unit As String
        Public Property sum As String
        Public Property image As String
    End Structure
    ''' <summary>
    ''' Same pricing and newest-first order as ShoppingcartEmbedded, returned as data for the JSON
    ''' feed instead of markup; exceptions are rethrown with intStep.
    ''' </summary>
    Protected Friend ReadOnly Property allCartData() As cartDataMain
        Get
            Dim intStep As Integer = 0
            Try
                intStep = 10
                Dim mainData As New cartDataMain()
                mainData.products = New List(Of cartDataProduct)
                Dim s As New DataTypes.Webshop.Settings(True)
                Dim t As New DataTypes.TextsStandard() With {.LanguageId = _LanguageId}
                Dim dblSum As Double = 0
                Dim dblSumEx As Double = 0
                Dim dblSumVat As Double = 0

                intStep = 100
                Dim intAmount As Integer = 0
                Dim intProductsShown As Integer = 0
                Dim qCart = From cart In CartList() Join prod In CartProducts On cart.ProductId Equals prod.ProductId Order By cart.CartDate Descending

                For Each rw In qCart
                    Dim prd As New ProductHandler(rw.prod) With {.LanguageId = _LanguageId, .IsMobile = _IsMobile}
                    Dim dblPriceIncVat, dblPriceExclVat, dblVatSum As Double
                    dblPriceIncVat = prd(rw.cart.Amount, rw.cart.Attribute)
                    dblPriceExclVat = 0
                    dblVatSum = 0
                    If prd.VATstandard = ProductHandler.tVAT.Include Then
                        dblPriceExclVat = prd.VATremove(dblPriceIncVat)
                        dblVatSum = dblPriceIncVat - dblPriceExclVat
                    Else
                        dblPriceExclVat = dblPriceIncVat
                        dblVatSum = prd.VATadd(dblPriceExclVat) - dblPriceExclVat
                    End If

                    dblSum += dblPriceIncVat
                    dblSumEx += dblPriceExclVat
                    dblSumVat += dblVatSum

                    intAmount += rw.cart.Amount
                    intProductsShown += 1

                    ' attr stays empty when Attribute is empty, so every product in the JSON
                    ' carries a list.
                    Dim attr As New List(Of String)
                    If rw.cart.Attribute.Length > 0 Then
                        For Each attrSplit In rw.cart.Attribute.Split(",")
                            attr.Add(attrSplit.Split(";")(0))
                        Next
                    End If
                    mainData.products.Add(New cartDataProduct() With
                                       {
                                            .id = rw.cart.CartId,
                                            .productid = rw.cart.ProductId,
                                            .name = prd.Name,
                                            .url = prd.Url,
                                            .attribute = attr,
                                            .unit = rw.cart.Amount & " " & prd.Unit,
                                            .sum = prd.PriceDisplay(dblPriceExclVat, dblVatSum, True, "shopcart_PriceInclVAT", "shopcart_PriceExclVAT"),
                                            .image = prd.ImageMain(ProductHandler.tImageType.Thumb)
                                        }
                                       )

                    prd = Nothing
                Next
                mainData.amt = intAmount
                mainData.sum = (New ProductHandler() With {.LanguageId = _LanguageId, .IsMobile = _IsMobile}).PriceDisplay(dblSumEx, dblSumVat, True, "shopcart_PriceInclVAT", "shopcart_PriceExclVAT")
                qCart = Nothing

                dblSum = 0
                Return mainData
            Catch ex As Exception
                Throw New Exception($"Unable to get data (Handlers.Webshop.ShoppingCartHandler.allCartData) [{intStep}] {ex.Message}", ex)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Saves a new cart row under the current guid, generating one if none exists. It then writes
    ''' the guid to the cookie so later requests find the cart, and returns the guid used.
    ''' </summary>
    Public Function AddProduct(ByVal ProductId As Integer, ByVal Amount As Integer, ByVal Attribute As String) As String
        Dim cart As New DataTypes.Webshop.ShoppingCart With {
            .CartGuid = CartGuid(True),
            .ProductId = ProductId,
            .Amount = Amount,
            .Attribute = Attribute
        }
        cart.Save()
        Dim c As New Functions.Cookies()
        ' The cookie is written only after Save returns, so a Save that throws leaves the cookie
        ' unchanged.
        c(CookieGuid) = cart.CartGuid
        Return cart.CartGuid
    End Function
    ''' <summary>
    ''' Changes the amount only of a row that belongs to the current guid. Returns False when there
    ''' is no guid or the id belongs to another cart.
    ''' </summary>
    Public Function AmountChange(CartId As Integer, Amount As Integer) As Boolean
        If CartGuid.Length > 0 Then
            Dim cart As New DataTypes.Webshop.ShoppingCart
            If cart.ShoppingCartList.Exists(Function(n) n.CartGuid = CartGuid(False) And n.CartId = CartId) Then
                cart = cart.ShoppingCartList.Find(Function(n) n.CartGuid = CartGuid(False) And n.CartId = CartId)
                cart.Amount = Amount
                cart.Save()
                Return True
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' Removal is saved as a row with this cart id, the current guid and Amount 0. Returns False
    ''' without a guid; otherwise it returns True after Save, with no check that the id exists.
    ''' </summary>
    Public Function RemoveProduct(CartId As Integer) As Boolean
        Dim guid As String = CartGuid(False)
        If guid.Length > 0 Then
            Dim dt As New DataTypes.Webshop.ShoppingCart() With {.CartGuid = guid, .CartId = CartId, .Amount = 0}
            dt.Save()
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Cached per handler instance once read, so rows saved afterwards in the same instance are not
    ''' in it. In ShoppingcartFeed, AddProduct therefore has to run before ShoppingcartEmbedded
    ''' first reads the list.
    ''' </summary>
    Private _CartList As List(Of DataTypes.Webshop.ShoppingCart) = Nothing
    Public Function CartList() As List(Of DataTypes.Webshop.ShoppingCart)
        If _CartList Is Nothing Then
            Dim g As String = CartGuid(False)
            Dim sc As New DataTypes.Webshop.ShoppingCart()
            _CartList = sc.ShoppingCartList.FindAll(Function(n) n.CartGuid = g)
            sc = Nothing
        End If
        Return _CartList
    End Function

    ''' <summary>
    ''' Products of the cart rows, loaded in one query by their ids for the current language and
    ''' cached like _CartList. An empty cart yields an empty list without a query.
    ''' </summary>
    Private _CartProducts As List(Of DataTypes.Webshop.Product) = Nothing
    Protected Friend ReadOnly Property CartProducts() As List(Of DataTypes.Webshop.Product)
        Get
            If _CartProducts Is Nothing Then
                If CartList.Count > 0 Then
                    Dim p As New List(Of Integer)
                    For Each i In CartList()
                        p.Add(i.ProductId)
                    Next
                    _CartProducts = DataTypes.Webshop.Product.setListFromDatatable(New DataTypes.Webshop.Product().ProductsDataTable(DataTypes.Webshop.Product.tListType.ProductsWithText, True, 0, Nothing, 0, p, _LanguageId))
                Else
                    _CartProducts = New List(Of DataTypes.Webshop.Product)
                End If
            End If
            Return _CartProducts
        End Get
    End Property

    ''' <summary>
    ''' Per-row result of CartValues: the ids of the row's main product and of its main category,
    ''' plus the three price parts.
    ''' </summary>
    Protected Friend Structure cartdata
        Public Property ProductId As Integer
        Public Property MainId As Integer
        Public Property CategoryId As Integer
        Public Property PriceActual As Double
        Public Property PriceExclVat As Double
        Public Property PriceVat As Double
    End Structure

    ''' <summary>
    ''' Adds this cart's totals onto the ByRef arguments without resetting them, so callers pass the
    ''' starting values, and appends one cartdata per row to cartRows, which must already exist. A
    ''' row with Freight above 0 adds Freight times amount to the fixed freight price (50 × 2 =
    ''' 100), plus its weight and volume to the fixed totals. Other rows add to the regular totals
    ''' and may set bBulky. Returns True whenever it does not throw.
    ''' </summary>
    Protected Friend Function CartValues(ByRef dblProductPrice As Double, ByRef dblProductPriceExclVat As Double, ByRef dblProductPriceVatSum As Double, ByRef iFreightWeight As Long, ByRef iFreightVolume As Long, ByRef dblFreightPriceFix As Double, ByRef iFixedFreightWeight As Long, ByRef iFixedFreightVolume As Integer, ByRef bBulky As Boolean, ByRef cartRows As List(Of cartdata)) As Boolean
        Dim qCart = From cart In CartList() Join prod In CartProducts On cart.ProductId Equals prod.ProductId
        For Each rw In qCart
            Dim objHandler As New ProductHandler(rw.prod) With {.CountryId = CountryId}
            If objHandler.Freight > 0 Then
                dblFreightPriceFix = dblFreightPriceFix + objHandler.Freight * rw.cart.Amount
                iFixedFreightWeight = iFixedFreightWeight + (objHandler.Weight * rw.cart.Amount)
                iFixedFreightVolume = iFixedFreightVolume + (objHandler.Volume * rw.cart.Amount)
            Else
                iFreightWeight = iFreightWeight + (objHandler.Weight * rw.cart.Amount)
                iFreightVolume = iFreightVolume + (objHandler.Volume * rw.cart.Amount)
                If objHandler.Bulky Then bBulky = True
            End If
            'Row prices
            Dim dblPriceIncVat As Double = objHandler(rw.cart.Amount, rw.cart.Attribute)
            Dim dblPriceExclVat As Double = 0
            Dim dblVatSum As Double = 0
            ' Same country VAT rule as ShoppingCartControlSite: a rate of 0 or more replaces the
            ' product's standard split.
            If objHandler.CountrySpecificVAT >= 0 Then
                If objHandler.VATstandard = ProductHandler.tVAT.Include Then
                    dblPriceExclVat = objHandler.VATremove(dblPriceIncVat)
                    dblVatSum = dblPriceExclVat * (1 + objHandler.CountrySpecificVAT / 100) - dblPriceExclVat
                    dblPriceIncVat = dblPriceExclVat + dblVatSum
                Else
                    dblPriceExclVat = dblPriceIncVat
                    dblVatSum = dblPriceExclVat * (1 + objHandler.CountrySpecificVAT / 100) - dblPriceExclVat
                End If
            Else
                If objHandler.VATstandard = ProductHandler.tVAT.Include Then
                    dblPriceExclVat = objHandler.VATremove(dblPriceIncVat)
                    dblVatSum = dblPriceIncVat - dblPriceExclVat
                Else
                    dblPriceExclVat = dblPriceIncVat
                    dblVatSum = objHandler.VATadd(dblPriceExclVat) - dblPriceExclVat
                End If
            End If

            ' dblProductPrice receives each row's dblPriceIncVat exactly as computed in the branch
            ' above.
            dblProductPrice = dblProductPrice + dblPriceIncVat
            dblProductPriceExclVat = dblProductPriceExclVat + dblPriceExclVat
            dblProductPriceVatSum = dblProductPriceVatSum + dblVatSum
            cartRows.Add(New cartdata With {.ProductId = rw.prod.ProductId, .MainId = objHandler.ThisMainProduct().ProductId, .CategoryId = objHandler.ThisMainProduct().MainCategory.CategoryId, .PriceActual = dblPriceIncVat, .PriceExclVat = dblPriceExclVat, .PriceVat = dblVatSum})
            objHandler = Nothing
        Next
        qCart = Nothing
        Return True
    End Function
    ''' <summary>
    ''' Cart guid cached for the handler instance; Nothing means the cookie has not been read yet.
    ''' </summary>
    Private MyGuidString As String = Nothing
    ''' <summary>
    ''' Cookie name used both for reading the cart guid and for writing it in AddProduct.
    ''' </summary>
    Public CookieGuid = "ShoppingCartGuid"
    ''' <summary>
    ''' Reads the guid from the cookie once, and drops it when an order with that guid exists, so
    ''' such a guid counts as no cart. With CreateIfMissing a new GUID is generated and cached, but
    ''' only AddProduct writes it to the cookie.
    ''' </summary>
    Public ReadOnly Property CartGuid(Optional ByVal CreateIfMissing As Boolean = False) As String
        Get
            If MyGuidString Is Nothing Then
                MyGuidString = ""
                MyGuidString = (New Functions.Cookies())(CookieGuid)
                If MyGuidString.Length > 0 AndAlso New DataTypes.Webshop.Order().OrderList.Exists(Function(n) n.OrderGuid = MyGuidString) Then
                    MyGuidString = ""
                End If
            End If
            If CreateIfMissing AndAlso MyGuidString.Length = 0 Then
                MyGuidString = Guid.NewGuid.ToString
            End If
            Return MyGuidString
        End Get
    End Property

    ''' <summary>
    ''' Stores each row's unit price in PriceOut: the indexer's price for the whole amount, with the
    ''' third argument True, divided by the amount, so 3 units for 90 give 30. With a country VAT of
    ''' 0 or more and VAT included, the VAT part is recomputed at the country rate.
    ''' </summary>
    Protected Friend Sub SetRowPrices()
        For Each rw In From cart In CartList() Join prod In CartProducts On cart.ProductId Equals prod.ProductId
            Dim objHandler As New ProductHandler(rw.prod) With {.CountryId = CountryId}
            Dim dblRowPrice As Double = objHandler(rw.cart.Amount, rw.cart.Attribute, True) / rw.cart.Amount
            If objHandler.CountrySpecificVAT >= 0 AndAlso objHandler.VATstandard = ProductHandler.tVAT.Include Then
                Dim dblPriceExclVat As Double = objHandler.VATremove(dblRowPrice)
                Dim dblVatSum As Double = dblPriceExclVat * (1 + objHandler.CountrySpecificVAT / 100) - dblPriceExclVat
                dblRowPrice = dblPriceExclVat + dblVatSum
            End If
            rw.cart.PriceOut = dblRowPrice
            rw.cart.Save()
            objHandler = Nothing
        Next
    End Sub

    ''' <summary>
    ''' Handles the form posts the generated scripts send: lang and a are required, a picks the
    ''' action, and the response is markup, True/False text or JSON. Any exception, missing fields
    ''' included, is written as an obs span with the HTML-encoded message and the intStep reached.
    ''' An unknown action writes nothing.
    ''' </summary>
    Protected Friend Sub ShoppingcartFeed(ByRef context As Web.HttpContext)
        Dim intStep As Integer = 0
        Try
            intStep = 10
            If context.Request.Form("lang") Is Nothing Then Throw New Exception("Language missing!")
            ' The form value is converted implicitly to Integer, so a non-numeric lang throws here
            ' and ends as a feed error.
            _LanguageId = context.Request.Form("lang")

            intStep = 20
            If context.Request.Form("a") Is Nothing Then Throw New Exception("Action missing!")

            intStep = 30
            Select Case context.Request.Form("a")
                Case "addtocart"
                    intStep = 100
                    ' product and amount must both be present and numeric, with amount at least 1;
                    ' they are the product id and count that AddToCart sends.
                    If context.Request.Form("product") Is Nothing Or context.Request.Form("amount") Is Nothing OrElse (Not IsNumeric(context.Request.Form("product")) Or Not IsNumeric(context.Request.Form("amount"))) OrElse CInt(context.Request.Form("amount")) < 1 Then Throw New Exception("Inputdata missing or wrong format!")

                    intStep = 110
                    ' adv must be read before ShoppingcartEmbedded runs, so the returned markup
                    ' matches the container the script replaces.
                    If Not context.Request.Form("adv") Is Nothing AndAlso context.Request.Form("adv") = "true" Then cartType = eCartType.Advanced

                    intStep = 120
                    Dim attr = ""
                    If Not context.Request.Form("attribute") Is Nothing Then attr = context.Request.Form("attribute")
                    ' AddProduct runs before rendering so the new row appears in the returned
                    ' cart; CartList is first read during rendering.
                    Call AddProduct(context.Request.Form("product"), context.Request.Form("amount"), attr)

                    intStep = 130
                    context.Response.Write(ShoppingcartEmbedded(False))

                Case "changecart"
                    intStep = 200
                    If context.Request.Form("cartid") Is Nothing Or context.Request.Form("amount") Is Nothing OrElse (Not IsNumeric(context.Request.Form("cartid")) Or Not IsNumeric(context.Request.Form("amount"))) OrElse CInt(context.Request.Form("amount")) < 0 Then Throw New Exception("Inputdata missing or wrong format!")

                    intStep = 210
                    ' Writes the Boolean result, so the client receives True or False as text.
                    context.Response.Write(AmountChange(context.Request.Form("cartid"), context.Request.Form("amount")))

                Case "removefromcart"
                    intStep = 300
                    If context.Request.Form("cartid") Is Nothing OrElse Not IsNumeric(context.Request.Form("cartid")) Then Throw New Exception("Inputdata missing or wrong format!")

                    intStep = 310
                    context.Response.Write(RemoveProduct(context.Request.Form("cartid")))

                Case "embedded"
                    ' adv is accepted from either the form or the query string.
                    If (Not context.Request.Form("adv") Is Nothing AndAlso context.Request.Form("adv") = "true") OrElse (Not context.Request.QueryString("adv") Is Nothing AndAlso context.Request.QueryString("adv") = "true") Then cartType = eCartType.Advanced
                    context.Response.Write(ShoppingcartEmbedded(False))
                Case "advlst"
                    ' advlst always renders in Advanced mode. The cache headers and no-store make
                    ' each panel refresh fetch the current contents rather than a stored copy.
                    cartType = eCartType.Advanced
                    context.Response.Clear()
                    context.Response.AddHeader("Cache-Control", "no-cache")
                    context.Response.Expires = 0
                    context.Response.Cache.SetNoStore()
                    context.Response.AddHeader("Pragma", "no-cache")
                    context.Response.ContentType = "application/json"
                    context.Response.ContentEncoding = System.Text.Encoding.UTF8
                    context.Response.Write(Newtonsoft.Json.JsonConvert.SerializeObject(allCartData))
            End Select
        Catch ex As Exception
            context.Response.Write("<span class=""obs"">Feed error (Handlers.Webshop.ShoppingCartHandler.ShoppingcartFeed) [" & intStep & "]: " & System.Web.HttpUtility.HtmlEncode(ex.Message) & "</span>")
        End Try
    End Sub

End Class
End Namespace
