' Stands in for Dibs' hosted payment window (D2 paymentweb/start.action) and its callback to the shop.
' Written from the project's callers: Handlers/Webshop/Payment/Dibs.vb (ShopWindow, ShopBooking and
' GenericWindow post their form here; ServerCall, ServerCallBooking and ServerCallGeneric read the callback).
' The window checks the form's MAC with the merchant's key from merchants.txt. For a payment a test
' approved (key = the orderid the shop sent) it posts the callback to callbackUrl (orderId, status
' ACCEPTED, transaction, cardTypeName, the shop's own test/s_mk/notifyurl fields handed back, MAC:
' lowercase hex HMAC-SHA256 over the fields sorted by name, key in hex) and sends the browser on to
' accepturl; otherwise it answers declined with a link back to cancelurl.
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text

Module Dibs
    Sub Window(ctx As HttpListenerContext, rest As String)
        Dim f = Form(ctx)
        Dim key = MerchantKey("dibs", f("merchant"))
        If key Is Nothing Then Reply(ctx, "Unknown merchant", 400) : Return
        Dim sent = f.AllKeys.Where(Function(k) k <> "MAC").Select(Function(k) (k, f(k)))
        If f("MAC") IsNot Nothing AndAlso f("MAC") <> Mac(key, sent) Then Reply(ctx, "Incorrect MAC", 400) : Return
        If Not Approved.ContainsKey(f("orderid")) Then
            Reply(ctx, "<html><body><h1>Payment declined</h1><a href=""" & WebUtility.HtmlEncode(f("cancelurl")) & """>Back</a></body></html>", 200, "text/html; charset=utf-8")
            Return
        End If
        Dim back As New List(Of (String, String)) From {("amount", f("amount")), ("cardTypeName", "VISA"), ("currency", f("currency")), ("merchant", f("merchant")),
            ("orderId", f("orderid")), ("status", "ACCEPTED"), ("transaction", Random.Shared.NextInt64(100000000, 999999999).ToString)}
        For Each k In {"test", "s_mk", "notifyurl"}
            If f(k) IsNot Nothing Then back.Add((k, f(k)))
        Next
        back.Add(("MAC", Mac(key, back)))
        Using http As New Http.HttpClient
            http.PostAsync(f("callbackUrl"), New Http.FormUrlEncodedContent(back.Select(Function(x) KeyValuePair.Create(x.Item1, x.Item2)))).Result.EnsureSuccessStatusCode()
        End Using
        ctx.Response.Redirect(f("accepturl"))
        ctx.Response.Close()
    End Sub

    ''' <summary>Lowercase hex HMAC-SHA256 over name=value&amp;... sorted by name; the key is written in hex.</summary>
    Function Mac(key As String, fields As IEnumerable(Of (String, String))) As String
        Dim text = String.Join("&", fields.OrderBy(Function(x) x.Item1, StringComparer.Ordinal).Select(Function(x) x.Item1 & "=" & x.Item2))
        Return Convert.ToHexString(HMACSHA256.HashData(Convert.FromHexString(key), Encoding.UTF8.GetBytes(text))).ToLowerInvariant()
    End Function
End Module
