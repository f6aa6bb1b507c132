Imports System.IO
Imports System.Net
Imports Xunit

''' <summary>Cart feed and page, checkout steps, an invoice order with its mail, order documents; then the rules they rest on.</summary>
Public Class CartTests
    ''' <summary>
    ''' Shop pages and feeds are under the English shop path.
    ''' </summary>
    Const Shop As String = "/en/shop/"
    ''' <summary>
    ''' Setup runs once, when the shared field is initialised, before any test in the class uses it.
    ''' </summary>
    Shared ReadOnly Ready As Boolean = Setup()

    ''' <summary>Switches on (idempotently) what the checkout needs: Sweden as default country, campaign codes, one parcel delivery (49, free from 1000) and the payments invoice (4, fee 20) and bank (1).</summary>
    Shared Function Setup() As Boolean
        ' RunClassConstructor runs CatalogueTests' shared constructor if it has not run yet, so
        ' the shop page and settings exist before the rows below depend on them.
        Runtime.CompilerServices.RuntimeHelpers.RunClassConstructor(GetType(CatalogueTests).TypeHandle) ' the shop page and settings
        Sql(SiteDb, "UPDATE tbl_Webshop_Settings SET CountryDefault = 43 WHERE CountryDefault = 0")
        Sql(SiteDb, "UPDATE tbl_Webshop_Settings SET AllowedContinents = '0' WHERE AllowedContinents = ''")
        ' The three LIKE patterns look for 5 at the end, in the middle or at the start of the
        ' list, so the append happens only when 5 is found in none of those positions.
        Sql(SiteDb, "UPDATE tbl_Webshop_Settings SET FunctionsAllowed = FunctionsAllowed || ';5' WHERE FunctionsAllowed NOT LIKE '%;5' AND FunctionsAllowed NOT LIKE '%;5;%' AND FunctionsAllowed NOT LIKE '5;%'")
        ' Each delivery and payment row is inserted only if none with that id exists, so Setup can
        ' run against a database from earlier runs.
        Sql(SiteDb, "INSERT INTO tbl_Webshop_DeliveryPayment (DeliveryId, Fee, FreeFreight, OnlyDomestic, Sort) SELECT 2, 49, 1000, true, 1 WHERE NOT EXISTS (SELECT 1 FROM tbl_Webshop_DeliveryPayment WHERE DeliveryId = 2)")
        Sql(SiteDb, "INSERT INTO tbl_Webshop_DeliveryPayment (PaymentId, Fee, OnlyDomestic, Sort) SELECT 4, 20, true, 1 WHERE NOT EXISTS (SELECT 1 FROM tbl_Webshop_DeliveryPayment WHERE PaymentId = 4)")
        Sql(SiteDb, "INSERT INTO tbl_Webshop_DeliveryPayment (PaymentId, OnlyDomestic, Sort) SELECT 1, true, 2 WHERE NOT EXISTS (SELECT 1 FROM tbl_Webshop_DeliveryPayment WHERE PaymentId = 1)")
        Sql(AdminDb, "INSERT INTO tbl_Texts_Standard (id, English) VALUES (9002, 'Parcel'), (9004, 'Invoice'), (9001, 'Bank') ON CONFLICT (id) DO NOTHING")
        ' Delivery 2 lists payments 1 and 4, and both payments list delivery 2, so each choice
        ' appears with the other at checkout. ON CONFLICT leaves existing rows untouched.
        Sql(AdminDb, "INSERT INTO tbl_Webshop_DeliveryTypes (id, Name, TextId, PaymentTypes, Areas, Active) VALUES (2, 'Parcel', 9002, '1;4', '1;0;0', true) ON CONFLICT (id) DO NOTHING")
        Sql(AdminDb, "INSERT INTO tbl_Webshop_PaymentTypes (id, Name, TextId, DeliveryTypes, OnlyDomestic, Active) VALUES (4, 'Invoice', 9004, '2', true, true), (1, 'Bank', 9001, '2', true, true) ON CONFLICT (id) DO NOTHING")
        Changed("DataTypes.Webshop.Settings", "DataTypes.TextsStandard", "DataTypes.Webshop.Deliverytypes", "DataTypes.Webshop.Paymenttypes",
                "DataTypes.Webshop.PaymenttypesCustomer", "DataTypes.Webshop.DeliverytypesCustomer")
        Return True
    End Function

    ''' <summary>An active product (25 % VAT, price without VAT) in its own category; returns its id.</summary>
    Shared Function AddProduct(Name As String, Price As Double) As Integer
        ' Reading Ready makes sure Setup has run before a product is added.
        Assert.True(Ready)
        ' Every product gets a category of its own, named c plus the product name.
        Dim cat = Sql(SiteDb, "INSERT INTO tbl_Webshop_Category (ParentId, NodeLevel, NodePosition, TypeID, Active) VALUES (0, 1, 90, 1, true) RETURNING id")
        Sql(SiteDb, "INSERT INTO tbl_Webshop_Category_Text (Category, Language, Name) VALUES (@p0, 6, @p1)", cat, "c" & Name)
        ' ArtNo is the product name, and Stock of 100 is enough for any amount these tests order.
        Dim id = Sql(SiteDb, "INSERT INTO tbl_Webshop_Products (ArtNo, PriceOut, VAT, Unit, Stock, Active) VALUES (@p0, @p1, 25, 'pcs', 100, true) RETURNING id", Name, Price)
        Sql(SiteDb, "INSERT INTO tbl_Webshop_Products_Text (Product, Language, Name) VALUES (@p0, 6, @p1)", id, Name)
        Sql(SiteDb, "INSERT INTO tbl_Webshop_Products_Category (ProductId, CategoryId, MainCategory) VALUES (@p0, @p1, true)", id, cat)
        Changed("DataTypes.Webshop.Category", "DataTypes.Webshop.CategoryText", "DataTypes.Webshop.Product", "DataTypes.Webshop.ProductCategory", "DataTypes.Webshop.ProductCategory.ProductMainCategory")
        Return CInt(id)
    End Function

    Shared Function Feed(Jar As CookieContainer, Form As String) As String
        ' The same jar goes with every call, so the cart cookie set by the first feed call ties
        ' later calls to the same cart.
        Return Request(Shop & "shoppingcart.system.xml", "lang=6&" & Form, Cookies:=Jar).Body
    End Function

    Shared Function CartGuid(Jar As CookieContainer) As String
        ' The cart cookie's value is split at '='; the second piece is the cart GUID. For example,
        ' a value of x=abc gives abc, which matches OrderGuid on the order rows.
        Return Jar.GetCookies(New Uri(BaseUrl))("QuasaDex").Value.Split("="c)(1)
    End Function

    ''' <summary>A cart with Amount of a new product, delivery and invoice chosen, address fields saved as the page's script saves them.</summary>
    Shared Function FilledCheckout(Name As String, Price As Double, Amount As Integer, Optional Mail As String = "ann@example.com", Optional Cookies As CookieContainer = Nothing) As CookieContainer
        ' When Cookies is given, for example a logged-in member's jar, the cart is built in that
        ' session; otherwise a fresh jar starts a new cart.
        Dim jar = If(Cookies, New CookieContainer)
        Feed(jar, "a=addtocart&amount=" & Amount & "&product=" & AddProduct(Name, Price))
        ' Posting the delivery and payment choice answers with a redirect (302) back to the
        ' checkout.
        Assert.Equal(302, Request(Shop & "check-out.htm", "DeliveryType=2&PaymentType=4", Cookies:=jar).Status)
        For Each f In {"FirstName=Ann", "LastName=" & Name, "PostAddress1=Street 1", "PostZip=12345", "PostCity=Town", "Mail=" & Mail}
            ' Each field is saved in its own call. Splitting at '=' gives the field name and its
            ' value; the value is escaped, and none of the values contain '='.
            Dim r = Request(Shop & "checkouttemp.system.xml", "a=delivery_address_save&field=" & f.Split("="c)(0) & "&value=" & Uri.EscapeDataString(f.Split("="c)(1)), Cookies:=jar)
            Assert.Contains("<status>ok</status>", r.Body)
        Next
        Return jar
    End Function

    <Fact>
    Public Sub CartFeed_AddsChangesAndRemoves()
        Dim jar As New CookieContainer, name = Unique("cp")
        Dim add = Feed(jar, "a=addtocart&amount=2&product=" & AddProduct(name, 100))
        ' The reply carries the cart's item count, 2, inside a span.
        Assert.Contains(">2</span>", add)
        Dim row = Newtonsoft.Json.Linq.JObject.Parse(Feed(jar, "a=advlst"))("products")(0)
        Assert.Equal(name, CStr(row("name")))
        ' changecart and removefromcart identify the row by the id from advlst, not by product,
        ' and answer with the plain text True.
        Assert.Equal("True", Feed(jar, "a=changecart&amount=5&cartid=" & CStr(row("id"))))
        Assert.Equal(5, CInt(Newtonsoft.Json.Linq.JObject.Parse(Feed(jar, "a=advlst"))("amt")))
        Assert.Equal("True", Feed(jar, "a=removefromcart&cartid=" & CStr(row("id"))))
        Assert.Equal(0, CInt(Newtonsoft.Json.Linq.JObject.Parse(Feed(jar, "a=advlst"))("amt")))
        ' An amount of 0 is rejected before the product is looked up.
        Assert.Contains("Inputdata missing", Feed(jar, "a=addtocart&amount=0&product=1"))
    End Sub

    <Fact>
    Public Sub CartPage_ShowsRowsSumAndCheckoutLink()
        Dim jar As New CookieContainer, name = Unique("cp")
        Feed(jar, "a=addtocart&amount=3&product=" & AddProduct(name, 40))
        Dim r = Request(Shop & "shopping-cart.htm", Cookies:=jar)
        Assert.Equal(200, r.Status)
        Assert.Contains(">" & name & "</a>", r.Body)
        ' The sum is 3 × 40 = 120, shown without VAT, as the product's price is stored.
        Assert.Contains("<div class=""ShoppingCartSum""><span class=""PriceExclVAT""><span class=""PriceText"">120 kr", r.Body)
        Assert.Contains("href=""/en/shop/check-out.htm""", r.Body)
    End Sub

    <Fact>
    Public Sub CheckoutForm_OffersChoicesAndKeepsAddress()
        Dim jar = FilledCheckout(Unique("co"), 100, 1)
        Dim r = Request(Shop & "check-out.htm", Cookies:=jar)
        Assert.Equal(200, r.Status)
        Assert.Contains("name=""DeliveryType"" value=""2"" checked=""checked""", r.Body)
        Assert.Contains("name=""PaymentType"" value=""4"" checked=""checked""", r.Body)
        ' The city saved through checkouttemp.system.xml reappears in the form, so the address
        ' survives between requests.
        Assert.Contains("id=""txtPostCity"" name=""txtPostCity"" value=""Town""", r.Body)
        Assert.Contains("formaction=""?step=validate""", r.Body)
    End Sub

    <Fact>
    Public Sub Review_ShowsSummaryOrSendsBackWithErrorCode()
        Dim jar = FilledCheckout(Unique("co"), 100, 2)
        Dim r = Request(Shop & "check-out.htm?step=validate", "x=1", Cookies:=jar)
        Assert.Equal(200, r.Status)
        Assert.Contains("<span class=""DeliveryTypeName"">Parcel</span>", r.Body)
        Assert.Contains("formaction=""?step=valid""", r.Body)
        ' Emptying the saved city makes the next validation fail.
        Request(Shop & "checkouttemp.system.xml", "a=delivery_address_save&field=PostCity&value=", Cookies:=jar)
        r = Request(Shop & "check-out.htm?step=validate", "x=1", Cookies:=jar)
        Assert.Equal(302, r.Status)
        ' A failed validation redirects back to the form with error code 3001 instead of showing
        ' the summary.
        Assert.EndsWith("check-out.htm?error=1&code=3001", r.Location)
        Assert.Contains("Error code 3001", Request(Shop & "check-out.htm?error=1&code=3001", Cookies:=jar).Body)
    End Sub

    <Fact>
    Public Sub PlaceInvoiceOrder_SavesOrderAndMailsConfirmation()
        Dim name = Unique("co"), mail = name & "@example.com"
        Dim jar = FilledCheckout(name, 100, 3, mail)
        Dim guid = CartGuid(jar)
        ' The validate step has to come before the valid step, which places the order.
        Assert.Equal(200, Request(Shop & "check-out.htm?step=validate", "x=1", Cookies:=jar).Status)
        Dim r = Request(Shop & "check-out.htm?step=valid", "x=1", Cookies:=jar)
        Assert.Equal(200, r.Status)
        ' The order is found by the cart GUID, which becomes its OrderGuid.
        Dim orderNo = Sql(SiteDb, "SELECT OrderNo FROM tbl_Webshop_Order WHERE OrderGuid = @p0", guid)
        Assert.True(CLng(orderNo) > 0)
        Assert.Contains("<td>" & orderNo.ToString & "</td>", r.Body)
        Assert.Equal(4, CInt(Sql(SiteDb, "SELECT Payment FROM tbl_Webshop_Order WHERE OrderGuid = @p0", guid)))
        ' The order's detail rows carry the 3 pieces from the cart.
        Assert.Equal(3, CInt(Sql(SiteDb, "SELECT SUM(d.Amount) FROM tbl_Webshop_Order_Detail d JOIN tbl_Webshop_Order o ON o.id = d.OrderId WHERE o.OrderGuid = @p0", guid)))
        Assert.Contains(Directory.GetFiles(MailFolder).Select(Function(f) File.ReadAllText(f)), Function(t) t.Contains("<" & mail & ">") AndAlso t.Contains("Subject: Order confirmation"))
        ' Placing the order empties the cart.
        Assert.Equal(0, CInt(Newtonsoft.Json.Linq.JObject.Parse(Feed(jar, "a=advlst"))("amt")))
    End Sub

    <Fact>
    Public Sub TermsAndOrderDocument()
        Assert.Equal(200, Request("/terms.system.htm?l=6").Status)
        Dim jar = FilledCheckout(Unique("co"), 100, 1)
        Dim guid = CartGuid(jar)
        Request(Shop & "check-out.htm?step=validate", "x=1", Cookies:=jar)
        Request(Shop & "check-out.htm?step=valid", "x=1", Cookies:=jar)
        ' The order document is fetched by GUID alone, without the buyer's cookies.
        Dim r = Request("/order.system.htm?o=" & guid & "&s=1")
        Assert.Contains("<h1>Order confirmation</h1>", r.Body)
        Assert.Contains("ann@example.com", r.Body)
    End Sub

    ''' <summary>A member pays with credit (payment 15) and uses a bonus reward: the credit is drawn and the reward's points taken.</summary>
    <Fact>
    Public Sub MemberCreditOrderWithBonusPoints()
        ' Function 1 is appended only when it is not already in the semicolon-wrapped list.
        Sql(SiteDb, "UPDATE tbl_Webshop_Settings SET FunctionsAllowed = FunctionsAllowed || ';1' WHERE ';' || FunctionsAllowed || ';' NOT LIKE '%;1;%'")
        Sql(SiteDb, "INSERT INTO tbl_Webshop_DeliveryPayment (PaymentId, OnlyDomestic, Sort) SELECT 15, true, 3 WHERE NOT EXISTS (SELECT 1 FROM tbl_Webshop_DeliveryPayment WHERE PaymentId = 15)")
        Sql(AdminDb, "INSERT INTO tbl_Webshop_PaymentTypes (id, Name, TextId, DeliveryTypes, OnlyDomestic, Active) VALUES (15, 'Member credit', 9004, '2', true, true) ON CONFLICT (id) DO NOTHING")
        ' Payment 15 is added to delivery 2's list, so it is offered with the parcel delivery.
        Sql(AdminDb, "UPDATE tbl_Webshop_DeliveryTypes SET PaymentTypes = PaymentTypes || ';15' WHERE id = 2 AND ';' || PaymentTypes || ';' NOT LIKE '%;15;%'")
        Dim reward = Sql(SiteDb, "INSERT INTO tbl_Webshop_Bonus_Reward (Points, Discount) VALUES (1000, 10) RETURNING id")
        ' LoginTests.LoggedIn gives a logged-in member whose Guid keys the credit and bonus rows
        ' and whose Cookies carry the session.
        Dim member = LoginTests.LoggedIn(1)
        Sql(SiteDb, "INSERT INTO tbl_Webshop_Member_Credit (LoginGUID, Credits) VALUES (@p0, 1000)", member.Guid)
        ' 1500 points is enough for the 1000-point reward.
        Sql(SiteDb, "INSERT INTO tbl_Webshop_Bonus_Member (LoginGUID, Points) VALUES (@p0, 1500)", member.Guid)
        Changed("DataTypes.Webshop.Settings", "DataTypes.Webshop.Paymenttypes", "DataTypes.Webshop.PaymenttypesCustomer", "DataTypes.Webshop.Deliverytypes", "DataTypes.Webshop.DeliverytypesCustomer",
                "DataTypes.Webshop.BonusRewards", "DataTypes.Webshop.BonusMembers", "DataTypes.Webshop.Member.MemberCredit.Members")
        Dim jar = FilledCheckout(Unique("mc"), 100, 2, Cookies:=member.Cookies)
        Dim guid = CartGuid(jar)
        Assert.Equal(302, Request(Shop & "check-out.htm", "PaymentType=15", Cookies:=jar).Status)
        ' The reward is chosen by its id.
        Assert.Equal(302, Request(Shop & "check-out.htm", "BonusPoints=" & reward.ToString, Cookies:=jar).Status)
        Request(Shop & "check-out.htm?step=validate", "x=1", Cookies:=jar)
        Assert.Equal(200, Request(Shop & "check-out.htm?step=valid", "x=1", Cookies:=jar).Status)
        Assert.Equal(15, CInt(Sql(SiteDb, "SELECT Payment FROM tbl_Webshop_Order WHERE OrderGuid = @p0", guid)))
        ' After the order, the credit and the points are both lower than the starting 1000 and
        ' 1500.
        Assert.True(CDec(Sql(SiteDb, "SELECT Credits FROM tbl_Webshop_Member_Credit WHERE LoginGUID = @p0", member.Guid)) < 1000D)
        Assert.True(CInt(Sql(SiteDb, "SELECT Points FROM tbl_Webshop_Bonus_Member WHERE LoginGUID = @p0", member.Guid)) < 1500)
        ' a reward no longer offered (too few points left) takes its discount off the order with it
        jar = FilledCheckout(Unique("mc"), 100, 2, Cookies:=member.Cookies)
        ' Points are reset to 1500 so the reward is offered again for the second cart.
        Sql(SiteDb, "UPDATE tbl_Webshop_Bonus_Member SET Points = 1500 WHERE LoginGUID = @p0", member.Guid)
        Changed("DataTypes.Webshop.BonusMembers")
        Request(Shop & "check-out.htm", "BonusPoints=" & reward.ToString, Cookies:=jar)
        ' Requesting the price feed brings the temporary order's Discount up to date, so it can be
        ' read back from tbl_Webshop_Order_Temp.
        Request(Shop & "klarnaco-price.system.xml", Cookies:=jar)
        Assert.Equal(10D, CDec(Sql(SiteDb, "SELECT Discount FROM tbl_Webshop_Order_Temp WHERE OrderGuid = @p0", CartGuid(jar))))
        ' With 0 points the 1000-point reward can no longer be offered.
        Sql(SiteDb, "UPDATE tbl_Webshop_Bonus_Member SET Points = 0 WHERE LoginGUID = @p0", member.Guid)
        Changed("DataTypes.Webshop.BonusMembers")
        Request(Shop & "klarnaco-price.system.xml", Cookies:=jar)
        Assert.Equal(0D, CDec(Sql(SiteDb, "SELECT Discount FROM tbl_Webshop_Order_Temp WHERE OrderGuid = @p0", CartGuid(jar))))
    End Sub

    ''' <summary>Rules: the review prices the cart without VAT plus freight and invoice fee without VAT; a percent campaign code takes its share off; free freight from 1000, the hint (text 317) saying how much is left.</summary>
    <Fact>
    Public Sub Rules_TotalsFreightFeeCampaignAndFreeFreight()
        Dim jar = FilledCheckout(Unique("ru"), 100, 2)
        Dim r = Request(Shop & "check-out.htm?step=validate", "x=1", Cookies:=jar)
        ' 200 + 49 / 1.25 + 20 / 1.25
        Assert.Contains("<span>Total</span> <span class=""PriceExclVAT""><span class=""PriceText"">255,2 kr", r.Body)
        ' The cart holds 2 × 100 = 200 before VAT, and 1000 - 200 = 800 kr is left until free
        ' freight; text 317's %%AMOUNT%% placeholder is filled with that amount.
        Assert.Contains("CheckOutPrices"">" & CStr(Sql(AdminDb, "SELECT English FROM tbl_Texts_Standard WHERE id = 317")).Replace("%%AMOUNT%%", "800 kr"), Request(Shop & "check-out.htm", Cookies:=jar).Body)
        Dim code = Unique("C")
        ' Name and Code both take @p0, the same unique string; the campaign started in 2000, so it
        ' is already active.
        Sql(SiteDb, "INSERT INTO tbl_Webshop_Campain (Name, Code, Discount, Type, DateStart) VALUES (@p0, @p0, 10, 0, '2000-01-01')", code)
        Changed("DataTypes.Webshop.Campain")
        ' Entering the code redirects back to the checkout, which then shows the code and a
        ' discount row.
        Assert.Equal(302, Request(Shop & "check-out.htm", "CampainCode=" & code, Cookies:=jar).Status)
        r = Request(Shop & "check-out.htm", Cookies:=jar)
        Assert.Contains("value=""" & code & """", r.Body)
        Assert.Contains("<span>Discount</span>", r.Body)
        Assert.Contains("<DiscountName>Discount</DiscountName>", Request(Shop & "klarnaco-price.system.xml", Cookies:=jar).Body)
        ' 2 × 600 = 1200 before VAT is over the 1000 free-freight limit, so no freight row is
        ' shown.
        jar = FilledCheckout(Unique("ru"), 600, 2)
        r = Request(Shop & "check-out.htm", Cookies:=jar)
        Assert.DoesNotContain("<span>Freight</span>", r.Body)
    End Sub
    ''' <summary>Rule: a placed order saves, as PriceTotal + VatTotal and in its mail, the review's total with VAT, whether the shop stores its prices with VAT or without.</summary>
    <Fact>
    Public Sub Rules_OrderTotalFollowsTheStoredVat()
        ' The current setting is kept so the Finally block can put it back.
        Dim original = Sql(SiteDb, "SELECT PriceIncludeVAT_DB FROM tbl_Webshop_Settings")
        Try
            For Each stored In {False, True}
                ' Both ways of storing prices are run in turn on the same settings row.
                Sql(SiteDb, "UPDATE tbl_Webshop_Settings SET PriceIncludeVAT_DB = @p0", stored)
                Changed("DataTypes.Webshop.Settings")
                Dim name = Unique("vat"), mail = name & "@example.com"
                Dim jar = FilledCheckout(name, 100, 2, mail)
                Dim review = Request(Shop & "check-out.htm?step=validate", "x=1", Cookies:=jar).Body
                Request(Shop & "check-out.htm?step=valid", "x=1", Cookies:=jar)
                ' 2 x 100 stored without VAT (250 with it) or with it (160 without), freight 49 (39,2 + 9,8 VAT) and invoice fee 16
                Dim net = If(stored, 215.2D, 255.2D), total = If(stored, 265D, 315D)
                ' The Swedish culture writes the decimal with a comma (255,2), as the page does.
                Assert.Contains("<span>Total</span> <span class=""PriceExclVAT""><span class=""PriceText"">" & net.ToString(New Globalization.CultureInfo("sv-SE")) & " kr", review)
                Assert.Equal(net, CDec(Sql(SiteDb, "SELECT PriceTotal FROM tbl_Webshop_Order WHERE OrderGuid = @p0", CartGuid(jar))))
                Assert.Equal(total, CDec(Sql(SiteDb, "SELECT PriceTotal + VatTotal FROM tbl_Webshop_Order WHERE OrderGuid = @p0", CartGuid(jar))))
                ' The decimal total has no fractional digits, so ,00 is added to match the mail's
                ' two-decimal amount.
                Assert.Contains("<td>" & total & ",00 kr</td>", CatalogueTests.MailWith(mail))
            Next
        Finally
            ' The original setting is restored, and Changed is called again, even when an
            ' assertion failed, so later tests see the setting they expect.
            Sql(SiteDb, "UPDATE tbl_Webshop_Settings SET PriceIncludeVAT_DB = @p0", original)
            Changed("DataTypes.Webshop.Settings")
        End Try
    End Sub
End Class
