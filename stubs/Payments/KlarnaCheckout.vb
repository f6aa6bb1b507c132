' Stands in for Klarna Checkout v3 (checkout/v3/orders: create, read, update), its checkout iframe and
' order management (ordermanagement/v1/orders/{id}: read, acknowledge), with the push to the shop.
' Written from the project's callers: the in-repo client Handlers/Webshop/Payment/KcoAPI (HTTP Basic
' eid:shared secret, checked against "klarna <eid> <secret>" in merchants.txt, snake_case JSON) used by
' CheckOutHandler_KlarnaCheckout.vb, CheckOutHandler_KlarnaOrderUpdate.vb,
' CheckOutHandler_KlarnaAddressChange.vb and Payment/KlarnaCheckout.vb. An order stays
' checkout_incomplete; the iframe page (POST, as the buyer completes it with the billing address fields)
' authorizes it only when a test approved its order_id, then POSTs merchant_urls.push and sends the
' browser to merchant_urls.confirmation ({checkout.order.id} filled in).
Imports System.Collections.Concurrent
Imports System.Net
Imports System.Text.Json.Nodes

Module KlarnaCheckout
    ReadOnly Orders As New ConcurrentDictionary(Of String, JsonObject)

    Sub Handle(ctx As HttpListenerContext, rest As String)
        Dim parts = rest.Split("/"c), o As JsonObject = Nothing
        If parts(0) = "pay" Then Pay(ctx, parts(1)) : Return
        If Not PaysonCheckout2.BasicAuthOk(ctx, "klarna") Then Reply(ctx, "{""error_code"":""UNAUTHORIZED""}", 401, "application/json") : Return
        If rest = "checkout/v3/orders" AndAlso ctx.Request.HttpMethod = "POST" Then
            o = JsonNode.Parse(Body(ctx)).AsObject()
            If Not AmountsAddUp(ctx, o) Then Return
            Dim id = Guid.NewGuid.ToString
            o("order_id") = id
            o("status") = "checkout_incomplete"
            o("html_snippet") = "<iframe src=""http://" & ctx.Request.Url.Authority & "/klarnaco/pay/" & id & """></iframe>"
            Orders(id) = o
            Reply(ctx, o.ToJsonString(), 201, "application/json")
        ElseIf parts.Length < 4 OrElse Not Orders.TryGetValue(parts(3), o) Then
            Reply(ctx, "{""error_code"":""NOT_FOUND""}", 404, "application/json")
        ElseIf parts(0) = "ordermanagement" Then
            If CStr(o("status")) <> "checkout_complete" Then Reply(ctx, "{""error_code"":""NOT_FOUND""}", 404, "application/json") : Return
            If parts.Length > 4 AndAlso parts(4) = "acknowledge" Then o("acknowledged") = True : Reply(ctx, "", 204) : Return
            Reply(ctx, New JsonObject From {{"order_id", CStr(o("order_id"))}, {"status", "AUTHORIZED"}, {"fraud_status", "ACCEPTED"},
                  {"merchant_reference1", CStr(o("merchant_reference1"))}, {"order_amount", CLng(o("order_amount"))}, {"billing_address", o("billing_address").DeepClone()}}.ToJsonString(), 200, "application/json")
        ElseIf ctx.Request.HttpMethod = "POST" Then
            If CStr(o("status")) <> "checkout_incomplete" Then Reply(ctx, "{""error_code"":""READ_ONLY_ORDER""}", 400, "application/json") : Return
            Dim sent = JsonNode.Parse(Body(ctx)).AsObject()
            For Each kv In sent.ToList()
                If kv.Key <> "order_id" AndAlso kv.Key <> "status" AndAlso kv.Key <> "html_snippet" Then o(kv.Key) = kv.Value?.DeepClone()
            Next
            If Not AmountsAddUp(ctx, o) Then Return
            Reply(ctx, o.ToJsonString(), 200, "application/json")
        Else
            Reply(ctx, o.ToJsonString(), 200, "application/json")
        End If
    End Sub

    ''' <summary>Klarna refuses an order whose order_amount is not the sum of its lines' total_amount.</summary>
    Function AmountsAddUp(ctx As HttpListenerContext, o As JsonObject) As Boolean
        Dim sum = If(o("order_lines")?.AsArray(), New JsonArray).Sum(Function(l) CLng(l("total_amount")))
        If sum = CLng(o("order_amount")) Then Return True
        Reply(ctx, "{""error_code"":""BAD_VALUE"",""error_messages"":[""Bad value: order_amount""]}", 400, "application/json")
        Return False
    End Function

    ''' <summary>The checkout iframe: GET shows the billing address form, POST completes the purchase.</summary>
    Sub Pay(ctx As HttpListenerContext, id As String)
        Dim o As JsonObject = Nothing
        If Not Orders.TryGetValue(id, o) Then Reply(ctx, "Unknown order", 404) : Return
        Dim names = {"given_name", "family_name", "street_address", "postal_code", "city", "email", "country"}
        If ctx.Request.HttpMethod <> "POST" OrElse Not Approved.ContainsKey(id) Then
            Reply(ctx, "<html><body><form method=""post"">" & If(ctx.Request.HttpMethod = "POST", "<h1>Purchase declined</h1>", "") &
                  String.Concat(names.Select(Function(n) "<input name=""" & n & """ value=""" & WebUtility.HtmlEncode(CStr(o("billing_address")?(n))) & """>")) &
                  "<button>Buy</button></form></body></html>", 200, "text/html; charset=utf-8")
            Return
        End If
        Dim f = Form(ctx), address As New JsonObject
        For Each n In names
            address(n) = If(f(n), "")
        Next
        If CStr(address("country")) = "" Then address("country") = CStr(o("purchase_country"))
        o("billing_address") = address
        o("status") = "checkout_complete"
        Using http As New Http.HttpClient
            http.PostAsync(CStr(o("merchant_urls")("push")).Replace("{checkout.order.id}", id), New Http.StringContent("")).Result.EnsureSuccessStatusCode()
        End Using
        ctx.Response.Redirect(CStr(o("merchant_urls")("confirmation")).Replace("{checkout.order.id}", id))
        ctx.Response.Close()
    End Sub
End Module
