' Stands in for Klarna Payments' API (payments/v1/sessions, payments/v1/authorizations/{token}/order) and
' for the authorize step that Klarna's browser library (Klarna.Payments.authorize) performs. Written from
' the project's callers: the Klarna.Rest.Core stand-in (stubs/Klarna/KlarnaRest.vb: HTTP Basic eid:key,
' checked against "klarna <eid> <key>" in merchants.txt, snake_case JSON) used by
' Payment/KlarnaPayments.vb (CreatePaymentSession, GetClientToken, ReturnWindow), and the
' startklarnapayments page's script. POST authorize with client_token approves only a session a test
' approved (key = session_id) and hands out a one-time authorization_token; the order created with it
' must carry the session's amount and comes back ACCEPTED with redirect_url = merchant_urls.confirmation.
Imports System.Collections.Concurrent
Imports System.Net
Imports System.Text.Json.Nodes

Module KlarnaPayments
    ReadOnly Sessions As New ConcurrentDictionary(Of String, JsonObject)
    ReadOnly Authorizations As New ConcurrentDictionary(Of String, JsonObject)

    Sub Handle(ctx As HttpListenerContext, rest As String)
        Dim parts = rest.Split("/"c), s As JsonObject = Nothing
        If rest = "authorize" Then
            Dim token = Form(ctx)("client_token")
            s = Sessions.Values.FirstOrDefault(Function(x) CStr(x("client_token")) = token)
            If s Is Nothing OrElse Not Approved.ContainsKey(CStr(s("session_id"))) Then Reply(ctx, "{""approved"":false,""show_form"":true}", 200, "application/json") : Return
            Dim auth = Guid.NewGuid.ToString
            Authorizations(auth) = s
            Reply(ctx, New JsonObject From {{"approved", True}, {"authorization_token", auth}}.ToJsonString(), 200, "application/json")
            Return
        End If
        If Not PaysonCheckout2.BasicAuthOk(ctx, "klarna") Then Reply(ctx, "{""error_code"":""UNAUTHORIZED""}", 401, "application/json") : Return
        If rest = "payments/v1/sessions" AndAlso ctx.Request.HttpMethod = "POST" Then
            s = JsonNode.Parse(Body(ctx)).AsObject()
            s("session_id") = Guid.NewGuid.ToString
            s("client_token") = Convert.ToBase64String(Guid.NewGuid.ToByteArray())
            Sessions(CStr(s("session_id"))) = s
            Reply(ctx, New JsonObject From {{"session_id", CStr(s("session_id"))}, {"client_token", CStr(s("client_token"))}}.ToJsonString(), 200, "application/json")
        ElseIf parts.Length = 4 AndAlso parts(2) = "sessions" AndAlso Sessions.TryGetValue(parts(3), s) Then
            Reply(ctx, s.ToJsonString(), 200, "application/json")
        ElseIf parts.Length = 5 AndAlso parts(2) = "authorizations" AndAlso parts(4) = "order" AndAlso Authorizations.TryRemove(parts(3), s) Then
            Dim order = JsonNode.Parse(Body(ctx)).AsObject()
            If CLng(order("order_amount")) <> CLng(s("order_amount")) Then Reply(ctx, "{""error_code"":""BAD_VALUE"",""error_messages"":[""order_amount differs from the authorization""]}", 400, "application/json") : Return
            Reply(ctx, New JsonObject From {{"order_id", Guid.NewGuid.ToString}, {"redirect_url", CStr(order("merchant_urls")?("confirmation"))}, {"fraud_status", "ACCEPTED"}}.ToJsonString(), 200, "application/json")
        Else
            Reply(ctx, "{""error_code"":""NOT_FOUND""}", 404, "application/json")
        End If
    End Sub
End Module
