' Holds the site forum's data: forum settings, categories, posts, members and subscriptions, each
' as a nested class. Each class reads its whole table, or for posts one stored procedure, from the
' customer database into a list. That list is stored in the ASP.NET application cache under a
' fixed key, and callers filter it in memory with Find and FindAll. Instances often serve only as
' handles: code creates one with New just to read its list property. Write methods call stored
' procedures and then pass the matching cache key to Functions.Cache.Save. Post and category
' addresses chain down to Forum.Url, which looks the forum's page up in the Page list for one
' language.
Imports QuasaDex.Provider

Namespace DataTypes.SiteFunctions
    <Serializable()>
    Public Class Forum

        ''' <summary>
        ''' Stored as a plain Integer in _ReplysSortBy. The underlying values are Descending = 0 and
        ''' Ascending = 1, so the field default of 0 means Descending.
        ''' </summary>
        Enum tReplysSortBy
            Descending
            Ascending
        End Enum

        ''' <summary>
        ''' Stored as a plain Integer in _TopicsSortBy. The underlying values are Reply = 0 and Main
        ''' = 1, so the field default of 0 means Reply.
        ''' </summary>
        Enum tTopicsSortBy
            Reply
            Main
        End Enum

#Region "Properties"
        ''' <summary>
        ''' This provider belongs to the instance. ForumList points its objConn at the Customer
        ''' connection, opens it and closes it in both the body and the Finally block.
        ''' </summary>
        Private tData As New DataProvider

        ''' <summary>
        ''' Filled from the id column of tbl_Forum_Settings. Categories and posts find their forum
        ''' by comparing this with their own ForumId. AddAvatar treats a value below 1 as meaning
        ''' that no forum was found.
        ''' </summary>
        Private _ForumId As Integer
        Public Property ForumId() As Integer
            Get
                Return _ForumId
            End Get
            Set(ByVal value As Integer)
                _ForumId = value
            End Set
        End Property

        Private _Name As String
        Public Property Name() As String
            Get
                Return _Name
            End Get
            Set(ByVal value As String)
                _Name = value
            End Set
        End Property

        ''' <summary>
        ''' Holds the id of the page that shows the forum, compared with Page.PageId in Url. A value
        ''' of 0 makes Url return an empty string for the desktop address.
        ''' </summary>
        Private _ShowOnPage As Integer
        Public Property ShowOnPage() As Integer
            Get
                Return _ShowOnPage
            End Get
            Set(ByVal value As Integer)
                _ShowOnPage = value
            End Set
        End Property

        ''' <summary>
        ''' A value of 0 means the forum has no separate mobile page. PageFind then falls back to
        ''' ShowOnPage, but Url(True) does not fall back and returns an empty string.
        ''' </summary>
        Private _ShowOnPageMobile As Integer = 0
        Public Property ShowOnPageMobile() As Integer
            Get
                Return _ShowOnPageMobile
            End Get
            Set(ByVal value As Integer)
                _ShowOnPageMobile = value
            End Set
        End Property

        ''' <summary>
        ''' This is the default property, so forum(True) picks the page for mobile. For example,
        ''' with ShowOnPage = 12 and ShowOnPageMobile = 0, forum(True) gives 12. With
        ''' ShowOnPageMobile = 30, forum(True) gives 30 and forum(False) gives 12.
        ''' </summary>
        Protected Friend Default ReadOnly Property PageFind(ByVal IsMobile As Boolean) As Integer
            Get
                If IsMobile And _ShowOnPageMobile > 0 Then
                    Return _ShowOnPageMobile
                End If
                Return _ShowOnPage
            End Get
        End Property

        ''' <summary>
        ''' When True, Post.Url puts the category name as an extra path segment between the forum
        ''' address and the topic segment.
        ''' </summary>
        Private _Categories As Boolean
        Public Property Categories() As Boolean
            Get
                Return _Categories
            End Get
            Set(ByVal value As Boolean)
                _Categories = value
            End Set
        End Property

        ''' <summary>
        ''' The True defaults here and on the following flags apply only to instances built in code.
        ''' ForumList overwrites every one of them from the database row.
        ''' </summary>
        Private _RequireLogin As Boolean = True
        Public Property RequireLogin() As Boolean
            Get
                Return _RequireLogin
            End Get
            Set(ByVal value As Boolean)
                _RequireLogin = value
            End Set
        End Property

        Private _RegisterOnSite As Boolean = True
        Public Property RegisterOnSite() As Boolean
            Get
                Return _RegisterOnSite
            End Get
            Set(ByVal value As Boolean)
                _RegisterOnSite = value
            End Set
        End Property

        Private _LoginGroup As Integer = 0
        Public Property LoginGroup() As Integer
            Get
                Return _LoginGroup
            End Get
            Set(ByVal value As Integer)
                _LoginGroup = value
            End Set
        End Property

        Private _Avatar As Boolean = True
        Public Property Avatar() As Boolean
            Get
                Return _Avatar
            End Get
            Set(ByVal value As Boolean)
                _Avatar = value
            End Set
        End Property

        ''' <summary>
        ''' AvatarHeight and AvatarWidth form the box that AddAvatar scales uploaded images down to
        ''' fit, 150 by 150 unless the settings row says otherwise.
        ''' </summary>
        Private _AvatarHeight As Integer = 150
        Public Property AvatarHeight() As Integer
            Get
                Return _AvatarHeight
            End Get
            Set(ByVal value As Integer)
                _AvatarHeight = value
            End Set
        End Property

        Private _AvatarWidth As Integer = 150
        Public Property AvatarWidth() As Integer
            Get
                Return _AvatarWidth
            End Get
            Set(ByVal value As Integer)
                _AvatarWidth = value
            End Set
        End Property

        Private _AllCanAdd As Boolean = True
        Public Property AllCanAdd() As Boolean
            Get
                Return _AllCanAdd
            End Get
            Set(ByVal value As Boolean)
                _AllCanAdd = value
            End Set
        End Property

        Private _AllCanRead As Boolean = True
        Public Property AllCanRead() As Boolean
            Get
                Return _AllCanRead
            End Get
            Set(ByVal value As Boolean)
                _AllCanRead = value
            End Set
        End Property

        Private _Subscribe As Boolean = True
        Public Property Subscribe() As Boolean
            Get
                Return _Subscribe
            End Get
            Set(ByVal value As Boolean)
                _Subscribe = value
            End Set
        End Property

        ''' <summary>
        ''' The field is an Integer while the property is typed as the enum, so the getter and the
        ''' setter convert implicitly between them. ForumList assigns the raw column value through
        ''' the setter.
        ''' </summary>
        Private _TopicsSortBy As Integer = 0
        Public Property TopicsSortBy() As tTopicsSortBy
            Get
                Return _TopicsSortBy
            End Get
            Set(ByVal value As tTopicsSortBy)
                _TopicsSortBy = value
            End Set
        End Property

        ''' <summary>
        ''' ForumList overwrites this default of 50 from the TopicsPerPage column. ReplysPerPage
        ''' behaves the same way.
        ''' </summary>
        Private _TopicsPerPage As Integer = 50
        Public Property TopicsPerPage() As Integer
            Get
                Return _TopicsPerPage
            End Get
            Set(ByVal value As Integer)
                _TopicsPerPage = value
            End Set
        End Property

        ''' <summary>
        ''' Same Integer and enum pairing as _TopicsSortBy, filled from the ReplysSortBy column.
        ''' </summary>
        Private _ReplysSortBy As Integer = 0
        Public Property ReplysSortBy() As tReplysSortBy
            Get
                Return _ReplysSortBy
            End Get
            Set(ByVal value As tReplysSortBy)
                _ReplysSortBy = value
            End Set
        End Property

        Private _ReplysPerPage As Integer = 50
        Public Property ReplysPerPage() As Integer
            Get
                Return _ReplysPerPage
            End Get
            Set(ByVal value As Integer)
                _ReplysPerPage = value
            End Set
        End Property

        Private _Share As Boolean
        Public Property Share() As Boolean
            Get
                Return _Share
            End Get
            Set(ByVal value As Boolean)
                _Share = value
            End Set
        End Property

        Private _Active As Boolean
        Public Property Active() As Boolean
            Get
                Return _Active
            End Get
            Set(ByVal value As Boolean)
                _Active = value
            End Set
        End Property

        ''' <summary>
        ''' ForumList never sets this, so cached forums keep 0. Url compares it with
        ''' PageTexts.Language to choose which page text's URL to return, so it has to be set before
        ''' Url is read.
        ''' </summary>
        Private _LanguageId As Integer
        Protected Friend Property LanguageId() As Integer
            Get
                Return _LanguageId
            End Get
            Set(ByVal value As Integer)
                _LanguageId = value
            End Set
        End Property
        ''' <summary>
        ''' Resolves the forum's page address in the language held by _LanguageId. It picks the page
        ''' id for the device, finds that page in the Page list, then finds that page's text in the
        ''' language and returns its URL. It returns an empty string when the page id is 0, the page
        ''' is unknown or it has no text in that language.
        ''' </summary>
        Protected Friend ReadOnly Property Url(Optional IsMobile As Boolean = False) As String
            Get
                ' iError records the last step reached and errorMSG the page id. Both go into the
                ' wrapped exception message, so a failure reported as "[80: p12]" means text
                ' lookup for page 12.
                Dim iError As Integer = 0
                Dim errorMSG As String = ""
                Try
                    Dim intPageId As Integer = 0
                    iError = 10
                    intPageId = 0

                    iError = 20
                    ' There is no fallback here. For example, with IsMobile True, ShowOnPageMobile
                    ' 0 and ShowOnPage 12, the result is an empty string.
                    If IsMobile = False Then
                        intPageId = _ShowOnPage
                    Else
                        intPageId = _ShowOnPageMobile
                    End If
                    iError = 30
                    If intPageId = 0 Then Return ""
                    ' For page 12 errorMSG becomes "p12". The leading-space branch only matters if
                    ' something was already written to errorMSG.
                    errorMSG &= If(errorMSG.Length > 0, " ", "") & "p" & intPageId

                    iError = 50
                    ' This new Page only gives access to the Pages list. It is then replaced by
                    ' the matching page found there.
                    Dim tmpPages As New Page
                    ' Checking Exists before Find means Find below never returns Nothing, so
                    ' reading PageTexts on its result cannot fail for lack of a page.
                    If tmpPages.Pages.Exists(Function(n) n.PageId = intPageId) = False Then Return ""

                    iError = 60
                    tmpPages = tmpPages.Pages.Find(Function(n) n.PageId = intPageId)

                    iError = 70
                    ' Same Exists-then-Find guard for the page text, which keeps the URL read
                    ' below from running on Nothing.
                    If tmpPages.PageTexts.Exists(Function(n) n.Language = _LanguageId) = False Then Return ""

                    iError = 80
                    Dim tmpUrl As String = tmpPages.PageTexts.Find(Function(n) n.Language = _LanguageId).URL
                    iError = 90
                    Return tmpUrl
                Catch ex As Exception
                    ' Wraps the error with the step number and page id and keeps the original as
                    ' the inner exception.
                    Throw New Exception("Unable to resolve URL (DataTypes.SiteFunctions.Forum.Url) [" & iError & ": " & errorMSG & "] " & ex.Message, ex)
                End Try
            End Get
        End Property

#End Region
        ''' <summary>
        ''' Runs Functions.Control.CheckCache on every construction. That includes the throwaway
        ''' instances made only to reach ForumList and each row object built while filling it.
        ''' </summary>
        Public Sub New()
            Dim tmp As New Functions.Control
            tmp.CheckCache()
        End Sub

        ''' <summary>
        ''' Cache-aside read. When the key is absent, one query fills the list, which is inserted
        ''' with a sliding expiry of Functions.Control.CacheExpire and no absolute expiry. While the
        ''' entry lives, every call returns that same list object, so changes to its items are seen
        ''' by all callers.
        ''' </summary>
        Public ReadOnly Property ForumList() As List(Of Forum)
            Get
                Dim iError As Integer = 0
                Try
                    ' Nothing here means the list was never loaded or the cache entry has since
                    ' been dropped. Either case triggers a fresh load.
                    Dim tmpCached As Object = Web.HttpContext.Current.Cache("DataTypes.SiteFunctions.Forum")
                    If tmpCached Is Nothing Then
                        iError = 10
                        tData.SetConnection(DataProvider.ConnectionType.Customer)
                        tData.objConn.Open()

                        ' ORDER BY id fixes the list order, so Find with several possible matches
                        ' returns the lowest id.
                        Dim sqlQ As String = "SELECT id, Name, ShowOnPage, ShowOnPageMobile, Categories, RequireLogin, RegisterOnSite, LoginGroup, Avatar, AvatarHeight, AvatarWidth, AllCanAdd, AllCanRead, Subscribe, TopicsSortBy, TopicsPerPage, TopicsLockMonths, TopicsKeepMonths, ReplysSortBy, ReplysPerPage, Share, Active FROM tbl_Forum_Settings ORDER BY id"
                        iError = 20
                        Dim tmpDA As New SqlClient.SqlDataAdapter(sqlQ, tData.objConn)
                        Dim tmpDS As New DataSet
                        ' The adapter reads all rows into the DataSet first. The connection is
                        ' closed straight after, so it is not held while the objects are built;
                        ' the Finally block closes it again.
                        tmpDA.Fill(tmpDS, "tblResult")
                        tmpDA.Dispose()

                        tData.objConn.Close()

                        iError = 30
                        Dim tmpList As New List(Of Forum)
                        ' Each column is converted implicitly to the property type. A DBNull in
                        ' any mapped column fails the conversion and surfaces as the wrapped
                        ' exception with step 30.
                        For Each tmpRow As DataRow In tmpDS.Tables(0).Rows
                            Dim tmp As New Forum
                            tmp.ForumId = tmpRow("id")
                            tmp.Name = tmpRow("Name")
                            tmp.ShowOnPage = tmpRow("ShowOnPage")
                            tmp.ShowOnPageMobile = tmpRow("ShowOnPageMobile")
                            tmp.Categories = tmpRow("Categories")
                            tmp.RequireLogin = tmpRow("RequireLogin")
                            tmp.RegisterOnSite = tmpRow("RegisterOnSite")
                            tmp.LoginGroup = tmpRow("LoginGroup")
                            tmp.Avatar = tmpRow("Avatar")
                            tmp.AvatarHeight = tmpRow("AvatarHeight")
                            tmp.AvatarWidth = tmpRow("AvatarWidth")
                            tmp.AllCanAdd = tmpRow("AllCanAdd")
                            tmp.AllCanRead = tmpRow("AllCanRead")
                            tmp.Subscribe = tmpRow("Subscribe")
                            tmp.TopicsSortBy = tmpRow("TopicsSortBy")
                            tmp.TopicsPerPage = tmpRow("TopicsPerPage")
                            tmp.ReplysSortBy = tmpRow("ReplysSortBy")
                            tmp.ReplysPerPage = tmpRow("ReplysPerPage")
                            tmp.Share = tmpRow("Share")
                            tmp.Active = tmpRow("Active")
                            tmpList.Add(tmp)
                        Next

                        iError = 40
                        ' Stores the list under the key the getter reads. Nothing is passed as the
                        ' cache dependency, so only the sliding expiry or other code using the
                        ' same key ends the entry.
                        Web.HttpContext.Current.Cache.Insert("DataTypes.SiteFunctions.Forum", tmpList, Nothing, Web.Caching.Cache.NoAbsoluteExpiration, Functions.Control.CacheExpire)
                        tmpCached = tmpList
                    End If
                    ' The cached value is typed Object and converts implicitly to List(Of Forum)
                    ' on return.
                    Return tmpCached
                Catch ex As Exception
                    Throw New Exception("Unable to fill list with data from database (DataTypes.SiteFunctions.Forum.ForumList) [" & iError & "] " & ex.Message, ex)
                Finally
                    tData.objConn.Close()
                End Try
            End Get
        End Property

        ''' <summary>
        ''' One forum category in one language. The same forum can have separate categories per
        ''' Language value, and each category's Language decides which page text its links use.
        ''' </summary>
        <Serializable()>
        Public Class Category

            Private tData As New DataProvider

            Private _CategoryId As Integer
            Public Property CategoryId() As Integer
                Get
                    Return _CategoryId
                End Get
                Set(ByVal value As Integer)
                    _CategoryId = value
                End Set
            End Property

            Private _ForumId As Integer
            Public Property ForumId() As Integer
                Get
                    Return _ForumId
                End Get
                Set(ByVal value As Integer)
                    _ForumId = value
                End Set
            End Property

            ''' <summary>
            ''' Language id, copied into the forum copy's LanguageId in Url and AddPostUrl. It also
            ''' sets the language of the standard text used in AddPostUrl.
            ''' </summary>
            Private _Language As Integer
            Public Property Language() As Integer
                Get
                    Return _Language
                End Get
                Set(ByVal value As Integer)
                    _Language = value
                End Set
            End Property

            Private _Name As String
            Public Property Name() As String
                Get
                    Return _Name
                End Get
                Set(ByVal value As String)
                    _Name = value
                End Set
            End Property

            ''' <summary>
            ''' Loaded from AccessLevel and defaulting to 0 for categories built in code.
            ''' </summary>
            Private _AccessLevel As Integer = 0
            Public Property AccessLevel() As Integer
                Get
                    Return _AccessLevel
                End Get
                Set(ByVal value As Integer)
                    _AccessLevel = value
                End Set
            End Property

            ''' <summary>
            ''' Position of the category within its forum and language. CategoryList orders by
            ''' ForumId, Language, Sort, Name and then id.
            ''' </summary>
            Private _Sort As Integer
            Public Property Sort() As Integer
                Get
                    Return _Sort
                End Get
                Set(ByVal value As Integer)
                    _Sort = value
                End Set
            End Property

            Private _Active As Boolean
            Public Property Active() As Boolean
                Get
                    Return _Active
                End Get
                Set(ByVal value As Boolean)
                    _Active = value
                End Set
            End Property

            ''' <summary>
            ''' Same CheckCache call as in the Forum constructor, made for every category, including
            ''' each one CategoryList builds.
            ''' </summary>
            Public Sub New()
                Dim tmp As New Functions.Control
                tmp.CheckCache()
            End Sub

            ''' <summary>
            ''' Builds the category address from the forum page address, a slash, and UrlCharFix of
            ''' the name, "-fcid" and the id. For example, with forum address "forum", name "News"
            ''' and id 7, the result is "forum/" plus UrlCharFix("News-fcid7"). If the forum is
            ''' inactive or missing, or its page address is empty, the result is an empty string.
            ''' </summary>
            Public ReadOnly Property Url(Optional ByVal IsMobile As Boolean = False) As String
                Get
                    Dim strUrl As String = ""
                    Dim tmp As New Forum
                    If tmp.ForumList.Exists(Function(n) n.ForumId = _ForumId And n.Active) = False Then
                        Return ""
                    Else
                        tmp = tmp.ForumList.Find(Function(n) n.ForumId = _ForumId And n.Active)
                        ' The forum found here is the cached instance, shared by all requests, so
                        ' the language is set on a copy of it.
                        tmp = New Forum With {.ShowOnPage = tmp.ShowOnPage, .ShowOnPageMobile = tmp.ShowOnPageMobile, .LanguageId = _Language}
                        strUrl = tmp.Url(IsMobile)
                        If strUrl.Length = 0 Then
                            Return ""
                        Else
                            strUrl &= "/"
                            strUrl &= Functions3DG.Conversion.UrlCharFix(_Name & "-fcid" & _CategoryId)
                            Return strUrl
                        End If
                    End If
                End Get
            End Property
            ''' <summary>
            ''' Default property, so cat(True) gives the mobile address and cat(False) the desktop
            ''' one.
            ''' </summary>
            Default Public ReadOnly Property Item(ByVal IsMobile As Boolean) As String
                Get
                    Return Url(IsMobile)
                End Get
            End Property

            ''' <summary>
            ''' Passes Url through UrlLinkFix with AppInfo.TopLevelExtensions. An empty Url is
            ''' passed on as well.
            ''' </summary>
            Public ReadOnly Property UrlLink(Optional ByVal IsMobile As Boolean = False) As String
                Get
                    Return Functions3DG.Conversion.UrlLinkFix(Url(IsMobile), AppInfo.TopLevelExtensions)
                End Get
            End Property

            ''' <summary>
            ''' Builds the address of the write-a-post page. It is the forum page address, then the
            ''' category name, then the standard "write a post" text in the category's language,
            ''' each cleaned by UrlCharFix and joined with slashes. Unlike Url, no id goes into it.
            ''' An inactive or missing forum or an empty page address gives an empty string.
            ''' </summary>
            Public ReadOnly Property AddPostUrl(Optional ByVal IsMobile As Boolean = False) As String
                Get
                    Dim url As String = ""
                    Dim tmp As New Forum
                    If tmp.ForumList.Exists(Function(n) n.ForumId = _ForumId And n.Active) = False Then
                        Return ""
                    Else
                        tmp = tmp.ForumList.Find(Function(n) n.ForumId = _ForumId And n.Active)
                        ' Same shared-instance rule as in Url: the language is set on a copy.
                        tmp = New Forum With {.ShowOnPage = tmp.ShowOnPage, .ShowOnPageMobile = tmp.ShowOnPageMobile, .LanguageId = _Language}
                        url = tmp.Url(IsMobile)
                        If url.Length = 0 Then
                            Return ""
                        Else
                            url &= "/" & Functions3DG.Conversion.UrlCharFix(_Name)
                            ' The standard text takes the category's language, so the last path
                            ' segment matches the language of the forum page address.
                            Dim tmpS As New TextsStandard
                            tmpS.LanguageId = _Language
                            url &= "/" & Functions3DG.Conversion.UrlCharFix(tmpS.Text(Functions3DG.TextsStandardEnum.Standard.Forum___WriteAPost))
                            Return url
                        End If
                    End If
                End Get
            End Property

            Public ReadOnly Property AddPostUrlLink(Optional ByVal IsMobile As Boolean = False) As String
                Get
                    Return Functions3DG.Conversion.UrlLinkFix(AddPostUrl(IsMobile), AppInfo.TopLevelExtensions)
                End Get
            End Property

            ''' <summary>
            ''' Counts topics only: posts in this category with ParentId 0 that are active and not
            ''' hidden. The Integer count of the cached post list widens to Long.
            ''' </summary>
            Public ReadOnly Property CountTopics() As Long
                Get
                    Dim tmpP As New Post
                    Return tmpP.Posts.FindAll(Function(n) n.Active And Not n.Hidden And n.CategoryId = _CategoryId And n.ParentId = 0).Count
                End Get
            End Property

            ''' <summary>
            ''' Same filter as CountTopics but without ParentId, so topics and replies are counted
            ''' together.
            ''' </summary>
            Public ReadOnly Property CountPosts() As Long
                Get
                    Dim tmpP As New Post
                    Return tmpP.Posts.FindAll(Function(n) n.Active And Not n.Hidden And n.CategoryId = _CategoryId).Count
                End Get
            End Property

            ''' <summary>
            ''' Returns the newest active, visible post in this category, topic or reply. An empty
            ''' category gives a new blank Post rather than Nothing, so callers can read its
            ''' properties without a null check.
            ''' </summary>
            Public ReadOnly Property LastPost() As Post
                Get
                    Dim tmpP As New Post
                    Dim tmpPL As New List(Of Post)
                    tmpPL.AddRange(tmpP.Posts.FindAll(Function(n) n.Active And Not n.Hidden And n.CategoryId = _CategoryId))
                    If tmpPL.Count = 0 Then
                        Return New Post
                    Else
                        ' Comparing b to a sorts newest first, so index 0 holds the latest
                        ' DatePost. The order of posts with equal dates is not fixed by List.Sort.
                        tmpPL.Sort(Function(a, b) b.DatePost.CompareTo(a.DatePost))
                        Return tmpPL(0)
                    End If
                End Get
            End Property

            ''' <summary>
            ''' Same cache-aside pattern as ForumList, under the key
            ''' "DataTypes.SiteFunctions.Forum.Category", and read by Post.Category.
            ''' </summary>
            Public ReadOnly Property CategoryList() As List(Of Category)
                Get
                    Dim iError As Integer = 0
                    Try
                        Dim tmpCached As Object = Web.HttpContext.Current.Cache("DataTypes.SiteFunctions.Forum.Category")
                        If tmpCached Is Nothing Then
                            iError = 10
                            tData.SetConnection(DataProvider.ConnectionType.Customer)
                            tData.objConn.Open()

                            ' The ORDER BY fixes the list order, so a Find that could match
                            ' several categories returns the first in forum, language, Sort, Name
                            ' and id order.
                            Dim sqlQ As String = "SELECT id, ForumId, Language, Name, AccessLevel, Sort, Active FROM tbl_Forum_Category ORDER BY ForumId, Language, Sort, Name, id"
                            iError = 20
                            Dim tmpDA As New SqlClient.SqlDataAdapter(sqlQ, tData.objConn)
                            Dim tmpDS As New DataSet
                            tmpDA.Fill(tmpDS, "tblResult")
                            tmpDA.Dispose()

                            tData.objConn.Close()

                            iError = 30
                            Dim tmpList As New List(Of Category)
                            For Each tmpRow As DataRow In tmpDS.Tables(0).Rows
                                Dim tmp As New Category
                                tmp.CategoryId = tmpRow("id")
                                tmp.ForumId = tmpRow("ForumId")
                                tmp.Language = tmpRow("Language")
                                tmp.Name = tmpRow("Name")
                                tmp.AccessLevel = tmpRow("AccessLevel")
                                tmp.Sort = tmpRow("Sort")
                                tmp.Active = tmpRow("Active")
                                tmpList.Add(tmp)
                            Next

                            iError = 40
                            ' Sliding expiry of Functions.Control.CacheExpire and no absolute
                            ' expiry, as for the forum list.
                            Web.HttpContext.Current.Cache.Insert("DataTypes.SiteFunctions.Forum.Category", tmpList, Nothing, Web.Caching.Cache.NoAbsoluteExpiration, Functions.Control.CacheExpire)
                            tmpCached = tmpList
                        End If
                        Return tmpCached
                    Catch ex As Exception
                        Throw New Exception("Unable to fill list with data from database (DataTypes.SiteFunctions.Forum.Category.CategoryList) [" & iError & "] " & ex.Message, ex)
                    Finally
                        tData.objConn.Close()
                    End Try
                End Get
            End Property

        End Class

        ''' <summary>
        ''' A forum post. A post with ParentId 0 is a topic; any other post is a reply whose
        ''' ParentId is the PostId of its topic. The reply counts, last-post lookups and addresses
        ''' below all rely on this two-level rule.
        ''' </summary>
        <Serializable()>
        Public Class Post

            Private tData As New DataProvider

            Private _PostId As Integer
            Public Property PostId() As Integer
                Get
                    Return _PostId
                End Get
                Set(ByVal value As Integer)
                    _PostId = value
                End Set
            End Property

            Private _CategoryId As Integer
            Public Property CategoryId() As Integer
                Get
                    Return _CategoryId
                End Get
                Set(ByVal value As Integer)
                    _CategoryId = value
                End Set
            End Property
            ''' <summary>
            ''' Returns Nothing when CategoryId is below 1 or when no category in the cached list
            ''' has this id. The lookup runs again on every access.
            ''' </summary>
            Public ReadOnly Property Category() As Category
                Get
                    If _CategoryId < 1 Then Return Nothing
                    Return New Category().CategoryList.Find(Function(n) n.CategoryId = _CategoryId)
                End Get
            End Property

            Private _ForumId As Integer
            Public Property ForumId() As Integer
                Get
                    Return _ForumId
                End Get
                Set(ByVal value As Integer)
                    _ForumId = value
                End Set
            End Property

            Private _DatePost As Date
            Public Property DatePost() As Date
                Get
                    Return _DatePost
                End Get
                Set(ByVal value As Date)
                    _DatePost = value
                End Set
            End Property

            Private _ParentId As Integer = 0
            Public Property ParentId() As Integer
                Get
                    Return _ParentId
                End Get
                Set(ByVal value As Integer)
                    _ParentId = value
                End Set
            End Property

            ''' <summary>
            ''' The database stores 0 for no set position. Posts turns 0 into 1000000, and Save
            ''' turns anything above 100000 back into 0. For example, a stored 0 is read as 1000000
            ''' and written back as 0, while a stored 3 stays 3. In an ascending sort, posts with a
            ''' stored position therefore come before those without.
            ''' </summary>
            Private _LockedPosition As Integer = 0
            Public Property LockedPosition() As Integer
                Get
                    Return _LockedPosition
                End Get
                Set(ByVal value As Integer)
                    _LockedPosition = value
                End Set
            End Property

            ''' <summary>
            ''' Empty for a guest post. Otherwise it links the post to a PasswordProtection user
            ''' and, when saved, to the member cache key.
            ''' </summary>
            Private _LoginGUID As String = ""
            Public Property LoginGUID() As String
                Get
                    Return _LoginGUID
                End Get
                Set(ByVal value As String)
                    _LoginGUID = value
                End Set
            End Property
            ''' <summary>
            ''' Returns the user whose LoginGUID matches. When the GUID is empty or unknown, it
            ''' returns the freshly created PasswordProtection instead, so the result is never
            ''' Nothing.
            ''' </summary>
            Public ReadOnly Property UserData() As PasswordProtection
                Get
                    Dim tmpU As New PasswordProtection
                    If _LoginGUID.Length > 0 AndAlso tmpU.Users.Exists(Function(n) n.LoginGUID = _LoginGUID) Then
                        Return tmpU.Users.Find(Function(n) n.LoginGUID = _LoginGUID)
                    End If
                    Return tmpU
                End Get
            End Property

            Private _IP As String = ""
            Public Property IP() As String
                Get
                    Return _IP
                End Get
                Set(ByVal value As String)
                    _IP = value
                End Set
            End Property

            Private _Name As String = ""
            Public Property Name() As String
                Get
                    Return _Name
                End Get
                Set(ByVal value As String)
                    _Name = value
                End Set
            End Property

            Private _Mail As String = ""
            Public Property Mail() As String
                Get
                    Return _Mail
                End Get
                Set(ByVal value As String)
                    _Mail = value
                End Set
            End Property

            ''' <summary>
            ''' Posts with a login take the user name from UserData, and for an unknown GUID that is
            ''' whatever a new PasswordProtection holds. Guest posts use the Name typed with the
            ''' post.
            ''' </summary>
            Public ReadOnly Property DisplayName() As String
                Get
                    If _LoginGUID.Length > 0 Then
                        Return UserData.UserName
                    Else
                        Return _Name
                    End If
                End Get
            End Property

            Private _Title As String = ""
            Public Property Title() As String
                Get
                    Return _Title
                End Get
                Set(ByVal value As String)
                    _Title = value
                End Set
            End Property

            Private _Post As String = ""
            Public Property Post() As String
                Get
                    Return _Post
                End Get
                Set(ByVal value As String)
                    _Post = value
                End Set
            End Property

            Private _ReplyLock As Boolean = False
            Public Property ReplyLock() As Boolean
                Get
                    Return _ReplyLock
                End Get
                Set(ByVal value As Boolean)
                    _ReplyLock = value
                End Set
            End Property

            Private _ReplyCount As Integer = 0
            ''' <summary>
            ''' Replies always report 0. For a topic, it counts active, visible posts whose ParentId
            ''' equals this PostId and keeps a non-zero result in _ReplyCount for later reads. A
            ''' result of 0 is not kept, so a topic with no replies counts again on each read. On a
            ''' cached instance the kept count lasts until the post list is reloaded.
            ''' </summary>
            Public ReadOnly Property ReplyCount() As Integer
                Get
                    If _ParentId > 0 Then Return 0
                    If _ReplyCount = 0 Then
                        Dim tmpP As New Post
                        _ReplyCount = tmpP.Posts.FindAll(Function(n) n.Active And Not n.Hidden And n.ParentId = _PostId).Count
                    End If
                    Return _ReplyCount
                End Get
            End Property

            Private _Views As Integer = 0
            Public Property Views() As Integer
                Get
                    Return _Views
                End Get
                Set(ByVal value As Integer)
                    _Views = value
                End Set
            End Property

            Private _Hidden As Boolean
            Public Property Hidden() As Boolean
                Get
                    Return _Hidden
                End Get
                Set(ByVal value As Boolean)
                    _Hidden = value
                End Set
            End Property

            Private _Active As Boolean
            Public Property Active() As Boolean
                Get
                    Return _Active
                End Get
                Set(ByVal value As Boolean)
                    _Active = value
                End Set
            End Property

            ''' <summary>
            ''' Read-only outside the class. Only Posts sets it, by writing the field directly from
            ''' the LastReply column.
            ''' </summary>
            Private _LastReply As Date
            Public ReadOnly Property LastReply() As Date
                Get
                    Return _LastReply
                End Get
            End Property

            Private _LastPost As Post = Nothing
            ''' <summary>
            ''' Replies get a blank Post. A topic gets its newest active, visible reply by DatePost,
            ''' or itself when it has none, so a topic always yields a post with a date. The result
            ''' is kept in _LastPost, and on a cached topic it stays until the post list is
            ''' reloaded.
            ''' </summary>
            Public ReadOnly Property LastPost() As Post
                Get
                    If _ParentId > 0 Then Return New Post

                    If _LastPost Is Nothing Then
                        ' Posts here is this instance's own list property, which reads the same
                        ' shared cache entry.
                        If Posts.Exists(Function(n) n.ParentId = _PostId And n.Active And Not n.Hidden) Then
                            Dim tmpP As List(Of Post) = Posts.FindAll(Function(n) n.ParentId = _PostId And n.Active And Not n.Hidden)
                            tmpP.Sort(Function(a, b) b.DatePost.CompareTo(a.DatePost))
                            _LastPost = tmpP(0)
                            tmpP = Nothing
                        Else
                            _LastPost = Me
                        End If
                    End If
                    Return _LastPost
                End Get
            End Property

            ''' <summary>
            ''' Same CheckCache call as the other constructors, made for each post Posts builds as
            ''' well.
            ''' </summary>
            Public Sub New()
                Dim tmp As New Functions.Control
                tmp.CheckCache()
            End Sub

            ''' <summary>
            ''' A reply takes its topic's address, so links to replies lead to the topic page. A
            ''' topic's address is the forum page address, then the category name when the forum has
            ''' Categories on, then UrlCharFix of the title, "-fpid" and the id. For example, title
            ''' "Hello", id 42 and category "News" give the forum address plus "/",
            ''' UrlCharFix("News"), "/" and UrlCharFix("Hello-fpid42").
            ''' </summary>
            Public ReadOnly Property Url(Optional ByVal IsMobile As Boolean = False) As String
                Get
                    If _ParentId > 0 Then
                        Dim tmpP As New Post
                        ' The parent must be in the cached post list. Find returns Nothing
                        ' otherwise, and reading Url on it raises a NullReferenceException.
                        Return tmpP.Posts.Find(Function(n) n.PostId = _ParentId).Url(IsMobile)
                    Else
                        Dim strUrl As String = ""
                        Dim tmp As New Forum
                        If tmp.ForumList.Exists(Function(n) n.ForumId = _ForumId And n.Active) = False Then
                            Return ""
                        Else
                            tmp = tmp.ForumList.Find(Function(n) n.ForumId = _ForumId And n.Active)
                            ' Same shared-instance rule as in Category.Url: the language is set
                            ' on a copy. A post without a category has no language, so no address.
                            If Me.Category Is Nothing Then Return ""
                            ' Categories is copied here as well because the next steps read
                            ' tmp.Categories to decide on the category segment.
                            tmp = New Forum With {.ShowOnPage = tmp.ShowOnPage, .ShowOnPageMobile = tmp.ShowOnPageMobile, .Categories = tmp.Categories, .LanguageId = Me.Category.Language}
                            strUrl = tmp.Url(IsMobile)
                            If strUrl.Length = 0 Then
                                Return ""
                            Else
                                strUrl &= "/"
                                ' Category is looked up again on this line, so the name comes from
                                ' the cached category list as it is now.
                                If tmp.Categories Then strUrl &= Functions3DG.Conversion.UrlCharFix(Me.Category.Name) & "/"
                                strUrl &= Functions3DG.Conversion.UrlCharFix(_Title & "-fpid" & _PostId)
                                Return strUrl
                            End If
                        End If
                    End If
                End Get
            End Property
            ''' <summary>
            ''' Default property, so post(True) gives the mobile address.
            ''' </summary>
            Default Public ReadOnly Property Item(ByVal IsMobile As Boolean) As String
                Get
                    Return Url(IsMobile)
                End Get
            End Property
            ''' <summary>
            ''' Same UrlLinkFix wrapping as Category.UrlLink.
            ''' </summary>
            Public ReadOnly Property UrlLink(Optional ByVal IsMobile As Boolean = False) As String
                Get
                    Return Functions3DG.Conversion.UrlLinkFix(Url(IsMobile), AppInfo.TopLevelExtensions)
                End Get
            End Property

            ''' <summary>
            ''' Same cache-aside pattern as ForumList, under the key that Save and AddViews pass to
            ''' Functions.Cache. The rows come from the stored procedure spForum_Posts_Get called
            ''' with the argument 1. The call is sent as plain command text, which SQL Server
            ''' accepts when a procedure name starts the batch.
            ''' </summary>
            Public ReadOnly Property Posts() As List(Of Post)
                Get
                    Dim iError As Integer = 0
                    Try
                        Dim tmpCached As Object = Web.HttpContext.Current.Cache("DataTypes.SiteFunctions.Forum.Post")
                        If tmpCached Is Nothing Then
                            iError = 10
                            tData.SetConnection(DataProvider.ConnectionType.Customer)
                            tData.objConn.Open()

                            Dim sqlQ As String = "spForum_Posts_Get 1"
                            iError = 20
                            Dim tmpDA As New SqlClient.SqlDataAdapter(sqlQ, tData.objConn)
                            Dim tmpDS As New DataSet
                            tmpDA.Fill(tmpDS, "tblResult")
                            tmpDA.Dispose()

                            tData.objConn.Close()

                            iError = 30
                            Dim tmpList As New List(Of Post)
                            For Each tmpRow As DataRow In tmpDS.Tables(0).Rows
                                Dim tmp As New Post
                                tmp.PostId = tmpRow("id")
                                tmp.ForumId = tmpRow("ForumId")
                                tmp.CategoryId = tmpRow("CategoryId")
                                tmp.DatePost = tmpRow("DatePost")
                                tmp.ParentId = tmpRow("ParentId")
                                tmp.Title = tmpRow("Title")
                                tmp.Post = tmpRow("Post")
                                tmp.LockedPosition = tmpRow("LockedPosition")
                                tmp.LoginGUID = tmpRow("LoginGUID")
                                tmp.IP = tmpRow("IP")
                                tmp.Name = tmpRow("Name")
                                tmp.Mail = tmpRow("Mail")
                                tmp.Title = tmpRow("Title")
                                tmp.Post = tmpRow("Post")
                                tmp.ReplyLock = tmpRow("ReplyLock")
                                tmp.Views = tmpRow("Views")
                                tmp.Hidden = tmpRow("Hidden")
                                tmp.Active = tmpRow("Active")
                                ' LastReply has no setter, so the private field is written
                                ' directly, which is allowed because this code runs inside Post.
                                tmp._LastReply = tmpRow("LastReply")
                                ' Maps the stored "no position" value 0 to 1000000, as described
                                ' at the LockedPosition field.
                                If tmp.LockedPosition = 0 Then tmp.LockedPosition = 1000000
                                tmpList.Add(tmp)
                            Next

                            iError = 40
                            Web.HttpContext.Current.Cache.Insert("DataTypes.SiteFunctions.Forum.Post", tmpList, Nothing, Web.Caching.Cache.NoAbsoluteExpiration, Functions.Control.CacheExpire)
                            tmpCached = tmpList
                        End If
                        Return tmpCached
                    Catch ex As Exception
                        Throw New Exception("Unable to fill list with data from database (DataTypes.SiteFunctions.Forum.Post.Posts) [" & iError & "] " & ex.Message, ex)
                    Finally
                        tData.objConn.Close()
                    End Try
                End Get
            End Property

            Protected Friend Sub Save()
                Dim iError As Integer = 0
                Try
                    iError = 10
                    Dim sqlC As New SqlClient.SqlCommand
                    tData.SetConnection(DataProvider.ConnectionType.Customer)
                    tData.objConn.Open()

                    iError = 20
                    With sqlC
                        .Connection = tData.objConn
                        .CommandType = CommandType.StoredProcedure
                        .CommandText = "spForum_Posts_Save"

                        iError = 30
                        Dim objParam As SqlClient.SqlParameter = .Parameters.Add("@iId", SqlDbType.Int)
                        objParam.Direction = ParameterDirection.InputOutput
                        objParam.Value = _PostId
                        .Parameters.Add("@ForumId", SqlDbType.Int).Value = _ForumId
                        .Parameters.Add("@CategoryId", SqlDbType.Int).Value = _CategoryId
                        .Parameters.Add("@ParentId", SqlDbType.Int).Value = _ParentId
                        ' Reverses the 1000000 mapping from Posts. It changes the field itself, so
                        ' after Save the object holds 0 instead of 1000000.
                        If _LockedPosition > 100000 Then _LockedPosition = 0
                        .Parameters.Add("@LockedPosition", SqlDbType.Int).Value = _LockedPosition
                        ' The GUID and IP pass through DataSafePage, and the name, mail, title and
                        ' body pass through SafeHTML. Only the body passes True as SafeHTML's
                        ' second argument.
                        .Parameters.Add("@LoginGUID", SqlDbType.NVarChar).Value = Functions3DG.Security.DataSafePage(_LoginGUID)
                        ' An empty IP is filled from the current request's UserHostAddress and
                        ' stored on the object, so Save needs an active HttpContext for a post
                        ' without an IP.
                        If _IP.Length < 1 Then _IP = Web.HttpContext.Current.Request.UserHostAddress
                        .Parameters.Add("@IP", SqlDbType.NVarChar).Value = Functions3DG.Security.DataSafePage(_IP)
                        .Parameters.Add("@Name", SqlDbType.NVarChar).Value = Functions3DG.Security.SafeHTML(_Name, False, False)
                        .Parameters.Add("@Mail", SqlDbType.NVarChar).Value = Functions3DG.Security.SafeHTML(_Mail, False, False)
                        .Parameters.Add("@Title", SqlDbType.NVarChar).Value = Functions3DG.Security.SafeHTML(_Title, False, False)
                        .Parameters.Add("@Post", SqlDbType.NText).Value = Functions3DG.Security.SafeHTML(_Post, True, False)
                        .Parameters.Add("@ReplyLock", SqlDbType.Bit).Value = _ReplyLock
                        .Parameters.Add("@Hidden", SqlDbType.Bit).Value = _Hidden
                        .Parameters.Add("@Active", SqlDbType.Bit).Value = _Active
                        iError = 40
                        .Parameters.Add("return_value", SqlDbType.Int).Direction = Data.ParameterDirection.ReturnValue
                        iError = 50
                        .ExecuteNonQuery()
                        tData.objConn.Close()

                        iError = 60
                        ' Output parameter values can be read after ExecuteNonQuery, even though
                        ' the connection has already been closed.
                        _PostId = objParam.Value
                    End With

                    iError = 70
                    ' Passes the post list's cache key to Functions.Cache.Save after the write.
                    ' The member key is passed too when the post has a LoginGUID, since member
                    ' rows carry a Posts column.
                    Dim tmpCaching As New Functions.Cache
                    tmpCaching.CacheKey = "DataTypes.SiteFunctions.Forum.Post"
                    tmpCaching.Save()
                    If _LoginGUID.Length > 0 Then
                        tmpCaching = New Functions.Cache
                        tmpCaching.CacheKey = "DataTypes.SiteFunctions.Forum.Member"
                        tmpCaching.Save()
                    End If
                Catch ex As Exception
                    Throw New Exception("Unable to save data to database (DataTypes.SiteFunctions.Forum.Post.Save) [" & iError & "] " & ex.Message, ex)
                Finally
                    tData.objConn.Close()
                End Try
            End Sub

            ''' <summary>
            ''' Counts one view for a saved topic. It does nothing when PostId is 0 or the post is a
            ''' reply. The in-memory Views rises by one before the database call, so on a cached
            ''' topic the new count shows at once.
            ''' </summary>
            Public Sub AddViews()
                Dim iError As Integer = 0
                Try
                    If _PostId = 0 Then Exit Sub
                    If _ParentId > 0 Then
                        Exit Sub
                    Else
                        _Views += 1
                    End If

                    iError = 10
                    Dim sqlC As New SqlClient.SqlCommand
                    tData.SetConnection(DataProvider.ConnectionType.Customer)
                    tData.objConn.Open()

                    iError = 20
                    With sqlC
                        .Connection = tData.objConn
                        .CommandType = CommandType.StoredProcedure
                        .CommandText = "spForum_Posts_AddView"

                        iError = 30
                        .Parameters.Add("@PostId", SqlDbType.Int).Value = _PostId
                        iError = 40
                        .Parameters.Add("return_value", SqlDbType.Int).Direction = Data.ParameterDirection.ReturnValue
                        iError = 50
                        .ExecuteNonQuery()
                        tData.objConn.Close()
                    End With

                    iError = 60
                    ' Passes the post list key to Functions.Cache.Save after the database call.
                    Dim tmpCaching As New Functions.Cache
                    tmpCaching.CacheKey = "DataTypes.SiteFunctions.Forum.Post"
                    tmpCaching.Save()
                Catch ex As Exception
                    Throw New Exception("Unable to save data to database (DataTypes.SiteFunctions.Forum.Post.AddViews) [" & iError & "] " & ex.Message, ex)
                Finally
                    tData.objConn.Close()
                End Try
            End Sub

        End Class

        ''' <summary>
        ''' Forum profile data for one login: post count, avatar file name and moderator flag, keyed
        ''' by LoginGUID.
        ''' </summary>
        <Serializable()>
        Public Class Member

            Private tData As New DataProvider

            Private _LoginGUID As String = ""
            Public Property LoginGUID() As String
                Get
                    Return _LoginGUID
                End Get
                Set(ByVal value As String)
                    _LoginGUID = value
                End Set
            End Property

            Private _Posts As Integer = 0
            Public Property Posts() As Integer
                Get
                    Return _Posts
                End Get
                Set(ByVal value As Integer)
                    _Posts = value
                End Set
            End Property

            ''' <summary>
            ''' Holds only a file name inside Functions.Files.Folder_ForumAvatar. AddAvatar replaces
            ''' it with a new name built from a new GUID.
            ''' </summary>
            Private _Avatar As String = ""
            Public Property Avatar() As String
                Get
                    Return _Avatar
                End Get
                Set(ByVal value As String)
                    _Avatar = value
                End Set
            End Property

            Private _Moderator As Boolean = False
            Public Property Moderator() As Boolean
                Get
                    Return _Moderator
                End Get
                Set(ByVal value As Boolean)
                    _Moderator = value
                End Set
            End Property

            Public Sub New()
                Dim tmp As New Functions.Control
                tmp.CheckCache()
            End Sub

            ''' <summary>
            ''' Same cache-aside pattern as ForumList, under the member key that Post.Save and
            ''' Member.Save pass to Functions.Cache. The step numbers here run 1 to 4.
            ''' </summary>
            Public ReadOnly Property Members() As List(Of Member)
                Get
                    Dim iError As Integer = 0
                    Try
                        Dim tmpCached As Object = Web.HttpContext.Current.Cache("DataTypes.SiteFunctions.Forum.Member")
                        If tmpCached Is Nothing Then
                            iError = 1
                            tData.SetConnection(DataProvider.ConnectionType.Customer)
                            tData.objConn.Open()

                            Dim sqlQ As String = "SELECT LoginGUID, Posts, Avatar, Moderator FROM tbl_Forum_Member"
                            iError = 2
                            Dim tmpDA As New SqlClient.SqlDataAdapter(sqlQ, tData.objConn)
                            Dim tmpDS As New DataSet
                            tmpDA.Fill(tmpDS, "tblResult")
                            tmpDA.Dispose()

                            tData.objConn.Close()

                            iError = 3
                            Dim tmpList As New List(Of Member)
                            For Each tmpRow As DataRow In tmpDS.Tables(0).Rows
                                Dim tmp As New Member
                                tmp.LoginGUID = tmpRow("LoginGUID")
                                tmp.Posts = tmpRow("Posts")
                                tmp.Avatar = tmpRow("Avatar")
                                tmp.Moderator = tmpRow("Moderator")
                                tmpList.Add(tmp)
                            Next

                            iError = 4
                            Web.HttpContext.Current.Cache.Insert("DataTypes.SiteFunctions.Forum.Member", tmpList, Nothing, Web.Caching.Cache.NoAbsoluteExpiration, Functions.Control.CacheExpire)
                            tmpCached = tmpList
                        End If
                        Return tmpCached
                    Catch ex As Exception
                        Throw New Exception("Unable to fill list with data from database (DataTypes.SiteFunctions.Forum.Member.Members) [" & iError & "] " & ex.Message, ex)
                    Finally
                        tData.objConn.Close()
                    End Try
                End Get
            End Property

            ''' <summary>
            ''' Does nothing without a LoginGUID. It sends the GUID, the avatar name and the
            ''' moderator flag to spForum_Member_Save; Posts is not sent. Afterwards it passes the
            ''' member key to Functions.Cache.Save.
            ''' </summary>
            Public Sub Save()
                Try
                    If _LoginGUID.Length = 0 Then Exit Sub

                    Dim sqlC As New SqlClient.SqlCommand
                    tData.SetConnection(DataProvider.ConnectionType.Customer)
                    tData.objConn.Open()

                    With sqlC
                        .Connection = tData.objConn
                        .CommandType = CommandType.StoredProcedure
                        .CommandText = "spForum_Member_Save"

                        .Parameters.Add("@LoginGUID", SqlDbType.NVarChar).Value = _LoginGUID
                        .Parameters.Add("@Avatar", SqlDbType.NVarChar).Value = Functions3DG.Security.DataSafePage(_Avatar)
                        .Parameters.Add("@Moderator", SqlDbType.Bit).Value = _Moderator

                        .Parameters.Add("return_value", SqlDbType.Int).Direction = Data.ParameterDirection.ReturnValue
                        .ExecuteNonQuery()
                        tData.objConn.Close()
                    End With

                    Dim tmpCaching As New Functions.Cache
                    tmpCaching.CacheKey = "DataTypes.SiteFunctions.Forum.Member"
                    tmpCaching.Save()
                Catch ex As Exception
                    Throw New Exception("Unable to save data to database (DataTypes.SiteFunctions.Forum.Member.Save) " & ex.Message, ex)
                Finally
                    tData.objConn.Close()
                End Try
            End Sub

            ''' <summary>
            ''' Turns an uploaded image into this member's avatar. It uses the size limits of the
            ''' first forum returned by GetUserForum that has avatars on, and scales the image down
            ''' proportionally to fit. It then draws the image on white, saves it as a JPEG under a
            ''' new GUID name, records that name with Save and deletes the previous file. If no such
            ''' forum exists, it returns without changes.
            ''' </summary>
            Public Sub AddAvatar(originalimg As Drawing.Image)
                Dim iError As Integer = 0
                Try
                    iError = 10
                    ' Starts as a new Forum with ForumId 0. If no forum qualifies it stays that
                    ' way, and the check on ForumId below 1 ends the method.
                    Dim objForum As New Forum

                    Dim pForumAcc As Integer() = New QuasaDex.Handlers.SiteFunctions.Controls.Forum().GetUserForum(_LoginGUID)

                    ' Forums are tried in the order GetUserForum returns them. The first one with
                    ' Avatar on wins, and the loop stops there.
                    For Each lForumId As Integer In pForumAcc
                        If objForum.ForumList.Exists(Function(n) n.ForumId = lForumId And n.Avatar) Then
                            objForum = objForum.ForumList.Find(Function(n) n.ForumId = lForumId And n.Avatar)
                            Exit For
                        End If
                    Next
                    If objForum.ForumId < 1 Then Exit Sub

                    iError = 50
                    Dim tmpFolder As String = (New Functions.Files).Folder_ForumAvatar
                    Dim tmpPath As String = Web.HttpContext.Current.Server.MapPath(tmpFolder)
                    Dim oldFile As String = _Avatar

                    iError = 60
                    Dim percent As Double = 100
                    Dim tmpW As Integer = 0
                    Dim tmpH As Integer = 0

                    iError = 70
                    ' Scales only when a side exceeds the box, using the smaller of the two ratios
                    ' so both sides fit. For example, 600x300 in a 150x150 box gives 0.25 against
                    ' 0.5, so percent is 0.25 and the result is 150x75. An image of 120x200 gives
                    ' 0.75, which makes 90x150. An image of 100x80 is kept at 100x80.
                    If originalimg.Width > objForum.AvatarWidth Or originalimg.Height > objForum.AvatarHeight Then
                        ' The "/" operator on two Integers gives a Double in Visual Basic, so the
                        ' ratios are not truncated.
                        If objForum.AvatarWidth / originalimg.Width < objForum.AvatarHeight / originalimg.Height Then
                            percent = objForum.AvatarWidth / originalimg.Width
                        Else
                            percent = objForum.AvatarHeight / originalimg.Height
                        End If
                        ' Math.Round with no mode rounds halves to the nearest even number. The
                        ' Double result converts implicitly to Integer.
                        tmpW = Math.Round(percent * originalimg.Width, 0)
                        tmpH = Math.Round(percent * originalimg.Height, 0)
                    Else
                        tmpW = originalimg.Width
                        tmpH = originalimg.Height
                    End If

                    iError = 100
                    Dim croppedimg As New Drawing.Bitmap(tmpW, tmpH)
                    Dim gr As Drawing.Graphics = Drawing.Graphics.FromImage(croppedimg)
                    ' White is painted first, so any transparent parts of the source come out
                    ' white in the JPEG.
                    gr.FillRectangle(New Drawing.SolidBrush(Drawing.Color.White), 0, 0, croppedimg.Width, croppedimg.Height)

                    gr.DrawImage(originalimg, 0, 0, croppedimg.Width, croppedimg.Height)

                    iError = 130
                    ' A new GUID name for each upload means the new file never overwrites the old
                    ' one while the database still points to it.
                    Dim fileName As String = Guid.NewGuid.ToString & ".jpg"

                    croppedimg.Save(tmpPath & fileName, System.Drawing.Imaging.ImageFormat.Jpeg)

                    iError = 140
                    _Avatar = fileName
                    ' Save stores the new file name before the old file is deleted below.
                    Save()


                    iError = 150
                    gr.Flush()
                    ' Disposes the caller's image, so the caller must not use it after this call.
                    ' Setting the parameter to Nothing only clears the local copy of the
                    ' reference.
                    If originalimg IsNot Nothing Then
                        originalimg.Dispose()
                        originalimg = Nothing
                    End If
                    If croppedimg IsNot Nothing Then
                        croppedimg.Dispose()
                        croppedimg = Nothing
                    End If

                    iError = 160
                    ' The old file is deleted only if there was one, it differs from the new name
                    ' and it still exists in the avatar folder.
                    If oldFile.Length > 0 AndAlso oldFile <> _Avatar Then
                        If IO.File.Exists(tmpPath & oldFile) Then
                            IO.File.Delete(tmpPath & oldFile)
                        End If
                    End If
                Catch ex As Exception
                    Throw New Exception("Unable to save image (DataTypes.SiteFunctions.Forum.Member.AddAvatar) [" & iError & "] " & ex.Message, ex)
                End Try
            End Sub

        End Class

        ''' <summary>
        ''' A login's subscription to a category or a post, stored as CategoryId, PostId and
        ''' LoginGUID with its own id and creation date.
        ''' </summary>
        <Serializable()>
        Public Class Subscription

            Private tData As New DataProvider

            Private _SubscribeId As Integer = 0
            Public Property SubscribeId() As Integer
                Get
                    Return _SubscribeId
                End Get
                Set(ByVal value As Integer)
                    _SubscribeId = value
                End Set
            End Property

            Private _Created As Date
            Public Property Created() As Date
                Get
                    Return _Created
                End Get
                Set(ByVal value As Date)
                    _Created = value
                End Set
            End Property

            Private _CategoryId As Integer = 0
            Public Property CategoryId() As Integer
                Get
                    Return _CategoryId
                End Get
                Set(ByVal value As Integer)
                    _CategoryId = value
                End Set
            End Property

            Private _PostId As Integer = 0
            Public Property PostId() As Integer
                Get
                    Return _PostId
                End Get
                Set(ByVal value As Integer)
                    _PostId = value
                End Set
            End Property

            Private _LoginGUID As String = ""
            Public Property LoginGUID() As String
                Get
                    Return _LoginGUID
                End Get
                Set(ByVal value As String)
                    _LoginGUID = value
                End Set
            End Property

            ''' <summary>
            ''' Same CheckCache call as the other constructors.
            ''' </summary>
            Public Sub New()
                Dim tmp As New Functions.Control
                tmp.CheckCache()
            End Sub

            ''' <summary>
            ''' Same cache-aside pattern as ForumList, under the key that Add and Delete pass to
            ''' Functions.Cache.
            ''' </summary>
            Public ReadOnly Property Subscriptions() As List(Of Subscription)
                Get
                    Dim iError As Integer = 0
                    Try
                        Dim tmpCached As Object = Web.HttpContext.Current.Cache("DataTypes.SiteFunctions.Forum.Subscription")
                        If tmpCached Is Nothing Then
                            iError = 1
                            tData.SetConnection(DataProvider.ConnectionType.Customer)
                            tData.objConn.Open()

                            Dim sqlQ As String = "SELECT id, Created, CategoryId, PostId, LoginGUID FROM tbl_Forum_Subscribe"
                            iError = 2
                            Dim tmpDA As New SqlClient.SqlDataAdapter(sqlQ, tData.objConn)
                            Dim tmpDS As New DataSet
                            tmpDA.Fill(tmpDS, "tblResult")
                            tmpDA.Dispose()

                            tData.objConn.Close()

                            iError = 3
                            Dim tmpList As New List(Of Subscription)
                            For Each tmpRow As DataRow In tmpDS.Tables(0).Rows
                                Dim tmp As New Subscription
                                tmp.SubscribeId = tmpRow("id")
                                tmp.Created = tmpRow("Created")
                                tmp.CategoryId = tmpRow("CategoryId")
                                tmp.PostId = tmpRow("PostId")
                                tmp.LoginGUID = tmpRow("LoginGUID")
                                tmpList.Add(tmp)
                            Next

                            iError = 4
                            Web.HttpContext.Current.Cache.Insert("DataTypes.SiteFunctions.Forum.Subscription", tmpList, Nothing, Web.Caching.Cache.NoAbsoluteExpiration, Functions.Control.CacheExpire)
                            tmpCached = tmpList
                        End If
                        Return tmpCached
                    Catch ex As Exception
                        Throw New Exception("Unable to fill list with data from database (DataTypes.SiteFunctions.Forum.Subscription.Subscriptions) [" & iError & "] " & ex.Message, ex)
                    Finally
                        tData.objConn.Close()
                    End Try
                End Get
            End Property

            ''' <summary>
            ''' Does nothing without a LoginGUID. It sends the category, the post and the cleaned
            ''' GUID to spForum_Subscribe_Add; SubscribeId and Created are not sent. It then passes
            ''' the subscription key to Functions.Cache.Save.
            ''' </summary>
            Public Sub Add()
                Try
                    If _LoginGUID.Length = 0 Then Exit Sub

                    Dim sqlC As New SqlClient.SqlCommand
                    tData.SetConnection(DataProvider.ConnectionType.Customer)
                    tData.objConn.Open()

                    With sqlC
                        .Connection = tData.objConn
                        .CommandType = CommandType.StoredProcedure
                        .CommandText = "spForum_Subscribe_Add"

                        .Parameters.Add("@CategoryId", SqlDbType.Int).Value = _CategoryId
                        .Parameters.Add("@PostId", SqlDbType.Int).Value = _PostId
                        .Parameters.Add("@LoginGUID", SqlDbType.NVarChar).Value = Functions3DG.Security.DataSafePage(_LoginGUID)

                        .Parameters.Add("return_value", SqlDbType.Int).Direction = Data.ParameterDirection.ReturnValue
                        .ExecuteNonQuery()
                        tData.objConn.Close()
                    End With

                    Dim tmpCaching As New Functions.Cache
                    tmpCaching.CacheKey = "DataTypes.SiteFunctions.Forum.Subscription"
                    tmpCaching.Save()
                Catch ex As Exception
                    Throw New Exception("Unable to save data to database (DataTypes.SiteFunctions.Forum.Subscription.Add) " & ex.Message, ex)
                Finally
                    tData.objConn.Close()
                End Try
            End Sub

            ''' <summary>
            ''' Sends the same three values as Add to spForum_Subscribe_Delete, so a subscription is
            ''' chosen by category, post and login rather than by SubscribeId. It does nothing
            ''' without a LoginGUID.
            ''' </summary>
            Public Sub Delete()
                Try
                    If _LoginGUID.Length = 0 Then Exit Sub

                    Dim sqlC As New SqlClient.SqlCommand
                    tData.SetConnection(DataProvider.ConnectionType.Customer)
                    tData.objConn.Open()

                    With sqlC
                        .Connection = tData.objConn
                        .CommandType = CommandType.StoredProcedure
                        .CommandText = "spForum_Subscribe_Delete"

                        .Parameters.Add("@CategoryId", SqlDbType.Int).Value = _CategoryId
                        .Parameters.Add("@PostId", SqlDbType.Int).Value = _PostId
                        .Parameters.Add("@LoginGUID", SqlDbType.NVarChar).Value = Functions3DG.Security.DataSafePage(_LoginGUID)

                        .Parameters.Add("return_value", SqlDbType.Int).Direction = Data.ParameterDirection.ReturnValue
                        .ExecuteNonQuery()
                        tData.objConn.Close()
                    End With

                    Dim tmpCaching As New Functions.Cache
                    tmpCaching.CacheKey = "DataTypes.SiteFunctions.Forum.Subscription"
                    tmpCaching.Save()
                Catch ex As Exception
                    Throw New Exception("Unable to save data to database (DataTypes.SiteFunctions.Forum.Subscription.Delete) " & ex.Message, ex)
                Finally
                    tData.objConn.Close()
                End Try
            End Sub

        End Class

    End Class

End Namespace
