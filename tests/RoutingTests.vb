Imports System.IO
Imports System.Net
Imports Xunit

''' <summary>Hosts, mobile, redirects, content tags, tracking, search-engine files, hooks.</summary>
Public Class RoutingTests
    ''' <summary>
    ''' Alias_ is added as a non-main, non-mobile domain, and MobileHost as a main mobile domain.
    ''' </summary>
    Const Alias_ As String = "alias.quasadex.test", MobileHost As String = "m.quasadex.test"
    ''' <summary>
    ''' An iPhone user agent; Rules_MobileDecisions shows that an iPad one gets the desktop site
    ''' instead.
    ''' </summary>
    Const IPhone As String = "Mozilla/5.0 (iPhone; CPU iPhone OS 16_0 like Mac OS X) Mobile/15E148"

    ''' <summary>Adds a page (English text Name/Body, optional Swedish text); returns its id.</summary>
    Shared Function NewPage(Name As String, Body As String, Optional Parent As Integer = 0, Optional Mobile As Boolean = False,
                            Optional SwedishName As String = Nothing) As Integer
        ' A page with no parent gets node level 1 and one under a parent gets level 2; RETURNING
        ' id gives the new page id.
        Dim id = CInt(Sql(SiteDb, "INSERT INTO tbl_Sites (ParentId, NodeLevel, NodePosition, TypeID, IsMobile, Active) VALUES (@p0, @p1, 60, 1, @p2, true) RETURNING id",
                          Parent, If(Parent = 0, 1, 2), Mobile))
        ' Language 6 is the English text, the one served under /en/; the special control test
        ' expects LanguageId 6 for the same reason.
        Sql(SiteDb, "INSERT INTO tbl_Sites_Text (Site, Language, Name, Description) VALUES (@p0, 6, @p1, @p2)", id, Name, Body)
        ' Language 1 is the Swedish language that LanguageSelect adds; its text has only a name.
        If SwedishName IsNot Nothing Then Sql(SiteDb, "INSERT INTO tbl_Sites_Text (Site, Language, Name, Description) VALUES (@p0, 1, @p1, '')", id, SwedishName)
        Changed("DataTypes.Page", "DataTypes.PageTexts")
        Return id
    End Function

    ''' <summary>Switches a site function on (never off).</summary>
    Shared Sub SwitchOn(FunctionId As Integer)
        ' Appends the id only when it is not yet in the list: the list is wrapped in semicolons,
        ' so for '3;14', ';3;14;' does not match '%;4;%' and 4 is appended as '3;14;4', while
        ' SwitchOn(3) leaves it unchanged; an empty list becomes just the id.
        Sql(AdminDb, "UPDATE tbl_Company_Page_Settings SET FunctionsAllowed = CASE WHEN FunctionsAllowed = '' THEN CAST(@p0 AS varchar(10)) ELSE CONCAT(FunctionsAllowed, ';', CAST(@p0 AS varchar(10))) END " &
            "WHERE id = 1 AND CONCAT(';', FunctionsAllowed, ';') NOT LIKE CONCAT('%;', CAST(@p0 AS varchar(10)), ';%')", CStr(FunctionId))
        Changed("DataTypes.Settings.FunctionsAllowed")
    End Sub

    Shared Sub AddDomain(Name As String, Main As Boolean, Mobile As Boolean)
        ' Inserts the domain only if its name is new; an existing row keeps its Main and Mobile
        ' flags.
        Sql(AdminDb, "INSERT INTO tbl_Company_Page_Domain (Page_id, Page_Domain, Main, Mobile, protocol) SELECT 1, @p0, @p1, @p2, 'http' " &
            "WHERE NOT EXISTS (SELECT 1 FROM tbl_Company_Page_Domain WHERE Page_Domain = @p0)", Name, Main, Mobile)
        Changed("DataTypes.Domains")
    End Sub

    ''' <summary>Writes a file into the site folder for the time of a test.</summary>
    Class SiteFile
        Implements IDisposable
        ReadOnly Path As String
        Sub New(Name As String, Content As String)
            ' The site folder lies four levels above the test binaries.
            Path = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../site", Name)
            ' Creates missing folders for nested names such as files/special/x.ascx.
            Directory.CreateDirectory(IO.Path.GetDirectoryName(Path))
            File.WriteAllText(Path, Content)
        End Sub
        Sub Dispose() Implements IDisposable.Dispose
            ' Deleting the file on Dispose, inside Using, removes it even when an assertion fails.
            File.Delete(Path)
        End Sub
    End Class

    Shared Function Url(Name As String) As String
        ' Lower-cases the name, so Url("AbC") gives "/en/abc.htm".
        Return "/en/" & Name.ToLower & ".htm"
    End Function

    <Fact>
    Public Sub OtherHost_RedirectsToMainDomain()
        AddDomain(Alias_, False, False)
        Dim name = Unique("host")
        NewPage(name, "x")
        ' The page is asked for on the alias host and must answer 301 to the same path on the main
        ' domain.
        Dim r = Request(Url(name), Host:=Alias_)
        Assert.Equal(301, r.Status)
        Assert.Matches("^http://(127\.0\.0\.1|localhost)" & Url(name) & "$", r.Location)
    End Sub

    <Fact>
    Public Sub MobileVisitor_GoesToMobileSiteAndGetsMobilePage()
        ' Mobile redirection needs site function 4 and a main mobile domain.
        SwitchOn(4)
        AddDomain(MobileHost, True, True)
        Dim name = Unique("mob")
        NewPage(name, "mobile text " & name, Mobile:=True)
        ' An iPhone on the desktop host is sent with 301 to the mobile host.
        Dim r = Request(Url(name), UserAgent:=IPhone)
        Assert.Equal(301, r.Status)
        Assert.StartsWith("http://" & MobileHost & "/en/", r.Location)
        ' On the mobile host the same address serves the mobile page with its mobile class.
        r = Request(Url(name), Host:=MobileHost, UserAgent:=IPhone)
        Assert.Equal(200, r.Status)
        Assert.Contains("mobile text " & name, r.Body)
        Assert.Contains("class=""mobile""", r.Body)
    End Sub

    <Fact>
    Public Sub ConfiguredRedirect_AnswersAndCounts()
        SwitchOn(3)
        Dim from = "/" & Unique("old") & ".htm"
        ' An exact-match 302 rule; RETURNING id lets the counter be read afterwards.
        Dim id = Sql(SiteDb, "INSERT INTO tbl_RedirectionService (Type, ExactMatch, UrlFrom, UrlTo, Active) VALUES (302, true, @p0, '/en/home.htm', true) RETURNING id", from)
        Changed("DataTypes.SiteFunctions.RedirectionService")
        Dim r = Request(from)
        Assert.Equal(302, r.Status)
        Assert.Matches("^http://(127\.0\.0\.1|localhost)/en/home\.htm$", r.Location)
        ' The single request raises the new rule's counter to 1.
        Assert.Equal(1, CInt(Sql(SiteDb, "SELECT Counter FROM tbl_RedirectionService WHERE id = @p0", id)))
    End Sub

    <Fact>
    Public Sub LegacyUrl_RedirectsToMappedPage()
        Dim name = Unique("legacy")
        Dim id = NewPage(name, "x")
        Dim fid = New Random().Next(100000, 900000)
        ' The row maps the old address's fid, hid 5 and area 77 onto the new page; a random fid
        ' keeps earlier runs' rows from matching.
        Sql(SiteDb, "INSERT INTO tbl_Sync (ThisDbId, SyncDbId, SyncDbFID, SyncDbHID, SyncType) VALUES (@p0, 77, @p1, 5, 10)", id, fid)
        Changed("DataTypes.Sync")
        ' The old address carries the same fid, hid 5 and actsubmenu 77 and must answer 301 to the
        ' page's current address.
        Dim r = Request("/system/main.asp?fid=" & fid & "&hid=5&hsid=1&actsubmenu=77")
        Assert.Equal(301, r.Status)
        Assert.Matches("^http://(127\.0\.0\.1|localhost)" & Url(name) & "$", r.Location)
    End Sub

    <Fact>
    Public Sub LanguageSelect_LinksToSameContentInOtherLanguage()
        ' Adds Swedish as language 1 only if missing.
        Sql(AdminDb, "INSERT INTO tbl_Language (id, Name, NameDomestic, GlobalTag, Flag) SELECT 1, 'Swedish', 'Svenska', 'sv', 'sv.png' WHERE NOT EXISTS (SELECT 1 FROM tbl_Language WHERE id = 1)")
        ' Appends ';1' to the site languages unless 1 is already among them, using the same
        ' semicolon wrapping as SwitchOn.
        Sql(SiteDb, "UPDATE tbl_Page_Settings SET Language = CONCAT(Language, ';1') WHERE CONCAT(';', Language, ';') NOT LIKE '%;1;%'")
        Changed("DataTypes.Settings", "DataTypes.Language")
        Dim name = Unique("lang")
        NewPage(name, "|languageselect|", SwedishName:="sv" & name)
        Dim r = Request(Url(name))
        ' The Swedish option links to the page's Swedish name under /sv/.
        Assert.Contains("<option value=""/sv/sv" & name & ".htm"">Svenska</option>", r.Body)
        ' The current language's option is the selected one.
        Assert.Contains("<option selected=""selected"" value=""" & Url(name) & """>English</option>", r.Body)
    End Sub

    <Fact>
    Public Sub ContentTags_UnknownStaysFlagTagsSetScripts()
        Dim name = Unique("tags")
        NewPage(name, "<p>a |nosuch;x=1| b|jquery|c</p>")
        Dim body = Request(Url(name)).Body
        ' An unknown tag is left as it stands, while |jquery| disappears from the text and adds a
        ' script instead.
        Assert.Contains("<p>a |nosuch;x=1| bc</p>", body)
        Assert.Matches("<script[^>]+jquery", body)
    End Sub

    <Fact>
    Public Sub PageLinkTag_GivesPageUrl()
        Dim target = Unique("target")
        Dim id = NewPage(target, "x")
        Dim name = Unique("link")
        ' The pagelink tag inside href is replaced by the target page's address.
        NewPage(name, "<a href=""|pagelink;pageid=" & id & "|"">go</a>")
        Assert.Contains("<a href=""" & Url(target) & """>go</a>", Request(Url(name)).Body)
    End Sub

    <Fact>
    Public Sub Breadcrumbs_ShowTrail()
        Dim parent = Unique("parent")
        Dim id = NewPage(parent, "x")
        Dim child = Unique("child")
        ' The tag is written "breadcrums", with separator " / ", on a child page whose address
        ' lies under the parent's.
        NewPage(child, "|breadcrums;separator= / |", id)
        Dim body = Request("/en/" & parent.ToLower & "/" & child.ToLower & ".htm").Body
        ' The trail must link the parent, then show the separator, then the child.
        Assert.Matches("href=""" & Url(parent) & """>" & parent & "</a>.*> / <.*>" & child & "</a>", body)
    End Sub

    <Fact>
    Public Sub TextInsert_ShowsStoredText()
        Dim text = Unique("insert")
        ' RETURNING id gives the insert's id for the textinsert tag.
        Dim id = Sql(SiteDb, "INSERT INTO tbl_TextInsert (Name, Text, Active) VALUES ('t', @p0, true) RETURNING id", "<b>" & text & "</b>")
        Changed("DataTypes.SiteFunctions.TextInsert")
        Dim name = Unique("ti")
        NewPage(name, "|textinsert;textid=" & id & "|")
        Assert.Contains("<b>" & text & "</b>", Request(Url(name)).Body)
    End Sub

    <Fact>
    Public Sub SitemapAndLinksList_ListPages()
        Dim parent = Unique("lp")
        Dim id = NewPage(parent, "x")
        Dim child = Unique("lc")
        NewPage(child, "x", id)
        Dim name = Unique("map")
        NewPage(name, "<div id=""s"">|sitemap|</div><div id=""l"">|linkslist;pageid=" & id & "|</div>")
        Dim body = Request(Url(name)).Body
        ' Line feeds are removed so .* can span the markup; the sitemap must list the parent, and
        ' the links list the child under the parent's path.
        Assert.Matches("id=""s"">.*" & Url(parent) & ".*</div><div id=""l"">.*/en/" & parent.ToLower & "/" & child.ToLower & ".htm", body.Replace(vbLf, ""))
    End Sub

    <Fact>
    Public Sub Tracking_GivesAnalyticsSnippet()
        SwitchOn(10)
        ' Inserts setting 1 only if missing; the pattern accepts any account value, so an existing
        ' setting also passes.
        Sql(SiteDb, "INSERT INTO tbl_Page_Settings_Short (id, Setting) SELECT 1, 'UA-0000-1' WHERE NOT EXISTS (SELECT 1 FROM tbl_Page_Settings_Short WHERE id = 1)")
        Changed("DataTypes.SiteFunctions.SettingsShort")
        Dim name = Unique("ga")
        NewPage(name, "x")
        Assert.Matches("_gaq\.push\(\['_setAccount', '[^']+'\]\);", Request(Url(name)).Body)
    End Sub

    <Fact>
    Public Sub Special_LoadsCustomerControl()
        Dim file = Unique("sp") & ".ascx"
        ' The control exposes LanguageId, Variables and ReturnValues and renders "special"
        ' followed by LanguageId:Variables.
        Using New SiteFile("files/special/" & file, "<%@ Control Language=""VB"" %><script runat=""server"">" & vbLf &
                "Public Property LanguageId As Integer" & vbLf & "Public Property Variables As String" & vbLf &
                "Public ReadOnly Property ReturnValues As String" & vbLf & "Get" & vbLf & "Return """"" & vbLf & "End Get" & vbLf & "End Property" & vbLf &
                "</script>special <%= LanguageId %>:<%= Variables %>")
            Dim id = Sql(SiteDb, "INSERT INTO tbl_Special (SolutionName, CustomerFile) VALUES ('s', @p0) RETURNING id", file)
            Dim name = Unique("special")
            ' The tag names the special row and passes "v1", so the page must show language 6 and
            ' v1.
            NewPage(name, "|special;" & id & ";v1|")
            Assert.Contains("special 6:v1", Request(Url(name)).Body)
        End Using
    End Sub

    <Fact>
    Public Sub SitemapXmlAndRobots()
        Dim name = Unique("bot")
        NewPage(name, "x")
        ' a page under a parent without a text in its language has no address and is left out
        Dim parent = NewPage(Unique("notext"), "x")
        ' Removing every text of the parent leaves it, and so the page added under it, without an
        ' address.
        Sql(SiteDb, "DELETE FROM tbl_Sites_Text WHERE Site = @p0", parent)
        NewPage(Unique("under"), "x", parent)
        Dim r = Request("/sitemap.xml")
        Assert.Equal(200, r.Status)
        Assert.Contains("<loc>http://127.0.0.1" & BaseUrl.Substring(BaseUrl.LastIndexOf(":")) & Url(name) & "</loc>", r.Body)
        Assert.Contains("Sitemap: http://127.0.0.1", Request("/robots.txt").Body)
    End Sub

    <Fact>
    Public Sub Hooks_RunProcedureSelectMailAndClearCache()
        Dim phone = Unique("07")
        Dim page = Unique("hooks") & ".aspx"
        ' The page saves a phone number through a stored procedure, reads it back by the
        ' InputOutput id, sends a mail whose subject is that number, then sets and clears a cache
        ' entry.
        Using New SiteFile(page, "<%@ Page Language=""VB"" %><%" & vbLf &
                "Dim p As New System.Collections.Generic.List(Of QuasaDex.Hooks.Database.spParams) From {New QuasaDex.Hooks.Database.spParams With {.paramName = ""iid"", .paramType = System.Data.SqlDbType.Int, .paramValue = ""0"", .paramDirection = System.Data.ParameterDirection.InputOutput}, New QuasaDex.Hooks.Database.spParams With {.paramName = ""phone"", .paramType = System.Data.SqlDbType.NVarChar, .paramValue = """ & phone & """}}" & vbLf &
                "Dim db As New QuasaDex.Hooks.Database" & vbLf &
                "db.PostSP(""spSMS_Number_Save"", p)" & vbLf &
                "Response.Write(""phone="" & db.DataSelection(""SELECT phone FROM tbl_SMS_Number WHERE id = "" & CInt(p(0).paramValue)).Rows(0)(0))" & vbLf &
                "Dim m As New QuasaDex.Hooks.Mail With {.Subject = """ & phone & """, .Message = ""hello""}" & vbLf &
                "m.ToMail.Add(New QuasaDex.Hooks.Mail.structToMail With {.Mail = ""hook@example.com""})" & vbLf &
                "Cache(""hooktest"") = 1" & vbLf &
                "Response.Write("";mail="" & m.SendMail() & "";clear="" & New QuasaDex.Hooks.Cache().Clear(""hooktest"") & "";left="" & (Cache(""hooktest"") IsNot Nothing))" & vbLf &
                "%>")
            Dim body = Request("/" & page).Body
            ' left=False shows that Clear removed the cache entry the page had just set.
            Assert.Equal("phone=" & phone & ";mail=True;clear=True;left=False", body.Trim)
            ' The hook's mail lands in the mail folder with the phone number as its subject.
            Assert.Contains(Directory.GetFiles(MailFolder), Function(f) File.ReadAllText(f).Contains(phone))
        End Using
    End Sub

    <Fact>
    Public Sub FormPostback_ReachesThePage()
        Dim name = Unique("post")
        NewPage(name, "posted page " & name)
        ' Takes the page form's action and turns &amp; back into &.
        Dim action = Text.RegularExpressions.Regex.Match(Request(Url(name)).Body, "<form[^>]* action=""([^""]*)""").Groups(1).Value.Replace("&amp;", "&")
        ' Resolves the action against the page address and posts to its path and query.
        Dim r = Request(New Uri(New Uri(BaseUrl & Url(name)), action).PathAndQuery, Form:="x=1")
        Assert.Equal(200, r.Status)
        Assert.Contains("posted page " & name, r.Body)
    End Sub
    ' ---- rules the jobs rest on ----

    <Fact>
    Public Sub Rules_RedirectMatchingOrderAndForms()
        SwitchOn(3)
        AddDomain(Alias_, False, False)
        Dim target = Unique("rt")
        Dim id = NewPage(target, "x")
        Dim exact = "/" & Unique("ex") & ".htm", part = Unique("part"), late = "/" & Unique("late") & ".htm"
        ' The rule's target is a pagelink tag for the page in language 6.
        Sql(SiteDb, "INSERT INTO tbl_RedirectionService (Type, ExactMatch, UrlFrom, UrlTo, Active) VALUES (302, true, @p0, @p1, true)", exact, "|pagelink;pageid=" & id & ";language=6|")
        ' A non-exact 301 rule whose source is only part of an address.
        Sql(SiteDb, "INSERT INTO tbl_RedirectionService (Type, ExactMatch, UrlFrom, UrlTo, Active) VALUES (301, false, @p0, 'http://example.com/x', true)", part)
        ' The rule's TimeTo lies in the past.
        Sql(SiteDb, "INSERT INTO tbl_RedirectionService (Type, ExactMatch, UrlFrom, UrlTo, Active, TimeTo) VALUES (302, true, @p0, '/en/home.htm', true, '2001-01-01')", late)
        Changed("DataTypes.SiteFunctions.RedirectionService")
        ' a rule wins over the host check, a |pagelink| target becomes the page on the main domain
        Dim r = Request(exact, Host:=Alias_)
        Assert.Equal(302, r.Status)
        Assert.Matches("^http://(127\.0\.0\.1|localhost)" & Url(target) & "$", r.Location)
        ' a non-exact rule matches part of the address, query included
        r = Request("/en/a" & part & ".htm?q=1")
        Assert.Equal(301, r.Status)
        Assert.Equal("http://example.com/x", r.Location)
        ' a rule out of its time is not applied
        Assert.Equal(404, Request(late).Status)
    End Sub

    <Fact>
    Public Sub Rules_MobileDecisions()
        SwitchOn(4)
        AddDomain(MobileHost, True, True)
        Dim name = Unique("desk")
        NewPage(name, "desktop " & name)
        ' an iPad gets the desktop site
        Assert.Equal(200, Request(Url(name), UserAgent:="Mozilla/5.0 (iPad; CPU OS 16_0 like Mac OS X) Mobile/15E148").Status)
        ' ?mobile=false keeps a phone on the desktop site and the cookie keeps it there
        Dim jar As New CookieContainer
        ' ?mobile=false keeps the phone on the desktop site, and the jar keeps the cookie set
        ' here.
        Assert.Equal(200, Request(Url(name) & "?mobile=false", Cookies:=jar, UserAgent:=IPhone).Status)
        ' The next request, without the parameter, still stays on the desktop site.
        Assert.Equal(200, Request(Url(name), Cookies:=jar, UserAgent:=IPhone).Status)
        ' the mobile host serves mobile pages only, whatever the device
        Assert.Equal(404, Request(Url(name), Host:=MobileHost).Status)
    End Sub

    <Fact>
    Public Sub Rules_TagExpansion()
        Dim desk = Unique("dt")
        Dim deskId = NewPage(desk, "x")
        Dim text = Unique("ins")
        Dim insert = Sql(SiteDb, "INSERT INTO tbl_TextInsert (Name, Text, Active) VALUES ('t', @p0, true) RETURNING id", text)
        Changed("DataTypes.SiteFunctions.TextInsert")
        Dim name = Unique("rules")
        ' Plain pipes between digits, a pagelink tag with no value, and a text insert limited to
        ' the desktop page.
        NewPage(name, "<p>5|6|7</p><i>|pagelink;pageid|</i><b>|textinsert;textid=" & insert & ";page=" & deskId & "|</b>")
        Dim body = Request(Url(name)).Body
        ' plain pipes survive, a broken tag becomes an error label, a text insert shows only on its listed pages
        Assert.Contains("<p>5|6|7</p>", body)
        Assert.Matches("<i><span class=""obs"">Unable to create control", body)
        Assert.DoesNotContain(text, body)
        ' a link from a mobile page to a desktop page is absolute and keeps the phone on the desktop site
        SwitchOn(4)
        AddDomain(MobileHost, True, True)
        Dim mob = Unique("ml")
        NewPage(mob, "<a href=""|pagelink;pageid=" & deskId & "|"">d</a>", Mobile:=True)
        ' On the mobile host the link to the desktop page is absolute and carries ?mobile=false.
        Assert.Matches("href=""http://(127\.0\.0\.1|localhost)" & Url(desk) & "\?mobile=false""", Request(Url(mob), Host:=MobileHost, UserAgent:=IPhone).Body)
    End Sub
End Class
