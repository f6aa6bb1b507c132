' Stands in for Payson's API 1.0 server (POST /1.0/Pay/, POST /1.0/Validate/) and its payment page
' (/paySecure/?token=). Written from the project's callers: the PaysonIntegration stand-in
' (stubs/Payson/PaysonIntegration.vb) used by Handlers/Webshop/Payment/Payson.vb, and the shop's IPN
' handler paysonshop. Pay checks the agent id and key in the PAYSON-SECURITY-* headers against
' merchants.txt and answers a token. The payment page, for a payment a test approved (key = the
' trackingId the shop sent), posts the IPN (status COMPLETED) to ipnNotificationUrl and sends the
' browser to returnUrl; otherwise the buyer is sent back to cancelUrl. Validate answers VERIFIED only
' for an IPN this stand-in sent.
Imports System.Collections.Concurrent
Imports System.Net

Module PaysonLegacy
    ReadOnly Payments As New ConcurrentDictionary(Of String, Specialized.NameValueCollection)
    ReadOnly SentIpn As New ConcurrentDictionary(Of String, Boolean)

    Sub Handle(ctx As HttpListenerContext, rest As String)
        Select Case rest.TrimEnd("/"c).ToLowerInvariant()
            Case "1.0/pay"
                Dim agent = ctx.Request.Headers("PAYSON-SECURITY-USERID")
                Dim f = Form(ctx)
                If agent Is Nothing OrElse MerchantKey("payson", agent) <> ctx.Request.Headers("PAYSON-SECURITY-PASSWORD") Then
                    Reply(ctx, "responseEnvelope.ack=FAILURE&errorList.error(0).errorId=520002&errorList.error(0).message=" & WebUtility.UrlEncode("Invalid agent id or key"))
                    Return
                End If
                Dim token = Guid.NewGuid.ToString
                Payments(token) = f
                Reply(ctx, "responseEnvelope.ack=SUCCESS&TOKEN=" & token)
            Case "1.0/validate"
                Reply(ctx, If(SentIpn.ContainsKey(Body(ctx)), "VERIFIED", "INVALID"))
            Case "paysecure"
                Dim p As Specialized.NameValueCollection = Nothing
                If Not Payments.TryGetValue(If(Form(ctx)("token"), ""), p) Then Reply(ctx, "Unknown token", 404) : Return
                If Not Approved.ContainsKey(p("trackingId")) Then ctx.Response.Redirect(p("cancelUrl")) : ctx.Response.Close() : Return
                Dim ipn = "purchaseId=" & Random.Shared.Next(1000000, 9999999) & "&type=TRANSFER&status=COMPLETED&trackingId=" & WebUtility.UrlEncode(p("trackingId")) &
                    "&senderEmail=" & WebUtility.UrlEncode(p("senderEmail")) & "&currencyCode=" & p("currencyCode") &
                    "&receiverList.receiver(0).email=" & WebUtility.UrlEncode(p("receiverList.receiver(0).email")) & "&receiverList.receiver(0).amount=" & p("receiverList.receiver(0).amount")
                SentIpn(ipn) = True
                Using http As New Http.HttpClient
                    http.PostAsync(p("ipnNotificationUrl"), New Http.StringContent(ipn, Text.Encoding.UTF8, "application/x-www-form-urlencoded")).Result.EnsureSuccessStatusCode()
                End Using
                ctx.Response.Redirect(p("returnUrl"))
                ctx.Response.Close()
            Case Else
                Reply(ctx, "unknown path", 404)
        End Select
    End Sub
End Module
