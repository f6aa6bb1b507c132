' Builds the site's page-search output as ASP.NET controls: a search box that is given the search
' page address, and the search page itself with a query form and a ranked result list.
' SearchPageControl reads the query from the q parameter and scans pages, news/blog posts,
' activities, forum posts and webshop categories and products for a case-insensitive substring
' match. It collects SearchResult values, orders them with ResultSort and hands them to a results
' user control. SearchboxControl passes its display settings and SearchPageURL to a search box
' user control. Callers set LanguageId, IsMobile and GlobalData before reading either control
' property, because every filter, text lookup and page setting depends on them.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Functions3DG
Imports QuasaDex.DataTypes

Namespace Handlers.SiteFunctions.Controls
    Public Class PageSearch
        Inherits System.Web.UI.Page

        ''' <summary>
        ''' Query text taken from the q parameter; it stays empty when q is absent, which skips the
        ''' whole results section.
        ''' </summary>
        Private _SearchString As String = ""
        ''' <summary>
        ''' Page id looked up for the current news/blog, activity or forum post; kept as a field so
        ''' the Exists and Find lambdas read the value set just before them.
        ''' </summary>
        Private _PageId As Integer = 0
        ''' <summary>
        ''' Id of the current post's news/blog, activity or forum, set before each list lookup so
        ''' the lambdas compare against it.
        ''' </summary>
        Private _TempId As Integer = 0
        ''' <summary>
        ''' Language every page text, post category, product text and standard text must match to
        ''' count as a hit.
        ''' </summary>
        Private _LanguageId As Integer
        ''' <summary>
        ''' Shared page settings object; SearchPageControl turns on jQuery in it and sets the title,
        ''' so it must be assigned before that property is read.
        ''' </summary>
        Private _GlobalData As DataTypes.GlobalData

        ''' <summary>
        ''' One hit shown by the results listing control; Priority sets its rank, lower first, and
        ''' Type records which source produced it.
        ''' </summary>
        Public Structure SearchResult
            Private _Name As String
            Private _URL As String
            Private _Description As String
            Private _Type As eType
            ''' <summary>
            ''' Rank used by ResultSort: page name/description hits get 1, news/blog 2, webshop 3,
            ''' forum 4, activity 5, and pages that matched only on meta data or title 101.
            ''' </summary>
            Private _Priority As Integer

            Public Property Name As String
                Get
                    Return _Name
                End Get
                Set(ByVal value As String)
                    _Name = value
                End Set
            End Property
            Public Property URL As String
                Get
                    Return _URL
                End Get
                Set(ByVal value As String)
                    _URL = value
                End Set
            End Property
            Public Property Description As String
                Get
                    Return _Description
                End Get
                Set(ByVal value As String)
                    _Description = value
                End Set
            End Property
            Public Property Type As eType
                Get
                    Return _Type
                End Get
                Set(ByVal value As eType)
                    _Type = value
                End Set
            End Property
            Public Property Priority As Integer
                Get
                    Return _Priority
                End Get
                Set(ByVal value As Integer)
                    _Priority = value
                End Set
            End Property
            ''' <summary>
            ''' Set by each search section to the source the hit came from, one value per section,
            ''' with separate values for webshop categories and products.
            ''' </summary>
            Public Enum eType
                Page
                NewsBlog
                Activity
                Forum
                Contact
                WebshopCategory
                WebshopProduct
            End Enum
        End Structure

        Public Property LanguageId As Integer
            Set(ByVal value As Integer)
                Me._LanguageId = value
            End Set
            Get
                Return Me._LanguageId
            End Get
        End Property
        Public Property GlobalData As DataTypes.GlobalData
            Set(ByVal value As DataTypes.GlobalData)
                Me._GlobalData = value
            End Set
            Get
                Return Me._GlobalData
            End Get
        End Property

        Private _IsMobile As Boolean = False
        ''' <summary>
        ''' Pages are only searched when their own IsMobile flag equals this value, and it selects
        ''' which page id the news/blog, activity and forum entries give; it is also passed to both
        ''' user controls.
        ''' </summary>
        Public Property IsMobile As Boolean
            Set(ByVal value As Boolean)
                Me._IsMobile = value
            End Set
            Get
                Return Me._IsMobile
            End Get
        End Property
        Private _ButtonShow As Boolean = True
        ''' <summary>
        ''' Passed only to the search box user control; the search page form always shows its
        ''' button.
        ''' </summary>
        Public Property ButtonShow As Boolean
            Set(ByVal value As Boolean)
                Me._ButtonShow = value
            End Set
            Get
                Return Me._ButtonShow
            End Get
        End Property
        Private _WatermarkShow As Boolean = True
        Public Property WatermarkShow As Boolean
            Set(ByVal value As Boolean)
                Me._WatermarkShow = value
            End Set
            Get
                Return Me._WatermarkShow
            End Get
        End Property
        Private _WatermarkText As String = ""
        ''' <summary>
        ''' Passed only to the search box user control together with WatermarkShow.
        ''' </summary>
        Public Property WatermarkText As String
            Set(ByVal value As String)
                Me._WatermarkText = value
            End Set
            Get
                Return Me._WatermarkText
            End Get
        End Property

        ''' <summary>
        ''' Returns a placeholder label when function 15 is not allowed; otherwise the form markup,
        ''' plus a results block once a query is present.
        ''' </summary>
        Protected Friend ReadOnly Property SearchPageControl As Control
            Get
                ' Progress marker raised as the build goes on and put into the wrapped exception
                ' message, so a failure shows which stage it reached.
                Dim iErrLine As Integer = 0
                Try
                    iErrLine = 10
                    Dim ss As New QuasaDex.DataTypes.Settings.SiteFunctions(False)
                    If Not ss.IsFunctionAllowed(15) Then
                        Return (New Label() With {.CssClass = "obs", .Text = "[Function not active!]"})
                    End If
                    iErrLine = 20

                    Dim tt As New DataTypes.TextsStandard() With {.LanguageId = Me._LanguageId}
                    ' The inline script below uses $(...), so jQuery has to be switched on for the
                    ' page before the control is rendered.
                    Me._GlobalData.jQuery = True

                    Me._GlobalData.Title = tt.Text(Functions3DG.TextsStandardEnum.Standard.None, Functions3DG.TextsStandardEnum.Webshop.Search)

                    ' The query only comes from the URL: the form never posts back, its script
                    ' reloads the page with a new q value.
                    If HttpContext.Current.Request.QueryString("q") IsNot Nothing Then
                        Me._SearchString = HttpContext.Current.Request.QueryString("q")
                    End If

                    iErrLine = 50
                    'Search box control
                    Dim ucReturn As New Control()
                    ucReturn.Controls.Add(New Literal() With {.Text = vbCrLf & "<div id=""PagesearchForm"">" & vbCrLf})
                    ucReturn.Controls.Add(New Literal() With {.Text = "<h1>" & tt.Text(Functions3DG.TextsStandardEnum.Standard.Search, Functions3DG.TextsStandardEnum.Webshop.None) & "</h1>" & vbCrLf})
                    'Scripts
                    ucReturn.Controls.Add(New Literal() With {.Text = "<script type=""text/javascript"">" & vbCrLf})
                    ' Strips any existing query string and fragment before adding q, so a URL of
                    ' /x.aspx?q=old#top becomes /x.aspx?q= followed by the encoded textbox value.
                    ucReturn.Controls.Add(New Literal() With {.Text = "function PerformPageSearch() {window.location = ($(location).attr('href')).split('?')[0].split('#')[0] + '?q=' + encodeURIComponent($('#PagesearchFormBasic input').val()) ;}" & vbCrLf})
                    ' Returns true only for key code 13, the Enter key, so other keys type
                    ' normally.
                    ucReturn.Controls.Add(New Literal() With {.Text = "function CheckFormEnter(evt) { var charCode = (evt.which) ? evt.which : evt.keyCode; if (charCode == 13) { return true; } else { return false; } }" & vbCrLf})
                    ucReturn.Controls.Add(New Literal() With {.Text = "</script>" & vbCrLf})
                    'Form
                    ucReturn.Controls.Add(New Literal() With {.Text = "<div id=""PagesearchFormBasic"">" & vbCrLf})
                    ' Filled with the query before it is lower-cased further down, so the box
                    ' shows the text as the user typed it.
                    Dim ctlTempTextbox As New TextBox() With {.ID = "txtSearch", .Text = Me._SearchString}
                    ' Returning false after the search stops the Enter key from submitting the
                    ' page's form as a postback.
                    ctlTempTextbox.Attributes.Add("onkeypress", "if(CheckFormEnter(event)==true){PerformPageSearch();return false;}")
                    ucReturn.Controls.Add(ctlTempTextbox)
                    ctlTempTextbox = Nothing
                    ucReturn.Controls.Add(New Literal() With {.Text = vbCrLf & "</div>" & vbCrLf})
                    'Button
                    ucReturn.Controls.Add(New Literal() With {.Text = "<div id=""PagesearchFormButton"">" & vbCrLf})
                    ' OnClientClick ends in return false, so the click never posts back and the
                    ' search runs only through the URL reload.
                    Dim ctlTempButton As New Button() With {.ID = "cmdSearch", .CssClass = "button", .Text = tt.Text(Functions3DG.TextsStandardEnum.Standard.Search, Functions3DG.TextsStandardEnum.Webshop.None), .OnClientClick = "PerformPageSearch();return false;"}
                    ucReturn.Controls.Add(ctlTempButton)
                    ctlTempButton = Nothing
                    ucReturn.Controls.Add(New Literal() With {.Text = vbCrLf & "</div>" & vbCrLf})
                    ucReturn.Controls.Add(New Literal() With {.Text = "</div>" & vbCrLf})


                    'Results
                    iErrLine = 100
                    ' Nothing beyond the form is built for an empty query; any non-empty text,
                    ' even one character, runs every enabled section.
                    If Me._SearchString.Length > 0 Then
                        iErrLine = 110
                        ' Length argument given to ShortenText for every description built from
                        ' body text.
                        Dim CharCount As Integer = 20
                        Dim lh As New LoginHandler
                        Dim pageTemp As New DataTypes.Page
                        Dim listReturn As New List(Of SearchResult)

                        ' Each field below is lower-cased before IndexOf, so lower-casing the
                        ' query here makes every comparison case-insensitive.
                        Me._SearchString = Me._SearchString.ToLower()

                        'Pages (also used for all protected pages)
                        iErrLine = 200
                        ' Skips internal and external link pages and pages for the other device
                        ' type, and keeps a page when any of its texts in the current language
                        ' holds the query in its meta description, keywords, name, title or
                        ' description after HTML removal.
                        For Each pageItem In pageTemp.Pages.FindAll(Function(n) (n.TypeID <> DataTypes.Page.tType.LinkExternal And n.TypeID <> DataTypes.Page.tType.LinkInternal) AndAlso n.IsMobile = Me._IsMobile AndAlso n.PageTexts.Exists(Function(x) x.Language = Me._LanguageId AndAlso (Functions3DG.Security.RemoveHTML(x.MetaDescription, True, False).ToLower.IndexOf(Me._SearchString) >= 0 Or Functions3DG.Security.RemoveHTML(x.MetaKeywords, True, False).ToLower.IndexOf(Me._SearchString) >= 0 Or Functions3DG.Security.RemoveHTML(x.Name, True, False).ToLower.IndexOf(Me._SearchString) >= 0 Or Functions3DG.Security.RemoveHTML(x.Title, True, False).ToLower.IndexOf(Me._SearchString) >= 0 Or Functions3DG.Security.RemoveHTML(x.Description, True, False).ToLower.IndexOf(Me._SearchString) >= 0)))
                            iErrLine = 210
                            ' Unprotected pages (PageProtect 0) always pass; for protected pages
                            ' the LoginHandler default member is called with the protection value
                            ' and a false result drops the page.
                            If pageItem.PageProtect = 0 OrElse lh(DataTypes.SiteFunctions.PasswordProtection.tFromFunction.None, pageItem.PageProtect) Then
                                iErrLine = 220
                                ' The Exists test above guarantees a text in this language, so
                                ' this Find returns the same kind of text that matched.
                                Dim pagetextTemp As PageText = pageItem.PageTexts.Find(Function(n) n.Language = Me._LanguageId)
                                Dim newSearch As New SearchResult
                                newSearch.Type = SearchResult.eType.Page
                                newSearch.Name = pagetextTemp.Name
                                ' Prefers the meta description; only when it is empty does the
                                ' shortened, HTML-free body text stand in.
                                newSearch.Description = If(pagetextTemp.MetaDescription.Length > 0, pagetextTemp.MetaDescription, Functions3DG.Conversion.ShortenText(Functions3DG.Security.RemoveHTML(pagetextTemp.Description, True, False), CharCount))
                                ' Drops the tilde from the stored address and adds the primary
                                ' extension, so ~/en/about becomes the full host, then /en/about,
                                ' a dot and the extension.
                                newSearch.URL = Functions3DG.URL.GetFullHost(True, True) & pagetextTemp.URL.Replace("~", "") & "." & AppInfo.TopLevelExtensionPrimary
                                ' A hit in name or description ranks 1; a page that matched only
                                ' on meta description, keywords or title ranks 101, after every
                                ' other source.
                                If Functions3DG.Security.RemoveHTML(pagetextTemp.Name, True, False).ToLower.IndexOf(Me._SearchString) >= 0 Or Functions3DG.Security.RemoveHTML(pagetextTemp.Description, True, False).ToLower.IndexOf(Me._SearchString) >= 0 Then
                                    newSearch.Priority = 1
                                Else
                                    newSearch.Priority = 101
                                End If
                                listReturn.Add(newSearch)
                            End If
                            iErrLine = 250
                        Next

                        'NewsBlog(s)
                        iErrLine = 300
                        ' Runs only when function 2 is allowed and at least one page of news/blog
                        ' type exists to show the posts on.
                        If ss.IsFunctionAllowed(2) AndAlso pageTemp.Pages.Exists(Function(n) n.TypeID = DataTypes.Page.tType.NewsBlog) Then
                            iErrLine = 310
                            Dim fb As New DataTypes.SiteFunctions.NewsBlog
                            ' Keeps posts that are active, not hidden, inside their start/stop
                            ' window at this moment, whose category is in the current language,
                            ' and whose title or body holds the query.
                            For Each postTemp In (New DataTypes.SiteFunctions.NewsBlog.NewsBlogPost).Posts.FindAll(Function(n) n.Active = True And n.Hidden = False And DateTime.Compare(n.DateStart, DateTime.Now) <= 0 And DateTime.Compare(n.DateStop, DateTime.Now) >= 0 And (n.Category IsNot Nothing AndAlso n.Category.Language = Me._LanguageId) AndAlso (Functions3DG.Security.RemoveHTML(n.Title, True, False).ToLower.IndexOf(Me._SearchString) >= 0 Or Functions3DG.Security.RemoveHTML(n.Post, True, False).ToLower.IndexOf(Me._SearchString) >= 0))
                                iErrLine = 320
                                Me._TempId = postTemp.NewsBlogId
                                ' A post is only listed when its news/blog is active and that
                                ' news/blog gives a page id above zero for the current device type
                                ' that exists in the page list and passes the protection check.
                                If fb.NewsBlogList.Exists(Function(n) n.NewsBlogId = Me._TempId And n.Active = True) Then
                                    iErrLine = 330
                                    Me._PageId = fb.NewsBlogList.Find(Function(n) n.NewsBlogId = Me._TempId)(Me._IsMobile)
                                    If Me._PageId > 0 AndAlso pageTemp.Pages.Exists(Function(n) n.PageId = Me._PageId) Then
                                        iErrLine = 340
                                        ' pageTemp now points at the page found for this post; it
                                        ' is reassigned this way for each later post and section.
                                        pageTemp = pageTemp.Pages.Find(Function(n) n.PageId = Me._PageId)
                                        If pageTemp.PageProtect = 0 OrElse lh(DataTypes.SiteFunctions.PasswordProtection.tFromFunction.None, pageTemp.PageProtect) Then
                                            iErrLine = 350
                                            ' News/blog hits link through the post's own URLlink
                                            ' and rank 2.
                                            listReturn.Add(New SearchResult() With {.Type = SearchResult.eType.NewsBlog, .Name = postTemp.Title, .Description = Functions3DG.Conversion.ShortenText(Functions3DG.Security.RemoveHTML(postTemp.Post, True, False), CharCount), .URL = Functions3DG.URL.GetFullHost(True, True) & postTemp.URLlink(False), .Priority = 2})
                                        End If
                                    End If
                                End If
                            Next
                            fb = Nothing
                        End If

                        'Activitys
                        iErrLine = 400
                        ' Runs only when function 34 is allowed; unlike the news/blog section no
                        ' page type check comes first.
                        If ss.IsFunctionAllowed(34) Then
                            iErrLine = 410
                            Dim fa As New DataTypes.SiteFunctions.Activity
                            ' Activities use the DatePassed flag instead of a start/stop window;
                            ' the other filters follow the news/blog section.
                            For Each postTemp In (New DataTypes.SiteFunctions.Activity.Post).Posts.FindAll(Function(n) n.Active = True And n.Hidden = False And n.DatePassed = False And (n.Category IsNot Nothing AndAlso n.Category.Language = Me._LanguageId) AndAlso (Functions3DG.Security.RemoveHTML(n.Title, True, False).ToLower.IndexOf(Me._SearchString) >= 0 Or Functions3DG.Security.RemoveHTML(n.Post, True, False).ToLower.IndexOf(Me._SearchString) >= 0))
                                iErrLine = 420
                                Me._TempId = postTemp.ActivityId
                                ' Same chain as news/blog: active activity, page id above zero for
                                ' this device type, page present and allowed by the protection
                                ' check.
                                If fa.ActivityList.Exists(Function(n) n.ActivityId = Me._TempId And n.Active = True) Then
                                    iErrLine = 430
                                    Me._PageId = fa.ActivityList.Find(Function(n) n.ActivityId = Me._TempId)(Me._IsMobile)
                                    If Me._PageId > 0 AndAlso pageTemp.Pages.Exists(Function(n) n.PageId = Me._PageId) Then
                                        iErrLine = 440
                                        pageTemp = pageTemp.Pages.Find(Function(n) n.PageId = Me._PageId)
                                        If pageTemp.PageProtect = 0 OrElse lh(DataTypes.SiteFunctions.PasswordProtection.tFromFunction.None, pageTemp.PageProtect) Then
                                            iErrLine = 450
                                            ' Activity hits rank 5, the last of the fixed ranks
                                            ' and ahead only of meta-only page hits.
                                            listReturn.Add(New SearchResult() With {.Type = SearchResult.eType.Activity, .Name = postTemp.Title, .Description = Functions3DG.Conversion.ShortenText(Functions3DG.Security.RemoveHTML(postTemp.Post, True, False), CharCount), .URL = Functions3DG.URL.GetFullHost(True, True) & postTemp.UrlLink(False), .Priority = 5})
                                        End If
                                    End If
                                End If
                            Next
                            fa = Nothing
                        End If

                        'Forums
                        iErrLine = 500
                        ' Runs only when function 8 is allowed.
                        If ss.IsFunctionAllowed(8) Then
                            iErrLine = 510
                            Dim ff As New DataTypes.SiteFunctions.Forum

                            ' The title counts only for top-level posts (ParentId 0); a reply
                            ' matches only on its body text.
                            For Each postTemp In (New DataTypes.SiteFunctions.Forum.Post).Posts.FindAll(Function(n) n.Active = True And n.Hidden = False And (n.Category IsNot Nothing AndAlso n.Category.Language = Me._LanguageId) AndAlso ((n.ParentId = 0 AndAlso Functions3DG.Security.RemoveHTML(n.Title, True, False).ToLower.IndexOf(Me._SearchString) >= 0) Or Functions3DG.Security.RemoveHTML(n.Post, True, False).ToLower.IndexOf(Me._SearchString) >= 0))
                                iErrLine = 520
                                Me._TempId = postTemp.ForumId
                                ' Same chain as the other post sources: active forum, page id
                                ' above zero for this device type, page present and allowed by the
                                ' protection check.
                                If ff.ForumList.Exists(Function(n) n.ForumId = Me._TempId And n.Active = True) Then
                                    iErrLine = 530
                                    Me._PageId = ff.ForumList.Find(Function(n) n.ForumId = Me._TempId)(Me._IsMobile)
                                    If Me._PageId > 0 AndAlso pageTemp.Pages.Exists(Function(n) n.PageId = Me._PageId) Then
                                        iErrLine = 540
                                        pageTemp = pageTemp.Pages.Find(Function(n) n.PageId = Me._PageId)
                                        If pageTemp.PageProtect = 0 OrElse lh(DataTypes.SiteFunctions.PasswordProtection.tFromFunction.None, pageTemp.PageProtect) Then
                                            iErrLine = 550
                                            ' Forum hits rank 4.
                                            listReturn.Add(New SearchResult() With {.Type = SearchResult.eType.Forum, .Name = postTemp.Title, .Description = Functions3DG.Conversion.ShortenText(Functions3DG.Security.RemoveHTML(postTemp.Post, True, False), CharCount), .URL = Functions3DG.URL.GetFullHost(True, True) & postTemp.UrlLink(False), .Priority = 4})
                                        End If
                                    End If
                                End If
                            Next
                            ff = Nothing
                        End If

                        'Webshop
                        iErrLine = 600
                        ' Runs only when function 1 is allowed; categories and products both get
                        ' rank 3 and are then ordered by name against each other.
                        If ss.IsFunctionAllowed(1) Then
                            'Categories
                            iErrLine = 610
                            Dim mh As New MenuHandler() With {.LanguageId = Me._LanguageId, .IsMobile = Me._IsMobile, .GlobalData = Me._GlobalData}
                            ' Categories come from the MenuHandler main and sub list for this
                            ' language and device type, and match on name or description of a text
                            ' in the current language.
                            For Each webshopCategoryTemp In mh.GetWebshop(MenuHandler.menuType.MainAndSub).FindAll(Function(n) n.CategoryTexts.Exists(Function(x) x.Language = Me._LanguageId AndAlso (Functions3DG.Security.RemoveHTML(x.Name, True, False).ToLower.IndexOf(Me._SearchString) >= 0 Or Functions3DG.Security.RemoveHTML(x.Description, True, False).ToLower.IndexOf(Me._SearchString) >= 0)))
                                iErrLine = 620
                                ' Name, description and address all come from the category text in
                                ' the current language, which the filter above guarantees exists.
                                listReturn.Add(New SearchResult() With {.Type = SearchResult.eType.WebshopCategory,
                                                                        .Name = webshopCategoryTemp.CategoryTexts.Find(Function(n) n.Language = Me._LanguageId).Name,
                                                                        .Description = Functions3DG.Conversion.ShortenText(Functions3DG.Security.RemoveHTML(webshopCategoryTemp.CategoryTexts.Find(Function(n) n.Language = Me._LanguageId).Description, True, False), CharCount),
                                                                        .URL = Functions3DG.URL.GetFullHost(True, True) & webshopCategoryTemp.CategoryTexts.Find(Function(n) n.Language = Me._LanguageId)(False, False).Replace("~", "") & "." & AppInfo.TopLevelExtensionPrimary,
                                                                        .Priority = 3})
                            Next

                            ' FillProductsList has to run before ProductsList is read, or the
                            ' product loop has nothing to scan.
                            iErrLine = 650
                            Dim pll As New Handlers.Webshop.Controls.ProductLists() With {.LanguageId = Me._LanguageId, .IsMobile = Me._IsMobile, .GlobalData = Me._GlobalData, .Type = Handlers.Webshop.Controls.ProductLists.tType.AllProducts}
                            pll.FillProductsList(False)
                            'Products
                            iErrLine = 660
                            ' Article numbers are matched without HTML removal; product texts in
                            ' the current language match on name, search words or description.
                            For Each webshoProductTemp In pll.ProductsList.FindAll(Function(n) n.ArtNo.ToLower.IndexOf(Me._SearchString) >= 0 Or n.ArtNoSupplier.ToLower.IndexOf(Me._SearchString) >= 0 Or n.ProductTexts.Exists(Function(x) x.Language = Me._LanguageId AndAlso (Functions3DG.Security.RemoveHTML(x.Name, True, False).ToLower.IndexOf(Me._SearchString) >= 0 Or Functions3DG.Security.RemoveHTML(x.Searchwords, True, False).ToLower.IndexOf(Me._SearchString) >= 0 Or Functions3DG.Security.RemoveHTML(x.Description, True, False).ToLower.IndexOf(Me._SearchString) >= 0)))
                                iErrLine = 670
                                ' As with categories, the matched language text gives name,
                                ' shortened description and address, and the address is built with
                                ' the tilde removed and the primary extension added.
                                listReturn.Add(New SearchResult() With {.Type = SearchResult.eType.WebshopProduct,
                                                                        .Name = webshoProductTemp.ProductTexts.Find(Function(n) n.Language = Me._LanguageId).Name,
                                                                        .Description = Functions3DG.Conversion.ShortenText(Functions3DG.Security.RemoveHTML(webshoProductTemp.ProductTexts.Find(Function(n) n.Language = Me._LanguageId).Description, True, False), CharCount),
                                                                        .URL = Functions3DG.URL.GetFullHost(True, True) & webshoProductTemp.ProductTexts.Find(Function(n) n.Language = Me._LanguageId)(False).Replace("~", "") & "." & AppInfo.TopLevelExtensionPrimary,
                                                                        .Priority = 3})
                            Next
                            pll = Nothing
                        End If

                        iErrLine = 10000
                        ' Sorting runs only after every section has added its hits, so ranks from
                        ' all sources mix into one ordered list.
                        listReturn.Sort(AddressOf ResultSort)
                        '-----------------------------
                        'List results on page
                        '-----------------------------
                        ucReturn.Controls.Add(New Literal() With {.Text = vbCrLf & "<div id=""PagesearchResults"">" & vbCrLf})
                        ucReturn.Controls.Add(New Label() With {.Text = "<h2>" & tt.Text(Functions3DG.TextsStandardEnum.Standard.SearchResults, Functions3DG.TextsStandardEnum.Webshop.None) & "</h2>"})
                        ' An empty list shows the no-match text; otherwise the hit count is shown
                        ' ahead of the listing control.
                        If listReturn.Count = 0 Then
                            iErrLine = 10100
                            ucReturn.Controls.Add(New Label() With {.CssClass = "SearchNoMatch", .Text = tt.Text(Functions3DG.TextsStandardEnum.Standard.PageSearchNoMatch, Functions3DG.TextsStandardEnum.Webshop.None)})
                        Else
                            iErrLine = 10200
                            ucReturn.Controls.Add(New Label() With {.CssClass = "SearchMatchCount", .Text = CStr(listReturn.Count)})
                            Dim ucTempResults As New UserControl
                            ' The listing control is loaded by path and its properties set by
                            ' reflection, so the .ascx class must expose LanguageId, IsMobile and
                            ' SearchResults with matching types.
                            ucTempResults = Me.LoadControl("~/UserControls/SiteFunctions/PageSearch/ResultsListing01/ResultsListing01.ascx")
                            ucTempResults.GetType.GetProperty("LanguageId").SetValue(ucTempResults, Me._LanguageId, Nothing)
                            ucTempResults.GetType.GetProperty("IsMobile").SetValue(ucTempResults, Me._IsMobile, Nothing)
                            ' Passes the sorted List(Of SearchResult); the listing control decides
                            ' how each entry is shown.
                            ucTempResults.GetType.GetProperty("SearchResults").SetValue(ucTempResults, listReturn, Nothing)
                            ucReturn.Controls.Add(ucTempResults)
                        End If
                        ucReturn.Controls.Add(New Literal() With {.Text = vbCrLf & "</div>" & vbCrLf})
                        lh = Nothing
                        pageTemp = Nothing
                        listReturn = Nothing
                    End If
                    tt = Nothing
                    ss = Nothing
                    Return ucReturn
                Catch ex As Exception
                    ' Wraps every failure, keeping the original as inner exception and adding the
                    ' progress marker to the message.
                    Throw New Exception("Unable to create control (Handlers.SiteFunctions.Controls.PageSearch.SearchPageControl) [" & iErrLine & "] " & ex.Message, ex)
                End Try
            End Get
        End Property

        ''' <summary>
        ''' Orders by Priority ascending, then by Name; for example two rank-3 results named Shoes
        ''' and Bags come out Bags, then Shoes, and both still come before any rank-4 forum hit.
        ''' </summary>
        Private Function ResultSort(ByVal a As SearchResult, ByVal b As SearchResult) As Integer
            Dim ReturnValue As Integer = a.Priority.CompareTo(b.Priority)
            If ReturnValue = 0 Then
                ' String.CompareTo uses the current culture, so ties are ordered by culture-aware
                ' name comparison.
                ReturnValue = a.Name.CompareTo(b.Name)
            End If
            Return ReturnValue
        End Function

        ''' <summary>
        ''' Gives the same placeholder label as the search page when function 15 is not allowed;
        ''' otherwise a search box user control configured from this object's settings.
        ''' </summary>
        Protected Friend ReadOnly Property SearchboxControl As Control
            Get
                Dim iErrLine As Integer = 0
                Dim ss As New QuasaDex.DataTypes.Settings.SiteFunctions(False)
                Try
                    If Not ss.IsFunctionAllowed(15) Then
                        Return (New Label() With {.CssClass = "obs", .Text = "[Function not active!]"})
                    End If

                    Dim uc As New UserControl
                    ' Loaded by path and configured by reflection, so the .ascx class must expose
                    ' every property named below or the setter call fails and is wrapped below.
                    uc = Me.LoadControl("~/UserControls/SiteFunctions/PageSearch/SearchBox01/SearchBox01.ascx")
                    uc.GetType.GetProperty("LanguageId").SetValue(uc, Me._LanguageId, Nothing)
                    uc.GetType.GetProperty("IsMobile").SetValue(uc, Me._IsMobile, Nothing)
                    uc.GetType.GetProperty("ButtonShow").SetValue(uc, Me._ButtonShow, Nothing)
                    uc.GetType.GetProperty("WatermarkShow").SetValue(uc, Me._WatermarkShow, Nothing)
                    uc.GetType.GetProperty("WatermarkText").SetValue(uc, Me._WatermarkText, Nothing)
                    ' Reading SearchPageURL here builds and caches the address on first use, using
                    ' LanguageId as it is at that moment.
                    uc.GetType.GetProperty("URL").SetValue(uc, Me.SearchPageURL, Nothing)
                    Return uc
                Catch ex As Exception
                    Throw New Exception("Unable to create control (Handlers.SiteFunctions.Controls.PageSearch.SearchboxControl) [" & iErrLine & "] " & ex.Message, ex)
                Finally
                    ss = Nothing
                End Try
            End Get
        End Property

        ''' <summary>
        ''' Cache for SearchPageURL; once filled it is never rebuilt, so LanguageId must be set
        ''' before the first read.
        ''' </summary>
        Private _SearchPageURL As String = ""
        Protected Friend ReadOnly Property SearchPageURL As String
            Get
                Dim iErrLine As Integer = 0
                Try
                    iErrLine = 10
                    If Me._SearchPageURL.Length = 0 Then
                        iErrLine = 20
                        ' Joins the language's global tag, the localised search page name and the
                        ' primary extension; with a tag of en and a page name of search the result
                        ' is /en/search followed by a dot and the extension.
                        Me._SearchPageURL = "/" & (New DataTypes.Language).Languages.Find(Function(n) n.LanguageId = Me._LanguageId).GlobalTag & "/" & (New QuasaDex.DataTypes.UrlStandard() With {.LanguageId = Me._LanguageId}).PageSearch & "." & AppInfo.TopLevelExtensionPrimary
                    End If
                    iErrLine = 50
                    Return Me._SearchPageURL
                Catch ex As Exception
                    ' A language id with no entry in the language list fails here and is reported
                    ' with marker 20.
                    Throw New Exception("Unable to build URL to page (Handlers.SiteFunctions.Controls.PageSearch.SearchPageURL) [" & iErrLine & "] " & ex.Message, ex)
                End Try
            End Get
        End Property

    End Class
End Namespace
