' Assembles the webshop checkout view as one user control loaded from a fixed path, and fills it
' with child controls for the cart, delivery choice, payment choice, campaign code, bonus points,
' addresses and consent checkboxes. Every value reaches these controls through reflection by
' property name, so each loaded control must expose public properties with exactly the names used
' here. Cart figures feed the delivery query, the chosen delivery and its price feed the payment
' query, and both selections plus any campaign or bonus discount feed the VAT-split totals. The
' current order (tOrder) and site settings (tSettings) are read throughout, and the order is
' changed and temp-saved where a selection is auto-filled or no longer valid.
Imports System.Web.UI
Imports QuasaDex.DataTypes.Webshop
Imports Functions3DG.TextsStandardEnum
Imports se.handelsbanken.saljfinans
Imports QuasaDex.Handlers.Webshop.ShoppingCartHandler
Imports QuasaDex.DataTypes
Imports QuasaDex.DataTypes.SiteFunctions

Namespace Handlers.Webshop
    Partial Public Class CheckOutHandler
        Inherits System.Web.UI.Page

#Region "Properties"

#Region "Internal"
#End Region 'Internal

#Region "External"
#End Region 'External
#End Region 'Properties

#Region "Control"
        ''' <summary>
        ''' Builds a new control on every read, so each access reloads child controls, re-queries
        ''' delivery and payment types and may call tOrder.TempSave again. Any exception is rethrown
        ''' wrapped with the last stage number reached, which is why tlastStep is advanced before
        ''' each risky block.
        ''' </summary>
        Private ReadOnly Property Details() As Control
            Get
                ' Progress marker only. Its value ends up in the wrapping exception's message to
                ' locate the failing section: 100s delivery, 200s payment, 300s campaign, 400s
                ' bonus, 500s totals, 600 and 700 addresses. Failures in the checkbox section
                ' still report 700 or 710.
                Dim tlastStep As Integer = 0
                Try
                    Dim tTextsStandard As New TextsStandard With {.LanguageId = _LanguageId}
                    tlastStep = 50

                    'Add all other controls
                    Dim tControl As UserControl = New UserControl
                    tControl = LoadControl("~/UserControls/Webshop/CheckOut/CheckOut01/CheckOut01.ascx")
                    ' The property is looked up by name on the runtime type of the loaded control.
                    ' If the name is absent, GetProperty returns Nothing and the SetValue call
                    ' throws, which the Catch below wraps with the current step.
                    tControl.GetType.GetProperty("LanguageId").SetValue(tControl, _LanguageId, Nothing)
                    tControl.GetType.GetProperty("IsMobile").SetValue(tControl, _IsMobile, Nothing)
                    tControl.GetType.GetProperty("EnableRegistration").SetValue(tControl, EnableRegistration, Nothing)
                    tlastStep = 60

                    ' These accumulators are passed to CartValues below and then read by the
                    ' delivery, payment and total calculations.
                    Dim tPriceCart As Double = 0
                    Dim tPriceQty As Long = 0
                    Dim tCartLines As Integer = 0
                    Dim tCartPriceDiscount As Double = 0
                    Dim tCartPriceCurrency As Long = 0
                    Dim tCartQty As Integer = 0
                    Dim tPriceFreight As Double = 0
                    Dim tPricePayment As Double = 0
                    Dim tPricepaymentName As String = ""
                    Dim tCampainDiscount As Double = 0
                    Dim tCartPriceNoVat As Double = 0
                    Dim tCartPriceVatOnly As Double = 0
                    Dim tContainsFreeText As Boolean = False
                    Dim tCartData As New List(Of cartdata)


                    tlastStep = 70
                    ' The country comes from the current order, so cart prices and delivery
                    ' options follow the country already set on the order.
                    Dim tShoppingCart As New ShoppingCartHandler With {.LanguageId = _LanguageId, .GlobalData = _GlobalData, .IsMobile = _IsMobile, .CountryId = tOrder.Country}
                    ' The stripped cart view is rendered into the checkout control before the cart
                    ' values are read.
                    tControl.GetType.GetProperty("ShoppingCart").SetValue(tControl, tShoppingCart.ShoppingCartControlSite(ShoppingCartHandler.tCart.Stripped), Nothing)
                    tlastStep = 80
                    tShoppingCart.CartValues(tPriceCart, tCartPriceNoVat, tCartPriceVatOnly, tPriceQty, tCartLines, tCartPriceDiscount, tCartPriceCurrency, tCartQty, tContainsFreeText, tCartData)

                    'Freight
                    tlastStep = 100
                    Dim tFreight As New UserControl
                    tFreight = LoadControl("~/UserControls/Webshop/CheckOut/Deliverytype01/DeliveryType01.ascx")
                    tlastStep = 110
                    ' The delivery handler is invoked with the order's country, its current
                    ' payment id and the cart figures, and returns the delivery options that
                    ' apply. The payment id used here is whatever the order held before this
                    ' build.
                    Dim tDeliveryTypes As List(Of DeliveryTypesHandler) = (New DeliveryTypesHandler(_LanguageId, _IsMobile))(tOrder.Country, tOrder.Payment, tPriceCart, tPriceQty, tCartLines, tCartPriceDiscount, tCartPriceCurrency, tCartQty, tContainsFreeText)
                    tFreight.GetType.GetProperty("DeliveryTypes").SetValue(tFreight, tDeliveryTypes, Nothing)
                    tlastStep = 115
                    ' When nothing is chosen yet and only one delivery option exists, it is
                    ' selected and temp-saved, so the freight price below and the payment query
                    ' both see it.
                    If tOrder.Delivery = 0 AndAlso tDeliveryTypes.Count = 1 Then
                        tOrder.Delivery = tDeliveryTypes.First.DeliveryId
                        tOrder.TempSave()
                    End If
                    tFreight.GetType.GetProperty("SelectedValue").SetValue(tFreight, tOrder.Delivery, Nothing)
                    tlastStep = 120
                    ' An order delivery id that is no longer offered leaves ttDelivery as Nothing,
                    ' so the freight price and its VAT parts count as 0.
                    Dim ttDelivery As DeliveryTypesHandler = If(tDeliveryTypes.Exists(Function(n) n.DeliveryId = tOrder.Delivery), tDeliveryTypes.Find(Function(n) n.DeliveryId = tOrder.Delivery), Nothing)
                    tPriceFreight = If(ttDelivery IsNot Nothing, ttDelivery.Price, 0)
                    tlastStep = 130
                    tControl.GetType.GetProperty("Freight").SetValue(tControl, tFreight, Nothing)
                    tlastStep = 140
                    ' Takes the lowest non-negative UntilFree among the options, or 0 when there
                    ' is none. For example, values -1, 150 and 80 give 80, which later fills the
                    ' free-delivery hint; negative values never take part.
                    Dim tDeliveryInfo As Double = If(tDeliveryTypes.Exists(Function(n) n.UntilFree >= 0), tDeliveryTypes.Where(Function(tDC) tDC.UntilFree >= 0).Select(Function(tDC) tDC.UntilFree).Min, 0)
                    tDeliveryTypes = Nothing

                    'Payment
                    tlastStep = 200
                    Dim tPayment As New UserControl
                    tPayment = LoadControl("~/UserControls/Webshop/CheckOut/PaymentType01/PaymentType01.ascx")
                    tlastStep = 210
                    ' Payment options depend on the delivery resolved above and on the freight
                    ' price, so this section must run after the delivery section.
                    Dim tPaymentTypes As List(Of PaymentTypesHandler) = (New PaymentTypesHandler(_LanguageId, _IsMobile))(tOrder.Country, tOrder.Delivery, tPriceCart, tPriceFreight, True)
                    ' Each matching payment id sets the FancyBox link name, and later checks
                    ' overwrite earlier ones: 12 wins over 11, 11 over 13, and 13 over 5. The
                    ' terms link set in the checkbox section overwrites all of these when terms
                    ' text exists.
                    If tPaymentTypes.Exists(Function(n) n.PaymentId = 5) Then
                        _GlobalData.FancyBox = True
                        _GlobalData.FancyBoxSingleItemName = "linkKlarnaTermsInvoice"
                    End If
                    If tPaymentTypes.Exists(Function(n) n.PaymentId = 13) Then
                        _GlobalData.FancyBox = True
                        _GlobalData.FancyBoxSingleItemName = "linkKlarnaTermsAccount"
                    End If
                    If tPaymentTypes.Exists(Function(n) n.PaymentId = 11) Then
                        _GlobalData.FancyBox = True
                        _GlobalData.FancyBoxSingleItemName = "linkHandelsbankenTermsInvoice"
                    End If
                    If tPaymentTypes.Exists(Function(n) n.PaymentId = 12) Then
                        _GlobalData.FancyBox = True
                        _GlobalData.FancyBoxSingleItemName = "linkHandelsbankenTermsAccount"
                    End If
                    tPayment.GetType.GetProperty("PaymentTypes").SetValue(tPayment, tPaymentTypes, Nothing)
                    tlastStep = 215
                    ' Same single-option auto-selection as for delivery, persisted with TempSave.
                    If tOrder.Payment = 0 AndAlso tPaymentTypes.Count = 1 Then
                        tOrder.Payment = tPaymentTypes.First.PaymentId
                        tOrder.TempSave()
                    End If
                    tPayment.GetType.GetProperty("SelectedValue").SetValue(tPayment, tOrder.Payment, Nothing)
                    tlastStep = 220
                    ' A stale payment id yields Nothing, so the name becomes empty and the price
                    ' 0.
                    Dim tpPayment As PaymentTypesHandler = If(tPaymentTypes.Exists(Function(n) n.PaymentId = tOrder.Payment), tPaymentTypes.Find(Function(n) n.PaymentId = tOrder.Payment), Nothing)
                    tPricepaymentName = If(tpPayment IsNot Nothing, tpPayment.Name, "")
                    tPricePayment = If(tpPayment IsNot Nothing, tpPayment.Price, 0)
                    tlastStep = 230
                    tControl.GetType.GetProperty("Payment").SetValue(tControl, tPayment, Nothing)
                    tlastStep = 240
                    tPaymentTypes = Nothing

                    'Campain
                    tlastStep = 300
                    ' The campaign control is added only when the campaign-code setting is on.
                    ' Without it, the discount stays 0 unless bonus points add to it.
                    If tSettings.CampaignCode = True Then
                        tlastStep = 310
                        Dim tCampainCode As String = ""
                        If tOrder.Campain > 0 Then
                            tlastStep = 320
                            Dim tCampain As New Campain()
                            tlastStep = 330
                            ' A stored campaign id that is missing from the campaign list is
                            ' cleared and temp-saved, so the control starts with an empty code.
                            If tCampain.CampainList.Exists(Function(n) n.CampainId = tOrder.Campain) Then
                                tlastStep = 340
                                tCampain = tCampain.CampainList.Find(Function(n) n.CampainId = tOrder.Campain)
                                tlastStep = 350
                                ' The discount comes from CampainDiscount using the cart price and
                                ' cart lines, not from the campaign found here; only its code is
                                ' read from that object.
                                tCampainDiscount += CampainDiscount(tPriceCart, tCartData)
                                tlastStep = 360
                                tCampainCode = tCampain.Code
                            Else
                                tlastStep = 370
                                tOrder.Campain = 0
                                tOrder.TempSave()
                            End If
                        End If
                        tlastStep = 380
                        Dim tCampain01 As New UserControl
                        tCampain01 = LoadControl("~/UserControls/Webshop/CheckOut/CampainCode01/CampainCode01.ascx")
                        tCampain01.GetType.GetProperty("CampainCode").SetValue(tCampain01, tCampainCode, Nothing)
                        tCampain01.GetType.GetProperty("PriceCart").SetValue(tCampain01, tPriceCart, Nothing)
                        tControl.GetType.GetProperty("Campain").SetValue(tControl, tCampain01, Nothing)
                        tlastStep = 390
                    End If

                    'BonusPoints
                    tlastStep = 400
                    ' Bonus points are offered only when the setting is on and the login check for
                    ' a webshop member passes.
                    If tSettings.MemberBonus = True AndAlso (New LoginHandler())(PasswordProtection.tFromFunction.WebshopMember, 0) Then
                        tlastStep = 410
                        Dim tBonusPoints01 As New UserControl
                        tBonusPoints01 = LoadControl("~/UserControls/Webshop/CheckOut/BonusPoints01/BonusPoints01.ascx")
                        tlastStep = 420
                        ' Bonus options are computed from the cart price. The order's
                        ' BonusPointsUse id picks one of them, and an id not in the list means no
                        ' bonus discount.
                        Dim tBonusData As List(Of BonusHandler) = New BonusHandler With {.LanguageId = _LanguageId}(tPriceCart)
                        tlastStep = 430
                        Dim tUsedBonus As Double = 0
                        If tBonusData.Exists(Function(n) n.BonusId = tOrder.BonusPointsUse) Then
                            tUsedBonus = tBonusData.Find(Function(n) n.BonusId = tOrder.BonusPointsUse).Discount
                        End If
                        ' The bonus discount shares the campaign accumulator, so the discount line
                        ' and the total below show both combined.
                        tCampainDiscount += tUsedBonus
                        tlastStep = 440
                        tBonusPoints01.GetType.GetProperty("BonusList").SetValue(tBonusPoints01, tBonusData, Nothing)
                        tBonusPoints01.GetType.GetProperty("SelectedValue").SetValue(tBonusPoints01, tOrder.BonusPointsUse, Nothing)
                        tControl.GetType.GetProperty("BonusPoints").SetValue(tControl, tBonusPoints01, Nothing)
                        tlastStep = 450
                    End If

                    'Total
                    tlastStep = 500
                    Dim tProduct As New ProductHandler With {.LanguageId = _LanguageId, .GlobalData = _GlobalData, .IsMobile = _IsMobile}
                    Dim tTotalCart As Double = tPriceCart
                    Dim tCartTotalNoVat As Double = 0
                    Dim tCartTotalVatOnly As Double = 0
                    Dim tCampainDiscountNovat As Double = 0
                    Dim tCampainDiscountVatOnly As Double = 0

                    ' Net and VAT parts are summed separately for the cart, the chosen delivery
                    ' and the chosen payment; a missing selection adds 0.
                    tCartTotalNoVat = tCartPriceNoVat + If(ttDelivery IsNot Nothing, ttDelivery.PriceNoVat, 0) + If(tpPayment IsNot Nothing, tpPayment.PriceNoVat, 0)
                    tCartTotalVatOnly = tCartPriceVatOnly + If(ttDelivery IsNot Nothing, ttDelivery.PriceVatOnly, 0) + If(tpPayment IsNot Nothing, tpPayment.PriceVatOnly, 0)

                    If tCampainDiscount > 0 Then
                        ' A cart price above the net price means prices include VAT, so the
                        ' discount is treated as gross and split by the cart's ratio r =
                        ' VatOnly/NoVat, with VAT part = discount × r/(1+r). Example: NoVat 100,
                        ' VatOnly 25 and discount 25 give r 0.25, VAT part 5 and net part 20.
                        If tPriceCart > tCartPriceNoVat Then
                            tCampainDiscountVatOnly = tCampainDiscount * (tCartPriceVatOnly / tCartPriceNoVat / (1 + tCartPriceVatOnly / tCartPriceNoVat))
                            tCampainDiscountNovat = tCampainDiscount - tCampainDiscountVatOnly
                        Else
                            ' Otherwise the discount is taken as net, and VAT is added at the same
                            ' ratio: net 20 with r 0.25 gives 20 × 1.25 − 20 = 5 VAT.
                            tCampainDiscountNovat = tCampainDiscount
                            tCampainDiscountVatOnly = tCampainDiscountNovat * (1 + tCartPriceVatOnly / tCartPriceNoVat) - tCampainDiscountNovat
                        End If

                        tCartTotalNoVat -= tCampainDiscountNovat
                        tCartTotalVatOnly -= tCampainDiscountVatOnly
                    End If

                    tlastStep = 510
                    ' The freight line is filled only when the chosen delivery costs something;
                    ' otherwise an empty string clears it. PriceDisplay receives the net and VAT
                    ' parts along with the two format keys.
                    If tPriceFreight > 0 Then tControl.GetType.GetProperty("PriceFreight").SetValue(tControl, tProduct.PriceDisplay(If(ttDelivery IsNot Nothing, ttDelivery.PriceNoVat, 0), If(ttDelivery IsNot Nothing, ttDelivery.PriceVatOnly, 0), True, "PriceInclVAT", "PriceExclVAT"), Nothing) Else tControl.GetType.GetProperty("PriceFreight").SetValue(tControl, "", Nothing)

                    tlastStep = 520
                    If tPricePayment > 0 Then
                        ' Payment names containing "klarna" in any letter case are replaced by
                        ' standard text 331; all other names are shown as stored.
                        tControl.GetType.GetProperty("PricePaymentTitle").SetValue(tControl, If(tPricepaymentName.ToLower.IndexOf("klarna") >= 0, tTextsStandard.Text(0, 331), tPricepaymentName), Nothing)
                        tControl.GetType.GetProperty("PricePayment").SetValue(tControl, tProduct.PriceDisplay(If(tpPayment IsNot Nothing, tpPayment.PriceNoVat, 0), If(tpPayment IsNot Nothing, tpPayment.PriceVatOnly, 0), True, "PriceInclVAT", "PriceExclVAT"), Nothing)
                    Else
                        tControl.GetType.GetProperty("PricePaymentTitle").SetValue(tControl, "", Nothing)
                        tControl.GetType.GetProperty("PricePayment").SetValue(tControl, "", Nothing)
                    End If

                    tlastStep = 530
                    If tCampainDiscount > 0 Then
                        ' When either part is zero, for example a cart without VAT, the discount
                        ' is shown as a single currency amount instead of a net and VAT display.
                        If tCampainDiscountNovat = 0 Or tCampainDiscountVatOnly = 0 Then
                            tControl.GetType.GetProperty("PriceDiscount").SetValue(tControl, tProduct.CurrencyCalculate(tCampainDiscount, "", -1), Nothing)
                        Else
                            tControl.GetType.GetProperty("PriceDiscount").SetValue(tControl, tProduct.PriceDisplay(tCampainDiscountNovat, tCampainDiscountVatOnly, True, "PriceInclVAT", "PriceExclVAT"), Nothing)
                        End If
                    Else
                        tControl.GetType.GetProperty("PriceDiscount").SetValue(tControl, "", Nothing)
                    End If
                    tlastStep = 540
                    tControl.GetType.GetProperty("PriceTotal").SetValue(tControl, tProduct.PriceDisplay(tCartTotalNoVat, tCartTotalVatOnly, True, "PriceInclVAT", "PriceExclVAT"), Nothing)

                    tlastStep = 550
                    ' In hint text 317, %%AMOUNT%% is replaced by the lowest remaining-until-free
                    ' amount. The hint is empty when that amount is 0.
                    tControl.GetType.GetProperty("InfoShoppingcart").SetValue(tControl, If(tDeliveryInfo > 0, tTextsStandard.Text(0, 317).Replace("%%AMOUNT%%", tProduct.CurrencyCalculate(tDeliveryInfo, "", -1)), ""), Nothing)

                    'Deliveryaddress
                    tlastStep = 600
                    ' The address controls come from DeliveryAddressControl and
                    ' InvoiceAddressControl on this class. The invoice control is added only when
                    ' the InvoiceAddress function is allowed.
                    tControl.GetType.GetProperty("DeliveryAddress").SetValue(tControl, DeliveryAddressControl, Nothing)

                    'Invoiceaddress
                    tlastStep = 700
                    If tSettings.IsFunctionAllowed(tFunction.InvoiceAddress) Then
                        tlastStep = 710
                        tControl.GetType.GetProperty("InvoiceAddress").SetValue(tControl, InvoiceAddressControl, Nothing)
                    End If

                    'Checkbox
                    Dim tCheckboxes As New UserControl
                    tCheckboxes = LoadControl("~/UserControls/Webshop/CheckOut/CheckBoxes01/CheckBoxes.ascx")
                    tCheckboxes.GetType.GetProperty("LanguageId").SetValue(tCheckboxes, _LanguageId, Nothing)
                    tCheckboxes.GetType.GetProperty("NewsletteraddAtCheckout").SetValue(tCheckboxes, tSettings.NewsletteraddAtCheckout, Nothing)
                    ' Terms text is attached only when some entry for the current language has
                    ' non-empty terms. This also enables jQuery and FancyBox and sets the link
                    ' name, overwriting any payment terms link set above, and the text passes
                    ' through SafeHTML before it is handed over.
                    If tSettings.TextsList.Exists(Function(n) n.LanguageId = _LanguageId And n.TermsAndConditions.Length > 0) Then
                        _GlobalData.jQuery = True
                        _GlobalData.FancyBox = True
                        _GlobalData.FancyBoxSingleItemName = "linkTermsAndConditions"
                        tCheckboxes.GetType.GetProperty("TermsAndConditions").SetValue(tCheckboxes, Functions3DG.Security.SafeHTML(tSettings.TextsList.Find(Function(n) n.LanguageId = _LanguageId).TermsAndConditions, True, False), Nothing)
                    End If
                    ' The checkbox state reflects the order's stored newsletter choice, while the
                    ' site setting is passed separately as NewsletteraddAtCheckout.
                    tCheckboxes.GetType.GetProperty("NewsletterChecked").SetValue(tCheckboxes, tOrder.NewsletterAdd, Nothing)
                    tControl.GetType.GetProperty("Checkboxes").SetValue(tControl, tCheckboxes, Nothing)

                    Return tControl
                Catch ex As Exception
                    ' The caught exception is kept as the inner exception, and the message adds
                    ' the step number reached.
                    Throw New Exception("Unable to get checkoutcontrol (Handlers.Webshop.CheckOutHandler.Details) [" & tlastStep & "] " & ex.Message, ex)
                End Try
            End Get
        End Property


#End Region 'Control

    End Class
End Namespace
