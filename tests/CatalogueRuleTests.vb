Imports System.Web
Imports System.Web.Security
Imports QuasaDex.DataTypes
Imports QuasaDex.Handlers.Webshop
Imports Xunit

''' <summary>The price rules the shop pages rest on, through ProductHandler in this process with the shop
''' settings set on this process's loaded copy (the shared database keeps its own); then filter and sort over HTTP.</summary>
Public Class CatalogueRuleTests
    Inherits InSite
    Implements IDisposable

    ''' <summary>A product (25 % VAT) in its own main category; returns both ids.</summary>
    Shared Function AddProduct(Price As Double) As (Id As Integer, Cat As Integer)
        Dim cat = CInt(Sql(SiteDb, "INSERT INTO tbl_Webshop_Category (ParentId, NodeLevel, NodePosition, TypeID, Active) VALUES (0, 1, 90, 1, true) RETURNING id"))
        Dim id = CInt(Sql(SiteDb, "INSERT INTO tbl_Webshop_Products (ArtNo, PriceOut, VAT, Stock, Active) VALUES (@p0, @p1, 25, 5, true) RETURNING id", Unique("R"), Price))
        Sql(SiteDb, "INSERT INTO tbl_Webshop_Products_Text (Product, Language, Name) VALUES (@p0, 6, @p1)", id, Unique("r"))
        Sql(SiteDb, "INSERT INTO tbl_Webshop_Products_Category (ProductId, CategoryId, MainCategory) VALUES (@p0, @p1, true)", id, cat)
        Return (id, cat)
    End Function

    ''' <summary>The handler of a product as the site builds it (culture sv-SE as in site/web.config), after this process's
    ''' cached lists are dropped and Setup has changed the loaded shop settings.</summary>
    Shared Function Handler(Id As Integer, Optional Setup As Action(Of Webshop.Settings) = Nothing) As ProductHandler
        Threading.Thread.CurrentThread.CurrentCulture = New Global.System.Globalization.CultureInfo("sv-SE")
        For Each key In HttpRuntime.Cache.Cast(Of DictionaryEntry).Select(Function(e) CStr(e.Key)).ToList
            HttpRuntime.Cache.Remove(key)
        Next
        Dim loaded As New Webshop.Settings(True)
        If Setup IsNot Nothing Then Setup(loaded) : HttpRuntime.Cache.Insert("DataTypes.Webshop.Settings", loaded)
        Return New ProductHandler With {.ProductId = Id, .LanguageId = 6}
    End Function

''' <summary>The currency the visitor chose, in the site's cookie as CurrencySelector keeps it.</summary>
    Shared Sub ChooseCurrency(Currency As String)
        Dim chosen As New HttpCookie("QuasaDex")
        chosen.Values("Currency") = Currency
        HttpContext.Current.Request.Cookies.Add(chosen)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        HttpRuntime.Cache.Remove("DataTypes.Webshop.Settings")
    End Sub

    ''' <summary>Reseller first, discount (the product's, else its category's) next, VAT last, added or taken off as the
    ''' stored and the shown mode differ (the VAT of the product, else of its category); the old price lacks the discount;
    ''' with both modes shown the other one follows in brackets.</summary>
    <Theory>
    <InlineData(False, True, 0, False, "112,5 kr", "125 kr")>
    <InlineData(False, False, 1, False, "90 kr", "100 kr")>
    <InlineData(True, False, 0, True, "80,36 kr", "89,29 kr")>
    Public Sub Rules_VatAndDiscount(StoredInclVat As Boolean, ShownInclVat As Boolean, DiscountType As Integer, OnCategory As Boolean, Price As String, OldPrice As String)
        Dim p = AddProduct(100)
        If OnCategory Then
            Sql(SiteDb, "UPDATE tbl_Webshop_Products SET VAT = 0 WHERE id = @p0", p.Id)
            Sql(SiteDb, "UPDATE tbl_Webshop_Category SET Discount = 10, DiscountType = @p1, StandardVAT = 12 WHERE id = @p0", p.Cat, DiscountType)
        Else
            Sql(SiteDb, "UPDATE tbl_Webshop_Products SET Discount = 10, DiscountType = @p1 WHERE id = @p0", p.Id, DiscountType)
        End If
        Dim h = Handler(p.Id, Sub(s)
                                  s.PriceIncludeVAT_DB = StoredInclVat
                                  s.PriceIncludeVAT = ShownInclVat
                                  s.PriceIncludeVAT_ExcludeVAT = ShownInclVat
                              End Sub)
        Assert.Equal(Price, h.PriceWithCurrencySign)
        Assert.Equal(OldPrice, h.PriceOldWithCurrencySign)
        If ShownInclVat Then Assert.Contains(Price & "</span><span class=""PriceDesc""> includes vat</span></span> <span class=""PriceExclVAT"">(<span class=""PriceText"">90 kr", h.PriceControl.Text)
    End Sub

    ''' <summary>A logged-in reseller gets a fixed product price, else the product's price of his group less the first
    ''' of his percents (product, main category, his own), shown with VAT per PriceIncludeVAT_Resellers; others the plain price.</summary>
    <Fact>
    Public Sub Rules_ResellerPrice()
        Dim group = AddProduct(100), fixedPrice = AddProduct(100), category = AddProduct(100)
        Sql(SiteDb, "UPDATE tbl_Webshop_Products SET PriceGroup2 = 80 WHERE id IN (@p0, @p1)", group.Id, fixedPrice.Id)
        Dim user = AddUser("pw", SiteFunctions.PasswordProtection.tFromFunction.WebshopReseller)
        Sql(SiteDb, "INSERT INTO tbl_Webshop_Resellers (LoginGUID, DiscountActive, DiscountPercent, PriceGroup) VALUES (@p0, true, 10, 2)", user.LoginGUID)
        Sql(SiteDb, "INSERT INTO tbl_Webshop_Resellers_Discount (LoginGUID, ProductId, PriceFixed) VALUES (@p0, @p1, 50)", user.LoginGUID, fixedPrice.Id)
        Sql(SiteDb, "INSERT INTO tbl_Webshop_Resellers_Discount (LoginGUID, CategoryId, DiscountPercent) VALUES (@p0, @p1, 40)", user.LoginGUID, category.Cat)
        Dim shown As Action(Of Webshop.Settings) = Sub(s)
                                                       s.PriceIncludeVAT_DB = False
                                                       s.PriceIncludeVAT = False
                                                       s.PriceIncludeVAT_Resellers = True
                                                   End Sub
        Assert.Equal(100.0, Handler(group.Id, shown)(1))
        Dim ticket As New FormsAuthenticationTicket(1, user.UserName, Now, Now.AddHours(1), False, user.LoginGUID)
        HttpContext.Current.Request.Cookies.Add(New HttpCookie(FormsAuthentication.FormsCookieName, FormsAuthentication.Encrypt(ticket)))
        Assert.Equal(90.0, Handler(group.Id, shown)(1), 6)
        Assert.Equal(62.5, Handler(fixedPrice.Id, shown)(1), 6)
        Assert.Equal(75.0, Handler(category.Id, shown)(1), 6)
    End Sub

    ''' <summary>Per amount, the lowest price of the tiers reached and the base price counts, with VAT as shown; each tier is
    ''' listed in the chosen currency with and without VAT.</summary>
    <Fact>
    Public Sub Rules_PriceTiers()
        Dim p = AddProduct(100)
        For Each tier In {(5, 120), (10, 90), (50, 80)}
            Sql(SiteDb, "INSERT INTO tbl_Webshop_Products_Price_Stafflade (ProductId, ProductsNo, Price) VALUES (@p0, @p1, @p2)", p.Id, tier.Item1, tier.Item2)
        Next
        Dim h = Handler(p.Id, Sub(s)
                                  s.PriceIncludeVAT_DB = False
                                  s.PriceIncludeVAT = True
                                  s.PriceIncludeVAT_ExcludeVAT = True
                              End Sub)
        Assert.Equal(1125.0, h(9), 6)
        Assert.Equal(2250.0, h(20), 6)
        Assert.Equal(6000.0, h(60), 6)
        ChooseCurrency("EUR")
        Assert.Contains(">10, € 10,23 including (€ 8,18 excluding)/<", h.PriceControl.Text)
    End Sub

    ''' <summary>Amounts are rounded half away from zero with the currency's sign after or before; from the shop's
    ''' currency to the visitor's chosen one, or from a given one, through the ECB rates (stubs/Ecb/rates.txt: 11 SEK a euro).</summary>
    <Fact>
    Public Sub Rules_CurrencyConversion()
        Dim h = Handler(AddProduct(100).Id)
        Assert.Equal("0,13 kr", h.CurrencyCalculate(0.125))
        Assert.Equal("110 kr", h.CurrencyCalculate(10, "EUR"))
        ChooseCurrency("EUR")
        Assert.Equal("€ 10", h.CurrencyCalculate(110))
    End Sub

    ''' <summary>A filter of 3-4 letters keeps names with those first letters; a longer one joins its letters and field
    ''' values (extra fields) with AND; sort 9 orders by name.</summary>
    <Fact>
    Public Sub Rules_FilterAndSort()
        Runtime.CompilerServices.RuntimeHelpers.RunClassConstructor(GetType(CatalogueTests).TypeHandle)
        Dim u = Unique(""), w = {"w" & u, 10, "M"}, q = {"q" & u, 10, "M"}, z = {"z" & u, 10, "M"}
        Dim url = CatalogueTests.AddCategory("c" & u, 10, w, q, z)
        Dim field = 900000 + New Random().Next(99999)
        For Each v In {(w, "Red"), (q, "Red"), (z, "Blue")}
            Sql(SiteDb, "INSERT INTO tbl_Webshop_Products_Extrafields (ProductId, ExtrafieldsId, LanguageId, Text) VALUES (@p0, @p1, 6, @p2)", CInt(Text.RegularExpressions.Regex.Match(v.Item1(0), "\d+(?=\.htm)").Value), field, v.Item2)
        Next
        Sql(SiteDb, "UPDATE tbl_Webshop_Products SET Sort = 1 WHERE ArtNo = @p0", "Aq" & u) ' unsorted, q comes last
        Changed("DataTypes.Webshop.Product", "DataTypes.Webshop.Product.Extrafields")
        Dim body = Request(url & "?filter=qwx&sort=9").Body
        Assert.True(body.IndexOf("q" & u) > 0 AndAlso body.IndexOf("w" & u) > body.IndexOf("q" & u), body)
        Assert.DoesNotContain("z" & u, body)
        body = Request(url & "?filter=" & Uri.EscapeDataString("a=qz|e" & field & "=Red")).Body
        Assert.Contains("q" & u, body)
        Assert.DoesNotContain("w" & u, body)
        Assert.DoesNotContain("z" & u, body)
    End Sub
End Class
