' Builds the web controls for one news or blog section. ListControl gives a short post list for
' embedding elsewhere, and the default PageControl property gives a full page that loads a news or
' blog user control, fills it by reflection and places a side menu. The same class also serves as
' the model for a single post: each listed post becomes a new NewsBlog instance whose private
' fields are written directly and which is then handed to the user controls. Posts, blogs,
' categories, languages and texts come from DataTypes objects created on each use and filtered by
' language, Active, Hidden and the DateStart/DateStop window. Inside PageControl, LastPostsControl
' runs before ArchiveControl and before the post filter is chosen, because it may fill the shown
' year and month that both later steps read.
Imports Functions3DG

Namespace Handlers.SiteFunctions.Controls
    ''' <summary>
    ''' Inherits Page only for what the shown code uses from it, namely LoadControl, which loads the
    ''' .ascx user controls by virtual path.
    ''' </summary>
    <Serializable()> Public Class NewsBlog
        Inherits System.Web.UI.Page

        ''' <summary>
        ''' Stays Nothing until the setter runs. PageControl writes jQuery and Title on it at once,
        ''' so it must be assigned before that property is read.
        ''' </summary>
        Private _GlobalData As DataTypes.GlobalData = Nothing
        Public WriteOnly Property GlobalData As DataTypes.GlobalData
            Set(value As DataTypes.GlobalData)
                _GlobalData = value
            End Set
        End Property

        Private _LanguageId As Integer
        Property LanguageId() As Integer
            Get
                Return _LanguageId
            End Get
            Set(ByVal value As Integer)
                _LanguageId = value
            End Set
        End Property
        Private _IsMobile As Boolean = False
        Property IsMobile() As Boolean
            Get
                Return _IsMobile
            End Get
            Set(ByVal value As Boolean)
                _IsMobile = value
            End Set
        End Property
        ''' <summary>
        ''' Assigning Nothing to an Integer stores 0, so an unset id matches only a blog whose id is
        ''' 0.
        ''' </summary>
        Private _NewsBlogId As Integer = Nothing
        Property NewsBlogId() As Integer
            Get
                Return _NewsBlogId
            End Get
            Set(ByVal value As Integer)
                _NewsBlogId = value
            End Set
        End Property
        ''' <summary>
        ''' Upper bound on the posts ListControl adds. The loop compares it with the container's
        ''' child count, which grows by one per post, so 0 or less gives an empty list.
        ''' </summary>
        Private _PostsNumber As Integer = 5
        Property PostsNumber() As Integer
            Get
                Return _PostsNumber
            End Get
            Set(ByVal value As Integer)
                _PostsNumber = value
            End Set
        End Property
        ''' <summary>
        ''' A value of 0 means no single category. When CategoryList is also empty, ListControl
        ''' shows every visible post in the current language. PageControl overwrites this from the
        ''' CategoryId query value when that value is non-empty.
        ''' </summary>
        Private _CategoryId As Integer = 0
        Property CategoryId() As Integer
            Get
                Return _CategoryId
            End Get
            Set(ByVal value As Integer)
                _CategoryId = value
            End Set
        End Property
        ''' <summary>
        ''' Extra category ids for ListControl. A post matches when its category equals CategoryId
        ''' or appears here. This branch does not check the category's language.
        ''' </summary>
        Property CategoryList As New List(Of Integer)
        Private _ShowAll As Boolean = False
        Property ShowAll() As Boolean
            Get
                Return _ShowAll
            End Get
            Set(ByVal value As Boolean)
                _ShowAll = value
            End Set
        End Property
        ''' <summary>
        ''' Length passed to ShortenText for ListControl excerpts. In ListControl, ShowAll
        ''' overwrites this field with 0, and the new value stays for later posts and later calls on
        ''' the same instance.
        ''' </summary>
        Private _CharsNumber As Integer = 150
        Property CharsNumber() As Integer
            Get
                Return _CharsNumber
            End Get
            Set(ByVal value As Integer)
                _CharsNumber = value
            End Set
        End Property
        Private _RemoveHTML As Boolean = True
        Property RemoveHTML() As Boolean
            Get
                Return _RemoveHTML
            End Get
            Set(ByVal value As Boolean)
                _RemoveHTML = value
            End Set
        End Property
        Private _RemoveLineBrake As Boolean = False
        Property RemoveLineBrake() As Boolean
            Get
                Return _RemoveLineBrake
            End Get
            Set(ByVal value As Boolean)
                _RemoveLineBrake = value
            End Set
        End Property
        ''' <summary>
        ''' When non-empty, ListControl formats DateStart with this as a DateTime.ToString format
        ''' string; otherwise it uses long date plus short time. PageControl never reads it.
        ''' </summary>
        Protected Friend Property DateExp As String = ""
        ''' <summary>
        ''' This read-only member and the ones below are filled only on the per-post instances that
        ''' ListControl and PageControl create. Those methods write the private fields directly,
        ''' which is allowed within the same class, and then hand the instances to the user
        ''' controls.
        ''' </summary>
        Private _PostId As Integer = 0
        ReadOnly Property PostId() As Integer
            Get
                Return _PostId
            End Get
        End Property
        Private _HeaderText As String
        ReadOnly Property HeaderText() As String
            Get
                Return _HeaderText
            End Get
        End Property
        Private _PublishedText As String
        ReadOnly Property PublishedText() As String
            Get
                Return _PublishedText
            End Get
        End Property
        Private _CategoryName As String = ""
        ReadOnly Property CategoryName() As String
            Get
                Return _CategoryName
            End Get
        End Property
        Private _Post As Web.UI.Control
        ReadOnly Property Post() As Web.UI.Control
            Get
                Return _Post
            End Get
        End Property
        Private _CommentCount As String = ""
        ReadOnly Property CommentCount() As String
            Get
                Return _CommentCount
            End Get
        End Property
        Private _Permalink As String = ""
        ReadOnly Property Permalink() As String
            Get
                Return _Permalink
            End Get
        End Property
        Private _Share As Web.UI.Control
        ReadOnly Property Share() As Web.UI.Control
            Get
                Return _Share
            End Get
        End Property
        ''' <summary>
        ''' Looked up lazily by _PostId from a new Posts list. On a miss the field stays Nothing, so
        ''' the lookup runs again on the next read and callers such as CategorySort receive Nothing.
        ''' </summary>
        Private _NewsBlogPost As DataTypes.SiteFunctions.NewsBlog.NewsBlogPost = Nothing
        ReadOnly Property NewsBlogPost As DataTypes.SiteFunctions.NewsBlog.NewsBlogPost
            Get
                If _NewsBlogPost Is Nothing Then
                    _NewsBlogPost = New DataTypes.SiteFunctions.NewsBlog.NewsBlogPost
                    _NewsBlogPost = _NewsBlogPost.Posts.Find(Function(n) n.PostId = _PostId)
                End If
                Return _NewsBlogPost
            End Get
        End Property
        ''' <summary>
        ''' Active comments of this post, fetched once and then cached. An unknown PostId gives an
        ''' empty list, and that empty list is cached too.
        ''' </summary>
        Private _Comments As List(Of DataTypes.SiteFunctions.NewsBlog.NewsBlogComment) = Nothing
        ReadOnly Property Comments As List(Of DataTypes.SiteFunctions.NewsBlog.NewsBlogComment)
            Get
                If _Comments Is Nothing Then
                    _Comments = (New DataTypes.SiteFunctions.NewsBlog.NewsBlogComment).Comments.FindAll(Function(n) n.PostId = _PostId And n.Active)
                End If
                Return _Comments
            End Get
        End Property
        ''' <summary>
        ''' A value of 0 means no month is chosen. PageControl reads the year from NewsBlogYear, and
        ''' LastPostsControl fills both year and month from the first visible post while the year is
        ''' still 0.
        ''' </summary>
        Private _ShowYear As Integer = 0
        ReadOnly Property ShowYear As Integer
            Get
                Return _ShowYear
            End Get
        End Property
        Private _ShowMonth As Integer = 0
        ReadOnly Property ShowMonth As Integer
            Get
                Return _ShowMonth
            End Get
        End Property
        ''' <summary>
        ''' Builds a div of up to PostsNumber posts. Each post is a NewsBlogPost01 user control with
        ''' its own NewsBlog model. The result depends only on the properties set by the caller, not
        ''' on the query string.
        ''' </summary>
        ReadOnly Property ListControl As Web.UI.Control
            Get
                Dim myControl As New Web.UI.HtmlControls.HtmlGenericControl("div")
                ' For blog id 7 this gives id "NewsBlogList7" and class "NewsBlogList
                ' NewsBlogList7", so styles can target one list or all lists.
                myControl.Attributes.Add("id", "NewsBlogList" & _NewsBlogId)
                myControl.Attributes.Add("class", "NewsBlogList NewsBlogList" & _NewsBlogId)

                Dim Texts As New DataTypes.TextsStandard
                Texts.LanguageId = _LanguageId

                Dim NewsBlog As New DataTypes.SiteFunctions.NewsBlog
                Dim NewsBlogPost As New DataTypes.SiteFunctions.NewsBlog.NewsBlogPost
                ' An unknown or inactive blog gives an empty Control rather than Nothing, so
                ' callers can add the result without checking for null.
                If Not NewsBlog.NewsBlogList.Exists(Function(n) n.NewsBlogId = _NewsBlogId And n.Active) Then
                    Return New Web.UI.Control
                End If
                NewsBlog = NewsBlog.NewsBlogList.Find(Function(n) n.NewsBlogId = _NewsBlogId And n.Active)

                Dim ThisPostList As New List(Of DataTypes.SiteFunctions.NewsBlog.NewsBlogPost)
                ' With no category given, the filter keeps visible posts whose category language
                ' is the current one. Otherwise it keeps posts in CategoryId or CategoryList, in
                ' any language. Both branches require Active, not Hidden, DateStart <= Now <=
                ' DateStop and the same blog id.
                If _CategoryId = 0 AndAlso CategoryList.Count = 0 Then
                    ThisPostList = NewsBlogPost.Posts.FindAll(Function(n) (n.Category IsNot Nothing AndAlso n.Category.Language = _LanguageId) And n.Active And Not n.Hidden And n.DateStart <= Now And n.DateStop >= Now And n.NewsBlogId = _NewsBlogId)
                Else
                    ThisPostList = NewsBlogPost.Posts.FindAll(Function(n) (n.CategoryId = _CategoryId OrElse CategoryList.Exists(Function(y) y = n.CategoryId)) And n.Active And Not n.Hidden And n.DateStart <= Now And n.DateStop >= Now And n.NewsBlogId = _NewsBlogId)
                End If
                For Each NewsBlogItem In ThisPostList
                    Dim PostControl As Web.UI.UserControl
                    ' Each pass adds exactly one control, so the count equals the number of posts
                    ' added. With PostsNumber 5, the sixth matching post ends the loop.
                    If myControl.Controls.Count >= _PostsNumber Then Exit For
                    Dim Post As New NewsBlog
                    Post.LanguageId = _LanguageId
                    Post.NewsBlogId = _NewsBlogId
                    Post._PostId = NewsBlogItem.PostId
                    Post._HeaderText = "<a href=""" & NewsBlogItem.URLlink(_IsMobile) & """>" & NewsBlogItem.Title & "</a>"
                    ' With DateExp "yyyy-MM-dd" the text is the Published text, a space and the
                    ' formatted start date. Trim removes the leading space when the Published text
                    ' is empty.
                    Post._PublishedText = (Texts.Text(Standard.Published, 0) & " " & If(DateExp.Length > 0, NewsBlogItem.DateStart.ToString(DateExp), FormatDateTime(NewsBlogItem.DateStart, DateFormat.LongDate) & " " & FormatDateTime(NewsBlogItem.DateStart, DateFormat.ShortTime))).Trim()
                    ' CategoryName is filled only for blogs with categories enabled, and reading
                    ' Category.Name then needs the post to have a Category.
                    If NewsBlog.Categories Then
                        Post._CategoryName = NewsBlogItem.Category.Name
                    End If
                    Dim TextHandler As New TextHandler
                    TextHandler.GlobalData = _GlobalData
                    TextHandler.IsMobile = _IsMobile
                    ' Full HTML is kept only when ShowAll is set and RemoveHTML is off. Every
                    ' other combination goes through PlainText and ShortenText below.
                    If _ShowAll AndAlso Not _RemoveHTML Then
                        If _RemoveLineBrake Then
                            ' BrakeText is called without a read-more URL, so the post is cut at
                            ' its first break point with no link added.
                            Post._Post = TextHandler.Text(Functions3DG.Conversion.RemoveLineBrakes(BrakeText(NewsBlogItem.Post)), False)
                        Else
                            Post._Post = TextHandler.Text(BrakeText(NewsBlogItem.Post), False)
                        End If
                    Else
                        ' ShowAll with RemoveHTML on passes a length of 0 to ShortenText and
                        ' writes 0 into the shared field.
                        If _ShowAll Then _CharsNumber = 0
                        Dim ShortText As String = ""
                        If _RemoveLineBrake Then
                            ShortText = Functions3DG.Conversion.ShortenText(Functions3DG.Conversion.RemoveLineBrakes(TextHandler.PlainText(BrakeText(NewsBlogItem.Post))), _CharsNumber)
                        Else
                            ShortText = Functions3DG.Conversion.ShortenText(TextHandler.PlainText(BrakeText(NewsBlogItem.Post)), _CharsNumber)
                        End If
                        ' Only shortened text that ends in "..." gets a read-more link to the
                        ' post; text that was not cut is shown as it is.
                        If ShortText.EndsWith("...") Then ShortText = ShortText & " <a class=""NewsBlogPostPostReadmore"" href=""" & NewsBlogItem.URLlink(_IsMobile) & """><span>" & Texts.Text(Standard.Readmore, 0) & "</span></a>"
                        Post._Post = New Web.UI.WebControls.Literal With {.Text = ShortText}
                    End If

                    If NewsBlogItem.Share Then
                        ' The share type follows the blog type: News for news blogs, Blog for
                        ' every other type.
                        Dim Share As New Share(If(NewsBlog.TypeID = DataTypes.SiteFunctions.NewsBlog.tType.News, DataTypes.SiteFunctions.Share.tShareType.News, DataTypes.SiteFunctions.Share.tShareType.Blog))
                        Share.LanguageId = _LanguageId
                        Share.GlobalData = _GlobalData
                        Share.IsMobile = _IsMobile
                        Share.ShareSettings.ShareTitle = NewsBlogItem.Title
                        ' The share link is absolute, the full host followed by the post URL, so
                        ' it still works outside the site.
                        Share.ShareSettings.LinkURL = Functions3DG.URL.GetFullHost(True, True) & NewsBlogItem.URLlink(_IsMobile)
                        Post._Share = Share.SiteControl
                        Share = Nothing
                    End If
                    If NewsBlogItem.Permalink Then
                        ' The permalink combines the full host, the current language's GlobalTag
                        ' and the post id. If the language is unknown, Find returns Nothing and
                        ' reading GlobalTag throws.
                        Post._Permalink = "<a href=""" & Functions3DG.URL.GetFullHost(True, True) & "/" & (New DataTypes.Language).Languages.Find(Function(n) n.LanguageId = _LanguageId).GlobalTag & "/permalink.htm?nbi=" & NewsBlogItem.PostId & """>" & Texts.Text(162, 0) & "</a>"
                    End If
                    If NewsBlogItem.Comments Then
                        ' The number shown is NewsBlogItem.CommentsList.Count, not the active-only
                        ' Comments property of this class. For example, the link text reads
                        ' "<Comments text> (3)".
                        Post._CommentCount = "<a href=""" & NewsBlogItem.URLlink(_IsMobile) & """>" & Texts.Text(Standard.Comments, 0) & " (" & NewsBlogItem.CommentsList.Count & ")</a>"
                    End If
                    PostControl = New Web.UI.UserControl
                    PostControl = Me.LoadControl("~/UserControls/SiteFunctions/NewsBlogPost01/NewsBlogPost01.ascx")
                    ' The .ascx must expose a public writable Post property of type NewsBlog.
                    ' Otherwise GetProperty returns Nothing and SetValue throws
                    ' NullReferenceException.
                    PostControl.GetType.GetProperty("Post").SetValue(PostControl, Post, Nothing)
                    myControl.Controls.Add(PostControl)
                Next
                Return myControl
            End Get
        End Property
        ''' <summary>
        ''' Builds the full news or blog page from query values. It loads the matching user control,
        ''' sets its NewsBlogId, ShowCategories, PostId and PostList (and sometimes MenuControl) by
        ''' reflection, and puts the side menu either into the control or into
        ''' hMainHandler._NavigateExtra.
        ''' </summary>
        Default Public ReadOnly Property PageControl(hMainHandler As MainHandler) As Web.UI.Control
            Get
                ' ErrorLine marks the last step reached; the catch block puts it in brackets in
                ' the message so a failure can be placed.
                Dim ErrorLine As Integer = 0
                Try
                    ErrorLine = 10
                    _GlobalData.jQuery = True
                    ' Query values are converted to Integer implicitly. A missing NewsBlogId gives
                    ' 0, and a non-numeric value throws InvalidCastException, which is rethrown
                    ' with marker 10.
                    _NewsBlogId = System.Web.HttpContext.Current.Request.QueryString("NewsBlogId")
                    ' A missing key returns Nothing, and VB string comparison treats Nothing as
                    ' equal to "", so absent keys keep the defaults.
                    If System.Web.HttpContext.Current.Request.QueryString("CategoryId") <> "" Then _CategoryId = System.Web.HttpContext.Current.Request.QueryString("CategoryId")
                    If System.Web.HttpContext.Current.Request.QueryString("PostId") <> "" Then _PostId = System.Web.HttpContext.Current.Request.QueryString("PostId")
                    If System.Web.HttpContext.Current.Request.QueryString("NewsBlogYear") <> "" Then _ShowYear = System.Web.HttpContext.Current.Request.QueryString("NewsBlogYear")
                    If System.Web.HttpContext.Current.Request.QueryString("NewsBlogMonth") <> "" Then _ShowMonth = System.Web.HttpContext.Current.Request.QueryString("NewsBlogMonth")
                    Dim Texts As New DataTypes.TextsStandard
                    Texts.LanguageId = _LanguageId
                    ErrorLine = 20
                    Dim NewsBlog As New DataTypes.SiteFunctions.NewsBlog
                    Dim MenuControl As New Web.UI.Control
                    ' Unlike ListControl, an unknown or inactive blog makes this property return
                    ' Nothing.
                    If Not NewsBlog.NewsBlogList.Exists(Function(n) n.Active = True And n.NewsBlogId = _NewsBlogId) Then Return Nothing
                    NewsBlog = NewsBlog.NewsBlogList.Find(Function(n) n.NewsBlogId = _NewsBlogId)
                    NewsBlog.LanguageId = _LanguageId
                    ErrorLine = 30
                    Dim NewsBlogPost As New DataTypes.SiteFunctions.NewsBlog.NewsBlogPost
                    Dim ThisPostList As New List(Of DataTypes.SiteFunctions.NewsBlog.NewsBlogPost)
                    ErrorLine = 35
                    If _PostId > 0 AndAlso NewsBlogPost.Posts.Exists(Function(n) n.PostId = _PostId) Then
                        ' The title is set only if a post has this id. The trailing " - " is a separator
                        ' left for whatever follows in the title.
                        _GlobalData.Title = NewsBlogPost.Posts.Find(Function(n) n.PostId = _PostId).Title & " - "
                    ElseIf _CategoryId > 0 AndAlso (New DataTypes.SiteFunctions.NewsBlog.NewsBlogCategory).NewsBlogCategoryList.Exists(Function(n) n.CategoryId = _CategoryId) Then
                        ' The category name is used as the title only when no existing post id was
                        ' given.
                        _GlobalData.Title = (New DataTypes.SiteFunctions.NewsBlog.NewsBlogCategory).NewsBlogCategoryList.Find(Function(n) n.CategoryId = _CategoryId).Name & " - "
                    End If
                    Dim NewsBlogControl As New Web.UI.UserControl
                    ' Only News and Blog types produce a page; any other type returns Nothing.
                    Select Case NewsBlog.TypeID
                        Case DataTypes.SiteFunctions.NewsBlog.tType.News
                            ErrorLine = 50
                            NewsBlogControl = Me.LoadControl("~/UserControls/SiteFunctions/NewsBlogNews01/NewsBlogNews01.ascx")
                        Case DataTypes.SiteFunctions.NewsBlog.tType.Blog
                            ErrorLine = 40
                            NewsBlogControl = Me.LoadControl("~/UserControls/SiteFunctions/NewsBlogBlog01/NewsBlogBlog01.ascx")
                            MenuControl.Controls.Add(New Web.UI.WebControls.Literal With {.Text = "<div id=""BlogMenuWrap"">"})
                            ' LastPostsControl must run before ArchiveControl. It may set
                            ' _ShowYear and _ShowMonth, which the archive uses to preselect its
                            ' option.
                            MenuControl.Controls.Add(LastPostsControl)
                            MenuControl.Controls.Add(ArchiveControl(NewsBlog.Url(_IsMobile)))
                            MenuControl.Controls.Add(CategoryControl)
                            MenuControl.Controls.Add(New Web.UI.WebControls.Literal With {.Text = "</div>"})
                            ' The blog menu goes into the user control when placement is Contents
                            ' or the request is mobile. The Nav case on desktop is handled after
                            ' the News section below.
                            If NewsBlog.MenuPlacement = DataTypes.SiteFunctions.NewsBlog.tMenuPlacement.Contents Or _IsMobile Then
                                NewsBlogControl.GetType.GetProperty("MenuControl").SetValue(NewsBlogControl, MenuControl, Nothing)
                            End If
                        Case Else
                            ErrorLine = 60
                            Return Nothing
                    End Select

                    ErrorLine = 70
                    ' Both user controls must expose these public writable properties, or SetValue
                    ' on a Nothing PropertyInfo throws and the error is reported with marker 70.
                    NewsBlogControl.GetType.GetProperty("NewsBlogId").SetValue(NewsBlogControl, NewsBlog.NewsBlogId, Nothing)
                    NewsBlogControl.GetType.GetProperty("ShowCategories").SetValue(NewsBlogControl, NewsBlog.Categories, Nothing)
                    ' Filter choice: CategoryId=4 keeps category 4 posts in any language;
                    ' otherwise, with no PostId and both year and month above 0, only that month
                    ' is kept; otherwise all visible posts in the language are kept. For blogs
                    ' LastPostsControl has already filled the year and month, so a blog page with
                    ' neither CategoryId nor PostId lists only that month.
                    If _CategoryId > 0 Then
                        ErrorLine = 80
                        ThisPostList = NewsBlogPost.Posts.FindAll(Function(n) n.CategoryId = _CategoryId And n.Active And Not n.Hidden And n.DateStart <= Now And n.DateStop >= Now And n.NewsBlogId = _NewsBlogId)
                    ElseIf _PostId = 0 And _ShowYear > 0 And _ShowMonth > 0 Then
                        ErrorLine = 90
                        ThisPostList = NewsBlogPost.Posts.FindAll(Function(n) (n.Category IsNot Nothing AndAlso n.Category.Language = _LanguageId) And n.Active And Not n.Hidden And n.DateStart <= Now And n.DateStop >= Now And n.NewsBlogId = _NewsBlogId And n.DateStart.Year = _ShowYear And n.DateStart.Month = _ShowMonth)
                    Else
                        ErrorLine = 100
                        ThisPostList = NewsBlogPost.Posts.FindAll(Function(n) (n.Category IsNot Nothing AndAlso n.Category.Language = _LanguageId) And n.Active And Not n.Hidden And n.DateStart <= Now And n.DateStop >= Now And n.NewsBlogId = _NewsBlogId)
                    End If
                    ErrorLine = 110
                    Dim PostList As New List(Of NewsBlog)
                    For Each NewsBlogItem In ThisPostList
                        ErrorLine = 120
                        Dim Post As New NewsBlog
                        Post.LanguageId = _LanguageId
                        Post.NewsBlogId = _NewsBlogId
                        Post._PostId = NewsBlogItem.PostId
                        Post._HeaderText = "<a href=""" & NewsBlogItem.URLlink(_IsMobile) & """>" & NewsBlogItem.Title & "</a>"
                        Post._PublishedText = Texts.Text(Standard.Published, 0) & " " & FormatDateTime(NewsBlogItem.DateStart, DateFormat.LongDate) & " " & FormatDateTime(NewsBlogItem.DateStart, DateFormat.ShortTime)
                        If NewsBlog.Categories Then
                            Post._CategoryName = NewsBlogItem.Category.Name
                        End If
                        Dim TextHandler As New TextHandler
                        TextHandler.GlobalData = _GlobalData
                        TextHandler.IsMobile = _IsMobile
                        ' When a post id is requested, every post gets its full text with break
                        ' markers removed. Otherwise each text is cut at its first break point and
                        ' gets a read-more link to the post.
                        If _PostId > 0 Then
                            Post._Post = TextHandler.Text(BrakeText(NewsBlogItem.Post, , True), False)
                        Else
                            Post._Post = TextHandler.Text(BrakeText(NewsBlogItem.Post, NewsBlogItem.URLlink(_IsMobile)), False)
                        End If

                        If NewsBlogItem.Share Then
                            Dim Share As New Share(If(NewsBlog.TypeID = DataTypes.SiteFunctions.NewsBlog.tType.News, DataTypes.SiteFunctions.Share.tShareType.News, DataTypes.SiteFunctions.Share.tShareType.Blog))
                            Share.LanguageId = _LanguageId
                            Share.GlobalData = _GlobalData
                            Share.IsMobile = _IsMobile
                            Share.ShareSettings.ShareTitle = NewsBlogItem.Title
                            Share.ShareSettings.LinkURL = Functions3DG.URL.GetFullHost(True, True) & NewsBlogItem.URLlink(_IsMobile)
                            Post._Share = Share.SiteControl
                            Share = Nothing
                        End If
                        If NewsBlogItem.Permalink Then
                            Post._Permalink = "<a href=""" & Functions3DG.URL.GetFullHost(True, True) & "/" & (New DataTypes.Language).Languages.Find(Function(n) n.LanguageId = _LanguageId).GlobalTag & "/permalink.htm?nbi=" & NewsBlogItem.PostId & """>" & Texts.Text(162, 0) & "</a>"
                        End If
                        If NewsBlogItem.Comments Then
                            Post._CommentCount = "<a href=""" & NewsBlogItem.URLlink(_IsMobile) & """>" & Texts.Text(Standard.Comments, 0) & " (" & NewsBlogItem.CommentsList.Count & ")</a>"
                        End If

                        ErrorLine = 200
                        PostList.Add(Post)
                    Next
                    ErrorLine = 210
                    ' A news page with no requested post selects the first post in filter order.
                    ' This is chosen before the category sort below, so it may not be first in the
                    ' sorted list.
                    If _PostId = 0 AndAlso NewsBlog.TypeID = DataTypes.SiteFunctions.NewsBlog.tType.News AndAlso PostList.Count > 0 Then
                        _PostId = PostList.Item(0).PostId
                    End If

                    ErrorLine = 220
                    If NewsBlog.Categories And NewsBlog.TypeID = DataTypes.SiteFunctions.NewsBlog.tType.News Then
                        ' CategorySort reads NewsBlogPost and its Category on each model, so every
                        ' post here must still exist and have a category.
                        PostList.Sort(AddressOf CategorySort)
                    End If

                    ErrorLine = 230
                    NewsBlogControl.GetType.GetProperty("PostId").SetValue(NewsBlogControl, _PostId, Nothing)
                    NewsBlogControl.GetType.GetProperty("PostList").SetValue(NewsBlogControl, PostList, Nothing)

                    If NewsBlog.TypeID = DataTypes.SiteFunctions.NewsBlog.tType.News Then
                        ' The opening wrapper depends on placement. Placements other than Contents
                        ' and Nav add no opening div here, but the closing "</div>" below is still
                        ' appended.
                        Select Case NewsBlog.MenuPlacement
                            Case DataTypes.SiteFunctions.NewsBlog.tMenuPlacement.Contents
                                MenuControl.Controls.Add(New Web.UI.WebControls.Literal With {.Text = "<div id=""CategoriesList"">"})
                            Case DataTypes.SiteFunctions.NewsBlog.tMenuPlacement.Nav
                                MenuControl.Controls.Add(New Web.UI.WebControls.Literal With {.Text = "<div id=""NewsMenuWrap"">"})
                        End Select
                        If NewsBlog.Categories Then
                            ' Grouping keeps the order in which categories first appear in the
                            ' sorted PostList, so each group is one heading followed by that
                            ' category's posts.
                            Dim q = From BlogItem In PostList Group BlogItem By BlogItem.CategoryName Into Group
                            For Each PostCategory In q
                                Dim CategoryList As New Web.UI.HtmlControls.HtmlGenericControl("div")
                                CategoryList.Attributes.Add("class", "NewsBlogCategoriesListItem NewsBlogCategoriesListItem" & PostCategory.Group.First.CategoryId)
                                Dim CategoryListHead As New Web.UI.HtmlControls.HtmlGenericControl("div")
                                CategoryListHead.Attributes.Add("class", "NewsBlogCategoriesListItemHead")
                                CategoryListHead.InnerText = PostCategory.Group.First.CategoryName
                                CategoryList.Controls.Add(CategoryListHead)
                                For Each PostListItem In PostCategory.Group
                                    CategoryList.Controls.Add(NewsPost(PostListItem))
                                Next
                                MenuControl.Controls.Add(CategoryList)
                                CategoryList = Nothing
                                CategoryListHead = Nothing
                            Next
                        Else
                            'Add no category posts.
                            Dim CategoryList As New Web.UI.HtmlControls.HtmlGenericControl("div")
                            CategoryList.Attributes.Add("class", "NewsBlogCategoriesListItem")
                            For Each PostListItem In PostList
                                CategoryList.Controls.Add(NewsPost(PostListItem))
                            Next
                            MenuControl.Controls.Add(CategoryList)
                            CategoryList = Nothing
                        End If
                        MenuControl.Controls.Add(New Web.UI.WebControls.Literal With {.Text = "</div>"})
                        If NewsBlog.MenuPlacement = DataTypes.SiteFunctions.NewsBlog.tMenuPlacement.Contents Or IsMobile = True Then
                            NewsBlogControl.GetType.GetProperty("MenuControl").SetValue(NewsBlogControl, MenuControl, Nothing)
                        End If
                    End If
                    ' On desktop with Nav placement the menu, for news or blog, is added to the
                    ' main handler's navigation area instead of the control.
                    If NewsBlog.MenuPlacement = DataTypes.SiteFunctions.NewsBlog.tMenuPlacement.Nav And IsMobile = False Then
                        hMainHandler._NavigateExtra.Controls.Add(MenuControl)
                    End If
                    MenuControl = Nothing

                    NewsBlog = Nothing

                    Return NewsBlogControl
                Catch ex As Exception
                    ' The original exception is kept as InnerException; the message adds the step
                    ' marker and the original message.
                    Throw New Exception("Unable to generate control (Handlers.SiteFunctions.Controls.NewsBlog.PageControl) [" & ErrorLine & "] " & ex.Message, ex)
                End Try
            End Get
        End Property
        ''' <summary>
        ''' Orders post models by category Sort ascending, then by category name, then by newest
        ''' DateStart first. For example, Sort 1 comes before Sort 2; with equal Sort and name, a
        ''' later start date comes first because B is compared with A.
        ''' </summary>
        Private Function CategorySort(A As NewsBlog, B As NewsBlog) As Integer
            Dim RetVal As Integer = A.NewsBlogPost.Category.Sort.CompareTo(B.NewsBlogPost.Category.Sort)
            If RetVal = 0 Then
                RetVal = A.CategoryName.CompareTo(B.CategoryName)
                If RetVal = 0 Then
                    RetVal = B.NewsBlogPost.DateStart.CompareTo(A.NewsBlogPost.DateStart)
                End If
            End If
            Return RetVal
        End Function
        ''' <summary>
        ''' Side box listing links to the first five visible posts of the blog in the current
        ''' language. As a side effect it fills the shown year and month from the first such post
        ''' when no year was requested.
        ''' </summary>
        Private ReadOnly Property LastPostsControl() As Web.UI.Control
            Get
                Dim ErrorLine As Integer = 0
                Try
                    ' This fixed limit of 5 does not depend on PostsNumber.
                    Dim PostsToShow As Integer = 5
                    ErrorLine = 10
                    Dim Texts As New DataTypes.TextsStandard
                    Texts.LanguageId = _LanguageId
                    Dim LastPostsControls As New Web.UI.HtmlControls.HtmlGenericControl("div")
                    LastPostsControls.Attributes.Add("class", "NewsBlogLastPosts")
                    ErrorLine = 20
                    Dim LastPostsControlsHead As New Web.UI.HtmlControls.HtmlGenericControl("div")
                    LastPostsControlsHead.Attributes.Add("class", "NewsBlogLastPostsHead")
                    LastPostsControlsHead.InnerText = Texts.Text(165, 0)
                    LastPostsControls.Controls.Add(LastPostsControlsHead)

                    ErrorLine = 30
                    Dim LastPostsControlsSelect As New Web.UI.HtmlControls.HtmlGenericControl("div")
                    LastPostsControlsSelect.Attributes.Add("class", "NewsBlogLastPostsSelect")
                    ErrorLine = 40
                    Dim Post As New DataTypes.SiteFunctions.NewsBlog.NewsBlogPost
                    ' Exists is checked first because indexing an empty FindAll result with (0)
                    ' would throw. Without posts, an empty Control is returned and the year and
                    ' month stay 0.
                    If Post.Posts.Exists(Function(n) (n.Category IsNot Nothing AndAlso n.Category.Language = _LanguageId) And n.Active And Not n.Hidden And n.DateStart <= Now And n.DateStop >= Now And n.NewsBlogId = _NewsBlogId) Then
                        Post = Post.Posts.FindAll(Function(n) (n.Category IsNot Nothing AndAlso n.Category.Language = _LanguageId) And n.Active And Not n.Hidden And n.DateStart <= Now And n.DateStop >= Now And n.NewsBlogId = _NewsBlogId)(0)
                    Else
                        Return New Web.UI.Control
                    End If
                    ErrorLine = 50
                    Dim CurrentYear As Integer = Post.DateStart.Year
                    Dim CurrentMonth As Integer = Post.DateStart.Month
                    ErrorLine = 60
                    ' The month is set only together with an unset year, so a query that supplies
                    ' NewsBlogYear without NewsBlogMonth leaves the month at 0.
                    If _ShowYear = 0 Then
                        _ShowYear = CurrentYear
                        _ShowMonth = CurrentMonth
                    End If
                    ErrorLine = 70
                    For Each PostItem In Post.Posts.FindAll(Function(n) (n.Category IsNot Nothing AndAlso n.Category.Language = _LanguageId) And n.Active And Not n.Hidden And n.DateStart <= Now And n.DateStop >= Now And n.NewsBlogId = _NewsBlogId)
                        ErrorLine = 80
                        ' Each pass adds one div, so the child count is the number of links so far
                        ' and the loop stops after five.
                        If LastPostsControlsSelect.Controls.Count >= PostsToShow Then Exit For
                        Dim PostControl As New Web.UI.HtmlControls.HtmlGenericControl("div")
                        PostControl.Attributes.Add("class", "NewsBlogLastPostsItem")
                        PostControl.Controls.Add(New Web.UI.WebControls.HyperLink With {.Text = PostItem.Title, .NavigateUrl = PostItem.URLlink(_IsMobile)})
                        LastPostsControlsSelect.Controls.Add(PostControl)
                    Next
                    LastPostsControls.Controls.Add(LastPostsControlsSelect)
                    ErrorLine = 90
                    Return LastPostsControls
                Catch ex As Exception
                    Throw New Exception("Unable to create control (Handlers.SiteFunctions.Controls.NewsBlog.LastPostsControl) [" & ErrorLine & "] " & ex.Message, ex)
                End Try
            End Get
        End Property
        ''' <summary>
        ''' Builds one entry for the news menu: a heading with the post link and a date line. On
        ''' error it returns a Label with class "obs" instead of throwing, so one bad entry does not
        ''' fail the whole menu.
        ''' </summary>
        Private Function NewsPost(item1 As NewsBlog) As Web.UI.Control
            Dim item2 As New Web.UI.HtmlControls.HtmlGenericControl("div")
            Try
                item2.Attributes.Add("class", "NewsBlogPostListItem NewsBlogPostListItem" & item1.PostId)
                Dim heading As New Web.UI.HtmlControls.HtmlGenericControl("div")
                heading.Attributes.Add("class", "NewsBlogPostListHead")

                ' InnerHtml is used because HeaderText and PublishedText are built as markup;
                ' HeaderText holds an anchor tag.
                heading.InnerHtml = item1.HeaderText
                item2.Controls.Add(heading)

                Dim PostPublished As New Web.UI.HtmlControls.HtmlGenericControl("div")
                PostPublished.Attributes.Add("class", "PostedDate NewsBlogPostDate NewsBlogPostListDate")
                PostPublished.InnerHtml = item1.PublishedText

                item2.Controls.Add(PostPublished)

                Return item2
            Catch ex As Exception
                Return New Web.UI.WebControls.Label With {.CssClass = "obs", .Text = "Unable to create control (Handlers.SiteFunctions.Controls.NewsBlog) " & ex.Message}
            Finally
                item2 = Nothing
                item1 = Nothing
            End Try
        End Function
        ''' <summary>
        ''' Dropdown of the months that have visible posts, newest first, with a post count for
        ''' each. Choosing an option sends the browser to the page for that month under BaseUrl.
        ''' </summary>
        Private ReadOnly Property ArchiveControl(BaseUrl As String) As Web.UI.Control
            Get
                Dim ErrorLine As Integer = 0
                Try
                    ErrorLine = 10
                    ' Removing "~" turns an app-relative URL such as "~/blog" into "/blog", which
                    ' the browser can use in the script.
                    BaseUrl = BaseUrl.Replace("~", "")
                    Dim Texts As New DataTypes.TextsStandard
                    Texts.LanguageId = _LanguageId
                    Dim ArchiveControls As New Web.UI.HtmlControls.HtmlGenericControl("div")
                    ArchiveControls.Attributes.Add("class", "NewsBlogArchive")
                    ErrorLine = 20
                    Dim ArchiveControlsHead As New Web.UI.HtmlControls.HtmlGenericControl("div")
                    ArchiveControlsHead.Attributes.Add("class", "NewsBlogArchiveHead")
                    ArchiveControlsHead.InnerText = Texts.Text(Standard.Archive, 0)
                    ArchiveControls.Controls.Add(ArchiveControlsHead)
                    ErrorLine = 30
                    Dim ArchiveControlsSelect As New Web.UI.HtmlControls.HtmlGenericControl("div")
                    ArchiveControlsSelect.Attributes.Add("class", "NewsBlogArchiveSelect")
                    ErrorLine = 40
                    Dim ArchiveSelect As New Web.UI.WebControls.DropDownList With {.ID = "ArchiveSelect"}
                    ErrorLine = 50
                    ' The script builds BaseUrl + "/" + the option value + "/default." + the first
                    ' comma-separated entry of TopLevelExtensions. If that setting were
                    ' "aspx,htm", the target would end in "/default.aspx".
                    ArchiveSelect.Attributes.Add("onchange", "javascript:window.location = '" & BaseUrl & "/' + this.value + '/default." & AppInfo.TopLevelExtensions.Split(","c)(0) & "';")
                    ErrorLine = 60
                    Dim ThisPostList As List(Of DataTypes.SiteFunctions.NewsBlog.NewsBlogPost) = (New DataTypes.SiteFunctions.NewsBlog.NewsBlogPost).Posts.FindAll(Function(n) (n.Category IsNot Nothing AndAlso n.Category.Language = _LanguageId) And n.Active And Not n.Hidden And n.DateStart <= Now And n.DateStop >= Now And n.NewsBlogId = _NewsBlogId)
                    ' Sorting by year and month descending before grouping makes the newest month
                    ' the first option. Count() is the number of posts in that month.
                    Dim ByYearMonth = From BlogPost In ThisPostList _
                                      Order By BlogPost.DateStart.Year Descending, BlogPost.DateStart.Month Descending _
                                      Group By Year = BlogPost.DateStart.Year, Month = BlogPost.DateStart.Month Into MyBlogDate = Group, Count()
                    ErrorLine = 70
                    For Each Item In ByYearMonth
                        ArchiveSelect.Items.Add(New Web.UI.WebControls.ListItem(Texts.Text(Dates.MonthNameTextEnum(Item.Month), 0) & " " & Item.Year & " (" & Item.Count & ")", Item.Year & "/" & Functions3DG.Conversion.IntToString(Item.Month, 2)))
                    Next
                    If _ShowYear > 0 AndAlso _ShowMonth > 0 AndAlso ArchiveSelect.Items.FindByValue(_ShowYear & "/" & Functions3DG.Conversion.IntToString(_ShowMonth, 2)) IsNot Nothing Then
                        ' ListControl.SelectedValue throws ArgumentOutOfRangeException when the
                        ' value is not among the items. A requested month with no visible posts
                        ' is therefore left unselected. The value must be
                        ' built exactly as in the item loop above.
                        ArchiveSelect.SelectedValue = _ShowYear & "/" & Functions3DG.Conversion.IntToString(_ShowMonth, 2)
                    End If
                    ErrorLine = 80
                    ArchiveControlsSelect.Controls.Add(ArchiveSelect)
                    ArchiveControls.Controls.Add(ArchiveControlsSelect)
                    ErrorLine = 90
                    Return ArchiveControls
                Catch ex As Exception
                    Throw New Exception("Unable to create control (Handlers.SiteFunctions.Controls.NewsBlog.ArchiveControl) [" & ErrorLine & "] " & ex.Message, ex)
                End Try
            End Get
        End Property
        ''' <summary>
        ''' Side box of categories that have visible posts, each with a link and a post count. The
        ''' current CategoryId gets an extra active class.
        ''' </summary>
        Private ReadOnly Property CategoryControl() As Web.UI.Control
            Get
                Dim ErrorLine As Integer = 0
                Try
                    ErrorLine = 10
                    Dim Texts As New DataTypes.TextsStandard
                    Texts.LanguageId = _LanguageId
                    Dim CategoryControls As New Web.UI.HtmlControls.HtmlGenericControl("div")
                    CategoryControls.Attributes.Add("class", "NewsBlogCategories")
                    ErrorLine = 20
                    Dim CategoryControlsHead As New Web.UI.HtmlControls.HtmlGenericControl("div")
                    CategoryControlsHead.Attributes.Add("class", "NewsBlogCategoryHead")
                    CategoryControlsHead.InnerText = Texts.Text(167, 0)
                    CategoryControls.Controls.Add(CategoryControlsHead)
                    ErrorLine = 30
                    Dim CategoryControlsSelect As New Web.UI.HtmlControls.HtmlGenericControl("div")
                    CategoryControlsSelect.Attributes.Add("class", "NewsBlogCategorySelect")
                    ErrorLine = 40
                    ' Unlike the other filters, this one also requires the category itself to be
                    ' Active.
                    Dim ThisPostList As List(Of DataTypes.SiteFunctions.NewsBlog.NewsBlogPost) = (New DataTypes.SiteFunctions.NewsBlog.NewsBlogPost).Posts.FindAll(Function(n) (n.Category IsNot Nothing AndAlso n.Category.Language = _LanguageId AndAlso n.Category.Active) And n.Active And Not n.Hidden And n.DateStart <= Now And n.DateStop >= Now And n.NewsBlogId = _NewsBlogId)
                    ' Groups are ordered by category Sort and then Name. Grouping on the id, name
                    ' and both URLs gives one line per category, holding its desktop and mobile
                    ' links.
                    Dim ByCategory = From BlogPost In ThisPostList _
                                Order By BlogPost.Category.Sort, BlogPost.Category.Name _
                                Group By CategoryId = BlogPost.CategoryId, Name = BlogPost.Category.Name, URLlink = BlogPost.Category.URLlink(False), URLlinkMobile = BlogPost.Category.URLlinkMobile Into MyBlog = Group, Count()
                    ErrorLine = 50
                    For Each Item In ByCategory
                        ErrorLine = 60
                        Dim CategoryLine As New Web.UI.HtmlControls.HtmlGenericControl("div")
                        ' For category 4 the class is "NewsBlogCategorySelectLine
                        ' NewsBlogCategorySelectLine4", with " NewsBlogCategorySelectLineActive"
                        ' added when CategoryId is 4.
                        CategoryLine.Attributes.Add("class", "NewsBlogCategorySelectLine NewsBlogCategorySelectLine" & Item.CategoryId & If(_CategoryId = Item.CategoryId, " NewsBlogCategorySelectLineActive", ""))
                        If Not _IsMobile Then
                            CategoryLine.Controls.Add(New Web.UI.WebControls.HyperLink With {.Text = Item.Name, .NavigateUrl = Item.URLlink})
                        Else
                            CategoryLine.Controls.Add(New Web.UI.WebControls.HyperLink With {.Text = Item.Name, .NavigateUrl = Item.URLlinkMobile})
                        End If
                        CategoryLine.Controls.Add(New Web.UI.WebControls.Literal With {.Text = " (" & Item.Count & ")"})
                        CategoryControlsSelect.Controls.Add(CategoryLine)
                    Next
                    ErrorLine = 70
                    CategoryControls.Controls.Add(CategoryControlsSelect)
                    ErrorLine = 80
                    Return CategoryControls
                Catch ex As Exception
                    Throw New Exception("Unable to create control (Handlers.SiteFunctions.Controls.NewsBlog.CategoryControl) [" & ErrorLine & "] " & ex.Message, ex)
                End Try
            End Get
        End Property
        ''' <summary>
        ''' Handles break-point markup in post HTML. With Showall set, every marker is removed and
        ''' the whole text returned. Otherwise the text is cut before the first marker and, when
        ''' ReadMoreURL is given, a "BrakeLink" div with a read-more link is appended. Text without
        ''' a marker is returned unchanged.
        ''' </summary>
        Private Function BrakeText(MyText As String, Optional ReadMoreURL As String = "", Optional Showall As Boolean = False) As String
            Dim ErrorLine As Integer = 0
            Try
                Dim BrakeReplace As String = "|BRAKE|"
                ' The pattern matches an opening tag containing "BreakPoint" whose content runs up
                ' to "</div>". For example, "Intro<div class=""BreakPoint"">-</div>Rest" becomes
                ' "Intro|BRAKE|Rest". The ".+?" alternatives do not cross line breaks, apart from
                ' the \n and \r choices in the content part.
                Dim RegExp As String = "<(w+?|.+?|\=|\" & """" & ")BreakPoint(w+?|.+?|\=|\" & """" & ")>(w+?|.+?|\=|\" & """" & "|\-|<br \/>|\n|\r)<\/div>"
                ' Regex.Replace replaces every match, so a post can hold several markers; only the
                ' first one decides where the text is cut.
                MyText = System.Text.RegularExpressions.Regex.Replace(MyText, RegExp, BrakeReplace, System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                If Showall Then
                    Return MyText.Replace(BrakeReplace, "")
                End If
                ' Continuing the example with ReadMoreURL "/p", the result is "Intro" followed by
                ' the BrakeLink div that links to "/p". With an empty URL, the result is just
                ' "Intro".
                If MyText.IndexOf(BrakeReplace) >= 0 Then
                    Return MyText.Substring(0, MyText.IndexOf(BrakeReplace)) & If(ReadMoreURL.Length > 0, "<div class=""BrakeLink""><a href=""" & ReadMoreURL & """>" & (New DataTypes.TextsStandard With {.LanguageId = _LanguageId}).Text(Standard.Readmore, 0) & "</a></div>", "")
                Else
                    Return MyText
                End If

            Catch ex As Exception
                Throw New Exception("Unable to process text (Handlers.SiteFunctions.Controls.NewsBlog.BrakeText) [" & ErrorLine & "] " & ex.Message, ex)
            End Try
        End Function
    End Class
End Namespace
