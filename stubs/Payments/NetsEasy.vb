' Stands in for Nets Easy's payment API (POST /v1/payments, GET /v1/payments/{id}), its hosted payment
' page and its webhook to the shop. Written from the project's callers: the in-repo client
' Handlers/Webshop/Payment/NetsEasyAPI (Authorization header = the merchant's secret key, checked against
' "netseasy <merchantNumber> <key>" in merchants.txt) used by Payment/NetsEasyCheckout.vb (ShopWindow,
' ServerCall, CheckAndUpdatePaymentStatus). A payment is created unpaid; the hosted page (POST, as the
' buyer pays) charges it only when a test approved its paymentId, then posts payment.checkout.completed
' to each webhook with the authorization the shop gave and sends the browser to checkout.returnUrl.
Imports System.Collections.Concurrent
Imports System.Net
Imports System.Text.Json.Nodes

''' <summary>
''' Keeps payments in a shared dictionary keyed by a new paymentId, each holding the body posted to
''' v1/payments. The hosted page marks a payment charged only on a POST for an approved paymentId.
''' It then posts a payment.checkout.completed event to the webhooks registered for that event and
''' redirects to checkout.returnUrl. Until then, GET v1/payments/{id} reports zero reserved and
''' charged amounts.
''' </summary>
Module NetsEasy
    ReadOnly Payments As New ConcurrentDictionary(Of String, JsonObject)

    Sub Handle(ctx As HttpListenerContext, rest As String)
        If rest = "v1/payments" AndAlso ctx.Request.HttpMethod = "POST" Then
            Dim p = JsonNode.Parse(Body(ctx)).AsObject()
            If MerchantKey("netseasy", p("merchantNumber")?.ToString()) <> ctx.Request.Headers("Authorization") Then Reply(ctx, "{""message"":""Unauthorized""}", 401, "application/json") : Return
            If p("order")?("amount") Is Nothing OrElse String.IsNullOrEmpty(CStr(p("order")("reference"))) Then Reply(ctx, "{""errors"":{""order"":[""amount and reference are required""]}}", 400, "application/json") : Return
            Dim id = Guid.NewGuid.ToString("N")
            p("paymentId") = id
            p("created") = Date.UtcNow.ToString("o")
            Payments(id) = p
            Reply(ctx, New JsonObject From {{"paymentId", id}, {"hostedPaymentPageUrl", "http://" & ctx.Request.Url.Authority & "/netseasy/hosted?paymentId=" & id}}.ToJsonString(), 201, "application/json")
        ElseIf rest.StartsWith("v1/payments/") Then
            Dim p As JsonObject = Nothing
            If Not Payments.TryGetValue(rest.Substring(12), p) Then Reply(ctx, "{""message"":""Payment not found""}", 404, "application/json") : Return
            Dim paid = p("charged") IsNot Nothing, amount = CLng(p("order")("amount"))
            Reply(ctx, New JsonObject From {{"payment", New JsonObject From {
                {"paymentId", CStr(p("paymentId"))}, {"created", CStr(p("created"))},
                {"paymentDetails", New JsonObject From {{"paymentType", If(paid, "CARD", Nothing)}, {"paymentMethod", If(paid, "Visa", Nothing)}}},
                {"summary", New JsonObject From {{"reservedAmount", If(paid, amount, 0)}, {"chargedAmount", If(paid, amount, 0)}}},
                {"orderDetails", New JsonObject From {{"amount", amount}, {"currency", CStr(p("order")("currency"))}, {"reference", CStr(p("order")("reference"))}}},
                {"checkout", New JsonObject From {{"url", CStr(p("checkout")("returnUrl"))}}}}}}.ToJsonString(), 200, "application/json")
        ElseIf rest = "hosted" Then
            Dim f = Form(ctx), p As JsonObject = Nothing
            If Not Payments.TryGetValue(If(f("paymentId"), ""), p) Then Reply(ctx, "Unknown payment", 404) : Return
            If ctx.Request.HttpMethod <> "POST" OrElse Not Approved.ContainsKey(f("paymentId")) Then
                Reply(ctx, "<html><body><form method=""post""><input type=""hidden"" name=""paymentId"" value=""" & f("paymentId") & """>" &
                      If(ctx.Request.HttpMethod = "POST", "<h1>Payment declined</h1>", "") & "<button>Pay</button></form></body></html>", 200, "text/html; charset=utf-8")
                Return
            End If
            p("charged") = True
            Dim ev As New JsonObject From {{"id", Guid.NewGuid.ToString("N")}, {"merchantId", CInt(p("merchantNumber"))}, {"timestamp", Date.UtcNow.ToString("o")},
                {"event", "payment.checkout.completed"}, {"data", New JsonObject From {{"paymentId", CStr(p("paymentId"))},
                {"order", New JsonObject From {{"amount", New JsonObject From {{"amount", CLng(p("order")("amount"))}, {"currency", CStr(p("order")("currency"))}}},
                    {"reference", CStr(p("order")("reference"))}, {"orderItems", p("order")("items")?.DeepClone()}}}}}}
            For Each hook In If(p("notifications")?("webHooks")?.AsArray(), New JsonArray)
                If CStr(hook("eventName")) <> "payment.checkout.completed" Then Continue For
                Using http As New Http.HttpClient, req As New Http.HttpRequestMessage(Net.Http.HttpMethod.Post, CStr(hook("url")))
                    req.Headers.TryAddWithoutValidation("Authorization", CStr(hook("authorization")))
                    req.Content = New Http.StringContent(ev.ToJsonString(), Text.Encoding.UTF8, "application/json")
                    http.Send(req).EnsureSuccessStatusCode()
                End Using
            Next
            ctx.Response.Redirect(CStr(p("checkout")("returnUrl")))
            ctx.Response.Close()
        Else
            Reply(ctx, "unknown path", 404)
        End If
    End Sub
End Module
