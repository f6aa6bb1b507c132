Imports Xunit

''' <summary>Friendly URLs, the site root, a CMS page with its menu and tags; the browser files the pages link under /external/.</summary>
Public Class PageTests
    ''' <summary>Adds a visible page with an English text; returns its friendly URL.</summary>
    Friend Shared Function AddPage(Name As String, Description As String, Optional Title As String = "",
                                   Optional MetaKeywords As String = "") As String
        ' Inserts an active tbl_Sites row with no parameters; its id from RETURNING ties the text
        ' row to it.
        Dim id = Sql(SiteDb, "INSERT INTO tbl_Sites (ParentId, NodeLevel, NodePosition, TypeID, Active) VALUES (0, 1, 50, 1, true) RETURNING id")
        ' Language 6 is the English text that the /en/ URL points to; Title and MetaKeywords
        ' default to empty strings.
        Sql(SiteDb, "INSERT INTO tbl_Sites_Text (Site, Language, Name, Description, Title, MetaKeywords) VALUES (@p0, 6, @p1, @p2, @p3, @p4)",
            id, Name, Description, Title, MetaKeywords)
        Changed("DataTypes.Page", "DataTypes.PageTexts")
        ' The URL uses the lowercased name: Name Page7 gives /en/page7.htm.
        Return "/en/" & Name.ToLower & ".htm"
    End Function

    <Fact>
    Public Sub CmsPage_ShowsTitleMetaMenuAndExpandedTags()
        Dim name = Unique("page")
        ' The description holds a |date;exp=yyyy| tag, which the page must expand to the current
        ' year.
        Dim url = AddPage(name, "<p>Body of " & name & " in |date;exp=yyyy|</p>", "Title " & name, "kw-" & name)
        Dim r = Request(url)
        Assert.Equal(200, r.Status)
        ' Line endings are normalized before matching: LF becomes CRLF, and the CR CRLF this makes
        ' from an existing CRLF folds back to CRLF, so the title check holds whichever ending the
        ' page uses.
        Assert.Contains("<title>" & vbCrLf & vbTab & "Title " & name, r.Body.Replace(vbLf, vbCrLf).Replace(vbCr & vbCrLf, vbCrLf))
        Assert.Contains("kw-" & name, r.Body)
        Assert.Contains("Body of " & name & " in " & Date.Now.Year, r.Body)
        ' An href to the page's own URL shows that the menu lists the new page.
        Assert.Contains("href=""" & url & """", r.Body)
    End Sub

    <Fact>
    Public Sub SiteRoot_RedirectsToFirstPage()
        Dim r = Request("/")
        Assert.Equal(301, r.Status)
        Assert.EndsWith("/en/home.htm", r.Location)
    End Sub

    <Fact>
    Public Sub UnknownUrl_IsNotFound()
        ' A unique name that was never added as a page must give 404.
        Assert.Equal(404, Request("/en/" & Unique("none") & ".htm").Status)
    End Sub

    <Fact>
    Public Sub ExternalFiles_AreServed()
        Dim files = ("Obout/ShowStyles/Style1/style.css checkout/klarna/klarna-co.js checkout/payson/payson-co2.js checkout/payson/payson-co2.min.js " &
            "css/cookie-info-bar.css datejs/date-sv-SE.js fancybox_1.3.4/jquery.fancybox-1.3.4.css fancybox_1.3.4/jquery.fancybox-1.3.4.pack.js " &
            "fancybox_1.3.4/jquery.mousewheel-3.0.4.pack.js font-awesome/css/font-awesome.min.css jquery.cookie/jquery.cookie.js " &
            "jquery.easing-1.3/jquery.easing-1.3.pack.js jquery.elevatezoom/jquery.elevatezoom.js jquery.fluidbar-vertical/fluid.thumbs-vertical.css " &
            "jquery.fluidbar-vertical/fluid.thumbs-vertical.js jquery.fluidbar/fluid.thumbs.css jquery.fluidbar/fluid.thumbs.js " &
            "jquery.history/jquery.history.min.js jquery.instagram/insta-3dg.js jquery.jcarousel/jquery.jcarousel.min.js jquery.jnotify/jquery.jnotify.css " &
            "jquery.jnotify/jquery.jnotify.min.js jquery.meanmenu/jquery.meanmenu.js jquery.meanmenu/meanmenu.css jquery.pImage/jquery.pImage.js " &
            "jquery.pImage/pImage.css jquery.pikachoose/jquery.pikachoose.js jquery.pikachoose/theme/basic/style.css jquery.spin/jquery.spin.js " &
            "jquery.spin/spin.min.js jquery.superfish/hoverIntent.js jquery.superfish/megafish.css jquery.superfish/superfish.css " &
            "jquery.superfish/superfish.js jquery.swipe/jquery.swipe.min.css jquery.swipe/jquery.swipe.min.js jquery.touchwipe/jquery.touchwipe.min.js " &
            "jssor.slider/jssor.js jssor.slider/jssor.slider.js jssor.slider/jssor.slider.mini.js jssor.slider/skin/arrow/a01.css " &
            "jssor.slider/skin/bullet/b05.css jssor.slider/skin/img/loading.gif jssor.slider/skin/thumbnail/t03.css share.icons/share-icons.css " &
            "vertical-timeline/main.js vertical-timeline/modernizr.js vertical-timeline/style.css").Split(" "c)
        ' Where keeps the paths that don't answer 200, so a failure lists them in the assertion
        ' message.
        Assert.Empty(files.Where(Function(f) Request("/external/" & f).Status <> 200))
    End Sub
End Class
