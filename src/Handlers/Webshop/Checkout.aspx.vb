' Answers the checkout page's background requests for a Payson Checkout 2 flow, and each of the
' five methods ends by writing a small uncached XML document to the response. Each method builds
' its own CheckOutHandler and reads or changes the current order through its tOrder, persisting
' changes with TempSave. getPrice recomputes freight, payment, campaign and bonus amounts from the
' cart and returns display-ready totals. setCampain and setBonus check a code from the "c" query
' string, and AddressChanged copies posted address fields into the order. paysonCO2 either creates
' a new Payson checkout or brings an existing one in line with the order. Every failure is
' rethrown with the method name and the last progress value reached.
Imports System.Web
Imports System.Xml
Imports QuasaDex.DataTypes
Imports QuasaDex.DataTypes.Webshop
Imports QuasaDex.Handlers.Webshop.Payment
Imports Functions3DG

Namespace Handlers.Webshop
Partial Public Class CheckOutHandler
    Inherits System.Web.UI.Page
    Partial Protected Friend Class PaysonCheckout2
        Partial Protected Friend Class Feeds
            ''' <summary>
            ''' Rebuilds the price summary from the live cart instead of trusting stored amounts.
            ''' saveOrder records whether freight cost, payment cost, campaign or bonus values in
            ''' the order no longer match what the cart allows, so TempSave runs only when something
            ''' changed, and only after the XML has been written.
            ''' </summary>
            Protected Friend Sub getPrice(ByRef context As HttpContext)
                ' Progress marker that is raised as the method advances; its last value goes into
                ' the rethrown exception message to show roughly where the failure happened.
                Dim stp As Integer = 0
                Try
                    stp = 10
                    Dim cCO As New CheckOutHandler
                    Dim saveOrder As Boolean = False
                    stp = 100
                    Dim cartValue As Double = 0
                    Dim cartWeight As Long = 0
                    Dim cartReduceFreight As Integer = 0
                    Dim cartReduceFreightCount As Double = 0
                    Dim cartContainsVirtual As Boolean = False
                    Dim cartReducePayment As Long = 0
                    Dim cartReducePaymentCount As Integer = 0
                    Dim cartValueExclVat As Double = 0
                    Dim cartValueVat As Double = 0
                    Dim cLC As New List(Of ShoppingCartHandler.cartdata)
                    Dim CO As New ShoppingCartHandler With {.LanguageId = cCO.tOrder.LanguageId, .GlobalData = Nothing, .IsMobile = Nothing, .CountryId = cCO.tOrder.Country}
                    ' CartValues supplies the cart totals through these arguments: gross value,
                    ' net value and VAT, weight, the freight and payment reduction figures, the
                    ' virtual-goods flag and the cart rows in cLC, which the campaign discount
                    ' reuses later.
                    CO.CartValues(cartValue, cartValueExclVat, cartValueVat, cartWeight, cartReduceFreight, cartReduceFreightCount, cartReducePayment, cartReducePaymentCount, cartContainsVirtual, cLC)
                    ' The delivery options on offer depend on country, cart value, weight, the
                    ' reduction figures and whether the cart holds virtual goods, so they are
                    ' computed afresh on each request.
                    Dim FrL As List(Of CheckOutHandler.DeliveryTypesHandler) = (New CheckOutHandler.DeliveryTypesHandler(cCO.tOrder.LanguageId, False))(cCO.tOrder.Country, Nothing, cartValue, cartWeight, cartReduceFreight, cartReduceFreightCount, cartReducePayment, cartReducePaymentCount, cartContainsVirtual)
                    ' If the order's chosen delivery is no longer offered, rFr is Nothing and
                    ' freight becomes 0; a stored FreightCost of, say, 49 is then reset to 0 and
                    ' the order is marked for saving.
                    Dim rFr As CheckOutHandler.DeliveryTypesHandler = If(FrL.Exists(Function(n As CheckOutHandler.DeliveryTypesHandler) n.DeliveryId = cCO.tOrder.Delivery), FrL.Find(Function(n As CheckOutHandler.DeliveryTypesHandler) n.DeliveryId = cCO.tOrder.Delivery), Nothing)
                    Dim step_Freight As Double = If(rFr IsNot Nothing, rFr.Price, 0.0)
                    If cCO.tOrder.FreightCost <> step_Freight Then
                        cCO.tOrder.FreightCost = step_Freight
                        saveOrder = True

                    End If
                    ' Smallest non-negative UntilFree among the options, e.g. values -1, 120 and
                    ' 45 give 45. With no such option, Nothing turns into 0.0 for a Double, and a
                    ' result of 0 also leaves the UntilFreeFreight text empty.
                    Dim UntilFreeDeliv As Double = If(FrL.Exists(Function(n As CheckOutHandler.DeliveryTypesHandler) n.UntilFree >= 0.0), CDbl((From tDC As CheckOutHandler.DeliveryTypesHandler In FrL Where tDC.UntilFree >= 0 Select tDC.UntilFree).Min), Nothing)

                    ' Payment options take the resolved freight price as input, so freight has to
                    ' be settled before this lookup.
                    Dim PyL As List(Of CheckOutHandler.PaymentTypesHandler) = (New CheckOutHandler.PaymentTypesHandler(cCO.tOrder.LanguageId, False))(cCO.tOrder.Country, Nothing, cartValue, step_Freight, True)
                    Dim rPy As CheckOutHandler.PaymentTypesHandler = If(PyL.Exists(Function(n As CheckOutHandler.PaymentTypesHandler) n.PaymentId = cCO.tOrder.Payment), PyL.Find(Function(n As CheckOutHandler.PaymentTypesHandler) n.PaymentId = cCO.tOrder.Payment), Nothing)
                    Dim step_Payment As Double = If(rPy IsNot Nothing, rPy.Price, 0.0)
                    If cCO.tOrder.PaymentCost <> step_Payment Then
                        cCO.tOrder.PaymentCost = step_Payment
                        saveOrder = True

                    End If


                    ' Collects the campaign and bonus discounts together as one amount; it is
                    ' split into net and VAT parts further down.
                    Dim step_Discount As Double = 0
                    If cCO.tSettings.CampaignCode Then
                        stp = 310
                        If cCO.tOrder.Campain > 0 Then
                            stp = 320
                            Dim R As New QuasaDex.DataTypes.Webshop.Campain
                            stp = 330
                            ' A campaign counts only while its id matches, today falls between
                            ' DateStart and DateEnd, and the cart value reaches MinSum; if any
                            ' check fails, the order's campaign is cleared.
                            If R.CampainList.Exists(Function(n As QuasaDex.DataTypes.Webshop.Campain) n.CampainId = cCO.tOrder.Campain And n.DateStart <= Date.Now And n.DateEnd >= Date.Now And n.MinSum <= cartValue) Then
                                stp = 340
                                R = R.CampainList.Find(Function(n As QuasaDex.DataTypes.Webshop.Campain) n.CampainId = cCO.tOrder.Campain)

                                stp = 350
                                ' The amount comes from CampainDiscount working on the cart value
                                ' and rows, not from fields of the campaign record R.
                                step_Discount += cCO.CampainDiscount(cartValue, cLC)
                                stp = 360
                                Dim CampainCode As String = R.Code

                            Else
                                stp = 370
                                cCO.tOrder.Campain = 0
                                saveOrder = True
                            End If
                        End If
                        stp = 380
                    End If
                    If cCO.tSettings.MemberBonus Then
                        Dim bLC As New LoginHandler
                        ' Bonus is handled only when the webshop-member login check passes;
                        ' otherwise the stored bonus choice is neither checked nor reset, and no
                        ' bonus discount is added.
                        If bLC(QuasaDex.DataTypes.SiteFunctions.PasswordProtection.tFromFunction.WebshopMember, 0) Then
                            stp = 410


                            stp = 420
                            ' Bonus levels are listed for the current cart value, so a level
                            ' picked earlier can drop out when the cart shrinks.
                            Dim RL As List(Of CheckOutHandler.BonusHandler) = New CheckOutHandler.BonusHandler With {.LanguageId = cCO.tOrder.LanguageId}(cartValue)
                            stp = 430
                            Dim bonusDisc As Double = 0
                            ' If the chosen bonus level is not offered at this cart value, the
                            ' bonus choice and its stored discount are reset and no bonus discount
                            ' is added.
                            If RL.Exists(Function(n As CheckOutHandler.BonusHandler) n.BonusId = cCO.tOrder.BonusPointsUse) Then
                                bonusDisc = RL.Find(Function(n As CheckOutHandler.BonusHandler) n.BonusId = cCO.tOrder.BonusPointsUse).Discount
                                If cCO.tOrder.Discount <> bonusDisc Then
                                    cCO.tOrder.Discount = bonusDisc
                                    saveOrder = True
                                End If
                            Else
                                cCO.tOrder.BonusPointsUse = 0
                                cCO.tOrder.Discount = 0
                                saveOrder = True
                            End If
                            step_Discount += bonusDisc
                            stp = 440
                        End If
                    End If

                    stp = 500
                    Dim cP As New ProductHandler With {.LanguageId = cCO.tOrder.LanguageId, .GlobalData = Nothing, .IsMobile = Nothing}

                    Dim step_cartValue As Double = cartValue
                    Dim step_Total As Double = 0
                    Dim step_Vat As Double = 0
                    Dim step_DiscountNoVat As Double = 0
                    Dim step_DiscountVatOnly As Double = 0

                    ' Net total and VAT total each start as the sum of the cart, freight and
                    ' payment parts; the discount is taken off both afterwards.
                    step_Total = cartValueExclVat + If(rFr IsNot Nothing, rFr.PriceNoVat, 0.0) + If(rPy IsNot Nothing, rPy.PriceNoVat, 0.0)
                    step_Vat = cartValueVat + If(rFr IsNot Nothing, rFr.PriceVatOnly, 0.0) + If(rPy IsNot Nothing, rPy.PriceVatOnly, 0.0)
                    If step_Discount > 0 Then
                        ' A cart value above its net value means prices include VAT. With net 800
                        ' and VAT 200 the rate is 0.25, so a 100 discount splits into
                        ' 100*0.25/1.25 = 20 VAT and 80 net.
                        If step_cartValue > cartValueExclVat Then
                            'Prices incl VAT
                            step_DiscountVatOnly = step_Discount * (cartValueVat / cartValueExclVat / (1 + (cartValueVat / cartValueExclVat)))
                            step_DiscountNoVat = step_Discount - step_DiscountVatOnly
                        Else
                            'Prices excl VAT
                            step_DiscountNoVat = step_Discount
                            ' Here the discount is a net amount and VAT is added on top: with the
                            ' same 0.25 rate, a 100 discount carries 100*1.25-100 = 25 VAT. A cart
                            ' with no VAT gives 0 here.
                            step_DiscountVatOnly = (step_DiscountNoVat * (1 + (cartValueVat / cartValueExclVat))) - step_DiscountNoVat
                        End If
                        step_Total -= step_DiscountNoVat
                        step_Vat -= step_DiscountVatOnly
                    End If

                    stp = 600
                    Dim T As New DataTypes.TextsStandard With {.LanguageId = cCO.tOrder.LanguageId}
                    ' The no-cache headers and SetNoStore keep a cached price reply from being
                    ' shown after the cart or order changes.
                    context.Response.Clear()
                    context.Response.AddHeader("Cache-Control", "no-cache")
                    context.Response.Expires = 0
                    context.Response.Cache.SetNoStore()
                    context.Response.AddHeader("Pragma", "no-cache")
                    context.Response.ContentType = "application/xml"
                    Dim Writer As XmlTextWriter = New XmlTextWriter(context.Response.OutputStream, System.Text.Encoding.UTF8)
                    Writer.WriteStartDocument()
                    Writer.WriteStartElement("price")
                    ' Freight name and amount stay empty when freight is 0; the name also needs a
                    ' matched delivery option.
                    Writer.WriteElementString("FreightName", If(step_Freight > 0 AndAlso rFr IsNot Nothing, rFr.Name, ""))
                    Writer.WriteElementString("FreightAmount", If(step_Freight > 0, cP.PriceDisplay(If(rFr IsNot Nothing, rFr.PriceNoVat, 0.0), If(rFr IsNot Nothing, rFr.PriceVatOnly, 0.0), True, "PriceInclVAT", "PriceExclVAT"), ""))
                    ' Payment uses a fixed standard text as its label rather than the payment
                    ' option's own name, and it stays empty when payment cost is 0.
                    Writer.WriteElementString("PaymentName", If(step_Payment > 0, T.Text(365, 0), ""))
                    Writer.WriteElementString("PaymentAmount", If(step_Payment > 0, cP.PriceDisplay(If(rPy IsNot Nothing, rPy.PriceNoVat, 0.0), If(rPy IsNot Nothing, rPy.PriceVatOnly, 0.0), True, "PriceInclVAT", "PriceExclVAT"), ""))
                    Writer.WriteElementString("DiscountName", If(step_Discount > 0, T.Text(137, 0), ""))
                    ' When the discount has no net part or no VAT part, the whole discount is
                    ' formatted as a single currency amount; otherwise PriceDisplay receives both
                    ' parts.
                    Writer.WriteElementString("DiscountAmount", If(step_Discount > 0, If(step_DiscountNoVat = 0 Or step_DiscountVatOnly = 0, cP.CurrencyCalculate(step_Discount, "", -1), cP.PriceDisplay(step_DiscountNoVat, step_DiscountVatOnly, True, "PriceInclVAT", "PriceExclVAT")), ""))
                    Writer.WriteElementString("PriceTotalName", T.Text(16, 0))
                    Writer.WriteElementString("PriceTotalAmount", cP.PriceDisplay(step_Total, step_Vat, True, "PriceInclVAT", "PriceExclVAT"))
                    ' The standard text holds a %%AMOUNT%% placeholder, which is replaced by the
                    ' currency-formatted amount still needed for free delivery.
                    Writer.WriteElementString("UntilFreeFreight", If(UntilFreeDeliv > 0.0, T.Text(0, 317).Replace("%%AMOUNT%%", cP.CurrencyCalculate(UntilFreeDeliv, "", -1)), ""))
                    ' These two values are written as raw numbers turned into text, with no
                    ' currency formatting, unlike the elements above.
                    Writer.WriteElementString("PriceCartExclVat", cartValueExclVat)
                    Writer.WriteElementString("PriceCartVatSum", cartValueVat)
                    Writer.WriteEndElement()
                    Writer.WriteEndDocument()
                    Writer.Close()
                    ' Saving comes after the response is complete, so an exception while writing
                    ' the XML also skips the save.
                    If saveOrder Then
                        cCO.tOrder.TempSave()
                    End If
                    cCO = Nothing
                    FrL = Nothing
                    PyL = Nothing
                    cP = Nothing
                    T = Nothing
                Catch ex As Exception
                    ' Wraps the original exception, keeping it as the inner exception, and adds
                    ' the method path and progress marker to the message.
                    Throw New Exception("Unable to load data (Handlers.Webshop.CheckOutHandler.PaysonCheckout2.Feeds.getPrice) [" & stp & "] " & ex.Message, ex)
                End Try
            End Sub    'Get price
            ''' <summary>
            ''' Applies the campaign code given in query parameter "c". The code is checked only
            ''' when it is non-empty and the shop allows campaign codes. When it is missing,
            ''' disabled or rejected, any campaign already on the order is cleared. The reply is
            ''' "ok" only when the code survived every check.
            ''' </summary>
            Protected Friend Sub setCampain(ByRef context As HttpContext)
                Dim stp As Integer = 0
                Try
                    stp = 10
                    Dim cCO As New CheckOutHandler

                    Dim _campainCode As String = ""
                    stp = 20
                    ' An absent or empty parameter leaves _campainCode empty, which later clears
                    ' any existing campaign.
                    If context.Request.QueryString("c") IsNot Nothing AndAlso context.Request.QueryString("c").ToString.Length > 0 Then
                        stp = 30
                        _campainCode = context.Request.QueryString("c")
                    End If
                    stp = 100
                    If _campainCode.Length > 0 AndAlso cCO.tSettings.CampaignCode Then

                        stp = 200
                        Dim cartValue As Double = 0
                        Dim cartWeight As Long = 0
                        Dim cartReduceFreight As Integer = 0
                        Dim cartReduceFreightCount As Double = 0
                        Dim cartContainsVirtual As Boolean = False
                        Dim cartReducePayment As Long = 0
                        Dim cartReducePaymentCount As Integer = 0
                        Dim cartValueExclVat As Double = 0
                        Dim cartValueVat As Double = 0
                        Dim cLC As New List(Of ShoppingCartHandler.cartdata)
                        Dim CO As New ShoppingCartHandler With {.LanguageId = cCO.tOrder.LanguageId, .GlobalData = Nothing, .IsMobile = Nothing, .CountryId = cCO.tOrder.Country}
                        ' The cart is loaded only on this branch, because SetValueCampainCode is
                        ' given the current cart value together with the code.
                        CO.CartValues(cartValue, cartValueExclVat, cartValueVat, cartWeight, cartReduceFreight, cartReduceFreightCount, cartReducePayment, cartReducePaymentCount, cartContainsVirtual, cLC)
                        If Not cCO.SetValueCampainCode(_campainCode, cartValue) Then
                            _campainCode = ""
                        End If
                    Else
                        _campainCode = ""
                    End If
                    ' Clearing and saving happen only when the order actually holds a campaign, so
                    ' a request with no code and no campaign saves nothing.
                    If _campainCode.Length = 0 AndAlso cCO.tOrder.Campain > 0 Then
                        cCO.tOrder.Campain = 0
                        cCO.tOrder.TempSave()
                    End If
                    context.Response.Clear()
                    context.Response.AddHeader("Cache-Control", "no-cache")
                    context.Response.Expires = 0
                    context.Response.Cache.SetNoStore()
                    context.Response.AddHeader("Pragma", "no-cache")
                    context.Response.ContentType = "application/xml"
                    Dim Writer As XmlTextWriter = New XmlTextWriter(context.Response.OutputStream, System.Text.Encoding.UTF8)
                    Writer.WriteStartDocument()
                    Writer.WriteStartElement("campain")
                    Writer.WriteElementString("result", If(_campainCode.Length > 0, "ok", "false"))
                    Writer.WriteEndElement()
                    Writer.WriteEndDocument()
                    Writer.Close()
                    cCO = Nothing
                Catch ex As Exception
                    Throw New Exception("Unable to load data (Handlers.Webshop.CheckOutHandler.PaysonCheckout2.Feeds.setCampain) [" & stp & "] " & ex.Message, ex)
                End Try
            End Sub
            ''' <summary>
            ''' Same flow as setCampain for a bonus level id in query parameter "c", gated by the
            ''' MemberBonus setting. A rejected or missing id clears BonusPointsUse; the stored
            ''' Discount is left here and is brought back in line by getPrice.
            ''' </summary>
            Protected Friend Sub setBonus(ByRef context As HttpContext)
                Dim stp As Integer = 0
                Try
                    stp = 10
                    Dim cCO As New CheckOutHandler

                    Dim _bonusCode As String = ""
                    stp = 20
                    If context.Request.QueryString("c") IsNot Nothing AndAlso context.Request.QueryString("c").ToString.Length > 0 Then
                        stp = 30
                        _bonusCode = context.Request.QueryString("c")
                    End If
                    stp = 100
                    If _bonusCode.Length > 0 AndAlso cCO.tSettings.MemberBonus Then
                        stp = 200
                        ' CInt throws on a non-numeric value; the exception is caught below and
                        ' rethrown with progress 200.
                        If Not cCO.SetValueBonusId(CInt(_bonusCode)) Then
                            _bonusCode = ""
                        End If
                    Else
                        _bonusCode = ""
                    End If

                    ' The order is saved only when an existing bonus choice has to be removed.
                    If _bonusCode.Length = 0 AndAlso cCO.tOrder.BonusPointsUse > 0 Then
                        cCO.tOrder.BonusPointsUse = 0
                        cCO.tOrder.TempSave()
                    End If
                    context.Response.Clear()
                    context.Response.AddHeader("Cache-Control", "no-cache")
                    context.Response.Expires = 0
                    context.Response.Cache.SetNoStore()
                    context.Response.AddHeader("Pragma", "no-cache")
                    context.Response.ContentType = "application/xml"
                    Dim Writer As XmlTextWriter = New XmlTextWriter(context.Response.OutputStream, System.Text.Encoding.UTF8)
                    Writer.WriteStartDocument()
                    Writer.WriteStartElement("bonus")
                    Writer.WriteElementString("result", If(_bonusCode.Length > 0, "ok", "false"))
                    Writer.WriteEndElement()
                    Writer.WriteEndDocument()
                    Writer.Close()
                    cCO = Nothing
                Catch ex As Exception
                    Throw New Exception("Unable to load data (Handlers.Webshop.CheckOutHandler.PaysonCheckout2.Feeds.setBonus) [" & stp & "] " & ex.Message, ex)
                End Try
            End Sub
            ''' <summary>
            ''' Makes sure a Payson checkout exists that matches the current order, and returns its
            ''' HTML snippet. The checkout id is kept in tOrder.TransactCardtype between requests. A
            ''' stored id leads to an update, unless the checkout's status makes the code start
            ''' over. The XML attribute "p" tells the caller which path ran.
            ''' </summary>
            Protected Friend Sub paysonCO2(ByRef context As HttpContext)
                Dim stp As Integer = 0
                Try
                    stp = 10
                    Dim CO As New CheckOutHandler

                    Dim action As String = ""
                    Dim paysonCo2Checkout As PaysonIntegrationCO2.Models.Checkout = Nothing

                    stp = 20
                    Dim payson As New QuasaDex.Handlers.Webshop.Payment.PaysonCheckout2 With {.LanguageId = CO.tOrder.LanguageId}
                    stp = 30
                    Dim Api = New PaysonIntegrationCO2.ApiCaller(payson.tPaysonCheckout2.AgentId, payson.tPaysonCheckout2.ApiKey, payson.tPaysonCheckout2.Test)
                    stp = 40
                    ' An empty TransactCardtype means no checkout has been created for this order
                    ' yet, so a new one is made.
                    If CO.tOrder.TransactCardtype.Length > 0 Then
                        ' The stored text must parse as a Guid; if it does not, the exception
                        ' surfaces with progress 40.
                        paysonCo2Checkout = Api.GetCheckout(New Guid(CO.tOrder.TransactCardtype))
                        ' For status values 8 and 10 the stored id is dropped and saved, and a new
                        ' checkout is created in place of updating this one.
                        If paysonCo2Checkout.Status = CType(8, PaysonIntegrationCO2.Models.Enums.CheckoutStatus) OrElse paysonCo2Checkout.Status = CType(10, PaysonIntegrationCO2.Models.Enums.CheckoutStatus) Then
                            CO.tOrder.TransactCardtype = ""
                            CO.tOrder.TempSave()
                            action = "load"
                        Else
                            action = "update"
                        End If

                    Else
                        action = "load"
                    End If

                    stp = 90
                    ' PrepareOrder runs for both actions, before any items are built from the
                    ' order.
                    CO.PrepareOrder()
                    stp = 100
                    If action = "load" Then
                        stp = 200
                        ' Absolute checkout URL; the confirmation URL adds step=finished and the
                        ' order GUID, so the return leads to this order.
                        Dim CURL = Functions3DG.URL.GetFullHost(True, True) & New ShoppingCartHandler With {.LanguageId = CO.tOrder.LanguageId, .IsMobile = Nothing}.URL_Checkout
                        stp = 230
                        Dim merchantSettings = New PaysonIntegrationCO2.Models.Merchant With {
                .CheckoutUri = New Uri(CURL),
                .ConfirmationUri = New Uri(CURL & "?step=finished&og=" & CO.tOrder.OrderGuid),
                .NotificationUri = New Uri(Functions3DG.URL.GetFullHost(True, True) & "/pco2-notify.system.htm"),
                .TermsUri = New Uri(Functions3DG.URL.GetFullHost(True, True) & "/terms.system.htm?l=" & CO.tOrder.LanguageId),
                .Reference = CO.tOrder.OrderNo,
                .PartnerId = "zenvelio"
            }
                        stp = 240
                        Dim customer = New PaysonIntegrationCO2.Models.Customer With {
                .Email = CO.tOrder.Mail,
                .FirstName = CO.tOrder.FirstName,
                .LastName = CO.tOrder.LastName,
                .IdentityNumber = CO.tOrder.OrgNo,
                .Street = CO.tOrder.PostAdress1 & If(CO.tOrder.PostAdress1.Length > 0 AndAlso CO.tOrder.PostAdress2.Length > 0, ", ", "") & CO.tOrder.PostAdress2,
                .PostalCode = CO.tOrder.PostZip,
                .City = CO.tOrder.PostCity,
                .CountryCode = CO.tOrder.CountryCode,
                .Phone = CO.tOrder.PhoneNo
            }
                        stp = 250
                        Dim gui = payson.GUI
                        ' Language ids above 1 switch the Payson GUI locale to English; language 1
                        ' keeps the locale that payson.GUI already has.
                        If CDbl(CO.tOrder.LanguageId) > 1 Then
                            gui.Locale = "en"
                        End If
                        If CO.tSettings.PhoneMandatory Then
                            gui.PhoneOptional = False
                        End If
                        stp = 260
                        Dim items As List(Of PaysonIntegrationCO2.Models.Item) = New CheckOutHandler.PaysonCheckout2(CO).OrderToItems()
                        stp = 300
                        stp = 310
                        ' NewCheckout returns only an id, so GetCheckout fetches the full checkout
                        ' with its snippet. The id is then stored, which makes the next call take
                        ' the update path.
                        Dim PyCO2CS As String = Api.NewCheckout(New PaysonIntegrationCO2.Models.Checkout With {
                            .Merchant = merchantSettings,
                            .Customer = customer,
                            .Order = New PaysonIntegrationCO2.Models.Order With {
                                .Currency = CType(1, PaysonIntegrationCO2.Models.Enums.Currency),
                                .Items = items
                            },
                            .Gui = gui
                        })
                        stp = 320
                        paysonCo2Checkout = Api.GetCheckout(PyCO2CS)
                        stp = 330
                        CO.tOrder.TransactCardtype = paysonCo2Checkout.Id.ToString
                        CO.tOrder.TempSave()
                    Else
                        If action = "update" Then

                            stp = 400
                            ' cItms is the checkout's own Order.Items list, so the edits below
                            ' change the checkout object that SaveCheckout then sends.
                            Dim cItms As List(Of PaysonIntegrationCO2.Models.Item) = paysonCo2Checkout.Order.Items

                            stp = 430
                            Dim nItms As List(Of PaysonIntegrationCO2.Models.Item) = New CheckOutHandler.PaysonCheckout2(CO).OrderToItems()
                            stp = 440
                            Dim aItms As List(Of PaysonIntegrationCO2.Models.Item) = cItms.FindAll(Function(x) Not nItms.Exists(Function(y) y.Reference = x.Reference))
                            stp = 450
                            ' bItms holds order items whose Reference is not in the checkout yet.
                            Dim bItms As List(Of PaysonIntegrationCO2.Models.Item) = nItms.FindAll(Function(x) Not cItms.Exists(Function(y) y.Reference = x.Reference))
                            stp = 460
                            ' Checkout lines without a matching Reference in the order are
                            ' removed. With checkout refs A and B and order refs A and C, B is
                            ' removed and C is added.
                            cItms.RemoveAll(Function(x) Not nItms.Exists(Function(y) y.Reference = x.Reference))
                            stp = 470
                            cItms.AddRange(bItms)
                            stp = 480
                            ' After the removal and addition, every remaining Reference exists in
                            ' nItms, so Find returns an item. Name, quantity and unit price are
                            ' copied from the first order item with that Reference.
                            For Each c In cItms
                                Dim b = nItms.Find(Function(x) x.Reference = c.Reference)
                                c.Name = b.Name
                                c.Quantity = b.Quantity
                                c.UnitPrice = b.UnitPrice
                            Next
                            Api.SaveCheckout(paysonCo2Checkout)
                            Api = Nothing

                        End If

                    End If
                    context.Response.Clear()
                    context.Response.AddHeader("Cache-Control", "no-cache")
                    context.Response.Expires = 0
                    context.Response.Cache.SetNoStore()
                    context.Response.AddHeader("Pragma", "no-cache")
                    context.Response.ContentType = "application/xml"
                    Dim Writer As XmlTextWriter = New XmlTextWriter(context.Response.OutputStream, System.Text.Encoding.UTF8)
                    Writer.WriteStartDocument()
                    Writer.WriteStartElement("pco2")
                    ' The action becomes an attribute of the root element; the snippet element is
                    ' written only when a checkout object exists.
                    Writer.WriteAttributeString("p", action)
                    If paysonCo2Checkout IsNot Nothing Then
                        Writer.WriteElementString("snippet", paysonCo2Checkout.Snippet)
                    End If

                    Writer.WriteEndElement()
                    Writer.WriteEndDocument()
                    Writer.Close()
                    payson = Nothing
                    CO = Nothing
                    paysonCo2Checkout = Nothing
                    Api = Nothing

                Catch ex As Exception
                    Throw New Exception("Unable to load data (Handlers.Webshop.CheckOutHandler.PaysonCheckout2.Feeds.paysonCO2) [" & stp & "] " & ex.Message, ex)
                End Try
            End Sub
            ''' <summary>
            ''' Takes address fields posted by the payment form and writes them into the order. A
            ''' field missing from the post leaves the stored value alone. A changed country code
            ''' also changes the order's country and makes the reply "fault", together with the
            ''' posted code and the new country id.
            ''' </summary>
            Protected Friend Sub AddressChanged(ByRef context As HttpContext)
                Dim stp As Integer = 0
                Try
                    stp = 10
                    Dim Res As Boolean = True
                    Dim CO As New CheckOutHandler

                    stp = 20
                    If context.Request.Form("FirstName") IsNot Nothing Then
                        CO.tOrder.FirstName = context.Request.Form("FirstName")
                    End If
                    If context.Request.Form("LastName") IsNot Nothing Then
                        CO.tOrder.LastName = context.Request.Form("LastName")
                    End If
                    If context.Request.Form("Street") IsNot Nothing Then
                        CO.tOrder.PostAdress1 = context.Request.Form("Street")
                    End If
                    If context.Request.Form("PostalCode") IsNot Nothing Then
                        CO.tOrder.PostZip = context.Request.Form("PostalCode")
                    End If
                    If context.Request.Form("City") IsNot Nothing Then
                        CO.tOrder.PostCity = context.Request.Form("City")
                    End If

                    stp = 100
                    ' Both codes are uppercased before comparing, so "se" and "SE" count as the
                    ' same country and cause no change.
                    If context.Request.Form("CountryCode") IsNot Nothing AndAlso CO.tOrder.CountryCode.ToUpper <> context.Request.Form("CountryCode").ToString.ToUpper Then
                        stp = 110
                        Res = False
                        Dim oCountryCode = context.Request.Form("CountryCode").ToString.ToUpper
                        ' The lookup matches the uppercased code exactly against the country list.
                        ' If no country matches, Find returns Nothing and reading CountryId
                        ' throws, which surfaces with progress 110.
                        CO.tOrder.Country = New QuasaDex.DataTypes.Country().Countries.Find(Function(tDC As DataTypes.Country) tDC.CountryCode = oCountryCode).CountryId
                    End If
                    stp = 150
                    ' The order is saved on every call, even when nothing was posted.
                    CO.tOrder.TempSave()

                    stp = 200
                    context.Response.Clear()
                    context.Response.AddHeader("Cache-Control", "no-cache")
                    context.Response.Expires = 0
                    context.Response.Cache.SetNoStore()
                    context.Response.AddHeader("Pragma", "no-cache")
                    context.Response.ContentType = "application/xml"
                    Dim Writer As XmlTextWriter = New XmlTextWriter(context.Response.OutputStream, System.Text.Encoding.UTF8)
                    Writer.WriteStartDocument()
                    Writer.WriteStartElement("address-changed")
                    ' "fault" here marks a country change rather than an error; the country
                    ' element "c" carries the new country id.
                    Writer.WriteElementString("result", If(Res, "ok", "fault"))
                    If Res = False Then
                        Writer.WriteElementString("CountryCode", context.Request.Form("CountryCode").ToString)
                        Writer.WriteElementString("c", CO.tOrder.Country)
                    End If
                    Writer.WriteEndElement()
                    Writer.WriteEndDocument()
                    Writer.Close()
                    CO = Nothing
                Catch ex As Exception
                    Throw New Exception("Unable to load data (Handlers.Webshop.CheckOutHandler.PaysonCheckout2.Feeds.AddressChanged) [" & stp & "] " & ex.Message, ex)
                End Try

            End Sub
        End Class
    End Class
End Class

End Namespace
