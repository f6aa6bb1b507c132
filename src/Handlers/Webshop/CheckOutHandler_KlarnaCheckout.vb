' Builds the Klarna Checkout page for the current order and the confirmation page shown after
' payment. CheckoutControl renders the cart summary, optional campaign-code and bonus inputs, and
' shipping choices. It then creates or updates an order through the KcoAPI client and embeds the
' returned HTML snippet. ConfirmationControl reads the Klarna order id from the query string,
' fetches that order, calls the site's own push endpoint and shows the confirmation snippet. Both
' read and change BaseCheckout.tOrder and persist it with TempSave, and the Klarna order id kept
' in tOrder.TransactCardtype links one render to the next.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports QuasaDex.Handlers.Webshop.Payment
Imports QuasaDex.DataTypes.Webshop
Imports QuasaDex.DataTypes.SiteFunctions
Imports Functions3DG
Imports QuasaDex.DataTypes

Namespace Handlers.Webshop

    Partial Public Class CheckOutHandler : Inherits System.Web.UI.Page

#Region "Klarna Checkout"

        Protected Friend Partial Class KlarnaCheckout
            ''' <summary>
            ''' The page whose tOrder, tSettings, LanguageId and helpers every step reads. It is
            ''' assigned only through the constructor.
            ''' </summary>
            Private _BaseCheckout As CheckOutHandler = Nothing
            ''' <summary>
            ''' Must be assigned through GlobalData before either control property is read, because
            ''' both dereference it first. Otherwise the NullReferenceException comes back wrapped
            ''' at step 10.
            ''' </summary>
            Private _GlobalData As DataTypes.GlobalData = Nothing

            Public Sub New(ByVal objCheckOutHandler As CheckOutHandler)
                BaseCheckout = objCheckOutHandler
            End Sub

            Private Property BaseCheckout As CheckOutHandler
                Get
                    Return _BaseCheckout
                End Get
                Set(ByVal value As CheckOutHandler)
                    _BaseCheckout = value
                End Set
            End Property

            Public WriteOnly Property GlobalData As DataTypes.GlobalData
                Set(ByVal value As DataTypes.GlobalData)
                    _GlobalData = value
                End Set
            End Property

            ''' <summary>
            ''' Each read repeats the whole build, persists order changes and calls the Klarna API.
            ''' Read it once per request.
            ''' </summary>
            Public ReadOnly Property CheckoutControl As Control
                Get
                    ' Records the last step reached, and the catch puts it in brackets in the
                    ' message. The same number can be reached in more than one section, so use it
                    ' together with the inner exception.
                    Dim intDebug As Integer = 0

                    Try

                        intDebug = 10

                        ' Flags on the shared GlobalData, left for later page rendering to read.
                        _GlobalData.jQuery = True


                        _GlobalData.checkoutKlarnaCo = True

                        ' Forces the order's payment code to 17 and saves only when the value
                        ' actually changes, so repeated renders do not save needlessly.
                        If BaseCheckout.tOrder.Payment <> 17 Then
                            BaseCheckout.tOrder.Payment = 17
                            BaseCheckout.tOrder.TempSave()
                        End If

                        intDebug = 20
                        Dim objCheckout As New QuasaDex.Handlers.Webshop.Payment.KlarnaCheckout With {.LanguageId = BaseCheckout.LanguageId}


                        ' These early exits return a notice instead of the checkout, and the order
                        ' is left with only the payment code change above.
                        If Not objCheckout.IsInUse Then
                            Return New Literal With {.Text = "<p class=""obs"">Inställningar saknas för Klarna Checkout. Kontakta supporten för hjälp.</p>"}
                        End If

                        ' The comparison is exact and case-sensitive, and the Klarna order below
                        ' always uses Swedish purchase country and currency.
                        If Not BaseCheckout.tSettings.Currency_Standard.Equals("SEK") Then
                            Return New Literal With {.Text = "<p class=""obs"">Standardvaluta måste vara SEK. Kontakta supporten för hjälp.</p>"}
                        End If

                        intDebug = 30
                        Dim objMainControl As New Control

                        ' A non-https request only adds a warning, and rendering continues.
                        If Not HttpContext.Current.Request.Url.Scheme.ToLower.Equals("https") Then
                            objMainControl.Controls.Add(New Literal With {.Text = "<p class=""obs"">SSL måste användas för att Klarna Checkout ska fungera! Kontakta supporten för hjälp.</p>"})
                        End If

                        Dim objTexts As New DataTypes.TextsStandard With {.LanguageId = BaseCheckout.LanguageId}

                        intDebug = 50

                        ' Exposes the order's language id to client script as a global variable.
                        objMainControl.Controls.Add(New Literal With {.Text = "<script>var _checkout_language = " & BaseCheckout.tOrder.LanguageId & ";</script>"})

                        ' Opens three nested divs: checkout, checkout-p1 and checkout-shopingcart.
                        ' The cart div is closed after the bonus section, p1 after the delivery
                        ' section, and checkout at the very end, with checkout-p2 placed inside
                        ' checkout.
                        objMainControl.Controls.Add(New Literal With {.Text = String.Format("<div class=""checkout"">")})
                        objMainControl.Controls.Add(New Literal With {.Text = String.Format("<div class=""checkout-p1"">")})

                        intDebug = 100

                        '<Shoppingcart>
                        objMainControl.Controls.Add(New Literal With {.Text = String.Format("<div class=""checkout-shopingcart"">")})
                        ' The cart is rendered in its stripped form, using the order's country.
                        Dim objShoppingCart As New ShoppingCartHandler With {.LanguageId = BaseCheckout.LanguageId, .GlobalData = _GlobalData, .IsMobile = BaseCheckout.IsMobile, .CountryId = BaseCheckout.tOrder.Country}
                        objMainControl.Controls.Add(objShoppingCart.ShoppingCartControlSite(ShoppingCartHandler.tCart.Stripped))
                        objMainControl.Controls.Add(New Literal With {.Text = String.Format("<div class=""checkout-shopingcart-link""><a href=""{0}"">{1}</a></div>", objShoppingCart.URL_ShoppingCart, objTexts.Text(TextsStandardEnum.Standard.Visa_kundvagn, TextsStandardEnum.Webshop.Webshop))})

                        If BaseCheckout.tSettings.CampaignCode Then

                            intDebug = 310
                            Dim txtCode As String = ""

                            ' A stored campaign is kept only if some campaign with that id is
                            ' active now (start ≤ now ≤ end). Otherwise it is cleared and saved,
                            ' so an expired code never reaches PrepareOrder.
                            If BaseCheckout.tOrder.Campain > 0 Then
                                intDebug = 320
                                Dim objCampain As New Campain

                                intDebug = 330

                                If objCampain.CampainList.Exists(Function(n) n.CampainId = BaseCheckout.tOrder.Campain And n.DateStart <= Date.Now And n.DateEnd >= Date.Now) Then

                                    intDebug = 340

                                    ' Find matches by id alone; the Exists call above has already
                                    ' required a matching entry in its date range.
                                    objCampain = objCampain.CampainList.Find(Function(n) n.CampainId = BaseCheckout.tOrder.Campain)

                                    intDebug = 350

                                    intDebug = 360
                                    txtCode = objCampain.Code

                                Else
                                    intDebug = 370
                                    BaseCheckout.tOrder.Campain = 0
                                    BaseCheckout.tOrder.TempSave()

                                End If
                            End If

                            intDebug = 380
                            ' The input is prefilled with the current campaign code, or empty when
                            ' there is none or it was just cleared.
                            objMainControl.Controls.Add(New Literal With {.Text = String.Format("<div class=""checkout-shopingcart-discount checkout-shopingcart-discount-campain""><div class=""checkout-title checkout-title-campain"">{0}</div><div class=""checkout-shopingcart-discount-campain-input""><input type=""textbox"" value=""{1}""/></div></div>", objTexts.Text(TextsStandardEnum.Standard.Informera_om_rabattkod, TextsStandardEnum.Webshop.Webshop), txtCode)})
                            intDebug = 390
                        End If

                        If BaseCheckout.tSettings.MemberBonus Then
                            Dim objLogin As New LoginHandler()

                            ' The bonus selector appears only when the setting is on and the
                            ' visitor passes the webshop-member login check.
                            If objLogin(PasswordProtection.tFromFunction.WebshopMember, 0) Then

                                intDebug = 410
                                intDebug = 420
                                ' The bonus list comes from the BonusHandler default indexer, with
                                ' the argument passed as is.
                                Dim lstBonus As List(Of BonusHandler) = (New BonusHandler With {.LanguageId = CInt(BaseCheckout.tOrder.LanguageId)})(1000000)
                                intDebug = 430
                                ' If the order's chosen bonus id is not in the list, it is reset
                                ' to 0 and saved, so the order never keeps an unavailable bonus.
                                If lstBonus.Exists(Function(n As BonusHandler) n.BonusId = BaseCheckout.tOrder.BonusPointsUse) = False Then
                                    BaseCheckout.tOrder.BonusPointsUse = 0
                                    BaseCheckout.tOrder.TempSave()
                                End If
                                intDebug = 440
                                Dim strSelect As String = ""
                                For Each b In lstBonus
                                    ' Each option carries its discount in data-amount for client
                                    ' script. Only the option whose id equals the order's
                                    ' BonusPointsUse gets selected.
                                    strSelect += String.Format("<option value=""{0}"" data-amount=""{2}""{3}>{1}</option>", b.BonusId, b.Text, b.Discount, If(b.BonusId = BaseCheckout.tOrder.BonusPointsUse, " selected=""selected""", ""))
                                Next
                                objMainControl.Controls.Add(New Literal With {.Text = String.Format("<div class=""checkout-shopingcart-discount checkout-shopingcart-discount-bonus""><div class=""checkout-title checkout-title-bonus"">{0}</div><div class=""checkout-shopingcart-discount-bonus-input""><select>{1}</select></div></div>", objTexts.Text(TextsStandardEnum.Standard.Bonus, TextsStandardEnum.Webshop.Webshop), strSelect)})

                                intDebug = 450
                            End If

                        End If


                        objMainControl.Controls.Add(New Literal With {.Text = String.Format("</div>")})

                        'Close klarna col1

                        intDebug = 300
                        ' With zero delivery types the whole control fails with the wrapped
                        ' exception. With exactly one, it is written to the order and no shipping
                        ' options are sent to Klarna, because objShipmentOptions stays empty.
                        Dim lstDeliveryTypes As List(Of DeliveryTypesHandler) = getDeliverytypes()
                        Dim objShipmentOptions As New List(Of KcoAPI.Models.ShippingOption)

                        If lstDeliveryTypes.Count = 0 Then
                            intDebug = 310
                            Throw New Exception("No shipmenttypes present")
                        ElseIf lstDeliveryTypes.Count = 1 Then
                            intDebug = 320
                            If Not BaseCheckout.tOrder.Delivery = lstDeliveryTypes.First().DeliveryId Then
                                intDebug = 330
                                BaseCheckout.tOrder.Delivery = lstDeliveryTypes.First().DeliveryId
                                intDebug = 340
                                BaseCheckout.tOrder.TempSave()
                            End If
                        Else
                            intDebug = 350

                            ' The default VAT rate is 25 percent. It is replaced by the
                            ' per-country rate only when that function is allowed and the order's
                            ' country is listed.
                            Dim VatAmount As Integer = 25 '25%

                            If BaseCheckout.tSettings.IsFunctionAllowed(DataTypes.SiteFunctions.tFunction.OrderVatPerCountry) Then

                                intDebug = 360
                                Dim objVatPerCountry As New VatPerCountry

                                If objVatPerCountry.VatList.Exists(Function(n As VatPerCountry) n.Country = BaseCheckout.tOrder.Country) Then
                                    intDebug = 370
                                    VatAmount = objVatPerCountry.VatList.Find(Function(n As VatPerCountry) n.Country = BaseCheckout.tOrder.Country).VAT
                                End If

                                objVatPerCountry = Nothing

                            End If

                            intDebug = 380

                            For Each o In lstDeliveryTypes

                                intDebug = 390

                                ' Amounts are converted to minor units: a price of 49.50 becomes
                                ' 4950. The rate is multiplied by 100, so 25 becomes 2500. An
                                ' empty ExtraInfo is sent as Nothing rather than an empty string.
                                objShipmentOptions.Add(New KcoAPI.Models.ShippingOption With {
                                                            .ShippingId = CStr(o.DeliveryId),
                                                            .Name = o.Name,
                                                            .Description = If(o.ExtraInfo.Length > 0, o.ExtraInfo, Nothing),
                                                            .Price = Math.Round(o.Price * 100),
                                                            .TaxAmount = Math.Round(o.PriceVatOnly * 100),
                                                            .TaxRate = VatAmount * 100
                                                           })

                            Next


                            intDebug = 400

                            ' The order's delivery is kept and preselected when it is among the
                            ' options. Otherwise the first option is written to the order, saved
                            ' and preselected. For example, delivery 7 with options 3 and 5
                            ' becomes 3.
                            If BaseCheckout.tOrder.Delivery > 0 Then

                                intDebug = 410
                                If objShipmentOptions.Exists(Function(n) CInt(n.ShippingId) = BaseCheckout.tOrder.Delivery) Then
                                    intDebug = 420
                                    objShipmentOptions.Find(Function(n) CInt(n.ShippingId) = BaseCheckout.tOrder.Delivery).Preselected = True
                                Else
                                    intDebug = 430
                                    BaseCheckout.tOrder.Delivery = CInt(objShipmentOptions.First.ShippingId)
                                    BaseCheckout.tOrder.TempSave()

                                    objShipmentOptions.First().Preselected = True

                                End If
                            Else
                                BaseCheckout.tOrder.Delivery = CInt(objShipmentOptions.First.ShippingId)
                                BaseCheckout.tOrder.TempSave()

                                objShipmentOptions.First().Preselected = True

                            End If
                            intDebug = 450
                        End If
                        lstDeliveryTypes = Nothing

                        objMainControl.Controls.Add(New Literal With {.Text = String.Format("</div>")})


                        intDebug = 500
                        ' Runs after the campaign, bonus and delivery choices are saved, so the
                        ' order lines built next from the order reflect them.
                        BaseCheckout.PrepareOrder()

                        intDebug = 510
                        Dim klrOrderItems As List(Of KcoAPI.Models.OrderLine) = OrderToItems()

                        intDebug = 520

                        intDebug = 600

                        ' Absolute URL of the checkout page in the order's language, reused for
                        ' the checkout and confirmation merchant URLs.
                        Dim shoppingCartUri = Functions3DG.URL.GetFullHost(True, True) & New ShoppingCartHandler With {.LanguageId = BaseCheckout.tOrder.LanguageId}.URL_Checkout

                        intDebug = 610

                        ' The {checkout.order.id} placeholder is left literal for Klarna to
                        ' substitute. The confirmation URL brings the buyer back with
                        ' step=finished and klarna_order_id, which ConfirmationControl reads.
                        Dim ClientUris = New KcoAPI.Models.MerchantUrls() With
                        {
                            .Terms = New Uri(String.Concat(Functions3DG.URL.GetFullHost(True, True), "/terms.system.htm")),
                            .Checkout = New Uri(shoppingCartUri),
                            .Confirmation = New Uri(String.Concat(shoppingCartUri, "?step=finished&klarna_order_id={checkout.order.id}")),
                            .Push = New Uri(String.Concat(Functions3DG.URL.GetFullHost(True, True), "/klarna-co-push.system.htm?klarna_order_id={checkout.order.id}"))
                        }

                        ClientUris.ShippingOptionUpdate = New Uri(Functions3DG.URL.GetFullHost(True, True).Replace("http://", "https://") & "/klarna-co-sou.system.htm?klarna_order_id={checkout.order.id}")

                        intDebug = 620
                        Dim totalAmount As Long = 0
                        Dim totalTaxAmount As Long = 0

                        ' Sums line totals, already in minor units, as Long. The CInt calls below
                        ' throw OverflowException if a sum exceeds the Integer range.
                        For Each klrItem In klrOrderItems
                            intDebug = 630
                            totalAmount += klrItem.TotalAmount
                            totalTaxAmount += klrItem.TotalTaxAmount
                        Next

                        intDebug = 640
                        ' Language 1 maps to locale sv-se, and any other language maps to en-se.
                        Dim klrOrderData = New KcoAPI.Models.CheckoutOrderData() With
                        {
                            .PurchaseCountry = "se",
                            .PurchaseCurrency = "sek",
                            .Locale = If(BaseCheckout.tOrder.LanguageId = 1, "sv-se", "en-se"),
                            .OrderAmount = CInt(totalAmount),
                            .OrderTaxAmount = CInt(totalTaxAmount),
                            .OrderLines = klrOrderItems,
                            .MerchantUrls = ClientUris,
                            .MerchantReference1 = BaseCheckout.tOrder.OrderNo
                        }

                        intDebug = 650
                        Dim lstCountries As List(Of Country) = BaseCheckout.CountriesList

                        ' Shipping countries are sent only when the site offers more than one
                        ' country; otherwise the property stays Nothing.
                        If lstCountries.Count > 1 Then
                            intDebug = 660
                            Dim kountries As String() = lstCountries.Select(Function(c) c.CountryCode).ToArray
                            intDebug = 670
                            klrOrderData.ShippingCountries = kountries.ToList
                        End If

                        intDebug = 680
                        ' Shipping options are sent only when there is a real choice.
                        If objShipmentOptions.Count > 1 Then
                            klrOrderData.ShippingOptions = objShipmentOptions
                        End If

                        '<Diplay billing address in ShippingAddress>

                        intDebug = 690
                        ' An empty company or second street line is sent as Nothing. Phone prefers
                        ' the mobile number, then the phone number, then Nothing.
                        klrOrderData.BillingAddress = New KcoAPI.Models.Address() With
                        {
                            .GivenName = BaseCheckout.tOrder.FirstName,
                            .FamilyName = BaseCheckout.tOrder.LastName,
                            .OrganizationName = If(BaseCheckout.tOrder.Company.Length > 0, BaseCheckout.tOrder.Company, Nothing),
                            .StreetAddress = BaseCheckout.tOrder.PostAdress1,
                            .StreetAddress2 = If(BaseCheckout.tOrder.PostAdress2.Length > 0, BaseCheckout.tOrder.PostAdress2, Nothing),
                            .PostalCode = BaseCheckout.tOrder.PostZip,
                            .City = BaseCheckout.tOrder.PostCity,
                            .Country = BaseCheckout.tOrder.CountryCode,
                            .Phone = If(BaseCheckout.tOrder.MobileNo.Length > 0, BaseCheckout.tOrder.MobileNo, If(BaseCheckout.tOrder.PhoneNo.Length > 0, BaseCheckout.tOrder.PhoneNo, Nothing)),
                            .Email = BaseCheckout.tOrder.Mail
                        }
                        '</Diplay billing address in ShippingAddress>

                        intDebug = 700
                        ' Credentials come from the stored Klarna settings, and UseBetaTestServer
                        ' picks the EU test base URL over the live one.
                        Dim connector = Payment.KcoAPI.Transport.ConnectorFactory.Create(objCheckout.tKlarnaCheckout.Eid, objCheckout.tKlarnaCheckout.SharedSecret, If(objCheckout.tKlarnaCheckout.UseBetaTestServer, Payment.KcoAPI.Client.EuTestBaseUrl, Payment.KcoAPI.Client.EuBaseUrl))
                        intDebug = 710
                        Dim client = New Payment.KcoAPI.Client(connector)
                        Dim klrOrder As Payment.KcoAPI.Checkout.ICheckoutOrder = Nothing
                        intDebug = 720
                        ' A stored Klarna id means an order was created on an earlier render. It
                        ' is fetched, its amounts, lines, reference, countries, options and
                        ' addresses are overwritten, it is updated and then refetched for a
                        ' current snippet. Any exception discards it so a new order is created
                        ' below.
                        If BaseCheckout.tOrder.TransactCardtype.Length > 0 Then
                            Try
                                klrOrder = client.NewCheckoutOrder(BaseCheckout.tOrder.TransactCardtype)
                                Dim existingOrder As Payment.KcoAPI.Models.CheckoutOrderData = klrOrder.Fetch
                                existingOrder.Locale = If(BaseCheckout.tOrder.LanguageId = 1, "sv-se", "en-se")
                                existingOrder.OrderAmount = CInt(totalAmount)
                                existingOrder.OrderTaxAmount = CInt(totalTaxAmount)
                                existingOrder.OrderLines = klrOrderItems
                                existingOrder.MerchantReference1 = BaseCheckout.tOrder.OrderNo
                                ' Countries and options are copied only when set, so an existing
                                ' order otherwise keeps its previous values.
                                If Not klrOrderData.ShippingCountries Is Nothing AndAlso klrOrderData.ShippingCountries.Count > 0 Then
                                    existingOrder.ShippingCountries = klrOrderData.ShippingCountries
                                End If
                                If objShipmentOptions.Count > 1 Then
                                    existingOrder.ShippingOptions = objShipmentOptions
                                End If
                                existingOrder.BillingAddress = klrOrderData.BillingAddress
                                ' In this update path the shipping address is set to the billing
                                ' address.
                                existingOrder.ShippingAddress = klrOrderData.BillingAddress
                                klrOrder.Update(existingOrder)
                                klrOrderData = klrOrder.Fetch()
                            Catch ex As Exception
                                klrOrder = Nothing
                            End Try
                        End If

                        intDebug = 800
                        ' A new order is created and fetched to get its id and snippet. The id is
                        ' stored in TransactCardtype and saved, so the next render updates this
                        ' order instead of creating another.
                        If klrOrder Is Nothing Then

                            intDebug = 810
                            klrOrder = client.NewCheckoutOrder
                            intDebug = 820
                            klrOrder.Create(klrOrderData)

                            intDebug = 830
                            klrOrderData = klrOrder.Fetch()
                            intDebug = 840
                            BaseCheckout.tOrder.TransactCardtype = Convert.ToString(klrOrderData.OrderId)
                            intDebug = 850
                            BaseCheckout.tOrder.TempSave()

                        End If

                        intDebug = 900
                        ' Klarna's snippet is inserted as raw HTML in the second column.
                        objMainControl.Controls.Add(New Literal With {.Text = String.Format("<div class=""checkout-p2"">{0}</div>", klrOrderData.HtmlSnippet)})

                        'close klarna col2
                        objMainControl.Controls.Add(New Literal With {.Text = String.Format("</div>")})

                        objCheckout = Nothing
                        objTexts = Nothing

                        Return objMainControl
                    Catch ex As Exception
                        ' Wraps any failure with the last step number and keeps the original
                        ' exception as the inner exception.
                        Throw New Exception(String.Format("Unable to create checkoutcontrol (Handlers.Webshop.CheckOutHandler.KlarnaCheckout.CheckoutControl) [{0}] {1}", intDebug, ex.Message), ex)
                    End Try

                End Get
            End Property

            ''' <summary>
            ''' Shown when Klarna returns the buyer to the confirmation URL. It repeats the same
            ''' settings and currency checks as CheckoutControl.
            ''' </summary>
            Public ReadOnly Property ConfirmationControl As Control
                Get
                    Dim intDebug As Integer = 0

                    Try
                        intDebug = 10
                        ' Only the jQuery flag is set here, not checkoutKlarnaCo.
                        _GlobalData.jQuery = True

                        If BaseCheckout.tOrder.Payment <> 17 Then
                            BaseCheckout.tOrder.Payment = 17
                            BaseCheckout.tOrder.TempSave()
                        End If

                        intDebug = 20
                        Dim objCheckout As New QuasaDex.Handlers.Webshop.Payment.KlarnaCheckout With {.LanguageId = BaseCheckout.LanguageId}

                        If Not objCheckout.IsInUse Then
                            Return New Literal With {.Text = "<p class=""obs"">Inställningar saknas för Klarna Checkout. Kontakta supporten för hjälp.</p>"}
                        End If

                        If Not BaseCheckout.tSettings.Currency_Standard.Equals("SEK") Then
                            Return New Literal With {.Text = "<p class=""obs"">Standardvaluta måste vara SEK. Kontakta supporten för hjälp.</p>"}
                        End If

                        intDebug = 30
                        Dim objMainControl As New Control

                        Dim objTexts As New TextsStandard
                        objTexts.LanguageId = BaseCheckout.LanguageId

                        ' Takes klarna_order_id, falling back to klarna-order-id, and uses an
                        ' empty string when neither is present.
                        Dim klarnaId As String = If(HttpContext.Current.Request.QueryString("klarna_order_id") IsNot Nothing OrElse HttpContext.Current.Request.QueryString("klarna-order-id") IsNot Nothing, If(HttpContext.Current.Request.QueryString("klarna_order_id") IsNot Nothing, HttpContext.Current.Request.QueryString("klarna_order_id"), HttpContext.Current.Request.QueryString("klarna-order-id")), "")

                        intDebug = 700

                        Dim connector = QuasaDex.Handlers.Webshop.Payment.KcoAPI.Transport.ConnectorFactory.Create(objCheckout.tKlarnaCheckout.Eid, objCheckout.tKlarnaCheckout.SharedSecret, If(objCheckout.tKlarnaCheckout.UseBetaTestServer, Payment.KcoAPI.Client.EuTestBaseUrl, Payment.KcoAPI.Client.EuBaseUrl))
                        intDebug = 710
                        Dim client = New Payment.KcoAPI.Client(connector)

                        intDebug = 720
                        ' Binds the client to the existing Klarna order by id. Fetch then returns
                        ' its current data, including the confirmation snippet.
                        Dim objKlarnaCheckout As KcoAPI.Checkout.ICheckoutOrder = client.NewCheckoutOrder(klarnaId)
                        intDebug = 730
                        Dim objOrder As KcoAPI.Models.CheckoutOrderData = objKlarnaCheckout.Fetch

                        ''--------------------------------------- Klarna push -----------------------------------------------
                        intDebug = 800
                        ' Makes a synchronous GET to the site's own push endpoint with the escaped
                        ' id and localcall=true, and closes the response without reading it.
                        ' GetResponse throws WebException on an error status, so the confirmation
                        ' then fails at step 800. The call repeats on every display of this page.
                        CType(System.Net.WebRequest.Create(String.Format("{0}/klarna-co-push.system.htm?klarna_order_id={1}&localcall=true", Functions3DG.URL.GetFullHost(True, True), Uri.EscapeDataString(klarnaId))).GetResponse(), System.Net.HttpWebResponse).Close()


                        intDebug = 810
                        ' The confirmation snippet from the fetched order is inserted as raw HTML.
                        objMainControl.Controls.Add(New Literal With {.Text = String.Format("<div class=""confirmation-kco"">{0}</div>", objOrder.HtmlSnippet)})

                        objCheckout = Nothing

                        Return objMainControl
                    Catch ex As Exception
                        ' Wraps any failure with the last step number and keeps the original
                        ' exception as the inner exception.
                        Throw New Exception(String.Format("Unable to create confirmationcontrol (Handlers.Webshop.CheckOutHandler.KlarnaCheckout.ConfirmationControl) [{0}] {1}", intDebug, ex.Message), ex)
                    End Try
                End Get
            End Property

        End Class

#End Region

    End Class

End Namespace
