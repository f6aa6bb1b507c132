' Builds the Payson Checkout 2.0 step of the webshop checkout and serves the small XML feeds that
' its page calls back to. CheckoutControl forces the order's payment type to PaysonCheckout2,
' checks that Payson settings exist and that the standard currency is SEK, then assembles an HTML
' tree of Literal controls: cart, optional campaign and bonus inputs, a country picker and an
' empty freight list container. OrderToItems turns the temporary order rows, freight and payment
' cost into Payson item models. The Feeds methods read or change the order's country and delivery
' type from query-string values, save the order with TempSave, and answer with uncached XML.
Imports QuasaDex.DataTypes.SiteFunctions.PasswordProtection
Imports QuasaDex.DataTypes.Webshop

Namespace Handlers.Webshop
    Partial Public Class CheckOutHandler
        Inherits System.Web.UI.Page

#Region "Payment"
#Region "PaysonCheckout2"
        Partial Protected Friend Class PaysonCheckout2

            ''' <summary>
            ''' Shared page state. CheckoutControl sets flags on it and passes the same instance to
            ''' the ShoppingCartHandler it creates, so the cart rendering sees the same object.
            ''' </summary>
            Private _GlobalData As DataTypes.GlobalData

            ''' <summary>
            ''' Each call builds a new control tree, and the order of the Add calls is the order of
            ''' the HTML. Each stage sets _ErrorStep first, so a failure message shows the last
            ''' stage reached. The numbers identify stages, not the order they run in: 310 to 450
            ''' happen inside the 100 block, before 200 and 300.
            ''' </summary>
            Public ReadOnly Property CheckoutControl As System.Web.UI.Control
                Get
                    ' Holds the stage marker copied into the wrapped exception message in the
                    ' Catch block.
                    Dim _ErrorStep As Integer = 0
                    Try
                        _ErrorStep = 10
                        ' These flags are set on every render, before the settings checks, so they
                        ' are set even when a warning Literal is returned instead of the checkout.
                        Me._GlobalData.jQuery = True
                        Me._GlobalData.checkoutPayson = True
                        Me._GlobalData.checkoutPaysonDebug = True
                        ' The payment type is switched and saved before the settings are
                        ' validated. An order that reaches this page ends up marked as
                        ' PaysonCheckout2 even if a warning is shown below. TempSave runs only
                        ' when the value actually changes.
                        If Me.BaseCheckout.tOrder.Payment <> DataTypes.Webshop.PaymenttypesCustomer.Settings.tPaymentType.PaysonCheckout2 Then
                            Me.BaseCheckout.tOrder.Payment = DataTypes.Webshop.PaymenttypesCustomer.Settings.tPaymentType.PaysonCheckout2
                            Me.BaseCheckout.tOrder.TempSave()
                        End If
                        _ErrorStep = 20
                        ' The Payson settings object is created per language, so hasSettings is
                        ' checked for the current checkout language.
                        Dim _Settings As QuasaDex.Handlers.Webshop.Payment.PaysonCheckout2 = New QuasaDex.Handlers.Webshop.Payment.PaysonCheckout2() With {.LanguageId = Me.BaseCheckout.LanguageId}
                        ' Either failed check returns a single warning Literal in place of the
                        ' checkout tree. The currency test is a case-sensitive ordinal Equals, so
                        ' "SEK" passes and "sek" does not.
                        If Not _Settings.hasSettings Then
                            Return New System.Web.UI.WebControls.Literal With {
                                .Text = "<p class=""obs"">Inställningar saknas för Payson Checkout 2.0. Kontakta supporten för hjälp." & "</p>"}
                        ElseIf Not Me.BaseCheckout.tSettings.Currency_Standard.Equals("SEK") Then
                            Return New System.Web.UI.WebControls.Literal With {
                                .Text = "<p class=""obs"">Standardvaluta måste vara SEK. Kontakta supporten för hjälp." & "</p>"}
                        End If
                        _ErrorStep = 30
                        ' An untyped container control. Every fragment below is appended to its
                        ' Controls collection and rendered in sequence.
                        Dim _CheckoutControl As System.Web.UI.Control = New System.Web.UI.Control()
                        ' Translated standard texts in the checkout language, used for titles,
                        ' button labels and link text throughout the method.
                        Dim _TextsModule As DataTypes.TextsStandard = New DataTypes.TextsStandard() With {.LanguageId = Me.BaseCheckout.LanguageId}

                        _ErrorStep = 50

                        With _CheckoutControl.Controls
                            ' Emits a script block that defines _checkout_js_text, holding the
                            ' translated continue and back labels, and _checkout_language, the
                            ' order's language id, as page globals for client script. The tag name
                            ' is split by concatenation, but the output is still a normal script
                            ' element.
                            .Add(New System.Web.UI.WebControls.Literal() With {
                                .Text = ("<script" & ">var _checkout_js_text = {go_on: '" & _TextsModule.Text(Functions3DG.TextsStandardEnum.Standard.Checkout_continue) & "', go_back: '" & _TextsModule.Text(Functions3DG.TextsStandardEnum.Standard.Checkout_back) & "'};var _checkout_language = " & Me.BaseCheckout.tOrder.LanguageId & ";</script" & ">")})
                            ' Opens the checkout and checkout-p1 divs. They stay open until the
                            ' two closing Literals at the end of the freight section and the final
                            ' With block.
                            .Add(New System.Web.UI.WebControls.Literal() With {
                                .Text = String.Format("<div class=""checkout"">")})
                            .Add(New System.Web.UI.WebControls.Literal() With {
                                .Text = String.Format("<div class=""checkout-p1"">")})
                        End With

                        _ErrorStep = 100

                        With _CheckoutControl.Controls
                            .Add(New System.Web.UI.WebControls.Literal() With {
                                .Text = String.Format("<div class=""checkout-shopingcart"">")})
                            ' The cart handler gets the checkout language, the shared GlobalData,
                            ' the mobile flag and the order's country. The country is passed so
                            ' cart output can depend on the destination.
                            Dim _ShoppingCartHandler As ShoppingCartHandler = New ShoppingCartHandler() With {
                                .LanguageId = Me.BaseCheckout.LanguageId,
                                .GlobalData = Me._GlobalData,
                                .IsMobile = Me.BaseCheckout.IsMobile,
                                .CountryId = Me.BaseCheckout.tOrder.Country
                            }
                            ' Renders the cart in its Stripped form, followed by a link back to
                            ' the full cart page at URL_ShoppingCart.
                            _CheckoutControl.Controls.Add(_ShoppingCartHandler.ShoppingCartControlSite(CartType:=ShoppingCartHandler.tCart.Stripped))
                            _CheckoutControl.Controls.Add(New System.Web.UI.WebControls.Literal() With {
                                .Text = String.Format("<div class=""checkout-shopingcart-link""><a href=""{0}"">{1}</a></div>", _ShoppingCartHandler.URL_ShoppingCart, _TextsModule.Text(tStandard:=Functions3DG.TextsStandardEnum.Standard.ShoppingCart))})
                            ' The campaign input is shown only when the shop setting CampaignCode
                            ' is on. It is prefilled with the active campaign's code, or left
                            ' empty.
                            If Me.BaseCheckout.tSettings.CampaignCode Then
                                _ErrorStep = 310
                                Dim _CampainCode As String = ""
                                ' A campaign id of 0 means none is set. In that case the input is
                                ' rendered empty and no lookup happens.
                                If Me.BaseCheckout.tOrder.Campain > 0 Then
                                    _ErrorStep = 320
                                    Dim CampainHandler As Campain = New Campain()
                                    _ErrorStep = 330
                                    ' The campaign counts as active only if its id matches and
                                    ' today falls within DateStart to DateEnd inclusive. For
                                    ' example, DateEnd set to yesterday fails this test and goes
                                    ' to the Else branch.
                                    If CampainHandler.CampainList.Exists(Function(n As Campain) n.CampainId = Me.BaseCheckout.tOrder.Campain And n.DateStart <= Date.Now And n.DateEnd >= Date.Now) Then
                                        _ErrorStep = 340
                                        ' Find matches on id only. It runs after Exists has
                                        ' confirmed that a currently dated campaign with this id
                                        ' is present.
                                        CampainHandler = CampainHandler.CampainList.Find(Function(n As Campain) n.CampainId = Me.BaseCheckout.tOrder.Campain)
                                        _ErrorStep = 350
                                        _ErrorStep = 360
                                        _CampainCode = CampainHandler.Code
                                    Else
                                        _ErrorStep = 370
                                        ' An expired or unknown campaign is removed from the order
                                        ' and saved, so later steps no longer see it.
                                        Me.BaseCheckout.tOrder.Campain = 0
                                        Me.BaseCheckout.tOrder.TempSave()
                                    End If
                                End If

                                _ErrorStep = 380

                                ' The input's value is the campaign code, or an empty string when
                                ' no active campaign applies.
                                _CheckoutControl.Controls.Add(New System.Web.UI.WebControls.Literal() With {
                                    .Text = String.Format("<div class=""checkout-shopingcart-discount checkout-shopingcart-discount-campain""><div class=""checkout-title checkout-title-campain"">{0}</div><div class=""checkout-shopingcart-discount-campain-input""><input type=""textbox"" value=""{1}""/></div></div>", _TextsModule.Text(Functions3DG.TextsStandardEnum.Standard.CampaignCode), _CampainCode)})
                                _ErrorStep = 390
                            End If

                            ' Bonus selection is shown only when the MemberBonus setting is on and
                            ' the LoginHandler default member, called with WebshopMember and 0,
                            ' returns True. AndAlso skips the login check when the setting is off.
                            If Me.BaseCheckout.tSettings.MemberBonus AndAlso (New LoginHandler())(QuasaDex.DataTypes.SiteFunctions.PasswordProtection.tFromFunction.WebshopMember, 0) Then
                                _ErrorStep = 410
                                _ErrorStep = 420
                                ' The bonus list comes from the BonusHandler default member,
                                ' called with 1000000 on a handler set to the order's language.
                                Dim _BonusList As List(Of BonusHandler) = New BonusHandler() With {.LanguageId = Me.BaseCheckout.tOrder.LanguageId}(1000000)
                                _ErrorStep = 430
                                ' If the order's chosen bonus id is not in the list, the choice is
                                ' reset to 0 and saved. This means only bonuses in the list can
                                ' end up selected in the markup below.
                                If Not _BonusList.Exists(Function(n As BonusHandler) n.BonusId = Me.BaseCheckout.tOrder.BonusPointsUse) Then
                                    Me.BaseCheckout.tOrder.BonusPointsUse = 0
                                    Me.BaseCheckout.tOrder.TempSave()
                                End If
                                _ErrorStep = 440
                                Dim _BonusSelectHTML As String = ""
                                ' Builds the option tags as one string. Placeholders map as {0}
                                ' BonusId for value, {2} Discount for data-amount, {3} the
                                ' selected attribute and {1} Text for the label.
                                For Each _BonusPoint In _BonusList
                                    ' For example, a bonus with id 7, text "100 p" and discount
                                    ' 50, when it is the order's current choice, yields option
                                    ' value="7" data-amount="50" selected="selected" with the
                                    ' label 100 p.
                                    _BonusSelectHTML &= String.Format("<option value=""{0}"" data-amount=""{2}""{3}>{1}</option>", _BonusPoint.BonusId, _BonusPoint.Text, _BonusPoint.Discount, If(_BonusPoint.BonusId = Me.BaseCheckout.tOrder.BonusPointsUse, " selected=""selected""", ""))
                                Next
                                _CheckoutControl.Controls.Add(New System.Web.UI.WebControls.Literal() With {
                                    .Text = String.Format("<div class=""checkout-shopingcart-discount checkout-shopingcart-discount-bonus""><div class=""checkout-title checkout-title-bonus"">{0}</div><div class=""checkout-shopingcart-discount-bonus-input""><select>{1}</select></div></div>", _TextsModule.Text(Functions3DG.TextsStandardEnum.Standard.Bonus), _BonusSelectHTML)})
                                _ErrorStep = 450
                            End If

                            ' Closes the checkout-shopingcart div opened at the start of this With
                            ' block, after the optional campaign and bonus parts.
                            .Add(New System.Web.UI.WebControls.Literal() With {
                                        .Text = String.Format("</div>")})
                        End With

                        _ErrorStep = 200

                        ' The country list decides whether a picker is needed at all.
                        Dim _CountryList As List(Of DataTypes.Country) = Me.BaseCheckout.CountriesList()

                        ' With one country or none, no picker is rendered and the order's existing
                        ' country applies.
                        If _CountryList.Count > 1 Then
                            With _CheckoutControl.Controls
                                .Add(New System.Web.UI.WebControls.Literal() With {
                                   .Text = String.Format("<div class=""checkout-country"">")})
                                _CheckoutControl.Controls.Add(New System.Web.UI.WebControls.Literal() With {
                                    .Text = String.Format("<div class=""checkout-title checkout-country-title"">{0}</div>", _TextsModule.Text(Functions3DG.TextsStandardEnum.Standard.PaysonCheckout_Country))
                                    })

                                .Add(New System.Web.UI.WebControls.Literal() With {
                                   .Text = String.Format("<select>")})
                                For Each _Country In _CountryList
                                    ' One option per country. {0} is CountryId, {3} is CountryCode
                                    ' in data-code, {2} marks the order's current country as
                                    ' selected, and {1} is the visible name.
                                    .Add(New System.Web.UI.WebControls.Literal() With {
                                        .Text = String.Format("<option value=""{0}"" data-code=""{3}""{2}>{1}</option>", _Country.CountryId, _Country.Name, If(_Country.CountryId = Me.BaseCheckout.tOrder.Country, " selected=""selected""", ""), _Country.CountryCode)})
                                Next

                                .Add(New System.Web.UI.WebControls.Literal() With {
                                   .Text = String.Format("</select>")})
                                .Add(New System.Web.UI.WebControls.Literal() With {
                                    .Text = String.Format("</div>")})

                            End With
                        End If
                        _ErrorStep = 300
                        With _CheckoutControl.Controls
                            ' The freight section here holds only a title and an empty
                            ' checkout-freight-list div. No delivery options are written into it
                            ' in this method.
                            .Add(New System.Web.UI.WebControls.Literal() With {
                                 .Text = String.Format("<div class=""checkout-freight"">")})
                            _CheckoutControl.Controls.Add(New System.Web.UI.WebControls.Literal() With {
                                .Text = String.Format("<div class=""checkout-title checkout-freight-title"">{0}</div>", _TextsModule.Text(Functions3DG.TextsStandardEnum.Standard.DeliveryMethod))
                            })

                            ' Opens and immediately closes the list container, so it renders with
                            ' no content.
                            .Add(New System.Web.UI.WebControls.Literal() With {
                               .Text = String.Format("<div class=""checkout-freight-list"">")})
                            .Add(New System.Web.UI.WebControls.Literal() With {
                              .Text = String.Format("</div>")})
                            .Add(New System.Web.UI.WebControls.Literal() With {
                             .Text = String.Format("</div>")})
                            ' After the checkout-freight div is closed, this closes checkout-p1,
                            ' and the next block closes the outer checkout div. This keeps the
                            ' opening and closing tags balanced.
                            .Add(New System.Web.UI.WebControls.Literal() With {
                             .Text = String.Format("</div>")})

                        End With

                        With _CheckoutControl.Controls
                            .Add(New System.Web.UI.WebControls.Literal() With {
                                 .Text = String.Format("</div>")})
                        End With

                        ' The texts object is released before returning. The finished tree goes to
                        ' the caller.
                        _TextsModule = Nothing
                        Return _CheckoutControl

                    Catch ex As Exception
                        ' The original exception is kept as InnerException. The message adds the
                        ' member path and the stage number in brackets, for example [380] when
                        ' rendering the campaign input failed.
                        Throw New Exception("Unable to create checkoutcontrol (Handlers.Webshop.CheckOutHandler.PaysonCheckout2.CheckoutControl) [" & _ErrorStep & "] " & ex.Message, ex)
                    End Try
                End Get
            End Property

            ''' <summary>
            ''' Converts the temporary order into Payson item models: one per order row, then
            ''' optional freight and handling lines. The list is rebuilt on every call from the
            ''' current order data.
            ''' </summary>
            Protected Friend Function OrderToItems() As List(Of PaysonIntegrationCO2.Models.Item)
                Dim _ErrorStep As Integer = 0
                Try
                    _ErrorStep = 10
                    Dim _TextsModule As DataTypes.TextsStandard = New DataTypes.TextsStandard() With {.LanguageId = Me.BaseCheckout.tOrder.LanguageId}
                    Dim Items As List(Of PaysonIntegrationCO2.Models.Item) = New List(Of PaysonIntegrationCO2.Models.Item)
                    _ErrorStep = 20
                    ' Each row looks up its product only for the article number, through
                    ' ArtNoAlways, and the name. Amounts come from the row itself.
                    For Each _Row In Me.BaseCheckout.tOrder.TempOrderDetailList
                        Dim Product As ProductHandler = New ProductHandler() With {
                            .ProductId = _Row.ProductId,
                            .LanguageId = Me.BaseCheckout.tOrder.LanguageId
                        }
                        ' RowPrice and RowVat are row totals. TaxRate is derived from them, and
                        ' UnitPrice includes VAT per unit. For example, RowPrice 100, RowVat 25
                        ' and Amount 2 give TaxRate (125 / 100) - 1 = 0.25 and UnitPrice 125 / 2 =
                        ' 62.5. A zero RowPrice gives TaxRate 0 rather than dividing by zero.
                        Items.Add(New PaysonIntegrationCO2.Models.Item() With {
                            .Reference = Product.ArtNoAlways,
                            .Name = Product.Name,
                            .Quantity = _Row.Amount,
                            .TaxRate = If(_Row.RowPrice <> 0, ((_Row.RowPrice + _Row.RowVat) / _Row.RowPrice) - 1, 0),
                            .UnitPrice = (_Row.RowPrice + _Row.RowVat) / _Row.Amount
                        })

                        Product = Nothing
                    Next
                    _ErrorStep = 50
                    ' Default VAT percent for the freight and handling lines. It is replaced only
                    ' when per-country VAT is enabled and the order's country has an entry.
                    Dim _VatAmount As Integer = 25
                    ' Per-country VAT is used only if the OrderVatPerCountry site function is
                    ' allowed. If the country has no entry, the default of 25 stays.
                    If Me.BaseCheckout.tSettings.IsFunctionAllowed(DataTypes.SiteFunctions.tFunction.OrderVatPerCountry) Then
                        Dim VatPerCountry As VatPerCountry = New VatPerCountry()
                        ' Exists guards the Find, so Find is only reached when a matching country
                        ' entry is present.
                        If VatPerCountry.VatList.Exists(Function(n As VatPerCountry) n.Country = Me.BaseCheckout.tOrder.Country) Then
                            _VatAmount = VatPerCountry.VatList.Find(Function(n As VatPerCountry) n.Country = Me.BaseCheckout.tOrder.Country).VAT
                        End If
                        VatPerCountry = Nothing
                    End If
                    _ErrorStep = 60
                    ' A freight line is added only for a positive FreightCost. Its tax rate is the
                    ' VAT percent divided by 100, which is a floating-point division in Visual
                    ' Basic, so 25 gives 0.25. Its type is SERVICE.
                    If Me.BaseCheckout.tOrder.FreightCost > 0 Then
                        Items.Add(New PaysonIntegrationCO2.Models.Item() With {
                            .Reference = "freight_1",
                            .Name = _TextsModule.Text(Functions3DG.TextsStandardEnum.Standard.Freight),
                            .Quantity = 1,
                            .TaxRate = _VatAmount / 100,
                            .UnitPrice = Me.BaseCheckout.tOrder.FreightCost,
                            .Type = PaysonIntegrationCO2.Models.Enums.ItemType.SERVICE
                        })
                    End If
                    _ErrorStep = 70
                    ' The handling line follows the same rules as freight, using PaymentCost and
                    ' the same VAT rate.
                    If Me.BaseCheckout.tOrder.PaymentCost > 0 Then
                        Items.Add(New PaysonIntegrationCO2.Models.Item() With {
                           .Reference = "handling_1",
                           .Name = _TextsModule.Text(Functions3DG.TextsStandardEnum.Standard.PaymentCost),
                           .Quantity = 1,
                           .TaxRate = _VatAmount / 100,
                           .UnitPrice = Me.BaseCheckout.tOrder.PaymentCost,
                           .Type = PaysonIntegrationCO2.Models.Enums.ItemType.SERVICE
                       })
                    End If
                    _TextsModule = Nothing
                    Return Items
                Catch ex As Exception
                    ' Wraps any failure with the member path and the stage number, keeping the
                    ' original exception as InnerException.
                    Throw New Exception("Unable to load items (Handlers.Webshop.CheckOutHandler.PaysonCheckout2.OrderToItems) [" & _ErrorStep & "] " & ex.Message, ex)
                End Try
            End Function

            Partial Protected Friend Class Feeds

                ''' <summary>
                ''' Returns the delivery types available for the order's country and cart totals as
                ''' XML. It can first switch the order to the country given in query value c.
                ''' </summary>
                Protected Friend Sub getDeliverytypes(ByRef context As System.Web.HttpContext)
                    Dim _ErrorStep As Integer = 0
                    Try
                        _ErrorStep = 10
                        Dim CheckOutHandler As CheckOutHandler = New CheckOutHandler()

                        _ErrorStep = 20
                        ' Query value c is converted with CInt. Non-numeric text throws and is
                        ' wrapped with step 20. The country is changed and saved only if c is
                        ' present, greater than 0 and different from the current country.
                        If Not context.Request.QueryString("c") Is Nothing AndAlso CInt(context.Request.QueryString("c")) > 0 AndAlso Not CheckOutHandler.tOrder.Country = CInt(context.Request.QueryString("c")) Then
                            _ErrorStep = 30
                            CheckOutHandler.tOrder.Country = CInt(context.Request.QueryString("c"))
                            CheckOutHandler.tOrder.TempSave()
                        End If
                        _ErrorStep = 50
                        'Cart
                        Dim Cart_TotalValue As Double = 0
                        Dim Cart_TotalValueNoFreight As Double = 0
                        Dim Cart_TotalValueNoFreightCurrency As Double = 0
                        Dim ShoppingCart_TotalWeight As Long = 0
                        Dim ShoppingCart_TotalProducts As Integer = 0
                        Dim ShoppingCart_TotalFreight As Double = 0
                        Dim ShoppingCart_TotalEcoTax As Double = 0
                        Dim ShoppingCart_ExtendedDeliveryRules As Boolean = False
                        Dim ShoppingCart_TotalVolume As Long = 0
                        Dim ShoppingCart_TotalPerimeter As Integer = 0
                        Dim ShoppingCart_SalesPerformancePoint As Double = 0
                        Dim ShoppingCart_ServiceFreeCost As Double = 0
                        ' These locals receive the cart totals. Eco tax, sales performance points
                        ' and service-free cost are declared but not passed below.
                        Dim ShoppingCart_CartData As List(Of ShoppingCartHandler.cartdata) = New List(Of ShoppingCartHandler.cartdata)()
                        'CheckoutPage
                        Dim OrderFreeTotalAmount As Double = 0
                        _ErrorStep = 100
                        Dim ShoppingCartHandler As ShoppingCartHandler = New ShoppingCartHandler()
                        ShoppingCartHandler.LanguageId = CheckOutHandler.tOrder.LanguageId
                        ShoppingCartHandler.GlobalData = Nothing
                        ShoppingCartHandler.IsMobile = False
                        ShoppingCartHandler.CountryId = CheckOutHandler.tOrder.Country
                        ' Arguments are positional, so the order matters. The currency total comes
                        ' second and the freight-free total third. The variables are read after
                        ' the call, so the values left in them drive the delivery lookup.
                        ShoppingCartHandler.CartValues(Cart_TotalValue,                         'Will have value setting [OrderFreeTotalAmount]
                                                                                                                                           Cart_TotalValueNoFreightCurrency,   'CheckoutPage
                                                                                                                                           Cart_TotalValueNoFreight,
                                                                                                                                           ShoppingCart_TotalWeight,
                                                                                                                                           ShoppingCart_TotalProducts,
                                                                                                                                           ShoppingCart_TotalFreight,
                                                                                                                                           ShoppingCart_TotalVolume,
                                                                                                                                           ShoppingCart_TotalPerimeter,
                                                                                                                                           ShoppingCart_ExtendedDeliveryRules,
                                                                                                                                           ShoppingCart_CartData
                                                                                                                                           )
                        OrderFreeTotalAmount = Cart_TotalValueNoFreight
                        _ErrorStep = 150
                        ' The DeliveryTypesHandler default member, called with the country, 0, the
                        ' freight-free cart total, weight, product count, freight, volume,
                        ' perimeter and the extended-rules flag, returns the list written out
                        ' below.
                        Dim DeliveryTypes As List(Of CheckOutHandler.DeliveryTypesHandler) = (New CheckOutHandler.DeliveryTypesHandler(CInt(CheckOutHandler.tOrder.LanguageId)))(CheckOutHandler.tOrder.Country, 0, Cart_TotalValueNoFreight, ShoppingCart_TotalWeight, ShoppingCart_TotalProducts, ShoppingCart_TotalFreight, ShoppingCart_TotalVolume, ShoppingCart_TotalPerimeter, ShoppingCart_ExtendedDeliveryRules)
                        _ErrorStep = 200
                        context.Response.Clear()
                        context.Response.AddHeader("Cache-Control", "no-cache")
                        context.Response.Expires = 0
                        context.Response.Cache.SetNoStore()
                        context.Response.AddHeader("Pragma", "no-cache")
                        context.Response.ContentType = "application/xml"

                        ' Writes UTF-8 XML straight to the response stream. The shape is a
                        ' delivery root with a selected attribute holding the order's current
                        ' delivery id, and one type element per option.
                        Dim _XmlOut As System.Xml.XmlTextWriter = New System.Xml.XmlTextWriter(context.Response.OutputStream, System.Text.Encoding.UTF8)
                        _XmlOut.WriteStartDocument()
                        _XmlOut.WriteStartElement("delivery")
                        _XmlOut.WriteAttributeString("selected", CheckOutHandler.tOrder.Delivery)
                        ' Each type element carries DeliveryId, ExtraInfo, Image, Name and
                        ' PriceShow as child elements, in that order.
                        For Each _DeliveryType In DeliveryTypes
                            _XmlOut.WriteStartElement("type")
                            _XmlOut.WriteElementString("DeliveryId", _DeliveryType.DeliveryId)
                            _XmlOut.WriteElementString("ExtraInfo", _DeliveryType.ExtraInfo)
                            _XmlOut.WriteElementString("Image", _DeliveryType.Image)
                            _XmlOut.WriteElementString("Name", _DeliveryType.Name)
                            _XmlOut.WriteElementString("PriceShow", _DeliveryType.PriceShow)
                            _XmlOut.WriteEndElement()
                        Next
                        _XmlOut.WriteEndElement()
                        _XmlOut.WriteEndDocument()
                        ' Close flushes the buffered XML into the response. Without it the
                        ' document could be cut short.
                        _XmlOut.Close()
                        CheckOutHandler = Nothing
                        DeliveryTypes = Nothing
                    Catch ex As Exception
                        Throw New Exception("Unable to load data (Handlers.Webshop.CheckOutHandler.PaysonCheckout2.Feeds.getDeliverytypes) [" & _ErrorStep & "] " & ex.Message, ex)
                    End Try
                End Sub

                ''' <summary>
                ''' Sets the order's delivery type from query value d and acknowledges with a fixed
                ''' XML reply.
                ''' </summary>
                Protected Friend Sub setDeliverytype(ByRef context As System.Web.HttpContext)
                    Dim _ErrorStep As Integer = 0
                    Try
                        _ErrorStep = 10
                        Dim CheckOutHandler As CheckOutHandler = New CheckOutHandler()

                        _ErrorStep = 20
                        ' Query value d is converted with CInt, and a non-numeric value throws.
                        ' SetValueDeliveryId runs only when d is greater than 0 and differs from
                        ' the current delivery, so a repeated or missing value changes nothing.
                        If Not context.Request.QueryString("d") Is Nothing AndAlso CInt(context.Request.QueryString("d")) > 0 AndAlso Not CheckOutHandler.tOrder.Delivery = CInt(context.Request.QueryString("d")) Then
                            _ErrorStep = 30
                            CheckOutHandler.SetValueDeliveryId(CInt(context.Request.QueryString("d")))
                        End If
                        _ErrorStep = 50
                        _ErrorStep = 200
                        context.Response.Clear()
                        context.Response.AddHeader("Cache-Control", "no-cache")
                        context.Response.Expires = 0
                        context.Response.Cache.SetNoStore()
                        context.Response.AddHeader("Pragma", "no-cache")
                        context.Response.ContentType = "application/xml"

                        ' The reply is a post element with result="ok". It is sent whether or not
                        ' the delivery actually changed.
                        Dim _XmlOut As System.Xml.XmlTextWriter = New System.Xml.XmlTextWriter(context.Response.OutputStream, System.Text.Encoding.UTF8)
                        _XmlOut.WriteStartDocument()
                        _XmlOut.WriteStartElement("post")
                        _XmlOut.WriteAttributeString("result", "ok")
                        _XmlOut.WriteEndElement()
                        _XmlOut.WriteEndDocument()
                        _XmlOut.Close()
                        CheckOutHandler = Nothing
                    Catch ex As Exception
                        ' Failures are wrapped with the member path and the last stage. For
                        ' example, [30] means SetValueDeliveryId itself threw.
                        Throw New Exception("Unable to save data (Handlers.Webshop.CheckOutHandler.PaysonCheckout2.Feeds.setDeliverytype) [" & _ErrorStep & "] " & ex.Message, ex)
                    End Try
                End Sub

            End Class
        End Class
#End Region
#End Region
    End Class

End Namespace
