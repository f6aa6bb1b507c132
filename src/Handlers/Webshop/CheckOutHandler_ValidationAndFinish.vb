' Drives the later checkout steps of a webshop page: Validation checks the customer's stored order
' choices, and Finish turns that order into a confirmation. Validation checks delivery, payment,
' campaign, bonus points and customer fields in turn. On the first failure it redirects back with
' an error code; otherwise it saves the costs on the order and returns a step-2 control filled
' with prices and child controls. Finish, reached directly or through the default Item property,
' creates the order unless only displaying, then returns the confirmation report and appends
' analytics script. All members share the page's tOrder, tSettings, _LanguageId, _IsMobile and
' _GlobalData.
Imports QuasaDex.DataTypes.Webshop
Imports QuasaDex.Handlers.Webshop.Controls
Imports QuasaDex.Handlers.Webshop.Payment
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace Handlers.Webshop
Partial Public Class CheckOutHandler
    Inherits System.Web.UI.Page

    Private ReadOnly Property Validation() As Control
        Get
            ' Declared outside the Try so the Catch can report tReturn; tReturn is a progress
            ' marker set before each step, so the wrapped exception message shows which step
            ' failed.
            Dim tPrice As Double
            Dim tCartSizeLength As Integer
            Dim tReturn As Integer = 0
            Try
                tReturn = 5
                CheckRegistration()
                tReturn = 10
                Dim tTextsStandard As New DataTypes.TextsStandard With {.LanguageId = _LanguageId}
                ' The cart handler gets the order's country, so the cart totals it yields depend
                ' on the delivery country chosen earlier.
                Dim tShoppingCartHandler As New ShoppingCartHandler With {.LanguageId = _LanguageId, .GlobalData = _GlobalData, .IsMobile = _IsMobile, .CountryId = tOrder.Country}
                tPrice = 0
                Dim tCartAmount As Integer = 0
                Dim tCartPrice As Double = 0
                Dim tCartFreeShipping As Boolean = False
                Dim tCartWeight As Long = 0
                Dim tCartShippingClass As Integer = 0
                Dim tCampainPrice As Double = 0
                Dim tCampainPriceOriginal As Double = 0
                Dim tCartPriceNoVat As Double = 0
                Dim tCartVat As Double = 0
                Dim tDeliveryTypesHandler As New DeliveryTypesHandler(_LanguageId, _IsMobile)
                Dim tCampainCode As String = ""
                Dim tBonusPoints As String = ""
                Dim tProductHandler As New ProductHandler With {.LanguageId = _LanguageId}
                Dim tCartData As New List(Of ShoppingCartHandler.cartdata)
                tReturn = 20
                ' The selected currency is stored on the order; an exchange rate is computed only
                ' when it differs from the shop's standard currency, as the rate for converting
                ' 1.0 standard unit into it.
                tOrder.Currency = (New CurrencySelector).GetSelected
                If tOrder.Currency.Equals(tSettings.Currency_Standard) = False Then
                    tOrder.Rate = (New QuasaDex.DataTypes.Webshop.CurrencyRate).ExchangeCalculation(1.0, tSettings.Currency_Standard, tOrder.Currency)
                End If
                tReturn = 50
                Dim tCheckOutControl As New UserControl
                ' The step-2 control is configured through reflection, so every property name used
                ' on it must exist on the loaded control; GetProperty returns Nothing for an
                ' unknown name and the SetValue call then throws.
                tCheckOutControl = CType(LoadControl("~/UserControls/Webshop/CheckOut/CheckOut01/CheckOut01.ascx"), UserControl)
                tCheckOutControl.GetType.GetProperty("LanguageId").SetValue(tCheckOutControl, _LanguageId, Nothing)
                tCheckOutControl.GetType.GetProperty("IsMobile").SetValue(tCheckOutControl, _IsMobile, Nothing)
                tCheckOutControl.GetType.GetProperty("StepId").SetValue(tCheckOutControl, 2, Nothing)
                tReturn = 100
                ' The cart totals passed here are the inputs for the delivery, payment, bonus and
                ' total calculations below, so this call must come before all of them.
                tShoppingCartHandler.CartValues(tPrice, tCartPriceNoVat, tCartVat, tCartAmount, tCartSizeLength, tCartPrice, tCartWeight, tCartShippingClass, tCartFreeShipping, tCartData)

                ' Once tValidationResult turns False every later check is skipped, so the error
                ' code reported is that of the first failing check.
                Dim tValidationResult As Boolean = True
                Dim tValidationErrorcode As Integer = 0

                'Delivery types, check that selected is valid
                tReturn = 150
                ' The list of delivery types allowed for this country, payment and cart is built
                ' twice, once to test and once to fetch. The variable is then replaced by the
                ' selected entry, so later uses of its Price and PriceNoVat refer to the chosen
                ' delivery.
                If tDeliveryTypesHandler.DeliveryTypes(tOrder.Country, tOrder.Payment, tPrice, tCartAmount, tCartSizeLength, tCartPrice, tCartWeight, tCartShippingClass, tCartFreeShipping).Exists(Function(n) n.DeliveryId = tOrder.Delivery) Then
                    tDeliveryTypesHandler = tDeliveryTypesHandler.DeliveryTypes(tOrder.Country, tOrder.Payment, tPrice, tCartAmount, tCartSizeLength, tCartPrice, tCartWeight, tCartShippingClass, tCartFreeShipping).Find(Function(n) n.DeliveryId = tOrder.Delivery)
                Else
                    tValidationResult = False
                    tValidationErrorcode = 1001
                End If

                tReturn = 200
                If tValidationResult Then
                    ' A Klarna payment session is created only when the order has none yet. Its id
                    ' is kept in TransactCardtype with the "sessionid:" prefix and saved, so later
                    ' requests reuse it. This runs before the payment check, and only when
                    ' delivery is valid. The order is priced (rows and freight) first, as the
                    ' order created at Klarna later must carry the amounts authorized for it.
                    If tOrder.Payment = 19 Or tOrder.Payment = 20 Then
                        Dim tKlarnaCheckout As New KlarnaPayments With {.IsMobile = _IsMobile, .LanguageId = _LanguageId}
                        If String.IsNullOrWhiteSpace(tOrder.KlarnaPaymentsSessionId) Then
                            PrepareOrder()
                            tOrder.FreightCost = tDeliveryTypesHandler.Price
                            If Not tKlarnaCheckout.CreatePaymentSession(tOrder) Then
                                Throw New Exception("Could not create Klarna payment session")
                            End If
                            tOrder.TransactCardtype = "sessionid:" & tKlarnaCheckout.SessionId
                            tOrder.TempSave()
                            tOrder.TempClearCache()
                        End If
                        tKlarnaCheckout = Nothing
                    End If
                End If

                'Payment types, check that selected is valid
                Dim tPaymentTypesHandler As New PaymentTypesHandler(_LanguageId, _IsMobile)
                ' The payment types are filtered by country, delivery and cart price, with the
                ' selected delivery's price passed in, so this check needs the delivery entry
                ' found above. The variable is then replaced by the selected payment entry.
                If tValidationResult AndAlso tPaymentTypesHandler.PaymentTypes(tOrder.Country, tOrder.Delivery, tPrice, tDeliveryTypesHandler.Price, False).Exists(Function(n) n.PaymentId = tOrder.Payment) Then
                    tPaymentTypesHandler = tPaymentTypesHandler(tOrder.Country, tOrder.Delivery, tPrice, tDeliveryTypesHandler.Price, False).Find(Function(n) n.PaymentId = tOrder.Payment)
                    ' Each of these payment ids turns on FancyBox and names the single link item
                    ' it opens, one link name per id; other payment ids leave _GlobalData
                    ' unchanged.
                    If tPaymentTypesHandler.PaymentId = 5 Then
                        _GlobalData.FancyBox = True
                        _GlobalData.FancyBoxSingleItemName = "linkKlarnaTermsInvoice"
                    End If

                    If tPaymentTypesHandler.PaymentId = 13 Then
                        _GlobalData.FancyBox = True
                        _GlobalData.FancyBoxSingleItemName = "linkKlarnaTermsAccount"
                    End If

                    If tPaymentTypesHandler.PaymentId = 11 Then
                        _GlobalData.FancyBox = True
                        _GlobalData.FancyBoxSingleItemName = "linkHandelsbankenTermsInvoice"
                    End If

                    If tPaymentTypesHandler.PaymentId = 12 Then
                        _GlobalData.FancyBox = True
                        _GlobalData.FancyBoxSingleItemName = "linkHandelsbankenTermsAccount"
                    End If
                Else
                    tValidationResult = False
                    tValidationErrorcode = 2001
                End If

                tReturn = 250
                'Campain / Coupon
                If tValidationResult AndAlso tSettings.CampaignCode Then
                    tReturn = 260
                    If tOrder.Campain > 0 Then
                        tReturn = 270
                        Dim tCampainData As New QuasaDex.DataTypes.Webshop.Campain()
                        tReturn = 280
                        If tCampainData.CampainList.Exists(Function(n) n.CampainId = tOrder.Campain AndAlso tCampainData.CampainIsValid(n)) Then
                            tReturn = 290
                            tCampainData = tCampainData.CampainList.Find(Function(n) n.CampainId = tOrder.Campain)
                            tReturn = 300
                            ' tCampainPriceOriginal keeps the campaign part alone, while
                            ' tCampainPrice collects the campaign discount plus any bonus discount
                            ' added below.
                            tCampainPriceOriginal = CampainDiscount(tPrice, tCartData)
                            tCampainPrice += tCampainPriceOriginal
                            tReturn = 310
                            tCampainCode = tCampainData.Code
                        Else
                            tOrder.Campain = 0
                        End If
                    End If
                Else
                    tOrder.Campain = 0
                End If

                'Bonus points
                tReturn = 350
                ' Bonus points apply only to a logged-in webshop member with member bonus enabled.
                ' The offered bonus list depends on the cart price, and a chosen bonus id not in
                ' that list is reset to 0.
                If tValidationResult AndAlso tSettings.MemberBonus AndAlso (New LoginHandler).IsLogedIn(DataTypes.SiteFunctions.PasswordProtection.tFromFunction.WebshopMember, 0) Then
                    tReturn = 360
                    Dim tBonusHandler As New BonusHandler With {.LanguageId = _LanguageId}
                    Dim tBonus As List(Of BonusHandler) = tBonusHandler.BonusList(tPrice)
                    tReturn = 370
                    If tBonus.Exists(Function(n) n.BonusId = tOrder.BonusPointsUse) Then
                        tReturn = 380
                        tBonusPoints = tBonus.Find(Function(n) n.BonusId = tOrder.BonusPointsUse).Text
                        tCampainPrice += tBonus.Find(Function(n) n.BonusId = tOrder.BonusPointsUse).Discount
                    Else
                        tOrder.BonusPointsUse = 0
                    End If
                Else
                    tOrder.BonusPointsUse = 0
                End If

                'Mandatory fields are not filled in?
                tReturn = 400
                If tValidationResult Then
                    ' Name, street address, zip and city are always required. When the phone
                    ' setting is on, either a phone or a mobile number satisfies it.
                    If tOrder.FirstName.Length = 0 OrElse tOrder.LastName.Length = 0 OrElse tOrder.PostAdress1.Length = 0 OrElse tOrder.PostZip.Length = 0 OrElse tOrder.PostCity.Length = 0 OrElse (tSettings.PhoneMandatory AndAlso tOrder.PhoneNo.Length = 0 AndAlso tOrder.MobileNo.Length = 0) Then
                        tValidationResult = False
                        tValidationErrorcode = 3001
                    End If
                End If

                'Validate org no
                tReturn = 450
                If tValidationResult Then
                    ' The ValidatePno setting picks one rule. CheckFilled only needs a non-empty
                    ' OrgNo, each Yes variant runs isValidPnoOrg with the matching check kind, and
                    ' any other setting accepts the value.
                    If (tSettings.ValidatePno = QuasaDex.DataTypes.Webshop.Settings.tValidatePno.CheckFilled AndAlso tOrder.OrgNo.Length = 0) OrElse
                        (tSettings.ValidatePno = QuasaDex.DataTypes.Webshop.Settings.tValidatePno.Yes AndAlso Functions3DG.Validation.isValidPnoOrg(tOrder.OrgNo, Functions3DG.Validation.tPnoOrgCheck.Pno) = False) OrElse
                        (tSettings.ValidatePno = QuasaDex.DataTypes.Webshop.Settings.tValidatePno.Yes18 AndAlso Functions3DG.Validation.isValidPnoOrg(tOrder.OrgNo, Functions3DG.Validation.tPnoOrgCheck.Pno18) = False) OrElse
                        (tSettings.ValidatePno = QuasaDex.DataTypes.Webshop.Settings.tValidatePno.Yes_PnoAndOrg AndAlso Functions3DG.Validation.isValidPnoOrg(tOrder.OrgNo, Functions3DG.Validation.tPnoOrgCheck.PnoAndOrg) = False) OrElse
                        (tSettings.ValidatePno = QuasaDex.DataTypes.Webshop.Settings.tValidatePno.Yes_Pno18AndOrg AndAlso Functions3DG.Validation.isValidPnoOrg(tOrder.OrgNo, Functions3DG.Validation.tPnoOrgCheck.Pno18AndOrg) = False) OrElse
                        (tSettings.ValidatePno = QuasaDex.DataTypes.Webshop.Settings.tValidatePno.Yes_Org AndAlso Functions3DG.Validation.isValidPnoOrg(tOrder.OrgNo, Functions3DG.Validation.tPnoOrgCheck.Org) = False) Then
                        tValidationResult = False
                        tValidationErrorcode = 4001
                    End If
                End If

                'Mail address incorrect?
                tReturn = 500
                If tValidationResult Then
                    If Functions3DG.Mail.SharedFunctions.IsEmail(tOrder.Mail) = False Then
                        tValidationResult = False
                        tValidationErrorcode = 5001
                    End If
                End If

                'Additional fields data is missing?
                tReturn = 550
                If tValidationResult Then
                    ' Only mandatory fields for the current language are checked. A missing one
                    ' fails validation without setting an error code, so the redirect then carries
                    ' code 0.
                    For Each tFields As DataTypes.Webshop.AdditionalFields In (New DataTypes.Webshop.AdditionalFields With {.Language = _LanguageId}).Fields.FindAll(Function(n) n.Language = _LanguageId And n.Mandatory = True)
                        tReturn = 560
                        If tOrder.AdditionalFieldsDataList.Exists(Function(m) m.FieldsId = tFields.FieldsId) = False Then
                            tValidationResult = False
                            Exit For
                        End If
                    Next
                End If

                'Validation fails redirect to checkout step 1
                tReturn = 600
                If tValidationResult = False Then
                    tReturn = 610
                    ' The redirect goes back to the same URL with error=1 and the code, e.g.
                    ' code=2001 when the selected payment is not allowed; nothing is built in that
                    ' case.
                    System.Web.HttpContext.Current.Response.Redirect(Functions3DG.URL.GetFullRawURL(False, True) & "?error=1&code=" & CStr(tValidationErrorcode))
                    Return Nothing
                End If

                'Save order
                tReturn = 650
                ' The order is saved with costs before display. Discount is tCampainPrice minus
                ' the campaign part, which leaves only the bonus-point discount in it.
                tOrder.FreightCost = tDeliveryTypesHandler.Price
                tOrder.PaymentCost = tPaymentTypesHandler.Price
                tOrder.Discount = tCampainPrice - tCampainPriceOriginal
                tOrder.TempSave()

                tReturn = 700
                tCheckOutControl.GetType.GetProperty("ShoppingCart").SetValue(tCheckOutControl, tShoppingCartHandler.ShoppingCartControlSite(ShoppingCartHandler.tCart.Stripped), Nothing)

                tReturn = 750
                Dim tPrice2 As Double = tPrice
                Dim tFreightPrice As Double = tDeliveryTypesHandler.Price
                Dim tPaymentPrice As Double = tPaymentTypesHandler.Price
                Dim tTotal As Double = 0.0
                Dim tTotalVat As Double = 0.0
                Dim tCampainPriceVat As Double = 0.0
                Dim tCampainPriceNoVat As Double = 0.0
                ' Totals are kept as net and VAT apart: cart, delivery and payment each add their
                ' net price and their VAT.
                tTotal = tCartPriceNoVat + tDeliveryTypesHandler.PriceNoVat + tPaymentTypesHandler.PriceNoVat
                tTotalVat = tCartVat + tDeliveryTypesHandler.PriceVatOnly + tPaymentTypesHandler.PriceVatOnly
                ' The discount is split into net and VAT using the cart's average VAT ratio. When
                ' tPrice exceeds the net cart price, the discount is treated as gross. Example:
                ' net 800, VAT 200 (ratio 0.25), discount 100 gives VAT 100*0.25/1.25 = 20 and net
                ' 80. Otherwise the discount is treated as net, giving net 100 and VAT 25.
                If tCampainPrice > 0 Then
                    If tPrice > tCartPriceNoVat Then
                        tCampainPriceVat = tCampainPrice * (tCartVat / tCartPriceNoVat / (1 + tCartVat / tCartPriceNoVat))
                        tCampainPriceNoVat = tCampainPrice - tCampainPriceVat
                    Else
                        tCampainPriceNoVat = tCampainPrice
                        tCampainPriceVat = tCampainPriceNoVat * (1 + tCartVat / tCartPriceNoVat) - tCampainPriceNoVat
                    End If
                    tTotal = tTotal - tCampainPriceNoVat
                    tTotalVat = tTotalVat - tCampainPriceVat
                End If

                tReturn = 760
                ' Freight and payment fees are shown only when above zero; otherwise the control
                ' gets empty strings.
                If tDeliveryTypesHandler.Price > 0 Then
                    tCheckOutControl.GetType.GetProperty("PriceFreight").SetValue(tCheckOutControl, tProductHandler.PriceDisplay(tDeliveryTypesHandler.PriceNoVat, tDeliveryTypesHandler.PriceVatOnly, True, "PriceInclVAT", "PriceExclVAT"), Nothing)
                Else
                    tCheckOutControl.GetType.GetProperty("PriceFreight").SetValue(tCheckOutControl, "", Nothing)
                End If
                tReturn = 770
                If tPaymentTypesHandler.Price > 0 Then
                    ' A payment whose name contains "klarna" in any letter case gets standard text
                    ' 331 as its title instead of its own name.
                    tCheckOutControl.GetType.GetProperty("PricePaymentTitle").SetValue(tCheckOutControl, If(tPaymentTypesHandler.Name.ToLower.IndexOf("klarna") >= 0, tTextsStandard.Text(Functions3DG.TextsStandardEnum.Standard.webshop, 331), tPaymentTypesHandler.Name), Nothing)
                    tCheckOutControl.GetType.GetProperty("PricePayment").SetValue(tCheckOutControl, tProductHandler.PriceDisplay(tPaymentTypesHandler.PriceNoVat, tPaymentTypesHandler.PriceVatOnly, True, "PriceInclVAT", "PriceExclVAT"), Nothing)
                Else
                    tCheckOutControl.GetType.GetProperty("PricePaymentTitle").SetValue(tCheckOutControl, "", Nothing)
                    tCheckOutControl.GetType.GetProperty("PricePayment").SetValue(tCheckOutControl, "", Nothing)
                End If
                tReturn = 780
                If tCampainPrice > 0 Then
                    ' When the discount lacks either a net or a VAT part it is shown as a single
                    ' amount; otherwise it is shown with its split.
                    If tCampainPriceNoVat = 0 Or tCampainPriceVat = 0 Then
                        tCheckOutControl.GetType.GetProperty("PriceDiscount").SetValue(tCheckOutControl, tProductHandler.CurrencyCalculate(tCampainPrice, "", -1), Nothing)
                    Else
                        tCheckOutControl.GetType.GetProperty("PriceDiscount").SetValue(tCheckOutControl, tProductHandler.PriceDisplay(tCampainPriceNoVat, tCampainPriceVat, True, "PriceInclVAT", "PriceExclVAT"), Nothing)
                    End If
                Else
                    tCheckOutControl.GetType.GetProperty("PriceDiscount").SetValue(tCheckOutControl, "", Nothing)
                End If
                tReturn = 790
                tCheckOutControl.GetType.GetProperty("PriceTotal").SetValue(tCheckOutControl, tProductHandler.PriceDisplay(tTotal, tTotalVat, True, "PriceInclVAT", "PriceExclVAT"), Nothing)


                tReturn = 800
                Dim tDeliveryTypeControl As New UserControl
                tDeliveryTypeControl = CType(LoadControl("~/UserControls/Webshop/CheckOut/DeliveryTypeShow01/DeliveryTypeShow01.ascx"), UserControl)
                tReturn = 810
                ' The delivery and payment display controls receive the selected handler entries
                ' themselves, not their ids.
                tDeliveryTypeControl.GetType.GetProperty("DeliveryType").SetValue(tDeliveryTypeControl, tDeliveryTypesHandler, Nothing)
                tReturn = 820
                tCheckOutControl.GetType.GetProperty("Freight").SetValue(tCheckOutControl, tDeliveryTypeControl, Nothing)

                tReturn = 850
                Dim tPaymentTypeControl As New UserControl
                tPaymentTypeControl = CType(LoadControl("~/UserControls/Webshop/CheckOut/PaymentTypeShow01/PaymentTypeShow01.ascx"), UserControl)
                tReturn = 860
                tPaymentTypeControl.GetType.GetProperty("PaymentType").SetValue(tPaymentTypeControl, tPaymentTypesHandler, Nothing)
                tReturn = 870
                tCheckOutControl.GetType.GetProperty("Payment").SetValue(tCheckOutControl, tPaymentTypeControl, Nothing)

                tReturn = 900
                ' Campaign and bonus labels are set only when a valid campaign code or bonus text
                ' was found above.
                If tCampainCode.Length > 0 Then
                    tCheckOutControl.GetType.GetProperty("Campain").SetValue(tCheckOutControl, New Label With {.CssClass = "CampainCodeText", .Text = tCampainCode}, Nothing)
                End If
                tReturn = 950
                If tBonusPoints.Length > 0 Then
                    tCheckOutControl.GetType.GetProperty("BonusPoints").SetValue(tCheckOutControl, New Label With {.CssClass = "BonusPointsText", .Text = tBonusPoints}, Nothing)
                End If

                'Delivery Addresss
                tReturn = 1000
                Dim tDeliveryAddressShow As New UserControl
                tReturn = 1010
                tDeliveryAddressShow = CType(LoadControl("~/UserControls/Webshop/CheckOut/DeliveryAddressShow01/DeliveryAddressShow01.ascx"), UserControl)
                tDeliveryAddressShow.GetType.GetProperty("LanguageId").SetValue(tDeliveryAddressShow, _LanguageId, Nothing)
                tDeliveryAddressShow.GetType.GetProperty("OrderData").SetValue(tDeliveryAddressShow, tOrder, Nothing)
                tCheckOutControl.GetType.GetProperty("DeliveryAddress").SetValue(tCheckOutControl, tDeliveryAddressShow, Nothing)

                'Invoice Addresss
                tReturn = 1100
                ' The invoice address block is added only when the invoice address site function
                ' is allowed.
                If tSettings.IsFunctionAllowed(DataTypes.SiteFunctions.tFunction.InvoiceAddress) Then
                    tReturn = 1110
                    Dim tInvoiceAddressShow As New UserControl
                    tReturn = 1010
                    tInvoiceAddressShow = CType(LoadControl("~/UserControls/Webshop/CheckOut/InvoiceAddressShow01/InvoiceAddressShow01.ascx"), UserControl)
                    tInvoiceAddressShow.GetType.GetProperty("LanguageId").SetValue(tInvoiceAddressShow, _LanguageId, Nothing)
                    tInvoiceAddressShow.GetType.GetProperty("OrderData").SetValue(tInvoiceAddressShow, tOrder, Nothing)
                    tCheckOutControl.GetType.GetProperty("InvoiceAddress").SetValue(tCheckOutControl, tInvoiceAddressShow, Nothing)
                End If

                'Checkboxes
                tReturn = 1200
                ' A newsletter line, not an input, is shown only when the order already has
                ' NewsletterAdd set.
                If tOrder.NewsletterAdd Then
                    tReturn = 1210
                    Dim tNewsletter As New HtmlControls.HtmlGenericControl("div")
                    tNewsletter.ID = "CheckOutCheckboxNewsletter"
                    tNewsletter.Attributes.Add("class", "CheckOutCheckbox")
                    tNewsletter.Controls.Add(New Label With {.Text = tTextsStandard.Text(Functions3DG.TextsStandardEnum.Standard.webshop, 152)})
                    tCheckOutControl.GetType.GetProperty("Checkboxes").SetValue(tCheckOutControl, tNewsletter, Nothing)
                End If

                tReturn = 1500
                ' Assigning to the property name sets the Get's return value.
                Validation = tCheckOutControl
            Catch ex As Exception
                Throw New Exception("Unable to get checkoutcontrol (Handlers.Webshop.CheckOutHandler.Validation) [" & CStr(tReturn) & "] " & ex.Message, ex)
            End Try
        End Get
    End Property

#Disable Warning IDE0051 ' Remove unused private members
    ''' <summary>
    ''' Prices the order before a payment session is created: it gives the order a number, sets cart
    ''' row prices and recalculates the order totals.
    ''' </summary>
    Private Function PrepareOrder() As Boolean
        Dim tReturn As Integer = 0
        Try
            tReturn = 10
            ' A nonzero number is set and saved only once, so later calls skip this block.
            If tOrder.OrderNo = 0 Then
                tReturn = 20
                'Temp Ordernumber
                tOrder.OrderNo = 100
                tOrder.TempSave()
            End If

            tReturn = 30
            Dim tOrderProducts As New ShoppingCartHandler With {.CountryId = tOrder.Country}
            tOrderProducts.SetRowPrices()

            tReturn = 40
            ' The recalculation flag comes from whether site function 26 is allowed.
            tOrder.TempPriceCalculation(tSettings.IsFunctionAllowed(26))

            tReturn = 50
            PrepareOrder = True
        Catch ex As Exception
            Throw New Exception("Unable to prepare order in database (Handlers.Webshop.CheckOutHandler.PrepareOrder) [" & CStr(tReturn) & "] " & ex.Message, ex)
        End Try
    End Function
#Enable Warning IDE0051 ' Remove unused private members

    ''' <summary>
    ''' With OnlyDisplay False every read calls CreateOrder and replaces tOrder with its result, so
    ''' it should be read that way once per order. OnlyDisplay True renders the report as Confirmation
    ''' instead of ConfirmationSend.
    ''' </summary>
    Private ReadOnly Property Finish(Optional OnlyDisplay As Boolean = False) As Control
        Get
            ' tReturn marks progress for the error message, as in Validation.
            Dim tReturn As Integer = 0
            Try
                tReturn = 10
                If OnlyDisplay = False Then
                    tReturn = 20
                    ' tOrder is replaced by the created order, so the report and tracking below
                    ' use its OrderId and OrderNo.
                    tOrder = tOrder.CreateOrder()
                End If

                tReturn = 400
                Dim tTextsStandard As New DataTypes.TextsStandard With {.LanguageId = _LanguageId}
                Dim tContainer As New Control
                tReturn = 410
                Dim tConfirm As New HtmlControls.HtmlGenericControl("div")
                tConfirm.Attributes.Add("class", "OrdercofirmText")
                tReturn = 420
                tConfirm.Controls.Add(New Label With {.Text = tTextsStandard.Text(Functions3DG.TextsStandardEnum.Standard.webshop, 216)})
                tContainer.Controls.Add(tConfirm)

                tReturn = 500
                tContainer.Controls.Add(New Literal With {.Text = "<div id=""OrderconfirmMail"">"})
                ' The order report is rendered as HTML inside the OrderconfirmMail div;
                ' OnlyDisplay selects the Confirmation report type instead of ConfirmationSend.
                tContainer.Controls.Add(New Literal With {.Text = (New Reports.Webshop.Order With {.OrderId = CInt(tOrder.OrderId), .LanguageId = _LanguageId, .ReportType = If(OnlyDisplay, QuasaDex.Reports.Webshop.Order.tReportType.Confirmation, QuasaDex.Reports.Webshop.Order.tReportType.ConfirmationSend), .SendToShop = True}).CreateReport(False)})
                tContainer.Controls.Add(New Literal With {.Text = "</div>"})

                tReturn = 550
                ' Tracking errors are swallowed here, so a failure building the analytics script
                ' never stops the confirmation from being returned.
                Try
                    'Google Universal Analytics Ecommerce Tracking
                    tReturn = 600
                    Dim tCurrency As String = tSettings.Currency_Standard

                    ' Amounts are written with ToString and any comma replaced by a dot, so
                    ' cultures with a decimal comma still give a valid JavaScript number. Revenue
                    ' is net total plus VAT.
                    Dim tEcommerceTransaction As String = "ga('ecommerce:addTransaction', {'id': '" & CStr(tOrder.OrderNo) & "', 'revenue': '" & (tOrder.PriceTotal + tOrder.VatTotal).ToString.Replace(",", ".") & "', 'currency': '" & tCurrency & "'});"
                    Dim tEcommerceItems As String = ""
                    For Each tProduct As Order.OrderDetail In tOrder.Item(0)
                        ' Apostrophes are removed from name and SKU so they cannot end the quoted
                        ' JavaScript string. Unit price is row price plus VAT divided by amount;
                        ' e.g. row 200 plus 50 VAT for 2 items gives 125.
                        tEcommerceItems &= "ga('ecommerce:addItem', {'id': '" & CStr(tOrder.OrderNo) & "', 'name': '" & tProduct.ProductName.Replace("'", "") & "', 'sku': '" & tProduct.ArtNo.Replace("'", "") & "', 'price': '" & ((tProduct.RowPrice + tProduct.RowVat) / tProduct.Amount).ToString.Replace(",", ".") & "', 'quantity': '" & CStr(tProduct.Amount) & "', 'currency': '" & tCurrency & "'});" & vbNewLine
                    Next

                    ' The script is appended to AnalyticsAddon, not written to the page here. Its
                    ' calls load the ecommerce plugin, add the transaction and items, then send.
                    _GlobalData.AnalyticsAddon &= String.Format("{0}<!-- Analytics Ecommerce Tracking -->{0}<script>{1}ga('require', 'ecommerce');{1}{2}{1}{3}{1}ga('ecommerce:send');{1}</script>{0}", vbNewLine, vbNewLine, tEcommerceTransaction, tEcommerceItems)
                Catch ex As Exception
                End Try

                Finish = tContainer
            Catch ex As Exception
                Throw New Exception("Unable to get checkoutcontrol (Handlers.Webshop.CheckOutHandler.Finish) [" & CStr(tReturn) & "] " & ex.Message, ex)
            End Try
        End Get
    End Property
    ''' <summary>
    ''' As the class's default property, it lets callers write handler(True) or handler(False) to
    ''' get Finish with that OnlyDisplay value.
    ''' </summary>
    Protected Friend Default ReadOnly Property Item(OnlyDisplay As Boolean) As Control
        Get
            Return Finish(OnlyDisplay)
        End Get
    End Property

    Private ReadOnly Property LoginRequired() As Boolean
        Get
            Dim tLoginHandler As New LoginHandler
            ' Normal and MixShop shops never require login. Member shops accept a member login, or
            ' a reseller login when resellers are enabled. Reseller shops accept only a reseller
            ' login, and any other shop type requires login.
            Select Case tSettings.Type
                Case Settings.tType.Normal
                    Return False
                Case Settings.tType.Member
                    If tLoginHandler.IsLogedIn(DataTypes.SiteFunctions.PasswordProtection.tFromFunction.WebshopMember, 0) OrElse
                        (tLoginHandler.IsLogedIn(DataTypes.SiteFunctions.PasswordProtection.tFromFunction.WebshopReseller, 0) And tSettings.Reseller) Then
                        Return False
                    Else
                        Return True
                    End If
                Case Settings.tType.Reseller
                    If tLoginHandler.IsLogedIn(DataTypes.SiteFunctions.PasswordProtection.tFromFunction.WebshopReseller, 0) Then
                        Return False
                    Else
                        Return True
                    End If
                Case Settings.tType.MixShop
                    Return False
                Case Else
                    Return True
            End Select
        End Get
    End Property
End Class
End Namespace
