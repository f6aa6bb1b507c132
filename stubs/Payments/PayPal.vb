' Stands in for PayPal Express Checkout: the NVP API (POST /nvp: SetExpressCheckout,
' GetExpressCheckoutDetails, DoExpressCheckoutPayment) and the buyer's approval page
' (/cgi-bin/webscr?cmd=_express-checkout&token=). Written from the project's caller
' Handlers/Webshop/Payment/PayPal.vb. USER and PWD are checked against merchants.txt. The approval
' page, for a payment a test approved (key = PAYMENTREQUEST_0_CUSTOM, the shop's order number), sends
' the buyer to RETURNURL with token and PayerID (the buyer's name, e-mail and shipping address are what
' the browser sends to the page, as a buyer enters them at PayPal); otherwise to CANCELURL. DoExpressCheckoutPayment
' completes only an approved token with its payer and the currency set at the start, for the amount it names (as
' PayPal takes the final total, shipping included, at this call).
Imports System.Collections.Concurrent
Imports System.Net

Module PayPal
    ReadOnly Payments As New ConcurrentDictionary(Of String, Specialized.NameValueCollection)
    ReadOnly Buyer() As String = {"FIRSTNAME", "LASTNAME", "EMAIL", "PAYMENTREQUEST_0_SHIPTOSTREET", "PAYMENTREQUEST_0_SHIPTOZIP", "PAYMENTREQUEST_0_SHIPTOCITY", "PAYMENTREQUEST_0_SHIPTOCOUNTRYCODE"}

    Sub Handle(ctx As HttpListenerContext, rest As String)
        Dim f = Form(ctx)
        If rest.StartsWith("cgi-bin/webscr") Then
            Dim p As Specialized.NameValueCollection = Nothing
            If Not Payments.TryGetValue(If(f("token"), ""), p) Then Reply(ctx, "Unknown token", 404) : Return
            If Approved.ContainsKey(p("PAYMENTREQUEST_0_CUSTOM")) Then
                p("PAYERID") = "P" & Random.Shared.Next(10000000, 99999999)
                For Each k In Buyer
                    p(k) = If(f(k), "")
                Next
                ctx.Response.Redirect(p("RETURNURL") & If(p("RETURNURL").Contains("?"), "&", "?") & "token=" & f("token") & "&PayerID=" & p("PAYERID"))
            Else
                ctx.Response.Redirect(p("CANCELURL"))
            End If
            ctx.Response.Close()
            Return
        End If
        If f("USER") Is Nothing OrElse MerchantKey("paypal", f("USER")) <> f("PWD") Then Reply(ctx, Nvp("ACK", "Failure", "L_ERRORCODE0", "10002", "L_SHORTMESSAGE0", "Security error")) : Return
        Dim pay As Specialized.NameValueCollection = Nothing
        Payments.TryGetValue(If(f("TOKEN"), ""), pay)
        Select Case f("METHOD")
            Case "SetExpressCheckout"
                Dim token = "EC-" & Guid.NewGuid.ToString("N").Substring(0, 17).ToUpperInvariant()
                Payments(token) = f
                Reply(ctx, Nvp("ACK", "Success", "TOKEN", token))
            Case "GetExpressCheckoutDetails"
                If pay Is Nothing Then Reply(ctx, Nvp("ACK", "Failure", "L_ERRORCODE0", "10410", "L_SHORTMESSAGE0", "Invalid token")) : Return
                Reply(ctx, Nvp({"ACK", "Success", "TOKEN", f("TOKEN"), "PAYERID", pay("PAYERID"), "PAYMENTREQUEST_0_AMT", pay("PAYMENTREQUEST_0_AMT"),
                               "PAYMENTREQUEST_0_CURRENCYCODE", pay("PAYMENTREQUEST_0_CURRENCYCODE"), "PAYMENTREQUEST_0_CUSTOM", pay("PAYMENTREQUEST_0_CUSTOM")}.
                               Concat(Buyer.SelectMany(Function(k) {k, If(pay(k), "")})).ToArray()))
            Case "DoExpressCheckoutPayment"
                If pay Is Nothing OrElse pay("PAYERID") Is Nothing OrElse pay("PAYERID") <> f("PAYERID") OrElse pay("PAYMENTREQUEST_0_CURRENCYCODE") <> f("PAYMENTREQUEST_0_CURRENCYCODE") Then
                    Reply(ctx, Nvp("ACK", "Failure", "L_ERRORCODE0", "10413", "L_SHORTMESSAGE0", "Transaction refused", "PAYMENTINFO_0_PAYMENTSTATUS", "Failed"))
                    Return
                End If
                Reply(ctx, Nvp("ACK", "Success", "TOKEN", f("TOKEN"), "PAYMENTINFO_0_PAYMENTSTATUS", "Completed", "PAYMENTINFO_0_PENDINGREASON", "None",
                               "PAYMENTINFO_0_TRANSACTIONID", Guid.NewGuid.ToString("N").Substring(0, 17).ToUpperInvariant()))
            Case Else
                Reply(ctx, Nvp("ACK", "Failure", "L_ERRORCODE0", "81002", "L_SHORTMESSAGE0", "Unspecified Method"))
        End Select
    End Sub

    Function Nvp(ParamArray pairs() As String) As String
        Return String.Join("&", Enumerable.Range(0, pairs.Length \ 2).Select(Function(i) pairs(2 * i) & "=" & WebUtility.UrlEncode(If(pairs(2 * i + 1), ""))))
    End Function
End Module
