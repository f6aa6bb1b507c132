Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>Cookie notice, sharing, mail a page, sliders, popups, Instagram, Google search,
''' gallery, news/blog with comments and RSS, activities.</summary>
Public Class SiteFunctions1Tests
    ''' <summary>
    ''' Checks the running site's page functions from outside: each test writes rows through
    ''' SiteClient's Sql, marks the matching cache keys changed, requests pages over HTTP and looks
    ''' for exact HTML in the reply. The shared constructor runs once before any test in the class
    ''' and switches on the functions the tests need in the admin settings row with id 1. Helpers
    ''' build the data: Id wraps an INSERT, AddBlog, AddPost, AddGallery and AddActivity add
    ''' fixtures, and PostBack replays a page's form. Inserts must come before the Changed call and
    ''' the request, because the site serves cached data until it sees a key marked changed. Every
    ''' test shares the two databases and the mail pickup folder.
    ''' </summary>
    Shared Sub New()
        ' Switches on (never off) the site functions these jobs need: news/blog 2, image viewer 5, Google search 11, activity 34.
        For Each f In {2, 5, 11, 34}
            ' Appends the number only if it is not already in the list. Both sides are wrapped in
            ' ';', so '3' is not found inside '34'. With FunctionsAllowed = '3;34', the value 2
            ' finds no ';2;' in ';3;34;' and the list becomes '3;34;2', while 34 finds ';34;' and
            ' the row is left alone. An empty list becomes just the number.
            Sql(AdminDb, "UPDATE tbl_Company_Page_Settings SET FunctionsAllowed = CASE WHEN FunctionsAllowed = '' THEN @p0 ELSE FunctionsAllowed || ';' || @p0 END " &
                "WHERE id = 1 AND position(';' || @p0 || ';' in ';' || FunctionsAllowed || ';') = 0", f.ToString)
        Next
        ' A single Changed call after all the updates means the 2.1-second wait inside Changed is
        ' paid once, not once per function.
        Changed("DataTypes.Settings.FunctionsAllowed")
    End Sub

    Private Shared Function Id(Text As String, ParamArray Values() As Object) As Integer
        Return CInt(Sql(SiteDb, Text & " RETURNING id", Values))
    End Function

    ''' <summary>Posts the page's form back as a browser does: its hidden fields, the fields whose names end in the given
    ''' keys, and the button (the last key).</summary>
    Private Shared Function PostBack(Url As String, Page As String, ParamArray Fields() As String) As Reply
        ' The parameters come in pairs, key then value, so Fields must have an even length or
        ' Fields(i + 1) goes out of range.
        Dim form As New List(Of String)
        ' Collects the page's hidden fields whose names start with "__". The pattern expects type,
        ' name, id and value in that exact order. Each value is HTML-decoded as it appears in the
        ' page and then URL-encoded for the form body.
        For Each m As Match In Regex.Matches(Page, "<input type=""hidden"" name=""(__\w+)"" id=""\w+"" value=""([^""]*)""")
            form.Add(m.Groups(1).Value & "=" & WebUtility.UrlEncode(WebUtility.HtmlDecode(m.Groups(2).Value)))
        Next
        For i = 0 To Fields.Length - 1 Step 2
            ' Finds the field's full name by matching a name attribute that ends in "$" plus the
            ' key, so only the last part of the control's name has to be given. The key goes into
            ' the pattern unescaped. If nothing matches, the name is empty and the pair is sent as
            ' "=value".
            Dim name = Regex.Match(Page, "name=""([^""]*\$" & Fields(i) & ")""").Groups(1).Value
            form.Add(WebUtility.UrlEncode(name) & "=" & WebUtility.UrlEncode(Fields(i + 1)))
        Next
        ' Passing a form body makes Request send a POST. The last pair names the button, and that
        ' is how the page knows which button was pressed.
        Return Request(Url, String.Join("&", form))
    End Function

    ''' <summary>A blog (type 2) or news (type 1) page with one category; returns page URL, blog id, category id.</summary>
    Private Shared Function AddBlog(Type As Integer, Optional Rss As Boolean = False) As (Url As String, Blog As Integer, Cat As Integer)
        Dim name = Unique("blog")
        ' The name is unique, so the page's id can be read back from tbl_Sites_Text by that name
        ' on the next line.
        Dim url = PageTests.AddPage(name, "Intro " & name)
        Dim page = CInt(Sql(SiteDb, "SELECT Site FROM tbl_Sites_Text WHERE Name = @p0", name))
        Sql(SiteDb, "UPDATE tbl_Sites SET TypeID = 3 WHERE id = @p0", page)
        ' The blog is shown on the new page and has comments, categories and permalinks switched
        ' on. Comments, category pages and permalink redirects are each tested below.
        Dim blog = Id("INSERT INTO tbl_NewsBlog_Settings (Name, ShowOnPage, TypeID, Comments, Categories, Permalink, Active) VALUES (@p0, @p1, @p2, true, true, true, true)", name, page, Type)
        ' The RSS feed exists only with this row; the RSS-not-found test leaves it out and expects
        ' 404.
        If Rss Then Sql(SiteDb, "INSERT INTO tbl_RSS (NewsBlogId) VALUES (@p0)", blog)
        Dim cat = Id("INSERT INTO tbl_NewsBlog_Category (NewsBlogId, Language, Name, Active) VALUES (@p0, 6, @p1, true)", blog, "Cat " & name)
        Return (url, blog, cat)
    End Function

    Private Shared Function AddPost(Blog As Integer, Cat As Integer, Title As String, Start As Date, Optional Hidden As Boolean = False) As Integer
        ' The body is always "Text of " plus the title, which is why the blog page test looks for
        ' "Text of Post". The post is active, and Hidden decides whether the feed and permalink
        ' skip it.
        Return Id("INSERT INTO tbl_NewsBlog_Posts (CategoryId, NewsBlogId, DateStart, Title, Post, Comments, Permalink, Hidden, Active) VALUES (@p0, @p1, @p2, @p3, @p4, true, true, @p5, true)",
                  Cat, Blog, Start, Title, "Text of " & Title, Hidden)
    End Function

    Private Shared Sub BlogChanged()
        ' Lists every cache key a blog page, its texts, categories, posts and feed are read from.
        ' Passing them in one Changed call costs a single wait.
        Changed("DataTypes.Page", "DataTypes.PageTexts", "DataTypes.SiteFunctions.NewsBlog", "DataTypes.SiteFunctions.NewsBlog.NewsBlogCategory",
                "DataTypes.SiteFunctions.NewsBlog.NewsBlogPost", "DataTypes.SiteFunctions.RSS")
    End Sub

    ''' <summary>A page whose text holds Text; returns its body.</summary>
    Private Shared Function PageWith(Text As String, ParamArray CacheKeys() As String) As String
        Dim url = PageTests.AddPage(Unique("sf"), Text)
        ' Changed is called only when keys are given, so a page that needs no fresh cached data
        ' skips the 2.1-second wait.
        If CacheKeys.Length > 0 Then Changed(CacheKeys)
        Dim r = Request(url)
        ' Asserting 200 here makes a page that fails to render fail in the helper, before any
        ' content check.
        Assert.Equal(200, r.Status)
        Return r.Body
    End Function

    <Fact>
    Public Sub CookieConsent_ShowsLinkBarAndText()
        Dim body = PageWith("|cookieinfo;link=true;bar=true|")
        Assert.Contains("id=""linkCookieInfo"" href=""#textCookieInfo""", body)
        Assert.Contains("$.cookie('hide_cookieinfo_bar', 'yes', { expires: 365", body)
        Assert.Contains("Cookie info text", Request("/cookie.system.htm?language=6").Body)
        ' a bar message with an apostrophe stays inside its script string
        Try
            Sql(AdminDb, "UPDATE tbl_Texts_Standard SET English = 'We''re using cookies' WHERE id = 3002")
            Changed("DataTypes.TextsStandard")
            Assert.Contains(".text('We\u0027re using cookies')", PageWith("|cookieinfo;link=true;bar=true|"))
        Finally
            Sql(AdminDb, "UPDATE tbl_Texts_Standard SET English = 'Cookie info bar message' WHERE id = 3002")
            Changed("DataTypes.TextsStandard")
        End Try
    End Sub

    <Fact>
    Public Sub Share_ShowsButtonsWithPageLink()
        Dim body = PageWith("|share;title=Look;href=http://x.test/p;pinterestimageurl=http://x.test/i.jpg;facebook;pinterest|")
        Assert.Contains("ShareFacebook", body)
        ' The share link carries the page link, the image link and the title, each URL-encoded
        ' with lower-case hex escapes.
        Assert.Contains("pinterest.com/pin/create/button/?url=http%3a%2f%2fx.test%2fp&media=http%3a%2f%2fx.test%2fi.jpg&description=Look""", body)
    End Sub

    <Fact>
    Public Sub MailPage_SendsMailToFriend()
        Dim url = PageTests.AddPage(Unique("mail"), "|share;title=Look;mail|")
        Dim friend_ = Unique("friend") & "@example.com"
        ' Field keys and values in pairs, ending with the send button, as PostBack expects.
        Dim r = PostBack(url, Request(url).Body, "FromNameBox", "Ann", "FromMailBox", "ann@example.com", "ToNameBox", "Bob",
                         "ToMailBox", friend_, "MessageBox", "See this", "SendButton", "Send")
        Assert.Contains("Confirmation mail has been send", r.Body)
        ' The friend's address is unique, so Single picks out this test's mail among files left by
        ' other tests. It fails if there is no such mail, or more than one.
        Dim mail = Directory.GetFiles(MailFolder).Select(Function(f) File.ReadAllText(f)).Single(Function(t) t.Contains(friend_))
        Assert.Contains("Reply-To: ", mail)
        Assert.Contains("ann@example.com", mail)
    End Sub

    <Fact>
    Public Sub Sliders_ShowPanels()
        Dim s = Id("INSERT INTO tbl_Slider (Name, Active, Width, Height) VALUES ('s', true, '300', '200')")
        Sql(SiteDb, "INSERT INTO tbl_Slider_Panels (SliderId, Name, InnerHTML, Active) VALUES (@p0, 'p', @p1, true)", s, "<b>panel " & s & "</b>")
        Dim v2 = Id("INSERT INTO tbl_SliderV2 (Name, Width, Height, Active) VALUES ('v2', 300, 200, true)")
        Sql(SiteDb, "INSERT INTO tbl_SliderV2_Panels (SliderId, Name, Image, ThumbText) VALUES (@p0, 'p', @p1, 't')", v2, "slide" & v2)
        Dim iv = Id("INSERT INTO tbl_ImageViewer (Name, Active) VALUES ('iv', true)")
        Sql(SiteDb, "INSERT INTO tbl_ImageViewer_Image (ImageViewerId, FileName) VALUES (@p0, @p1)", iv, "view" & iv)
        ' Each slider kind and its panels or images has its own cache key. All six are marked
        ' changed so the page reads the rows inserted above.
        Dim body = PageWith($"|slider;{s}| |sliderv2;id={v2}| |imageviewer;id={iv}|", "DataTypes.SiteFunctions.Slider", "DataTypes.SiteFunctions.Slider.Panel",
                            "DataTypes.SiteFunctions.SliderV2", "DataTypes.SiteFunctions.SliderV2.Panel", "DataTypes.SiteFunctions.ImageViewer", "DataTypes.SiteFunctions.ImageViewer.Images")
        Assert.Contains("<b>panel " & s & "</b>", body)
        Assert.Contains("new $JssorSlider$('slider" & v2 & "_container'", body)
        Assert.Contains("slide" & v2, body)
        Assert.Contains("<ul id=""pikame" & iv & """><li><img src=""/files/gallery/view" & iv, body)
        ' The viewer row sets only a name and Active, so the transition shown comes from the
        ' columns' default values.
        Assert.Contains("transition: [1], ", body) ' a viewer saved with the schema's defaults
    End Sub

    <Fact>
    Public Sub ModalPopups_ShowHiddenTextAndImageLink()
        Dim m = Id("INSERT INTO tbl_ModalPopup (Name, Contents, Active) VALUES ('m', @p0, true)", "popup text")
        Dim i = Id("INSERT INTO tbl_ModalPopup_Image (ImageGUID, Imagetext) VALUES (@p0, 'img')", "guid-x")
        Dim body = PageWith($"|modalpopup;{m}| |modalpopupimage;{i}|", "DataTypes.SiteFunctions.ModalPopup", "DataTypes.SiteFunctions.ModalPopup.Images")
        Assert.Contains($"<div style=""display:none;""><div id=""openmodalid{m}"">popup text</div></div>", body)
        Assert.Contains($"<a id=""modalimageid{i}"" href=""/files/gallery/guid-x.jpg""", body)
    End Sub

    <Fact>
    Public Sub Instagram_FeedComesFromTheService()
        Dim user = Unique("insta")
        Using c As New WebClient
            c.Headers("Content-Type") = "application/x-www-form-urlencoded"
            ' Stores a feed item for the user in the Instagram service running locally on port
            ' 8095 before the site asks for it. The form's "+" is read as a space, which is why
            ' the feed is expected to hold "Sunset " plus the user.
            c.UploadString("http://127.0.0.1:8095/" & user & "/", "caption=Sunset+" & user & "&display_url=http://x.test/1.jpg")
        End Using
        Assert.Contains("username: '" & user & "'", PageWith("|instagram;username=" & user & "|"))
        Dim feed = Request("/instagram.system.htm?username=" & user).Body
        ' The feed endpoint returns JSON that holds the username and the stored caption.
        Assert.Contains("""username"":""" & user & """", feed)
        Assert.Contains("Sunset " & user, feed)
    End Sub

    <Fact>
    Public Sub GoogleSearch_SearchesThisSite()
        Dim body = PageWith("|googlesearch;button=true|")
        Assert.Contains("https://www.google.com/search?q=", body)
        ' The search is limited to the host the request went to, here 127.0.0.1.
        Assert.Contains("'site:127.0.0.1 '", body)
    End Sub

    ''' <summary>A gallery category with images a1..an (newest first); returns the category id.</summary>
    Private Shared Function AddGallery(Count As Integer) As Integer
        Dim cat = Id("INSERT INTO tbl_Gallery_Category (Name) VALUES (@p0)", Unique("gc"))
        ' Images are named g{cat}-{n} with Sort = n, so tests can predict file names and the
        ' thumbnail names ending in _tn.jpg.
        For n = 1 To Count
            Sql(SiteDb, "INSERT INTO tbl_Gallery (FileName, CategoryId, Imagetext, Sort) VALUES (@p0, @p1, @p2, @p3)", $"g{cat}-{n}", cat, "img " & n, n)
        Next
        ' Marked changed here, so callers can request a gallery page right after this returns.
        Changed("DataTypes.SiteFunctions.Gallery", "DataTypes.SiteFunctions.Gallery.Category")
        Return cat
    End Function

    <Fact>
    Public Sub Gallery_ShowsThumbTable()
        Dim cat = AddGallery(2)
        Dim body = PageWith($"|gallery;category={cat};columns=2;rows=1|")
        ' With columns=2 and rows=1, both images sit in one table row, starting with the first.
        Assert.Contains($"<tr><td><a href=""/files/gallery/g{cat}-1.jpg"" rel=""imagegallery"" class=""imagegallery"" title=""img 1""><img src=""/files/gallery/g{cat}-1_tn.jpg""", body)
        Assert.Contains($"g{cat}-2_tn.jpg", body)
    End Sub

    <Fact>
    Public Sub NewsBlogPage_ShowsPostsAndMenu()
        Dim b = AddBlog(2)
        ' The post starts an hour ago, so it is already published when the page is requested.
        Dim p = AddPost(b.Blog, b.Cat, Unique("Post"), Date.Now.AddHours(-1))
        BlogChanged()
        Dim body = Request(b.Url).Body
        Assert.Contains("Text of Post", body)
        Assert.Contains("-nbi" & p & ".htm"">Post", body)
        Assert.Contains("NewsBlogLastPostsHead", body)
    End Sub

    <Fact>
    Public Sub NewsTeaser_ListsLatestPosts()
        Dim b = AddBlog(1)
        AddPost(b.Blog, b.Cat, "Old one", Date.Now.AddDays(-2))
        AddPost(b.Blog, b.Cat, "New one", Date.Now.AddHours(-1))
        ' Moves a third post to category 0, so the teaser must still render with a post that has
        ' no category; PageWith checks for status 200.
        Sql(SiteDb, "UPDATE tbl_NewsBlog_Posts SET CategoryId = 0 WHERE id = @p0", AddPost(b.Blog, b.Cat, "No category", Date.Now.AddHours(-1)))
        BlogChanged()
        ' With posts=1 only the newest post is listed: "New one", from an hour ago, beats "Old
        ' one", from two days ago.
        Dim body = PageWith($"|newsblog;flow={b.Blog};posts=1|")
        Assert.Contains(">New one</a></h2>", body)
        Assert.DoesNotContain("Old one", body)
        ' the blog's page without a text in the posts' language gives them no link
        Sql(SiteDb, "DELETE FROM tbl_Sites_Text WHERE Site = (SELECT ShowOnPage FROM tbl_NewsBlog_Settings WHERE id = @p0)", b.Blog)
        BlogChanged()
        Assert.Contains(">New one</a></h2>", PageWith($"|newsblog;flow={b.Blog};posts=1|"))
    End Sub

    <Fact>
    Public Sub Comment_IsSavedAndShown()
        Dim b = AddBlog(2)
        Dim p = AddPost(b.Blog, b.Cat, "Commented", Date.Now.AddHours(-1))
        BlogChanged()
        ' The post's address is taken from the blog page's link and not built here, because the
        ' path holds the post's date.
        Dim url = Regex.Match(Request(b.Url).Body, "href=""(/[^""]*-nbi" & p & ".htm)""").Groups(1).Value
        Dim text = Unique("Nice post ")
        Dim r = PostBack(url, Request(url).Body, "CommentName", "Ann", "CommentMail", "ann@example.com", "CommentTitle", "Hi", "CommentText", text, "CommentSend", "Send")
        ' A 302 after the post is how a saved comment is answered; a form that failed would come
        ' back with the page itself.
        Assert.Equal(302, r.Status)
        Assert.Contains(text, Request(url).Body)
        Assert.Equal(1, CInt(Sql(SiteDb, "SELECT count(*) FROM tbl_NewsBlog_Comments WHERE PostId = @p0 AND Comment = @p1", p, text)))
    End Sub

    <Fact>
    Public Sub Rss_ListsActivePostsNewestFirst()
        Dim b = AddBlog(2, True)
        AddPost(b.Blog, b.Cat, "Second", Date.Now.AddHours(-1))
        AddPost(b.Blog, b.Cat, "First", Date.Now.AddDays(-3))
        AddPost(b.Blog, b.Cat, "Hidden", Date.Now.AddHours(-2), Hidden:=True)
        BlogChanged()
        ' The feed's address is the blog page's address with .xml in place of .htm. Titles are
        ' read in the order the feed gives them.
        Dim titles = Regex.Matches(Request(b.Url.Replace(".htm", ".xml")).Body, "<item><title><!\[CDATA\[(.*?)\]\]>").Cast(Of Match).Select(Function(m) m.Groups(1).Value)
        ' The hidden post is left out, and the rest come newest first: "Second", an hour old,
        ' before "First", three days old.
        Assert.Equal({"Second", "First"}, titles.ToArray)
    End Sub

    <Fact>
    Public Sub Permalink_RedirectsToPost()
        Dim b = AddBlog(2)
        Dim p = AddPost(b.Blog, b.Cat, "Linked", Date.Now.AddHours(-1))
        BlogChanged()
        Dim r = Request("/en/permalink.htm?nbi=" & p)
        Assert.Equal(301, r.Status)
        ' The permalink answers 301 to a path with the post's date as yyyy/MM/dd. The "\/" escapes
        ' keep the slashes literal whatever the culture's date separator is.
        Assert.EndsWith($"/{Date.Now.AddHours(-1):yyyy\/MM\/dd}/Linked-nbi{p}.htm", r.Location)
    End Sub

    ''' <summary>An activity flow shown on a page whose text holds Tag (with {0} = flow id), one future post; returns page URL and post id.</summary>
    Private Shared Function AddActivity(Tag As String) As (Url As String, Post As Integer)
        Dim name = Unique("act")
        ' The page starts with no text because the activity tag needs the activity's id, which
        ' exists only after the next insert.
        Dim url = PageTests.AddPage(name, "")
        Dim page = CInt(Sql(SiteDb, "SELECT Site FROM tbl_Sites_Text WHERE Name = @p0", name))
        Dim a = Id("INSERT INTO tbl_Activity_Settings (Name, ShowOnPage, Comments, Categories, Active) VALUES (@p0, @p1, true, true, true)", name, page)
        ' Puts the tag, with {0} replaced by the activity id, into the page's Description.
        Sql(SiteDb, "UPDATE tbl_Sites_Text SET Description = @p0 WHERE Site = @p1", String.Format(Tag, a), page)
        Dim cat = Id("INSERT INTO tbl_Activity_Category (ActivityId, Language, Name, Active) VALUES (@p0, 6, 'Concerts', true)", a)
        ' The post starts a minute from now and ends an hour later, so it is a coming activity
        ' that falls on today's date.
        Dim p = Id("INSERT INTO tbl_Activity_Posts (CategoryId, ActivityId, DateStart, DateStop, Title, Post, Comments, Active) VALUES (@p0, @p1, @p2, @p3, 'Concert', 'Concert text', true, true)",
                   cat, a, Date.Now.AddMinutes(1), Date.Now.AddHours(1))
        Changed("DataTypes.Page", "DataTypes.PageTexts", "DataTypes.SiteFunctions.Activity", "DataTypes.SiteFunctions.Activity.Category", "DataTypes.SiteFunctions.Activity.Post")
        Return (url, p)
    End Function

    <Fact>
    Public Sub Activities_ListAndCalendar()
        Dim a = AddActivity("|activity;flow={0};type=LST;table=true| |activity;flow={0};type=CAL|")
        ' a post without a category (so without a language) is left out, not a failure
        Sql(SiteDb, "INSERT INTO tbl_Activity_Posts (CategoryId, ActivityId, DateStart, DateStop, Title, Active) SELECT 0, ActivityId, DateStart, DateStop, 'No category', true FROM tbl_Activity_Posts WHERE id = @p0", a.Post)
        Changed("DataTypes.SiteFunctions.Activity.Post")
        Dim body = Request(a.Url).Body
        ' Activity links are the page address without .htm, then the title and -aid plus the post
        ' id.
        Dim link = $"<a href=""{a.Url.Replace(".htm", "")}/Concert-aid{a.Post}.htm"">Concert</a>"
        Assert.Contains(link & "</td><td>Concerts</td></tr>", body)
        ' In the calendar the post sits under today's day number, since it starts a minute after
        ' setup.
        Assert.Contains($"<span class=""day"">{Date.Today.Day}</span>{link}</td>", body)
    End Sub

    <Fact>
    Public Sub ActivityPage_ShowsPostAndTakesComment()
        Dim a = AddActivity("|activity;flow={0};type=NONE|")
        Dim url = $"{a.Url.Replace(".htm", "")}/Concert-aid{a.Post}.htm"
        Dim page = Request(url).Body
        Assert.Contains("<h1>Concert</h1>", page)
        Assert.Contains("Concert text", page)
        Dim text = Unique("See you ")
        ' Field pairs end with the send button. A 302 means the comment was taken, and the next
        ' request must show it.
        Assert.Equal(302, PostBack(url, page, "CommentName", "Ann", "CommentMail", "a@example.com", "CommentTitle", "Hi", "CommentText", text, "CommentSend", "Send").Status)
        Assert.Contains(text, Request(url).Body)
    End Sub

    ' Rules the jobs rest on.

    <Fact>
    Public Sub NewsBlog_ListsByMonthAndCategory()
        Dim b = AddBlog(2)
        Dim other = Id("INSERT INTO tbl_NewsBlog_Category (NewsBlogId, Language, Name, Active) VALUES (@p0, 6, 'Other', true)", b.Blog)
        ' Two months back puts this post outside the latest month, which is the only month the
        ' blog page itself lists.
        Dim old = Date.Now.AddMonths(-2)
        AddPost(b.Blog, b.Cat, "Recent", Date.Now.AddHours(-1))
        AddPost(b.Blog, other, "Earlier", old)
        BlogChanged()
        Dim body = Request(b.Url).Body
        Assert.Contains("Recent</a></h2>", body)
        Assert.DoesNotContain("Earlier</a></h2>", body)   ' the blog page shows the latest month
        ' The month archive address is the page address with /yyyy/MM/default.htm in place of
        ' .htm.
        body = Request(b.Url.Replace(".htm", $"/{old:yyyy\/MM}/default.htm")).Body
        Assert.Contains("Earlier</a></h2>", body)
        Assert.DoesNotContain("Recent</a></h2>", body)
        ' The category page's link is found in the archive page, by the -nbc suffix and the
        ' category id.
        Dim catUrl = Regex.Match(body, "href=""(/[^""]*-nbc" & other & ".htm)""").Groups(1).Value
        Assert.Contains("Earlier</a></h2>", Request(catUrl).Body)
    End Sub

    <Fact>
    Public Sub Rss_NotFoundWithoutFeed_PermalinkNotForHiddenPost()
        Dim b = AddBlog(2)
        Dim p = AddPost(b.Blog, b.Cat, "Secret", Date.Now.AddHours(-1), Hidden:=True)
        BlogChanged()
        ' No tbl_RSS row was added for this blog, so its feed address must answer 404.
        Assert.Equal(404, Request(b.Url.Replace(".htm", ".xml")).Status)
        ' Any status but the permalink's 301 redirect passes for a hidden post.
        Assert.NotEqual(301, Request("/en/permalink.htm?nbi=" & p).Status)
    End Sub

    <Fact>
    Public Sub Gallery_PagesByColumnsTimesRows()
        Dim cat = AddGallery(3)
        Dim url = PageTests.AddPage(Unique("gal"), $"|gallery;category={cat};columns=2;rows=1;allowpage=true|")
        ' With columns=2 and rows=1 a page holds two images. Three images give two pages, and page
        ' 2 holds only the third.
        Dim second = Request(url & "?gp=2").Body
        Assert.Contains($"g{cat}-3_tn.jpg", second)
        Assert.DoesNotContain($"g{cat}-1_tn.jpg", second)
        ' The pager links to the other page and shows the current one as a span.
        Assert.Contains("<a href=""?gp=1"">1</a> <span>2</span>", second)
    End Sub
End Class
