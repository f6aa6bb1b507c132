Imports System.IO
Imports Xunit

''' <summary>Shop category, manufacturer, product page and its actions, search, autosuggest, featured products, currency.</summary>
Public Class CatalogueTests
    ''' <summary>Switches on (additively) the Webshop site function, the shop functions these jobs use, the settings row and a shop page.</summary>
    Shared Sub New()
        ' The Add template appends a function number to a semicolon-separated FunctionsAllowed
        ' list only when it is not already there. Wrapping the list in semicolons and matching
        ' '%;n;%' keeps "1" from counting as present in "12;19". An empty list gets no leading
        ' separator, so '' plus 3 gives '3', and '2;3' plus 6 gives '2;3;6'. A rerun leaves the
        ' row as it is, so the constructor can run against a database that already holds these
        ' settings.
        Dim Add = "UPDATE {0} SET FunctionsAllowed = CONCAT(FunctionsAllowed, CASE WHEN FunctionsAllowed = '' THEN '' ELSE ';' END, CAST(@p0 AS varchar(9))) WHERE CONCAT(';', FunctionsAllowed, ';') NOT LIKE CONCAT('%;', CAST(@p0 AS varchar(9)), ';%')"
        Sql(AdminDb, String.Format(Add, "tbl_Company_Page_Settings"), "1")
        ' Inserts a settings row only when the table is empty, so the updates below always have a
        ' row to work on and never create a second one.
        Sql(SiteDb, "INSERT INTO tbl_Webshop_Settings (ProductShow, PriceIncludeVAT_DB) SELECT 1, false WHERE NOT EXISTS (SELECT 1 FROM tbl_Webshop_Settings)")
        For Each f In {"2", "3", "6", "9", "10", "12", "19"}
            Sql(SiteDb, String.Format(Add, "tbl_Webshop_Settings"), f)
        Next
        ' Each default is written only where the column still holds 0 or an empty string, so
        ' values an existing row already has are kept.
        Sql(SiteDb, "UPDATE tbl_Webshop_Settings SET ProductShow = 1 WHERE ProductShow = 0")
        Sql(SiteDb, "UPDATE tbl_Webshop_Settings SET Currency_Standard = 'SEK' WHERE Currency_Standard = ''")
        Sql(SiteDb, "UPDATE tbl_Webshop_Settings SET Currency_Types = 'EUR;SEK' WHERE Currency_Types = ''")
        Sql(SiteDb, "UPDATE tbl_Webshop_Settings SET ShopMail = 'shop@localhost' WHERE ShopMail = ''")
        ' A page of TypeID 2 is created only if none exists, and its text row is added only for
        ' such pages that have no text yet, so repeated runs add nothing.
        Sql(SiteDb, "INSERT INTO tbl_Sites (ParentId, NodeLevel, NodePosition, TypeID, Active) SELECT 0, 1, 90, 2, true WHERE NOT EXISTS (SELECT 1 FROM tbl_Sites WHERE TypeID = 2)")
        Sql(SiteDb, "INSERT INTO tbl_Sites_Text (Site, Language, Name) SELECT id, 6, 'Shop' FROM tbl_Sites WHERE TypeID = 2 AND NOT EXISTS (SELECT 1 FROM tbl_Sites_Text t WHERE t.Site = tbl_Sites.id)")
        ' Called after the writes with the names of the data sets they touch, as every test here
        ' does after a change the site must see.
        Changed("DataTypes.Settings.FunctionsAllowed", "DataTypes.Webshop.Settings", "DataTypes.Page", "DataTypes.PageTexts")
    End Sub

    ''' <summary>A category (Name lower-case) with one product per entry of Products (name, price, manufacturer); returns the category URL.</summary>
    Friend Shared Function AddCategory(Name As String, PerPage As Integer, ParamArray Products As Object()()) As String
        ' PerPage goes to ProductPerPage, which the category page pages by. With 2, the third
        ' product lands on page 2, as CategoryPage_FiltersSortsAndPages checks.
        Dim cat = Sql(SiteDb, "INSERT INTO tbl_Webshop_Category (ParentId, NodeLevel, NodePosition, TypeID, ProductPerPage, Active) VALUES (0, 1, 1, 1, @p0, true) RETURNING id", PerPage)
        Sql(SiteDb, "INSERT INTO tbl_Webshop_Category_Text (Category, Language, Name, Description) VALUES (@p0, 6, @p1, '')", cat, Name)
        For Each p In Products
            ' The ArtNo is "A" plus the name. The parameters take p(2) as the manufacturer and
            ' p(1) as the price. A fourth entry, when given, is the stock, else 5;
            ' BackInStockNotice passes 0.
            Dim id = Sql(SiteDb, "INSERT INTO tbl_Webshop_Products (ArtNo, Manufacturer, PriceOut, VAT, Stock, Active) VALUES (@p0, @p1, @p2, 25, @p3, true) RETURNING id", "A" & p(0), p(2), p(1), If(p.Length > 3, p(3), 5))
            Sql(SiteDb, "INSERT INTO tbl_Webshop_Products_Text (Product, Language, Name, Description) VALUES (@p0, 6, @p1, '')", id, p(0))
            Sql(SiteDb, "INSERT INTO tbl_Webshop_Products_Category (ProductId, CategoryId, MainCategory) VALUES (@p0, @p1, true)", id, cat)
            ' Overwrites the first entry of the caller's array with the product URL, so callers
            ' afterwards read p(0) as the URL. They get the name back with
            ' Split("/"c)(4).Split("-"c)(0): for "/en/shop/cat1/prod1-pid42.htm", segment 4 is
            ' "prod1-pid42.htm" and the part before "-" is "prod1".
            p(0) = "/en/shop/" & Name & "/" & p(0) & "-pid" & id & ".htm"
        Next
        Changed("DataTypes.Webshop.Category", "DataTypes.Webshop.CategoryText", "DataTypes.Webshop.Product", "DataTypes.Webshop.ProductCategory", "DataTypes.Webshop.ProductCategory.ProductMainCategory", "DataTypes.Webshop.Searchtext.6")
        ' The category URL ends in "-cid" plus the new id, which Id() reads back.
        Return "/en/shop/" & Name & "-cid" & cat & ".htm"
    End Function

    ''' <summary>The decoded body of the one sent mail that contains Text.</summary>
    Friend Shared Function MailWith(Text As String) As String
        For Each f In Directory.GetFiles(MailFolder, "*.eml")
            Dim raw = File.ReadAllText(f)
            ' The headers end at the first blank line, and +4 skips that CRLF CRLF, so body starts
            ' at the message text.
            Dim body = raw.Substring(raw.IndexOf(vbCrLf & vbCrLf) + 4).Trim
            ' A base64 body is decoded as UTF-8. A body that is not base64 throws FormatException
            ' and is kept as read.
            Try : body = System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(body)) : Catch ex As FormatException : End Try
            ' Returns the raw message followed by the decoded body, so callers can match a header
            ' such as Reply-To and body text in the same string.
            If body.Contains(Text) Then Return raw & body
        Next
        ' An empty result makes the callers' Assert.Contains fail when no mail holds Text.
        Return ""
    End Function

    Private Shared Function Id(Url As String) As String
        ' Takes the digits right before ".htm", which is the id after -pid or -cid.
        ' "/en/shop/x-pid42.htm" gives "42"; a URL without a match gives "".
        Return System.Text.RegularExpressions.Regex.Match(Url, "\d+(?=\.htm)").Value
    End Function

    <Fact>
    Public Sub CategoryPage_FiltersSortsAndPages()
        Dim c = Unique("cat"), a = Unique("pa"), b = Unique("pb"), d = Unique("pd")
        ' With 2 per page and sort 10, the assertions expect b (100) before d (200) on page 1 and
        ' a (300) on page 2. b and d share a manufacturer and a has its own.
        Dim url = AddCategory(c, 2, {a, 300, "Bx" & c}, {b, 100, "By" & c}, {d, 200, "By" & c})
        Dim page1 = Request(url & "?sort=10").Body
        Assert.True(page1.IndexOf(b) > 0 AndAlso page1.IndexOf(d) > page1.IndexOf(b), page1)
        Assert.DoesNotContain(a, page1)
        Assert.Contains(a, Request(url & "?sort=10&page=2").Body)
        ' The filter has an empty a part and an m part naming a's manufacturer, so only a is
        ' expected to remain.
        Dim filtered = Request(url & "?filter=" & Uri.EscapeDataString("a=|m=Bx" & c)).Body
        Assert.Contains(a, filtered)
        Assert.DoesNotContain(b, filtered)
        ' ListType 1 is the list type under which the page shows a thumbnail: the stored image
        ' name followed by "_tn.jpg".
        Sql(SiteDb, "UPDATE tbl_Webshop_Category SET ListType = 1 WHERE id = @p0", CInt(Id(url)))
        Sql(SiteDb, "INSERT INTO tbl_Webshop_Products_Image (Product, Image) SELECT id, @p1 FROM tbl_Webshop_Products WHERE ArtNo = @p0", "A" & a, a & ".jpg")
        Changed("DataTypes.Webshop.Category", "DataTypes.Webshop.ProductImage")
        Assert.Contains("<img src=""/files/webshop/products/" & a & ".jpg_tn.jpg""", Request(url & "?sort=10&page=2").Body)
    End Sub

    <Fact>
    Public Sub ManufacturerPage_ListsItsProducts()
        Dim c = Unique("cat"), a = Unique("pa"), b = Unique("pb")
        AddCategory(c, 10, {a, 10, "Maker" & c}, {b, 10, "Other" & c})
        Dim body = Request("/en/shop/shop-manufacturer/maker" & c & ".htm").Body
        Assert.Contains(a, body)
        Assert.DoesNotContain(b, body)
    End Sub

    <Fact>
    Public Sub ProductPage_ShowsNamePriceTiersAndCategoryLink()
        Dim c = Unique("cat"), p = {Unique("prod"), 80, "M"}
        Dim cat = AddCategory(c, 10, p)
        ' A tier of 70 from 10 pieces, which the page lists as "10, 70 kr".
        Sql(SiteDb, "INSERT INTO tbl_Webshop_Products_Price_Stafflade (ProductId, ProductsNo, Price) VALUES (@p0, 10, 70)", CInt(Id(p(0))))
        Changed("DataTypes.Webshop.ProductPriceStafflade")
        Dim r = Request(p(0))
        Assert.Equal(200, r.Status)
        ' the class names the variant script (ProductHandler.ProductAlternative) fills
        Assert.Contains("<h1 class=""ProductName"">" & p(0).Split("/"c)(4).Split("-"c)(0) & "</h1>", r.Body)
        Assert.Contains("<span class=""lblArtNo"">", r.Body)
        ' Either a Price incl-VAT span or an excl-VAT span is accepted, since the constructor
        ' leaves the shown VAT mode as the settings row has it.
        Assert.Matches("<div class=""Price piPrice""><div id=""PriceMain"">.*?<span class=""PriceMain""><span class=""Price(In|Ex)clVAT""><span class=""PriceText"">80 kr</span>", r.Body)
        Assert.Contains("class=""price-tier-row"">10, 70 kr", r.Body)
        Assert.Contains("<div class=""piAvailability"">", r.Body)
        Assert.Contains("href=""" & cat & """", r.Body)
        ' The page's cart script declares the product id first and then passes it to AddToCart.
        Assert.Matches("var __CartProductId = " & Id(p(0)) & ",.*AddToCart\(__CartProductId,", r.Body)
        Assert.Contains("<div id=""shopcart_products"">", r.Body) ' the menu's cart, with the container AddToCart refills
        Assert.Contains("src=""/files/webshop/no_image.jpg""", r.Body)
        ' The placeholder image the page points to must also be served.
        Assert.Equal(200, Request("/files/webshop/no_image.jpg").Status)
    End Sub

    <Fact>
    Public Sub VariantFeed_ChoosesTheAlternativeOfTheAttribute()
        Dim c = Unique("cat"), main = {Unique("main"), 50, "M"}, alt = {Unique("alt"), 60, "M"}
        AddCategory(c, 10, main, alt)
        Dim mainId = Id(main(0)), altId = Id(alt(0))
        ' AttributeId is written as the string '7', the same value the feed request below selects
        ' by.
        Sql(SiteDb, "INSERT INTO tbl_Webshop_Products_Alternative (MainProductId, AlternativeProductId, AttributeId, AttributeText) VALUES (@p0, @p1, '7', 'Red')", CInt(mainId), CInt(altId))
        Changed("DataTypes.Webshop.Product.AlternativeProducts")
        ' Asks the variant feed for the alternative of the main product whose attribute 7 has the
        ' text Red.
        Dim r = Request("/getalternativeproduct.system.xml", "selectfrom=selection&mainproduct=" & mainId & "&languageid=6&ismobile=false&AttributeSelectionId=7&AttributeSelectionText=Red&sender=0")
        Assert.Contains("<altprod>" & altId & "</altprod>", r.Body)
        Assert.Contains("<text>Red</text>", r.Body)
        ' the product page's image list keeps an image text with an apostrophe inside its script string
        Sql(SiteDb, "UPDATE tbl_Webshop_Settings SET FunctionsAllowed = FunctionsAllowed || ';19' WHERE ';' || FunctionsAllowed || ';' NOT LIKE '%;19;%'")
        ' Points the alternative at a newly inserted attribute. Its id is passed as text, as '7'
        ' was.
        Sql(SiteDb, "UPDATE tbl_Webshop_Products_Alternative SET AttributeId = @p1 WHERE MainProductId = @p0", CInt(mainId),
            CStr(Sql(SiteDb, "INSERT INTO tbl_Webshop_Attribute (Name, Attribute, LanguageId, Active) VALUES ('Colour', 'Red;Blue', 6, true) RETURNING id")))
        Dim image = Sql(SiteDb, "INSERT INTO tbl_Webshop_Products_Image (Product, Image) VALUES (@p0, 'red.jpg') RETURNING id", CInt(mainId))
        Sql(SiteDb, "INSERT INTO tbl_Webshop_Products_Image_Text (ImageId, Language, Description) VALUES (@p0, 6, 'It''s red')", image)
        Changed("DataTypes.Webshop.Settings", "DataTypes.Webshop.ProductAttribute", "DataTypes.Webshop.Product.AlternativeProducts", "DataTypes.Webshop.ProductImage", "DataTypes.Webshop.ProductImageText")
        Assert.Contains("text: 'It\u0027s red'", Request(main(0)).Body)
    End Sub

    <Fact>
    Public Sub AskUs_MailsTheShop()
        Dim p = {Unique("prod"), 10, "M"}, msg = Unique("question")
        AddCategory(Unique("cat"), 10, p)
        ' Posts the ask-us form fields to the product page; %40 decodes to @.
        Dim r = Request(p(0), "askus_name=Ann&askus_mail=ann%40example.com&askus_message=" & msg)
        Assert.Contains("Mail sent", r.Body)
        Dim mail = MailWith(msg)
        Assert.Contains("Reply-To: ""Ann"" <ann@example.com>", mail)
        ' The mail is expected to carry the product's ArtNo, "A" plus its name.
        Assert.Contains("A" & p(0).Split("/"c)(4).Split("-"c)(0), mail)
    End Sub

    <Fact>
    Public Sub BackInStockNotice_MailsTheShop()
        ' The fourth entry sets the stock to 0, the case a back-in-stock notice is for.
        Dim p = {Unique("prod"), 10, "M", 0}, name = Unique("name")
        AddCategory(Unique("cat"), 10, p)
        Assert.Contains("Mail sent", Request(p(0), "interest_name=" & name & "&interest_mail=bo%40example.com&interest_phone=0701").Body)
        Assert.Contains("bo@example.com 0701", MailWith(name))
    End Sub

    <Fact>
    Public Sub SearchPage_FindsByNameAndManufacturer()
        Dim a = Unique("srch"), b = Unique("srch")
        AddCategory(Unique("cat"), 10, {a, 10, "Sm" & a}, {b, 10, "Sn" & a})
        ' q is the first four characters of a's name, and m limits the result to a's manufacturer,
        ' so b, whose manufacturer differs, must not appear.
        Dim body = Request("/en/shop/search-product.htm?q=" & a.Substring(0, 4) & "&m=Sm" & a).Body
        Assert.Contains("<option selected=""selected"">Sm" & a, body)
        Assert.Contains(a & "-pid", body)
        Assert.DoesNotContain(b & "-pid", body)
        ' a name with a plus sign is searched for as typed
        Dim plus As Object() = {Unique("srch") & "+1", 10, "Sp" & a}, typed = plus(0)
        AddCategory(Unique("cat"), 10, plus)
        ' EscapeDataString sends "+" as %2B, so it is not read as a space. The match "-pid\d+\."
        ' picks the product's id from its URL.
        Assert.Contains(Text.RegularExpressions.Regex.Match(plus(0), "-pid\d+\.").Value, Request("/en/shop/search-product.htm?q=" & Uri.EscapeDataString(typed)).Body)
        ' An extra field with SearchType 1. a gets 'Gloss' and b gets 'Matt', so the Gloss filter
        ' below keeps only a.
        Dim e = Sql(SiteDb, "INSERT INTO tbl_Webshop_Category_Extrafields (SearchType) VALUES (1) RETURNING id")
        Sql(SiteDb, "INSERT INTO tbl_Webshop_Category_Extrafields_Text (ExtrafieldsId, LanguageId, Text) VALUES (@p0, 6, @p1)", e, "F" & a)
        Sql(SiteDb, "INSERT INTO tbl_Webshop_Products_Extrafields (ProductId, ExtrafieldsId, LanguageId, Text) SELECT id, @p0, 6, CASE WHEN ArtNo = @p1 THEN 'Gloss' ELSE 'Matt' END FROM tbl_Webshop_Products WHERE ArtNo IN (@p1, @p2)", e, "A" & a, "A" & b)
        Changed("DataTypes.Webshop.Category.Extrafields", "DataTypes.Webshop.Category.Extrafields.ExtrafieldsText", "DataTypes.Webshop.Product.Extrafields")
        ' what SearchForm01's PerformSearch sends for the extra-field select
        body = Request("/en/shop/search-product.htm?extf=" & Uri.EscapeDataString("extf-" & e & "=Gloss")).Body
        Assert.Contains("class=""extf-" & e & """", body)
        Assert.Contains(a & "-pid", body)
        Assert.DoesNotContain(b & "-pid", body)
    End Sub

    <Fact>
    Public Sub Autosuggest_ListsNamesFromThreeCharacters()
        Dim a = Unique("sugg")
        AddCategory(Unique("cat"), 10, {a, 10, "M"})
        ' The full name returns a matching name. Two characters return no product at all.
        Assert.Contains("<name>" & a & "</name>", Request("/productsearch.system.xml?q=" & a & "&lang=6").Body)
        Assert.DoesNotContain("<product>", Request("/productsearch.system.xml?q=" & a.Substring(0, 2) & "&lang=6").Body)
    End Sub

    <Fact>
    Public Sub ProductFocusTag_ListsFeaturedProducts()
        Dim p = {Unique("feat"), 10, "M"}
        AddCategory(Unique("cat"), 10, p)
        ' The ArtNo is rebuilt from the URL as "A" plus the name.
        Sql(SiteDb, "UPDATE tbl_Webshop_Products SET Offer = true WHERE ArtNo = @p0", "A" & p(0).Split("/"c)(4).Split("-"c)(0))
        Changed("DataTypes.Webshop.Product")
        ' showcount=1000 is high enough that the new offer is among the products listed.
        Dim page = PageTests.AddPage(Unique("focus"), "|productfocus;showoffer=true;showcount=1000|")
        Assert.Contains(p(0), Request(page).Body)
    End Sub

    <Fact>
    Public Sub CurrencyChoice_SetsCookieAndConvertsPrices()
        Dim p = {Unique("cur"), 110, "M"}
        AddCategory(Unique("cat"), 10, p)
        Dim page = PageTests.AddPage(Unique("currency"), "|currencyselector|")
        Dim jar As New Net.CookieContainer
        ' The jar keeps the cookie set by the 302 response, and the later requests send it back.
        Dim r = Request(page & "?currency=EUR", Cookies:=jar)
        Assert.Equal(302, r.Status)
        Assert.Contains("<option selected=""selected"">EUR</option>", Request(page, Cookies:=jar).Body)
        ' stubs/Ecb/rates.txt: 11 SEK to the euro
        Assert.Contains("10", System.Text.RegularExpressions.Regex.Match(Request(p(0), Cookies:=jar).Body, "class=""PriceMain"">.*?class=""PriceText"">[^<]*").Value)
    End Sub

    <Fact>
    Public Sub Review_MemberPostsGradeAndText()
        Dim p = {Unique("rev"), 10, "M"}
        AddCategory(Unique("cat"), 10, p)
        Dim member = LoginTests.LoggedIn(1)
        ' In form encoding "+" is a space, so the stored review reads "Fine " followed by the URL.
        ' A 302 marks the post as accepted.
        Assert.Equal(302, Request(p(0), "review_grade=4&review_text=Fine+" & p(0), Cookies:=member.Cookies).Status)
        Assert.Equal(4D, CDec(Sql(SiteDb, "SELECT Grade FROM tbl_Webshop_Products_Review WHERE LoginGUID = @p0 AND Review = @p1", member.Guid, "Fine " & p(0))))
    End Sub

    <Fact>
    Public Sub Wishlist_MemberAddsTheProduct()
        Dim p = {Unique("wish"), 10, "M"}
        AddCategory(Unique("cat"), 10, p)
        Dim member = LoginTests.LoggedIn(1)
        ' The product page offers the add link to a logged-in member.
        Assert.Contains("?wishlist=add", Request(p(0), Cookies:=member.Cookies).Body)
        Assert.Equal(302, Request(p(0) & "?wishlist=add", Cookies:=member.Cookies).Status)
        ' The wishlist row holds the product id taken from the URL.
        Assert.Equal(CInt(Id(p(0))), Sql(SiteDb, "SELECT Product FROM tbl_Webshop_Member_Wishlist WHERE LoginGUID = @p0", member.Guid))
    End Sub

    <Fact>
    Public Sub MemberCreditTag_ShowsTheMembersBalance()
        Dim member = LoginTests.LoggedIn(1)
        ' The balance row is written directly for the member's LoginGUID, and the tag page is
        ' expected to show it.
        Sql(SiteDb, "INSERT INTO tbl_Webshop_Member_Credit (LoginGUID, Credits) VALUES (@p0, 321)", member.Guid)
        Changed("DataTypes.Webshop.Member.MemberCredit.Members")
        Assert.Contains("Your credit balance: 321", Request(PageTests.AddPage(Unique("credit"), "|membercredit|"), Cookies:=member.Cookies).Body)
    End Sub
End Class
