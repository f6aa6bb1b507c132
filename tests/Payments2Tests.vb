Imports System.Net
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>Payments with Klarna (address lookup, invoice, Klarna Checkout, Klarna Payments), Payson Checkout 2 and Nets Easy through the providers' stand-in (stubs/Payments, keys in its merchants.txt); then the rules.</summary>
Public Class Payments2Tests
    ''' <summary>
    ''' Relative path prefix of the shop pages; every cart request below is built from it, for
    ''' example Shop &amp; "check-out.htm".
    ''' </summary>
    Const Shop As String = "/en/shop/"
    ''' <summary>
    ''' Reuses the provider base address from Payments1Tests, so both payment test classes talk to
    ''' the same provider pages.
    ''' </summary>
    Shared ReadOnly Stand As String = Payments1Tests.Stand
    ''' <summary>
    ''' Runs Setup once, when the class's shared fields are first used; Checkout asserts Ready,
    ''' which makes every test run the setup before building a cart.
    ''' </summary>
    Shared ReadOnly Ready As Boolean = Setup()

    ''' <summary>Switches on (idempotently) two delivery types of their own (20 free, 21 at 99) that allow these payments,
    ''' and the payments with the stand-in's merchant settings.</summary>
    Shared Function Setup() As Boolean
        CartTests.AddProduct(Unique("setup"), 1)
        ' Fills in SEK only where the standard currency is empty and leaves a currency that is
        ' already set alone; the freight check in ChangeDelivery expects amounts in kr.
        Sql(SiteDb, "UPDATE tbl_Webshop_Settings SET Currency_Standard = 'SEK' WHERE Currency_Standard = ''")
        ' Texts 9020 and 9021 give the two delivery types their English names; ON CONFLICT lets a
        ' rerun pass over rows that already exist.
        Sql(AdminDb, "INSERT INTO tbl_Texts_Standard (id, English) VALUES (9020, 'Pickup'), (9021, 'Express') ON CONFLICT (id) DO NOTHING")
        ' Both delivery types list the payment ids 5, 16, 17, 18 and 19, the same ids the loop
        ' below creates, so each payment is offered with each delivery.
        Sql(AdminDb, "INSERT INTO tbl_Webshop_DeliveryTypes (id, Name, TextId, PaymentTypes, Areas, Active) VALUES (20, 'Pickup', 9020, '5;16;17;18;19', '1;0;0', true), (21, 'Express', 9021, '5;16;17;18;19', '1;0;0', true) ON CONFLICT (id) DO NOTHING")
        For Each d In {20, 21}
            ' Adds one fee row per delivery only if none exists: 20 gets fee 0 and 21 gets 99, the
            ' amount ChangeDelivery later finds in the price.
            Sql(SiteDb, "INSERT INTO tbl_Webshop_DeliveryPayment (DeliveryId, Fee, OnlyDomestic, Sort) SELECT @p0, @p1, true, 3 WHERE NOT EXISTS (SELECT 1 FROM tbl_Webshop_DeliveryPayment WHERE DeliveryId = @p0)", d, If(d = 20, 0, 99))
        Next
        ' Each triple holds a payment id, its pipe-separated merchant settings, passed on as they
        ' are, and a display name.
        For Each p In {({5, "90005|k7Qm2Xv9LpR4sT8w|43|1", "Klarna invoice"}), ({16, "90006|3f8c1e52-7d4a-4b9e-a1c6-5e2d9b0f7a31|gray", "Payson Checkout"}),
                       ({17, "90005|k7Qm2Xv9LpR4sT8w|True||False|False", "Klarna Checkout"}), ({18, "90007|live-secret-key-5b2f8e1c9d3a4f6b|ck|1", "Nets Easy"}),
                       ({19, "90005|k7Qm2Xv9LpR4sT8w|43|1", "Klarna pay later"})}
            ' TextId becomes 9000 + id, for example 9016 for payment 16, and DeliveryTypes '20;21'
            ' ties the payment back to the two delivery types; an existing row keeps its old
            ' values.
            Sql(AdminDb, "INSERT INTO tbl_Webshop_PaymentTypes (id, Name, TextId, Company, Pic, Sort, DeliveryTypes, OnlyDomestic, HasSettings, Active) VALUES (@p0, @p1, 9000 + @p0, @p1, '', 0, '20;21', false, true, true) ON CONFLICT (id) DO NOTHING", p(0), p(2))
            ' The settings string reaches the site through the same PaymentOn helper that
            ' Payments1Tests uses, with 0 as its second argument.
            Payments1Tests.PaymentOn(CInt(p(0)), 0, CStr(p(1)), CStr(p(2)))
        Next
        ' Follows the table writes above with Changed for the settings and delivery data types.
        Changed("DataTypes.Webshop.Settings", "DataTypes.Webshop.Deliverytypes", "DataTypes.Webshop.DeliverytypesCustomer")
        ' The returned True becomes Ready.
        Return True
    End Function

    ''' <summary>A cart with one product of Price, delivery 20 and the payment chosen, the address saved as the page's script saves it.</summary>
    Shared Function Checkout(Payment As Integer, Price As Double, Mail As String, Optional OrgNo As String = "") As CookieContainer
        Assert.True(Ready)
        Dim jar As New CookieContainer
        ' A fresh cookie jar gives each call its own cart, holding one newly added product at the
        ' requested price.
        CartTests.Feed(jar, "a=addtocart&amount=1&product=" & CartTests.AddProduct(Unique("p2"), Price))
        ' Posting the delivery and payment choice must answer 302; the next line then loads the
        ' checkout page in the same jar.
        Assert.Equal(302, Request(Shop & "check-out.htm", "DeliveryType=20&PaymentType=" & Payment, Cookies:=jar).Status)
        Request(Shop & "check-out.htm", Cookies:=jar)
        For Each f In {"FirstName=Ann", "LastName=Berg", "PostAddress1=Street 1", "PostZip=12345", "PostCity=Town", "Mail=" & Mail, "OrgNo=" & OrgNo}
            ' Saves the address one field per request, as the page's script does: each entry
            ' splits at '=' into field name and value, and the value is URL-escaped, so "Mail=a@b"
            ' sends field Mail with value a%40b; an empty OrgNo saves an empty value.
            Request(Shop & "checkouttemp.system.xml", "a=delivery_address_save&field=" & f.Split("="c)(0) & "&value=" & Uri.EscapeDataString(f.Split("="c)(1)), Cookies:=jar)
        Next
        Return jar
    End Function

    ''' <summary>The order created for the cart: payment, payment status and transaction status.</summary>
    Shared Function OrderRow(Jar As CookieContainer) As String
        ' Joins payment, payment status and transaction status with spaces, for example "5 0 4";
        ' the tests that expect no order assert that this returns Nothing.
        Return CStr(Sql(SiteDb, "SELECT Payment || ' ' || PaymentStatus || ' ' || TransactStatus FROM tbl_Webshop_Order WHERE OrderGuid = @p0", CartTests.CartGuid(Jar)))
    End Function

    Shared Function MailTo(Mail As String) As Boolean
        Return IO.Directory.GetFiles(MailFolder).Any(Function(f) IO.File.ReadAllText(f).Contains("<" & Mail & ">"))
    End Function

    ''' <summary>The provider's page the snippet or redirect points at, read and posted (the buyer paying) after the test approved Key.</summary>
    Shared Function PayAt(Url As String, Key As String, Optional Form As String = "x=1") As Reply
        ' Approving Key before the buyer's post is what makes the provider accept the payment;
        ' without it the post is declined, as UnpaidNetsEasy shows.
        Payments1Tests.Approve(Key)
        ' Form defaults to "x=1", so the provider page is always posted, never just fetched.
        Return Request(Url, Form)
    End Function

    ''' <summary>The embedded checkout's feeds: delivery 21 chosen, its freight (99 incl. VAT) comes back in the price.</summary>
    Shared Sub ChangeDelivery(Jar As CookieContainer, Prefix As String)
        ' Prefix chooses the embedded checkout's feeds ("klarnaco" or "payson"); delivery 21 must
        ' be accepted with result="ok" before the price is read.
        Assert.Contains("result=""ok""", Request(Shop & Prefix & "-deliverytype-set.system.xml?d=21", "x=1", Cookies:=Jar).Body)
        Dim price = Request(Shop & Prefix & "-price.system.xml", "x=1", Cookies:=Jar).Body
        ' The freight of 99 including VAT appears as 79,2 kr excluding VAT (99 / 1.25), with a
        ' decimal comma, inside HTML-escaped markup in the XML.
        Assert.Contains("<FreightName>Express</FreightName><FreightAmount>&lt;span class=""PriceExclVAT""&gt;&lt;span class=""PriceText""&gt;79,2 kr", price)
    End Sub

    Shared Function Iframe(Html As String) As String
        ' Takes the first iframe src and HTML-decodes it, so &amp; in its query becomes &; with no
        ' iframe the result is an empty string.
        Return WebUtility.HtmlDecode(Regex.Match(Html, "<iframe src=""([^""]+)""").Groups(1).Value)
    End Function

    <Fact>
    Public Sub KlarnaAddressLookup_FillsTheAddress()
        Dim jar = Checkout(5, 100, "lookup@example.com")
        Dim xml = Request(Shop & "getaddress-klarna.system.xml", "nr=4103219202", Cookies:=jar).Body
        Assert.Contains("<Firstname>Testperson-se</Firstname>", xml)
        Assert.Contains("<Street>Stårgatan 1</Street>", xml)
        ' The looked-up city then shows as a field value on the checkout page, so the lookup was
        ' saved to the cart's address.
        Assert.Contains("value=""Ankeborg""", Request(Shop & "check-out.htm", Cookies:=jar).Body)
    End Sub

    <Fact>
    Public Sub KlarnaInvoice_ReservesAndCreatesTheOrder()
        ' A random nine-digit number followed by "1" gives a ten-digit number unique to this run,
        ' for example 123456789 gives "1234567891"; it is saved as OrgNo and approved as the key.
        Dim mail = Unique("ki") & "@example.com", pno = New Random().Next(100000000, 999999999).ToString & "1"
        Dim jar = Checkout(5, 100, mail, pno)
        ' Validate first, then approve the number, then post the valid step, which must answer 200
        ' once the reservation succeeds.
        Request(Shop & "check-out.htm?step=validate", "x=1", Cookies:=jar)
        Payments1Tests.Approve(pno)
        Assert.Equal(200, Request(Shop & "check-out.htm?step=valid", "x=1", Cookies:=jar).Status)
        Assert.Equal("5 0 4", OrderRow(jar))
        Assert.True(MailTo(mail))
    End Sub

    <Fact>
    Public Sub KlarnaCheckout_SnippetFeedsAndPushCreateTheOrder()
        Dim mail = Unique("kco") & "@example.com"
        Dim jar = Checkout(17, 100, mail)
        ' The checkout page embeds the provider page in an iframe; the last path segment of its
        ' address is the key PayAt approves.
        Dim pay = Iframe(Request(Shop & "check-out.htm", Cookies:=jar).Body)
        Assert.Contains("/klarnaco/pay/", pay)
        ChangeDelivery(jar, "klarnaco")
        ' After the delivery change the checkout feed must still answer Ok.
        Assert.Contains("""Text"":""Ok""", Request(Shop & "klarna-co.system.xml", "x=1", Cookies:=jar).Body)
        Dim r = PayAt(pay, pay.Substring(pay.LastIndexOf("/"c) + 1), "given_name=Ann&family_name=Berg&street_address=Street+1&postal_code=12345&city=Town&country=se&email=" & mail)
        ' The provider sends the buyer back to the finished step with its own order id in the
        ' query.
        Assert.Contains("step=finished&klarna_order_id=", r.Location)
        Assert.Equal("17 1 301", OrderRow(jar))
        Assert.True(MailTo(mail))
    End Sub

    <Fact>
    Public Sub KlarnaPayments_AuthorizedSessionBecomesTheOrder()
        Dim mail = Unique("kp") & "@example.com"
        Dim jar = Checkout(19, 100, mail)
        Request(Shop & "check-out.htm?step=validate", "x=1", Cookies:=jar)
        ' The validate step stores the payment session in TransactCardtype with the prefix
        ' "sessionid:"; Substring(10) removes those ten characters and leaves the session key
        ' approved below.
        Dim session = CStr(Sql(SiteDb, "SELECT TransactCardtype FROM tbl_Webshop_Order_Temp WHERE OrderGuid = @p0", CartTests.CartGuid(jar)))
        Assert.StartsWith("sessionid:", session)
        Request(Shop & "check-out.htm?step=valid", "x=1", Cookies:=jar)
        Dim page = Request("/startklarnapayments.system.htm?ismobile=false", Cookies:=jar).Body
        ' The start page carries the client token inside a script, as client_token: '...'; the
        ' authorize call posts it back.
        Dim token = Regex.Match(page, "client_token: '([^']+)'").Groups(1).Value
        Dim auth = Newtonsoft.Json.Linq.JObject.Parse(PayAt(Stand & "/klarnapayments/authorize", session.Substring(10), "client_token=" & WebUtility.UrlEncode(token)).Body)
        ' The return address is requested without the cookie jar, so the order is found through og
        ' in the query, not through the session.
        Dim back = Request("/returnklarnapayments.system.htm?og=" & CartTests.CartGuid(jar) & "&status=success&authorization_token=" & CStr(auth("authorization_token")), "x=1")
        Assert.Contains("step=finished&og=", back.Body)
        Assert.Equal("19 1 4", OrderRow(jar))
        Assert.True(MailTo(mail))
    End Sub

    <Fact>
    Public Sub PaysonCheckout2_SnippetFeedsAndNotificationCreateTheOrder()
        Dim mail = Unique("pco") & "@example.com"
        Dim jar = Checkout(16, 100, mail)
        ChangeDelivery(jar, "payson")
        ' The first call of the feed must load the checkout, answering with a load element.
        Dim xml = Request(Shop & "payson-co2.system.xml", "x=1", Cookies:=jar).Body
        Assert.Contains("<pco2 p=""load"">", xml)
        ' The XML carries the HTML escaped, so it is decoded once here and the iframe src once
        ' more inside Iframe.
        Dim pay = Iframe(WebUtility.HtmlDecode(xml))
        Dim rows = Function()
                       Using w As New WebClient
                           w.Headers("Authorization") = "Basic " & Convert.ToBase64String(Text.Encoding.UTF8.GetBytes("90006:3f8c1e52-7d4a-4b9e-a1c6-5e2d9b0f7a31"))
                           ' Reads the checkout from the provider with basic authentication and
                           ' counts its order items, using the /checkouts/ path in place of /pay/.
                           Return Newtonsoft.Json.Linq.JObject.Parse(w.DownloadString(pay.Replace("/pay/", "/checkouts/")))("order")("items").Count()
                       End Using
                   End Function
        Dim loaded = rows()
        Assert.Contains("<pco2 p=""update"">", Request(Shop & "payson-co2.system.xml", "x=1", Cookies:=jar).Body)
        ' The second feed call only updates, and the item count stays the same, so repeated
        ' updates add no duplicate lines.
        Assert.Equal(loaded, rows())
        Dim r = PayAt(pay, pay.Substring(pay.LastIndexOf("/"c) + 1), "firstName=Ann&lastName=Berg&street=Street+1&postalCode=12345&city=Town&countryCode=SE&email=" & mail)
        Assert.Contains("step=finished&og=" & CartTests.CartGuid(jar), r.Location)
        Assert.Equal("16 1 201", OrderRow(jar))
        Assert.True(MailTo(mail))
    End Sub

    <Fact>
    Public Sub NetsEasy_HostedPageAndWebhookCreateTheOrder()
        Dim mail = Unique("ne") & "@example.com"
        Dim jar = Checkout(18, 100, mail)
        Request(Shop & "check-out.htm?step=validate", "x=1", Cookies:=jar)
        Dim hosted = Request(Shop & "check-out.htm?step=valid", "x=1", Cookies:=jar).Location
        Assert.StartsWith(Stand & "/netseasy/hosted?paymentId=", hosted)
        Dim id = Regex.Match(hosted, "paymentId=(\w+)").Groups(1).Value
        ' the shop asks Nets for the payment's state (as the finished page does) while the webhook comes in
        Dim checks = Enumerable.Range(1, 12).Select(Function(i) Threading.Tasks.Task.Run(Sub()
                                                                                         ' Twelve status checks start 100 to 1200
                                                                                         ' milliseconds apart, so they run while the payment
                                                                                         ' post and its webhook arrive.
                                                                                         Threading.Thread.Sleep(i * 100)
                                                                                         Request("/neasy-notify-internal.system.htm?checkout=" & id & "&localcall=true")
                                                                                     End Sub)).ToArray
        Dim r = PayAt(hosted, id, "paymentId=" & id)
        ' Waits for every check before asserting, so no late check can create an order after the
        ' counts are read.
        Threading.Tasks.Task.WaitAll(checks)
        Assert.Contains("step=finished&og=" & CartTests.CartGuid(jar), r.Location)
        Assert.Equal("18 1 402", OrderRow(jar))
        ' Even with the checks racing the webhook, only one order row may exist for the cart.
        Assert.Equal(1, CInt(Sql(SiteDb, "SELECT count(*) FROM tbl_Webshop_Order WHERE OrderGuid = @p0", CartTests.CartGuid(jar))))
        ' Counts the mails instead of testing for one, because a second confirmation would still
        ' pass MailTo.
        Assert.Equal(1, IO.Directory.GetFiles(MailFolder).Count(Function(f) IO.File.ReadAllText(f).Contains("<" & mail & ">")))
    End Sub

    ''' <summary>A Nets Easy payment the buyer did not complete leaves no order; the confirmation page says it waits.</summary>
    <Fact>
    Public Sub UnpaidNetsEasy_NoOrderAndTheShopWaits()
        Dim jar = Checkout(18, 100, "unpaid@example.com")
        Request(Shop & "check-out.htm?step=validate", "x=1", Cookies:=jar)
        Dim hosted = Request(Shop & "check-out.htm?step=valid", "x=1", Cookies:=jar).Location
        ' The key is never approved, so the provider declines the hosted payment.
        Assert.Contains("Payment declined", Request(hosted, "paymentId=" & Regex.Match(hosted, "paymentId=(\w+)").Groups(1).Value).Body)
        Dim page = Request(Shop & "check-out.htm?step=finished&og=" & CartTests.CartGuid(jar), Cookies:=jar).Body
        Assert.Null(OrderRow(jar))
        ' The finished page still renders and carries "r=true" while no order exists.
        Assert.Contains("r=true", page)
    End Sub

    ''' <summary>The shop believes the provider's own record, not the caller: a Klarna Payments return that was cancelled or
    ''' carries a token never authorized, and a Payson notification for a checkout still unpaid, leave no order.</summary>
    <Fact>
    Public Sub Rules_UnconfirmedReturnsAndNotificationsLeaveNoOrder()
        Dim jar = Checkout(19, 100, "kpforged@example.com")
        Request(Shop & "check-out.htm?step=validate", "x=1", Cookies:=jar)
        Dim back = "/returnklarnapayments.system.htm?og=" & CartTests.CartGuid(jar)
        ' A cancelled return sends the buyer back to the checkout page.
        Assert.Contains("/check-out.htm", Request(back & "&status=cancel", "x=1").Body)
        ' A success return with a token the provider never issued must not create the order
        ' either.
        Request(back & "&status=success&authorization_token=forged", "x=1")
        Assert.Null(OrderRow(jar))
        ' The same variable now holds a new cart paying with Payson Checkout.
        jar = Checkout(16, 100, "pcounpaid@example.com")
        Dim pay = Iframe(WebUtility.HtmlDecode(Request(Shop & "payson-co2.system.xml", "x=1", Cookies:=jar).Body))
        ' The notification names the checkout but the buyer never paid, so no order may appear.
        Request("/pco2-notify.system.htm?checkout=" & pay.Substring(pay.LastIndexOf("/"c) + 1), "x=1")
        Assert.Null(OrderRow(jar))
    End Sub
End Class
