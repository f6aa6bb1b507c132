' Stands in for Payson Checkout 2.0's API (POST/GET/PUT /2.0/checkouts) and its embedded checkout page.
' Written from the project's callers: the PaysonIntegrationCO2 stand-in (stubs/Payson/PaysonCheckout2.vb:
' HTTP Basic agentId:apiKey, checked against "paysonco2 <agentId> <key>" in merchants.txt, camelCase
' JSON) used by the payson-co2 feed and the pco2-notify handler. A new checkout is "created" with a
' snippet (an iframe of the checkout page here). The checkout page (POST, as the buyer pays) sets it
' readyToShip with a purchaseId only when a test approved the checkout's id, calls
' merchant.notificationUri?checkout=<id> and sends the browser to merchant.confirmationUri.
Imports System.Collections.Concurrent
Imports System.Net
Imports System.Text.Json.Nodes

Module PaysonCheckout2
    ReadOnly Checkouts As New ConcurrentDictionary(Of String, JsonObject)(StringComparer.OrdinalIgnoreCase)

    Sub Handle(ctx As HttpListenerContext, rest As String)
        Dim id = rest.Substring(rest.IndexOf("/"c) + 1)
        If rest.StartsWith("pay/") Then
            Pay(ctx, id) : Return
        End If
        If Not BasicAuthOk(ctx, "paysonco2") Then Reply(ctx, "{""message"":""Unauthorized""}", 401, "application/json") : Return
        Dim c As JsonObject = Nothing
        If rest = "checkouts" AndAlso ctx.Request.HttpMethod = "POST" Then
            c = JsonNode.Parse(Body(ctx)).AsObject()
            id = Guid.NewGuid.ToString
            c("id") = id
            c("status") = "created"
            c("snippet") = "<iframe src=""http://" & ctx.Request.Url.Authority & "/paysonco2/pay/" & id & """></iframe>"
            Checkouts(id) = c
            ctx.Response.AddHeader("Location", "http://" & ctx.Request.Url.Authority & "/paysonco2/checkouts/" & id)
            Reply(ctx, "", 201)
        ElseIf Not rest.StartsWith("checkouts/") OrElse Not Checkouts.TryGetValue(id, c) Then
            Reply(ctx, "{""message"":""Checkout not found""}", 404, "application/json")
        ElseIf ctx.Request.HttpMethod = "PUT" Then
            Dim sent = JsonNode.Parse(Body(ctx)).AsObject()
            If CStr(c("status")) <> "created" Then Reply(ctx, "{""message"":""Checkout can no longer be changed""}", 400, "application/json") : Return
            c("order")("items") = sent("order")("items").DeepClone()
            Reply(ctx, c.ToJsonString(), 200, "application/json")
        Else
            Reply(ctx, c.ToJsonString(), 200, "application/json")
        End If
    End Sub

    ''' <summary>The embedded checkout: GET shows it, POST is the buyer paying.</summary>
    Sub Pay(ctx As HttpListenerContext, id As String)
        Dim c As JsonObject = Nothing
        If Not Checkouts.TryGetValue(id, c) Then Reply(ctx, "Unknown checkout", 404) : Return
        If ctx.Request.HttpMethod <> "POST" OrElse Not Approved.ContainsKey(id) Then
            Reply(ctx, "<html><body><form method=""post"">" & If(ctx.Request.HttpMethod = "POST", "<h1>Payment declined</h1>", "") & "<button>Pay</button></form></body></html>", 200, "text/html; charset=utf-8")
            Return
        End If
        c("status") = "readyToShip"
        c("purchaseId") = Random.Shared.Next(1000000, 9999999)
        Using http As New Http.HttpClient
            http.PostAsync(CStr(c("merchant")("notificationUri")) & "?checkout=" & id, New Http.StringContent("")).Result.EnsureSuccessStatusCode()
        End Using
        ctx.Response.Redirect(CStr(c("merchant")("confirmationUri")))
        ctx.Response.Close()
    End Sub

    ''' <summary>HTTP Basic user:password matches "provider user password" in merchants.txt.</summary>
    Function BasicAuthOk(ctx As HttpListenerContext, provider As String) As Boolean
        Dim h = ctx.Request.Headers("Authorization")
        If h Is Nothing OrElse Not h.StartsWith("Basic ") Then Return False
        Dim up = Text.Encoding.UTF8.GetString(Convert.FromBase64String(h.Substring(6))).Split(":"c, 2)
        Return up.Length = 2 AndAlso MerchantKey(provider, up(0)) = up(1)
    End Function
End Module
