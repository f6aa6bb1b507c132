Imports System.Net
Imports System.Web
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>Payments with Dibs, Payson 1.0, PayPal and Handelsbanken through the providers'
''' stand-in (stubs/Payments on 127.0.0.1:8090, merchant keys as in stubs/Payments/merchants.txt); then
''' the signature and amount rules.</summary>
Public Class Payments1Tests
    ''' <summary>
    ''' The payments server's base URL comes from the PAYMENTS_URL environment variable and falls
    ''' back to a local port when it is unset.
    ''' </summary>
    Friend Shared ReadOnly Stand As String = If(Environment.GetEnvironmentVariable("PAYMENTS_URL"), "http://127.0.0.1:8090")
    ''' <summary>
    ''' A colon-separated list of hex bytes; the OSN test converts each pair into one key byte.
    ''' </summary>
    Const HbKey As String = "9b:4a:81:aa:00:9d:c5:ea:8b:cb:c6:e7:b5:15:36:33:94:e2:80:4e:4f:1a:9e:6c:79:e5:13:42:d3:f5:a3:f1"
    Friend Const DibsKey As String = "448baa6b3b1262f778fa54d976641e06b76778dc32200ed3c1fd665524ad1fe8"

    ''' <summary>Switches a payment type on for the shop (0) or bookings (1) with the stand-in's merchant settings.</summary>
    Shared Sub PaymentOn(PaymentId As Integer, UseFor As Integer, Settings As String, Name As String)
        ' The cached lists are dropped only when a row changed: a list dropped under another test's running page breaks that page.
        Dim done = {Sql(AdminDb, "INSERT INTO tbl_Webshop_PaymentTypes (id, Name, TextId, Company, Pic, Sort, DeliveryTypes, OnlyDomestic, HasSettings, Active) SELECT @p0, @p1, 9000 + @p0, @p1, '', 0, '2', false, true, true WHERE NOT EXISTS (SELECT 1 FROM tbl_Webshop_PaymentTypes WHERE id = @p0) RETURNING id", PaymentId, Name),
            Sql(AdminDb, "INSERT INTO tbl_Texts_Standard (id, English) VALUES (9000 + @p0, @p1) ON CONFLICT (id) DO NOTHING RETURNING id", PaymentId, Name),
            Sql(SiteDb, "INSERT INTO tbl_Webshop_DeliveryPayment (PaymentId, UseFor, Settings) SELECT @p0, @p1, @p2 WHERE NOT EXISTS (SELECT 1 FROM tbl_Webshop_DeliveryPayment WHERE PaymentId = @p0 AND UseFor = @p1) RETURNING PaymentId", PaymentId, UseFor, Settings),
            Sql(SiteDb, "UPDATE tbl_Webshop_DeliveryPayment SET Settings = @p2 WHERE PaymentId = @p0 AND UseFor = @p1 AND Settings <> @p2 RETURNING PaymentId", PaymentId, UseFor, Settings)}
        ' Each of the four statements returns a value only when it wrote a row. The type and its
        ' text, with id 9000 + PaymentId, are inserted only if missing, the settings row likewise,
        ' and Settings is updated only where it differs. A repeat call with the same settings gets
        ' four Nothings and skips Changed.
        If done.Any(Function(x) x IsNot Nothing) Then Changed("DataTypes.Webshop.CustomerPayment.Settings", "DataTypes.Webshop.PaymenttypesCustomer", "DataTypes.Webshop.Paymenttypes", "DataTypes.TextsStandard")
    End Sub

    ''' <summary>Submits the page's auto-posting form as the browser's script does.</summary>
    Shared Function SubmitForm(Page As String) As Reply
        Dim action = WebUtility.HtmlDecode(Regex.Match(Page, "<form [^>]*action=""([^""]*)""").Groups(1).Value)
        ' The pattern needs type, name and value in that order on each hidden input; each value is
        ' HTML-decoded, then URL-encoded into the body.
        Dim fields = Regex.Matches(Page, "<input type=""hidden"" name=""([^""]+)"" value=""([^""]*)""").Cast(Of Match)().
            Select(Function(m) m.Groups(1).Value & "=" & WebUtility.UrlEncode(WebUtility.HtmlDecode(m.Groups(2).Value)))
        Return Request(action, String.Join("&", fields))
    End Function

    Shared Sub Approve(Key As String)
        ' Without a prior approval for the key, the payment window's post comes back declined, as
        ' the Rules tests show. Depending on the type, the key is the window's orderid, the order
        ' guid or the temporary order number.
        Request(Stand & "/control/approve", "key=" & WebUtility.UrlEncode(Key))
    End Sub

    Shared Function Field(Page As String, Name As String) As String
        ' The value must follow the name attribute directly; a missing field gives an empty
        ' string.
        Return WebUtility.HtmlDecode(Regex.Match(Page, "name=""" & Name & """ value=""([^""]*)""").Groups(1).Value)
    End Function

    Const Shop As String = "/en/shop/"

    ''' <summary>A cart of two new products (price 100) checked out with the payment type (switched on with Settings) on delivery 2 (Feed: a further form for the
    ''' checkout feed); gives the cookie jar, the order guid and the reply to the review if it redirects, else to the valid step.</summary>
    Shared Function CheckOut(PaymentId As Integer, Settings As String, Name As String, ByRef Guid As String, ByRef Jar As CookieContainer, Optional Feed As String = Nothing) As Reply
        PaymentOn(PaymentId, 0, Settings, "Provider " & PaymentId)
        Jar = CartTests.FilledCheckout(Name, 100, 2, Name & "@example.com")
        ' PaymentTypes is a semicolon list, and both sides are wrapped in ; so that id 1 is not
        ' found inside 12. With 7;12, id 1 is appended as 7;12;1, while id 12 updates nothing,
        ' returns Nothing and skips Changed.
        If Sql(AdminDb, "UPDATE tbl_Webshop_DeliveryTypes SET PaymentTypes = PaymentTypes || ';' || @p0 WHERE id = 2 AND ';' || PaymentTypes || ';' NOT LIKE '%;' || @p0 || ';%' RETURNING id", CStr(PaymentId)) IsNot Nothing Then
            Changed("DataTypes.Webshop.Deliverytypes", "DataTypes.Webshop.DeliverytypesCustomer")
        End If
        Assert.Equal(302, Request(Shop & "check-out.htm", "DeliveryType=2&PaymentType=" & PaymentId, Cookies:=Jar).Status)
        ' Feed, when given, is posted to the checkout feed, which must answer with status ok.
        If Feed IsNot Nothing Then Assert.Contains("<status>ok</status>", Request(Shop & "checkouttemp.system.xml", Feed, Cookies:=Jar).Body)
        Guid = CartTests.CartGuid(Jar)
        Dim review = Request(Shop & "check-out.htm?step=validate", "x=1", Cookies:=Jar)
        ' A 302 from the validate step is the redirect toward the payment; otherwise the valid
        ' step is posted and its reply is returned.
        Return If(review.Status = 302, review, Request(Shop & "check-out.htm?step=valid", "x=1", Cookies:=Jar))
    End Function

    ''' <summary>The order row's payment and transaction status, whether it has a transaction, its card type, and whether the confirmation went to the buyer.</summary>
    Shared Function Paid(Guid As String, Name As String) As String
        ' The unique buyer name makes the angle-bracketed address specific to this test's order
        ' mail.
        Dim mailed = IO.Directory.GetFiles(MailFolder).Any(Function(f) IO.File.ReadAllText(f).Contains("<" & Name & "@example.com>"))
        ' The columns are joined with spaces, and Transact > 0 turns into true or false as text,
        ' giving for example 1 2 true TEST - VISA mailed.
        Return CStr(Sql(SiteDb, "SELECT PaymentStatus || ' ' || TransactStatus || ' ' || (Transact > 0) || ' ' || TransactCardtype FROM tbl_Webshop_Order WHERE OrderGuid = @p0", Guid)) & If(mailed, " mailed", "")
    End Function

    ''' <summary>Follows a redirect to the site with the visitor's cookies.</summary>
    Shared Function Follow(Location As String, Jar As CookieContainer) As Reply
        ' The Location is resolved against BaseUrl and only its path and query are kept, so
        ' relative and absolute site URLs both become a site path.
        Return Request(New Uri(New Uri(BaseUrl), Location).PathAndQuery, Cookies:=Jar)
    End Function

    ''' <summary>Follows the return to the shop (a GET, or a POST of Form) and checks that the confirmation shows the order's number.</summary>
    Shared Sub Confirmation(Location As String, Jar As CookieContainer, Guid As String, Optional Form As String = Nothing)
        Dim page = Request(New Uri(New Uri(BaseUrl), Location).PathAndQuery, Form, Cookies:=Jar).Body
        Assert.Contains("<td>" & Sql(SiteDb, "SELECT OrderNo FROM tbl_Webshop_Order WHERE OrderGuid = @p0", Guid).ToString & "</td>", page)
    End Sub

    <Fact>
    Public Sub DibsShop_CardPaymentMarksTheOrderPaid()
        Dim name = Unique("dibs"), guid = "", jar As CookieContainer = Nothing
        Dim start = CheckOut(7, "90001|" & DibsKey & "|1|SEK|1", name, guid, jar)
        Assert.Contains("/startshopdibs.system.htm?", start.Location)
        Dim window = Follow(start.Location, jar).Body
        ' For type 7, the window's orderid field is the approval key.
        Approve(Field(window, "orderid"))
        Dim accepted = SubmitForm(window)
        Assert.Contains("step=finished&og=" & guid, accepted.Location)
        Confirmation(accepted.Location, jar, guid)
        Assert.Equal("1 2 true TEST - VISA mailed", Paid(guid, name))
    End Sub

    <Fact>
    Public Sub Payson_IpnMarksTheOrderPaid()
        Dim name = Unique("payson"), guid = "", jar As CookieContainer = Nothing
        ' Type 8 redirects straight to the payments server's paySecure page, and its approval is
        ' keyed by the order guid.
        Dim start = CheckOut(8, "90003|5b1e2c7a-0d4f-4c1b-9a33-2f6e8d1c7b40|shop@example.com|Shop|Owner", name, guid, jar).Location
        Approve(guid)
        Assert.StartsWith(Stand & "/payson/paySecure/?token=", start)
        Confirmation(Request(start).Location, jar, guid)
        ' The card type column holds the token, the text after the last = in the start URL:
        ' ?token=abc gives abc.
        Assert.Equal("1 2 true " & start.Split("="c).Last() & " mailed", Paid(guid, name))
    End Sub

    <Fact>
    Public Sub PayPalExpress_ApprovedTokenIsCharged()
        Dim name = Unique("paypal"), guid = "", jar As CookieContainer = Nothing
        Dim start = CheckOut(14, "shop90004_api1.example.com|6QX4K8TLM2R9WZ7B|SIG|true", name, guid, jar)
        Assert.StartsWith(Stand & "/paypal/cgi-bin/webscr?cmd=_express-checkout&token=", start.Location)
        ' For type 14, approval is keyed by OrderNo from the temporary order table.
        Approve(CStr(Sql(SiteDb, "SELECT OrderNo FROM tbl_Webshop_Order_Temp WHERE OrderGuid = @p0", guid)))
        ' The buyer details are appended to the start URL as query fields; the reply redirects
        ' back to the site's review form.
        Dim back = Request(start.Location & "&FIRSTNAME=Ann&LASTNAME=" & name & "&EMAIL=" & name & "@example.com&PAYMENTREQUEST_0_SHIPTOSTREET=Street+1" &
            "&PAYMENTREQUEST_0_SHIPTOZIP=12345&PAYMENTREQUEST_0_SHIPTOCITY=Town&PAYMENTREQUEST_0_SHIPTOCOUNTRYCODE=SE")
        Assert.Contains("formaction=""?step=valid""", Follow(back.Location, jar).Body)
        ' Posting x=1 to the valid step charges the approved token and shows the confirmation.
        Confirmation(Shop & "check-out.htm?step=valid", jar, guid, "x=1")
        Assert.Matches("^1 2 false TID=\w+&STA=Completed&PEND=None mailed$", Paid(guid, name))
    End Sub

    ''' <summary>A Handelsbanken card payment (12, campaign -1) up to the bank's kassa page, as the shop's start page posts it.</summary>
    Shared Function AtKassa(Name As String, ByRef Guid As String, ByRef Jar As CookieContainer) As String
        PaymentOn(11, 0, "90002|" & HbKey & "|1|user|secret", "Handelsbanken")
        ' The feed saves campaign value -1, which the card type column later shows as
        ' Extcampid:-1.
        Dim start = CheckOut(12, "90002|" & HbKey & "|1|user|secret", Name, Guid, Jar, "a=handelsbanken_partpayment_save&value=-1")
        Assert.Contains("/startshophandelsbanken.system.htm?", start.Location)
        Return Follow(start.Location, Jar).Body
    End Function

    <Fact>
    Public Sub HandelsbankenKassa_NoticeCreatesTheOrder()
        Dim name = Unique("hb"), guid = "", jar As CookieContainer = Nothing
        Dim kassa = AtKassa(name, guid, jar)
        Approve(CStr(Sql(SiteDb, "SELECT OrderNo FROM tbl_Webshop_Order_Temp WHERE OrderGuid = @p0", guid)))
        Dim back = Follow(SubmitForm(kassa).Location, jar).Body
        ' The returned page moves on by script, so the confirmation URL is taken from its
        ' window.location assignment.
        Confirmation(Regex.Match(back, "window.location='([^']*)'").Groups(1).Value, jar, guid)
        Assert.Equal("0 102 false Extcampid:-1 mailed", Paid(guid, name))
    End Sub

    ''' <summary>A payment the bank declines returns the buyer to the checkout form and leaves no order; a forged approval (wrong MAC) is refused.</summary>
    <Fact>
    Public Sub Rules_HandelsbankenKassa_DeclinedOrForgedReturnLeavesNoOrder()
        Dim guid = "", jar As CookieContainer = Nothing
        ' Without an approval, the kassa post returns with result=no, and that return sends the
        ' buyer back to the checkout page by script.
        Dim back = SubmitForm(AtKassa(Unique("hbno"), guid, jar)).Location
        Assert.Contains("&result=no", back)
        Assert.Contains("window.location='" & BaseUrl & Shop & "check-out.htm';", Follow(back, jar).Body)
        ' Rewriting the query to an approved status with a bogus MAC must give 500, and no final
        ' order row may exist afterwards.
        Assert.Equal(500, Follow(back.Replace("result=no&status=4", "result=yes&status=2&mac=AAAA"), jar).Status)
        Assert.Null(Sql(SiteDb, "SELECT OrderNo FROM tbl_Webshop_Order WHERE OrderGuid = @p0", guid))
    End Sub

    <Fact>
    Public Sub PayAnObjectBookingByCard()
        PaymentOn(7, 1, "90001|" & DibsKey & "|1|SEK|1", "Dibs")
        Dim name = Unique("sauna"), mail = name & "@customer.example.com"
        Dim obj = BookingTests.AddObject(name)
        Dim url = BookingTests.AddBookingPage("bookingobject")
        Dim checkout = Request(url & BookingTests.ObjectQuery(obj, "obook")).Body
        ' Clicking the choice: the page's onclick copies the radio button's value, the first one written, into the hidden field.
        Dim fields = BookingTests.Customer(mail) : fields("Payment") = Regex.Match(checkout, "optPaymentTypeItems"" value=""([^""]*)""").Groups(1).Value
        Dim start = BookingTests.PostBack(url & BookingTests.ObjectQuery(obj, "obook"), checkout, "Book", fields)
        Assert.Contains("/obstartdibs.system.htm?", start.Location)
        ' Only the path from /obstartdibs on is requested, which drops whatever host the Location
        ' carries.
        Dim window = Request(start.Location.Substring(start.Location.IndexOf("/obstartdibs"))).Body
        ' The window's amount is the shown price with 00 appended, that is in hundredths: a price
        ' of 250 gives 25000.
        Assert.Equal(Regex.Match(checkout, "class=""BookingPrice"">(\d+) kr").Groups(1).Value & "00", Field(window, "amount"))
        Dim orderId = Field(window, "orderid")
        Approve(orderId)
        Dim accepted = SubmitForm(window)
        Assert.Contains("/bookingthankyou.system.htm?", accepted.Location)
        Assert.Contains("setTimeout", Request(accepted.Location.Substring(accepted.Location.IndexOf("/bookingthankyou"))).Body)
        ' The orderid has a three-character prefix before the booking id, as the OBN callback in
        ' the next test shows: OBN42 gives 42.
        Dim guid = CStr(Sql(SiteDb, "SELECT BookingGUID FROM tbl_Booking_Objects_Booking WHERE id = @p0", CInt(orderId.Substring(3))))
        Assert.Equal("1 TEST - VISA", CStr(Sql(SiteDb, "SELECT PaymentStatus || ' ' || TransactCardtype FROM tbl_Booking_Payment WHERE BookingGUID = @p0", guid)))
        Assert.Equal(1, BookingTests.MailTo(mail))
    End Sub
    <Fact>
    Public Sub Rules_DibsBooking_DeclinedWindowAndWrongMacLeaveTheBookingUnpaid()
        PaymentOn(7, 1, "90001|" & DibsKey & "|1|SEK|1", "Dibs")
        Dim obj = BookingTests.AddObject(Unique("pool")), guid = Unique("g")
        ' A booking priced 200 three days ahead, from 10 to 12, with a type 7 payment row for the
        ' same amount, so the window posts amount 20000.
        Dim id = CInt(Sql(SiteDb, "INSERT INTO tbl_Booking_Objects_Booking (BookingGUID, ObjectId, TimeFrom, TimeTo, Price, FirstName, LastName, Mail) VALUES (@p0, @p1, @p2, @p3, 200, 'Ann', 'Berg', 'ann@example.com') RETURNING id",
                              guid, obj(0), Date.Today.AddDays(3).AddHours(10), Date.Today.AddDays(3).AddHours(12)))
        Sql(SiteDb, "INSERT INTO tbl_Booking_Payment (BookingGUID, Payment, PaymentAmount) VALUES (@p0, 7, 200)", guid)
        Changed("DataTypes.Booking.Objects.Booking", "DataTypes.Booking.Payment")
        Dim window = Request("/obstartdibs.system.htm?lang=6&ismobile=false&bg=" & guid).Body
        ' No approval is given, so the first post is declined; changing the amount to 100 then
        ' breaks the MAC.
        Assert.Contains("Payment declined", SubmitForm(window).Body)
        Assert.Contains("Incorrect MAC", SubmitForm(window.Replace("name=""amount"" value=""20000""", "name=""amount"" value=""100""")).Body)
        ' A direct ACCEPTED callback with a made-up MAC must leave PaymentStatus at 0.
        Request("/dibsbooking.system.htm?lang=6", "orderId=OBN" & id & "&status=ACCEPTED&transaction=1&MAC=" & New String("0"c, 64))
        Assert.Equal(0, CInt(Sql(SiteDb, "SELECT PaymentStatus FROM tbl_Booking_Payment WHERE BookingGUID = @p0", guid)))
    End Sub

    <Fact>
    Public Sub Rules_HandelsbankenOsn_AnswersFelForAWrongMacAndOgiltigForAnUnknownOrder()
        PaymentOn(11, 0, "90002|" & HbKey & "|1|user|secret", "Handelsbanken")
        Dim query = "datum=20240101&tid=120000&count=1&avtalsnr=90002&ordernr=987654321&status=2"
        ' The key's hex pairs become bytes, which key an HMAC-SHA1 of a fixed text; that digest
        ' keys an HMAC-SHA1 of the query, sent in Base64 as auth.
        Dim k1 = HbKey.Split(":"c).Select(Function(h) Convert.ToByte(h, 16)).ToArray()
        Dim k2 = New System.Security.Cryptography.HMACSHA1(k1).ComputeHash(Text.Encoding.UTF8.GetBytes("MAC HBF TILL BUTIK"))
        Dim auth = Convert.ToBase64String(New System.Security.Cryptography.HMACSHA1(k2).ComputeHash(Text.Encoding.UTF8.GetBytes(query)))
        Assert.Equal("987654321 FEL", Request("/handelsbanken-osn.system.htm?" & query & "&auth=AAAA").Body.Trim())
        ' With the correct auth, the check passes and the lookup answers OGILTIG for the unknown
        ' order number; a wrong auth gets FEL.
        Assert.Equal("987654321 OGILTIG", Request("/handelsbanken-osn.system.htm?" & query & "&auth=" & WebUtility.UrlEncode(auth)).Body.Trim())
    End Sub
End Class

''' <summary>Another program's page (this process, as a request to the site's host) shows the generic Dibs
''' window; the callback to dibsgeneric is verified with the key it carries and forwarded to the program's notify URL.</summary>
Public Class Payments1HookTests
    Inherits InSite

    ''' <summary>
    ''' A worker request with an empty page and query that writes to a StringWriter; it reports
    ''' BaseUrl's host and port as the server's, so code that builds URLs from the current request
    ''' gets the site's address.
    ''' </summary>
    Class SiteRequest
        Inherits Hosting.SimpleWorkerRequest
        Sub New()
            MyBase.New("", "", New IO.StringWriter)
        End Sub
        Public Overrides Function GetServerName() As String
            Return New Uri(BaseUrl).Host
        End Function
        Public Overrides Function GetLocalPort() As Integer
            Return New Uri(BaseUrl).Port
        End Function
    End Class

    <Fact>
    Public Sub GenericCardPaymentIsForwardedToTheNotifyUrl()
        HttpContext.Current = New HttpContext(New SiteRequest)
        ' The listener port is random from 20000 to 29999, since Next's upper bound is exclusive.
        Dim port = New Random().Next(20000, 30000), orderId = Unique("GEN")
        Dim listener As New Net.HttpListener
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        ' The task accepts exactly one request, reads its body and closes the response, so the
        ' forwarded notice completes.
        Dim notified = Threading.Tasks.Task.Run(Function()
                                                    Dim c = listener.GetContext()
                                                    Dim text = New IO.StreamReader(c.Request.InputStream).ReadToEnd()
                                                    c.Response.Close()
                                                    Return text
                                                End Function)
        Dim items As New List(Of QuasaDex.Handlers.Webshop.Payment.Dibs.structGenericWindowProducts) From {
            New QuasaDex.Handlers.Webshop.Payment.Dibs.structGenericWindowProducts With {.QUANTITY = 2, .DESCRIPTION = "Ticket", .AMOUNT = 80, .VATAMOUNT = 40, .ITEMID = "t1"}}
        Dim window = New QuasaDex.Hooks.Payment With {.LanguageId = 6}.DibsWindow("90001", Payments1Tests.DibsKey, True, True, orderId, items, BaseUrl & "/thanks", BaseUrl & "/",
            "Ann", "Berg", "Street 1", "", "12345", "Town", "ann@example.com", "0701234567", NotifyURL:="http://127.0.0.1:" & port & "/notify")
        ' Two items at 80 plus 40 VAT make 240, written in hundredths as 24000.
        Assert.Equal("24000", Payments1Tests.Field(window, "amount"))
        Payments1Tests.Approve(orderId)
        Assert.Equal(BaseUrl & "/thanks", Payments1Tests.SubmitForm(window).Location)
        ' The test waits up to 30 seconds for the listener task to receive the forwarded notice.
        Assert.True(notified.Wait(30000))
        listener.Stop()
        Assert.Contains("orderId=" & orderId & "&cardTypeName=VISA&status=ACCEPTED&test=true&transaction=", notified.Result)
    End Sub
End Class

