' Builds the checkout page body as one container control whose content depends on login state,
' cart checks, the order's payment id and the "step" query value. The CheckOutControl property
' reads page state shared across the partial class (tOrder, tSettings, LanguageId, _GlobalData)
' and picks one path: a login form, a minimum-order notice, a redirect to the cart, a provider
' checkout for payment ids 16 and 17, or the step flow. In the step flow an empty or unknown step
' shows Details, "validate" shows Validation, "valid" prepares the order and adds the payment or
' finish control, and "finished" looks up the order by the "og" guid. Several branches replace
' tOrder with the order they find, so code after them reads that order. A progress number set
' along the way goes into the message of any wrapped exception.
Imports Functions3DG, QuasaDex.DataTypes.SiteFunctions

Namespace Handlers.Webshop
    Partial Public Class CheckOutHandler
        Inherits System.Web.UI.Page

#Region "Variables"

#End Region

#Region "Properties"

#End Region

#Region "Basic Functions"

        ''' <summary>
        ''' Read-only, but every read has side effects: it sets the jQuery flag, may reassign
        ''' tOrder, may call PrepareOrder or TempSave, may make HTTP requests to this site and may
        ''' redirect. Read it once per request.
        ''' </summary>
        Public ReadOnly Property CheckOutControl As System.Web.UI.Control
            Get
                ' Set before the Try, so the flag stays set even when building the control later
                ' fails.
                _GlobalData.jQuery = True

                ' Progress marker reported in the exception message at the end. It stays 0 until
                ' the payment-id check. It is 30 on the provider-checkout path, 50 on the step
                ' flow, and 100 to 290 inside "validate" and "valid". Example: if PrepareOrder
                ' throws during "valid", the message carries [200]. If the "finished" step fails,
                ' it carries [50], because that step sets no code of its own.
                Dim icnt As Integer = 0
                Try
                    ' A missing "step" becomes an empty string. Unless payment id 16 or 17 takes
                    ' over, an empty step reaches Case Else and renders Details.
                    Dim ti As String = If(Web.HttpContext.Current.Request.QueryString("step") IsNot Nothing, Web.HttpContext.Current.Request.QueryString("step"), "")

                    ' Both helpers get the current LanguageId, so the heading and notices below
                    ' are rendered in that language.
                    Dim TextHandler As New DataTypes.TextsStandard With {
                        .LanguageId = LanguageId
                    }

                    ' Used only for the minimum-sum check, the stock check and the cart URL.
                    Dim ShoppingCartHandler As New Handlers.Webshop.ShoppingCartHandler With {
                        .LanguageId = LanguageId
                    }

                    ' View state is off, so the child controls added below are rebuilt on each
                    ' request and none of their state is carried in the page.
                    Dim oControl As New System.Web.UI.Control With {
                        .EnableViewState = False
                    }
                    ' The heading is added first, so every branch below renders under it,
                    ' including the login and error branches.
                    oControl.Controls.Add(New System.Web.UI.WebControls.Literal With {
                        .Text = $"<h1>{TextHandler.Text(Functions3DG.TextsStandardEnum.Standard.CheckOut)}</h1>"
                    })

                    ' Login takes priority over everything else, including the "finished" step.
                    ' While it is required, no cart check or payment code runs.
                    If LoginRequired Then
                        ' The login control gets the shared page data, the mobile flag and the
                        ' language, and then a FromFunction chosen by the shop type.
                        Dim obj As New Handlers.SiteFunctions.Controls.PasswordProtection With {
                            .GlobalData = _GlobalData,
                            .IsMobile = _IsMobile,
                            .LanguageId = LanguageId
                        }
                        ' Only the Reseller shop type maps to the reseller login. Every other
                        ' type, including any added later, gets the member login.
                        Select Case tSettings.Type
                            Case DataTypes.Webshop.Settings.tType.Reseller
                                obj.FromFunction = PasswordProtection.tFromFunction.WebshopReseller
                            Case Else
                                obj.FromFunction = PasswordProtection.tFromFunction.WebshopMember
                        End Select
                        ' LoginSiteControl is read right after FromFunction is set, so the login
                        ' control is built for the chosen function.
                        oControl.Controls.Add(obj.LoginSiteControl)
                        obj = Nothing

                    ElseIf ti <> "finished" AndAlso ShoppingCartHandler.IsSumBelowMinimum(tSettings.OrdervalueMinCurrent) Then
                        ' The minimum check is skipped on "finished", so a completed order's page
                        ' renders whatever the cart sum is. The notice shows the minimum converted
                        ' with ProductHandler.CurrencyCalculate.
                        oControl.Controls.Add(New System.Web.UI.WebControls.Literal With {
                            .Text = "<div class=""CheckOutStop"">" & TextHandler.Text(Functions3DG.TextsStandardEnum.Standard.OrderValue_min) & " " & New ProductHandler().CurrencyCalculate(tSettings.OrdervalueMinCurrent) & "</div>"
                        })

                    ElseIf ti <> "finished" AndAlso ShoppingCartHandler.HasStockError Then
                        ' Passing True ends the response, so a stock error sends the visitor back
                        ' to the cart without rendering the checkout. Like the minimum check, this
                        ' is skipped on "finished".
                        Web.HttpContext.Current.Response.Redirect(ShoppingCartHandler.URL_ShoppingCart, True)

                    Else

                            ' Payment ids 16 and 17 ignore any step but "finished" and render the
                            ' provider's own checkout instead of the step flow.
                            If ti <> "finished" AndAlso (tOrder.Payment = 16 OrElse tOrder.Payment = 17) Then
                                ' Every failure on this provider path is reported as [30], because
                                ' no later step changes the code.
                                icnt = 30

                                ' Payment id 16 renders the PaysonCheckout2 control built with
                                ' this page.
                                If tOrder.Payment = 16 Then
                                    ' The provider control is built with this page instance and
                                    ' the shared global data, so it reads the same session state
                                    ' as this property.
                                    Dim ph As New PaysonCheckout2(Me) With {
                                        .GlobalData = _GlobalData
                                    }
                                    ' The whole checkout for this id comes from CheckoutControl.
                                    ' The Details, Validation and payment steps below are not
                                    ' used.
                                    oControl.Controls.Add(ph.CheckoutControl)

                                ElseIf tOrder.Payment = 17 Then

                                    'Klarna - under construction

                                    oControl.Controls.Add(New System.Web.UI.WebControls.Literal With {
                                        .Text = "<p class=""obs"">Din kassa är under utveckling!</p>"
                                    })

                                    ' For id 17 the notice literal is added first, so it appears
                                    ' above the KlarnaCheckout control built the same way as the
                                    ' id 16 control.
                                    Dim ph As New KlarnaCheckout(Me) With {
                                        .GlobalData = _GlobalData
                                    }
                                    ' Nothing else is added for id 17, and the page still skips
                                    ' the step flow.
                                    oControl.Controls.Add(ph.CheckoutControl)

                                End If
                            Else
                                ' Marks entry into the step flow. Case Else (empty or unknown
                                ' step) and "finished" keep this value.
                                icnt = 50
                                ' The comparison is exact, so a step such as "Validate" in another
                                ' letter case falls through to Details.
                                Select Case ti
                                    ' The "validate" step shows Validation for every payment type.
                                    ' Some types first need a provider round trip or order
                                    ' preparation.
                                    Case "validate"
                                        icnt = 100
                                        ' This payment type runs in two passes: the first visit
                                        ' has no token and redirects away, and the return visit
                                        ' carries a token and shows Validation.
                                        If tOrder.Payment = DataTypes.Webshop.PaymenttypesCustomer.Settings.tPaymentType.PayPal Then
                                            ' A missing token and an empty token count the same,
                                            ' so both start a new round trip.
                                            If Web.HttpContext.Current.Request.QueryString("token") Is Nothing OrElse Web.HttpContext.Current.Request.QueryString("token").ToString = "" Then
                                                ' The order is prepared before the redirect, so the
                                                ' URL built from tOrder by the Payment.PayPal
                                                ' default member uses the prepared order.
                                                PrepareOrder()
                                                ' The one-argument Redirect ends the response, so
                                                ' nothing added to oControl on this pass is sent.
                                                Web.HttpContext.Current.Response.Redirect((New Payment.PayPal())(tOrder))
                                            Else
                                                ' Runs before Validation is added, so Validation
                                                ' renders with the details fetched into tOrder.
                                                Call New Payment.PayPal().GetExpressCheckoutDetails(tOrder)
                                                oControl.Controls.Add(Validation)
                                            End If
                                        ElseIf tOrder.Payment = DataTypes.Webshop.PaymenttypesCustomer.Settings.tPaymentType.KlarnaCheckout Or tOrder.Payment = DataTypes.Webshop.PaymenttypesCustomer.Settings.tPaymentType.iZettle_Checkout Then
                                            ' TransactCardtype is read before PrepareOrder and
                                            ' written back after it. Whatever PrepareOrder leaves
                                            ' in that field is replaced with the earlier value,
                                            ' and TempSave then stores the order with it.
                                            Dim sCardtype As String = tOrder.TransactCardtype
                                            PrepareOrder()
                                            tOrder.TransactCardtype = sCardtype
                                            ' The saved order keeps the restored TransactCardtype.
                                            tOrder.TempSave()
                                            oControl.Controls.Add(Validation)
                                        Else
                                            ' Every other payment type shows Validation directly,
                                            ' with no preparation.
                                            oControl.Controls.Add(Validation)
                                        End If
                                    ' The "valid" step always prepares the order first, then picks
                                    ' the payment control by payment type.
                                    Case "valid"
                                        icnt = 200

                                        ' Any exception from PrepareOrder is reported as [200].
                                        PrepareOrder()

                                        ' Once past PrepareOrder, failures in the payment lookup
                                        ' report 205 or the code of the matched case.
                                        icnt = 205

                                        ' Each case sets its own progress code. Most cases add the
                                        ' same PaymentInline control, so the code mostly tells
                                        ' which case ran.
                                        Select Case tOrder.Payment
                                            ' PaymentInline is read after PrepareOrder, so it uses
                                            ' the prepared order.
                                            Case DataTypes.Webshop.PaymenttypesCustomer.Settings.tPaymentType.Internetbank, DataTypes.Webshop.PaymenttypesCustomer.Settings.tPaymentType.Dibs
                                                icnt = 210
                                                oControl.Controls.Add(PaymentInline)
                                            Case DataTypes.Webshop.PaymenttypesCustomer.Settings.tPaymentType.Klarna_Gateway
                                                icnt = 220
                                                oControl.Controls.Add(PaymentInline)
                                            Case DataTypes.Webshop.PaymenttypesCustomer.Settings.tPaymentType.Payson
                                                icnt = 230
                                                oControl.Controls.Add(PaymentInline)
                                            Case DataTypes.Webshop.PaymenttypesCustomer.Settings.tPaymentType.Payer
                                                icnt = 240
                                                ' This case throws. The outer Catch wraps the error
                                                ' with [240], so callers get an exception instead of
                                                ' a control.
                                                Throw New Exception("Missing handler of payment [PAYER] ")
                                            Case DataTypes.Webshop.PaymenttypesCustomer.Settings.tPaymentType.Nets
                                                icnt = 250
                                                ' As with the case above, this throws and is
                                                ' reported with [250].
                                                Throw New Exception("Missing handler of payment [NETS] ")
                                            Case DataTypes.Webshop.PaymenttypesCustomer.Settings.tPaymentType.iZettle_Gateway, DataTypes.Webshop.PaymenttypesCustomer.Settings.tPaymentType.iZettle_SaljFinans, DataTypes.Webshop.PaymenttypesCustomer.Settings.tPaymentType.Handelsbanken, DataTypes.Webshop.PaymenttypesCustomer.Settings.tPaymentType.HandelsbankenAccount
                                                icnt = 260
                                                oControl.Controls.Add(PaymentInline)
                                            Case DataTypes.Webshop.PaymenttypesCustomer.Settings.tPaymentType.PayPal
                                                icnt = 270
                                                oControl.Controls.Add(PaymentInline)
                                            ' The literal 15 is compared with the payment id
                                            ' directly, with no enum member.
                                            Case 15
                                                'Swesub
                                                icnt = 280
                                                oControl.Controls.Add(PaymentInline)
                                            Case DataTypes.Webshop.PaymenttypesCustomer.Settings.tPaymentType.SwishGateway
                                                icnt = 285
                                                oControl.Controls.Add(PaymentInline)
                                            Case DataTypes.Webshop.PaymenttypesCustomer.Settings.tPaymentType.KlarnaCheckout
                                                icnt = 286
                                                oControl.Controls.Add(PaymentInline)
                                            Case DataTypes.Webshop.PaymenttypesCustomer.Settings.tPaymentType.iZettle_Checkout
                                                icnt = 287
                                                oControl.Controls.Add(PaymentInline)
                                            Case DataTypes.Webshop.PaymenttypesCustomer.Settings.tPaymentType.Klarna, DataTypes.Webshop.PaymenttypesCustomer.Settings.tPaymentType.KlarnaAccount, DataTypes.Webshop.PaymenttypesCustomer.Settings.tPaymentType.NetsEasyCheckout, DataTypes.Webshop.PaymenttypesCustomer.Settings.tPaymentType.KlarnaPayments, DataTypes.Webshop.PaymenttypesCustomer.Settings.tPaymentType.KlarnaPaymentsPartPayment
                                                icnt = 288
                                                oControl.Controls.Add(PaymentInline)
                                            Case Else
                                                'Bank/Faktura
                                                icnt = 290
                                                ' Any type not listed goes straight to
                                                ' Finish(False), with no inline payment step.
                                                oControl.Controls.Add(Finish(False))
                                        End Select

                                    ' The "finished" step needs the "og" order guid. Without it,
                                    ' the Klarna order id query keys are checked instead.
                                    Case "finished"
                                        If Web.HttpContext.Current.Request.QueryString("og") IsNot Nothing Then

                                            ' Every lookup below compares this guid with OrderGuid
                                            ' case-insensitively, by lowering both sides.
                                            Dim sOrderGuid As String = Web.HttpContext.Current.Request.QueryString("og")

                                            ' The payment id is taken before tOrder can be
                                            ' replaced by a looked-up order, so the id branches
                                            ' below follow the session order's payment type.
                                            Dim iPaymentId As Integer = tOrder.Payment
                                            ' Runs before OrderList and TempOrderList are read,
                                            ' and again after each internal notify request, so
                                            ' each lookup runs after that reset.
                                            tOrder.ClearOrderListVariables()

                                            ' An order already in OrderList is finished with
                                            ' Finish(True) whatever its payment id. The id
                                            ' branches run only when the guid is not there.
                                            If tOrder.OrderList.Exists(Function(n As DataTypes.Webshop.Order)
                                                                           Return n.OrderGuid.ToLower = sOrderGuid.ToLower
                                                                       End Function) Then
                                                'Resolve paymentId = PayPal or something else [OrderStatus = 1]
                                                tOrder = tOrder.OrderList.Find(Function(n As DataTypes.Webshop.Order)
                                                                                   ' Find uses the same guid match as Exists, so the
                                                                                   ' result is not Nothing here.
                                                                                   Return n.OrderGuid.ToLower = sOrderGuid.ToLower
                                                                               End Function)
                                                ' Finish(True) is rendered for the order found by
                                                ' guid, which replaced the session order in tOrder.
                                                oControl.Controls.Add(Finish(True))

                                            ElseIf iPaymentId = 16 Then
                                                ' If the guid is not found in TempOrderList, tOrder
                                                ' stays the session order, and its TransactCardtype
                                                ' is still sent in the request below.
                                                If tOrder.TempOrderList.Exists(Function(n As DataTypes.Webshop.Order)
                                                                                   Return n.OrderGuid.ToLower = sOrderGuid.ToLower
                                                                               End Function) Then
                                                    'Resolve Payson Checkout2
                                                    tOrder = tOrder.TempOrderList.Find(Function(n As DataTypes.Webshop.Order)
                                                                                           Return n.OrderGuid.ToLower = sOrderGuid.ToLower
                                                                                       End Function)
                                                End If

                                                'Generate OrderFile
                                                Dim sPaysonOrderFile_Status = $"{Functions3DG.URL.GetFullHost(True)}/pco2-notify.system.htm?checkout={tOrder.TransactCardtype}&localcall=true"
                                                ' Makes a GET to this site's own notify page with
                                                ' localcall=true and the order's TransactCardtype as
                                                ' "checkout". The response body is not read, and the
                                                ' response is only closed. It is not in a Try, so a
                                                ' failed request aborts the page with [50].
                                                Dim PaySonSub_Status = CType(System.Net.WebRequest.Create(sPaysonOrderFile_Status).GetResponse(), System.Net.HttpWebResponse)
                                                PaySonSub_Status.Close()

                                                ' OrderList is checked again after the notify
                                                ' request, so an order that request moved into
                                                ' OrderList now gets Finish(True).
                                                tOrder.ClearOrderListVariables()
                                                If tOrder.OrderList.Exists(Function(n As DataTypes.Webshop.Order)
                                                                               Return n.OrderGuid.ToLower = sOrderGuid.ToLower
                                                                           End Function) Then
                                                    'Resolve paymentId = PayPal or something else [OrderStatus = 1] - When Payson send "callback" /pco2-notify.system.htm (not emulated in this case)
                                                    tOrder = tOrder.OrderList.Find(Function(n As DataTypes.Webshop.Order)
                                                                                       Return n.OrderGuid.ToLower = sOrderGuid.ToLower
                                                                                   End Function)
                                                    ' Same outcome as the first OrderList match, but
                                                    ' reached only after the notify request.
                                                    oControl.Controls.Add(Finish(True))
                                                Else

                                                    ' If the order is still not in OrderList, it is
                                                    ' looked up in TempOrderList so the notice below
                                                    ' shows its number.
                                                    If tOrder.TempOrderList.Exists(Function(n As DataTypes.Webshop.Order)
                                                                                       Return n.OrderGuid.ToLower = sOrderGuid.ToLower
                                                                                   End Function) Then
                                                        'Resolve Payson Checkout2
                                                        tOrder = tOrder.TempOrderList.Find(Function(n As DataTypes.Webshop.Order)
                                                                                               Return n.OrderGuid.ToLower = sOrderGuid.ToLower
                                                                                           End Function)

                                                    End If

                                                    ' The notice gives the order number, the server's
                                                    ' current time and the HTML-encoded guid. Encoding
                                                    ' keeps the guid from the query string from being
                                                    ' inserted as markup.
                                                    oControl.Controls.Add(New System.Web.UI.WebControls.Label With {
                                                        .CssClass = "obs",
                                                        .Text = TextHandler.Text(Functions3DG.TextsStandardEnum.Standard.CheckOut_Returned) & "<br />Ordernr: " & tOrder.OrderNo & "<br />Time: " & DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & "<br />OG: " & Web.HttpUtility.HtmlEncode(sOrderGuid)
                                                    })
                                                End If

                                            ElseIf iPaymentId = 18 Then
                                                'Nordea Easy
                                                If tOrder.TempOrderList.Exists(Function(n As DataTypes.Webshop.Order)
                                                                                   ' Payment id 18 follows the same pattern as id 16:
                                                                                   ' resolve the temporary order, call an internal
                                                                                   ' notify page, then check OrderList again.
                                                                                   Return n.OrderGuid.ToLower = sOrderGuid.ToLower
                                                                               End Function) Then
                                                    'Resolve Nordea Checkout
                                                    tOrder = tOrder.TempOrderList.Find(Function(n As DataTypes.Webshop.Order)
                                                                                           Return n.OrderGuid.ToLower = sOrderGuid.ToLower
                                                                                       End Function)
                                                End If

                                                'Generate OrderFile
                                                Dim sNordeaOrderFile_Status = $"{Functions3DG.URL.GetFullHost(True)}/neasy-notify-internal.system.htm?checkout={tOrder.TransactCardtype}&localcall=true"
                                                Try
                                                    ' Unlike the id 16 request, any failure here is
                                                    ' caught and ignored, so the page goes on to the
                                                    ' OrderList check either way.
                                                    Dim NordeaEasyReq_Status = CType(System.Net.WebRequest.Create(sNordeaOrderFile_Status).GetResponse(), System.Net.HttpWebResponse)
                                                    NordeaEasyReq_Status.Close()
                                                Catch ex As Exception

                                                Finally

                                                End Try

                                                ' The lists are reset again, so the next lookup runs
                                                ' after the notify request.
                                                tOrder.ClearOrderListVariables()
                                                If tOrder.OrderList.Exists(Function(n As DataTypes.Webshop.Order)
                                                                               Return n.OrderGuid.ToLower = sOrderGuid.ToLower
                                                                           End Function) Then
                                                    'Resolve paymentId = PayPal or something else [OrderStatus = 1] - When [NordeaEasy] send "callback" /neasy-notify-internal.system.htm (not emulated in this case)
                                                    tOrder = tOrder.OrderList.Find(Function(n As DataTypes.Webshop.Order)
                                                                                       Return n.OrderGuid.ToLower = sOrderGuid.ToLower
                                                                                   End Function)
                                                    ' Reached only when the order appears in OrderList
                                                    ' after the notify request.
                                                    oControl.Controls.Add(Finish(True))
                                                Else

                                                    If tOrder.TempOrderList.Exists(Function(n As DataTypes.Webshop.Order)
                                                                                       Return n.OrderGuid.ToLower = sOrderGuid.ToLower
                                                                                   End Function) Then
                                                        'Resolve Nordea Easy
                                                        tOrder = tOrder.TempOrderList.Find(Function(n As DataTypes.Webshop.Order)
                                                                                               Return n.OrderGuid.ToLower = sOrderGuid.ToLower
                                                                                           End Function)

                                                    End If

                                                    ' This text uses tOrder?.OrderNo, so an empty tOrder
                                                    ' gives an empty order number instead of an
                                                    ' exception.
                                                    oControl.Controls.Add(New System.Web.UI.WebControls.Label With {
                                                        .CssClass = "obs",
                                                        .Text = TextHandler.Text(Functions3DG.TextsStandardEnum.Standard.CheckOut_Returned) & "<br />Ordernr: " & tOrder?.OrderNo & "<br />Time: " & DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & "<br />OG: " & Web.HttpUtility.HtmlEncode(sOrderGuid)
                                                    })
                                                End If

                                            Else
                                                'Other payment types
                                                If tOrder.TempOrderList.Exists(Function(n As DataTypes.Webshop.Order)
                                                                                   ' Any other payment id gets no notify request and
                                                                                   ' never reaches Finish(True) here. Only the
                                                                                   ' temporary order is resolved for the notice.
                                                                                   Return n.OrderGuid.ToLower = sOrderGuid.ToLower
                                                                               End Function) Then
                                                    'Resolve Payson Checkout2
                                                    tOrder = tOrder.TempOrderList.Find(Function(n As DataTypes.Webshop.Order)
                                                                                           Return n.OrderGuid.ToLower = sOrderGuid.ToLower
                                                                                       End Function)

                                                End If

                                                ' Same notice as the other not-found branches, with
                                                ' the current time and the encoded guid.
                                                oControl.Controls.Add(New System.Web.UI.WebControls.Label With {
                                                        .CssClass = "obs",
                                                        .Text = TextHandler.Text(Functions3DG.TextsStandardEnum.Standard.CheckOut_Returned) & "<br />Ordernr: " & tOrder.OrderNo & "<br />Time: " & DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & "<br />OG: " & Web.HttpUtility.HtmlEncode(sOrderGuid)
                                                    })
                                            End If

                                            ' While "r" is missing or empty, a script reloads the
                                            ' page after one second with "&r=true" appended. The
                                            ' URL already holds "step" and "og", so "&" continues
                                            ' the existing query. A load that already carries "r"
                                            ' does not get this script.
                                            If Web.HttpContext.Current.Request.QueryString("r") Is Nothing OrElse Web.HttpContext.Current.Request.QueryString("r").ToString.Length = 0 Then
                                                oControl.Controls.Add(New System.Web.UI.WebControls.Literal With {
                                                .Text = "<script>setTimeout(function(){window.location=window.location + '&r=true';},1000);</script>"
                                            })

                                            End If

                                            ' Same as the "r" script, but keyed on "r2". Because
                                            ' the checks are independent, a load that lacks both
                                            ' keys gets both scripts.
                                            If Web.HttpContext.Current.Request.QueryString("r2") Is Nothing OrElse Web.HttpContext.Current.Request.QueryString("r2").ToString.Length = 0 Then
                                                oControl.Controls.Add(New System.Web.UI.WebControls.Literal With {
                                                .Text = "<script>setTimeout(function(){window.location=window.location + '&r2=true';},1000);</script>"
                                            })

                                            End If

                                        Else

                                            ' With no "og", either spelling of the Klarna order id
                                            ' key shows KlarnaCheckout's ConfirmationControl. The
                                            ' value itself is not read here.
                                            If Web.HttpContext.Current.Request.QueryString("klarna_order_id") IsNot Nothing OrElse Web.HttpContext.Current.Request.QueryString("klarna-order-id") IsNot Nothing Then

                                                'Klarna - under construction

                                                Dim ph As New KlarnaCheckout(Me) With {
                                                        .GlobalData = _GlobalData
                                                    }
                                                ' The confirmation control is built the same way as
                                                ' the checkout control for payment id 17, with this
                                                ' page and the shared global data.
                                                oControl.Controls.Add(ph.ConfirmationControl)

                                            Else

                                                ' With neither "og" nor a Klarna order id, only this
                                                ' error label is shown under the heading.
                                                oControl.Controls.Add(New System.Web.UI.WebControls.Label With {
                                                   .CssClass = "obs",
                                                   .Text = "ERROR: OrderGUID is missing in request!"
                                               })
                                            End If

                                        End If

                                    ' Any step other than "validate", "valid" or "finished",
                                    ' including a missing one, shows the Details step.
                                    Case Else
                                        ' Details is the entry point of the step flow, reached
                                        ' with no step value.
                                        oControl.Controls.Add(Details)
                                End Select
                            End If

                    End If

                    ' Redirects aside, every path returns this same container with the heading
                    ' plus the content of one branch.
                    Return oControl

                Catch ex As Exception
                    ' Any failure is rethrown with the last progress code and the inner message,
                    ' and the original exception is kept as InnerException. Example: a failure in
                    ' "validate" gives "... [100] <inner message>".
                    Throw New Exception($"Unable to get checkoutcontrol (Handlers.Webshop.CheckOutHandler.CheckOutControl) [{icnt}] " & ex.Message, ex)
                End Try

            End Get
        End Property

#End Region

    End Class
End Namespace
