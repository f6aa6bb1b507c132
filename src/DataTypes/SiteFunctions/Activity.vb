' Loads activity settings, activity categories, posts and comments from four database tables and
' keeps each as a list in the ASP.NET application cache, reading the database only when that
' list's cache entry is missing. Each list property follows the same path: check its cache key,
' open a customer connection, fill a DataSet, map every row to a new object, insert the list with
' the sliding expiry from Functions.Control.CacheExpire, then return the cached entry. Post.Url
' joins these lists: it finds the active activity, takes the language of the post's category,
' resolves the activity's page through Page and its PageTexts, and appends a segment built from
' the title and id. Comment.Save writes one comment through a stored procedure and then drops the
' comment cache, so the next read of Comments reloads from the database.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports Functions3DG.Security
Imports Functions3DG.Conversion

Namespace DataTypes.SiteFunctions
    ''' <summary>
    ''' Each Activity instance serves both as one settings record and as the way to reach the shared
    ''' cached ActivityList.
    ''' </summary>
    <Serializable()> _
    Public Class Activity
        ''' <summary>
        ''' Each instance has its own DataProvider, and ActivityList calls SetConnection before
        ''' opening objConn, so the connection type is chosen again on every load.
        ''' </summary>
        Private tData As New Provider.DataProvider
        Private _ActivityId As Integer
        Private _Name As String
        Private _ShowOnPage As Integer
        ''' <summary>
        ''' The default of 0 means no separate mobile page, and PageFind then falls back to
        ''' ShowOnPage.
        ''' </summary>
        Private _ShowOnPageMobile As Integer = 0
        Private _Comments As Boolean
        Private _Categories As Boolean
        Private _Share As Boolean
        ''' <summary>
        ''' The value is held as an Integer while DateDisplay exposes it as tDisplayType, so the
        ''' stored number is the enum's underlying value and converts implicitly in both directions.
        ''' </summary>
        Private _DateDisplay As Integer
        Private _SettingsForListOnPost As String = ""
        Private _Active As Boolean
        Private _LanguageId As Integer


        ''' <summary>
        ''' CheckCache runs on every construction, including once for each row object that
        ''' ActivityList builds.
        ''' </summary>
        Public Sub New()
            Dim objCtrl As New Functions.Control
            objCtrl.CheckCache()
        End Sub

        Public Property ActivityId() As Integer
            Get
                ActivityId = _ActivityId
            End Get
            Set(ByVal value As Integer)
                _ActivityId = value
            End Set
        End Property
        Public Property Name() As String
            Get
                Name = _Name
            End Get
            Set(ByVal value As String)
                _Name = value
            End Set
        End Property
        Public Property ShowOnPage() As Integer
            Get
                ShowOnPage = _ShowOnPage
            End Get
            Set(ByVal value As Integer)
                _ShowOnPage = value
            End Set
        End Property
        Public Property ShowOnPageMobile() As Integer
            Get
                ShowOnPageMobile = _ShowOnPageMobile
            End Get
            Set(ByVal value As Integer)
                _ShowOnPageMobile = value
            End Set
        End Property

        ''' <summary>
        ''' Default indexer that picks the page id for the requested view. With ShowOnPage 5 and
        ''' ShowOnPageMobile 0, a mobile request gives 5, because the mobile id is not above 0. With
        ''' ShowOnPageMobile 8, a mobile request gives 8 and a non-mobile request gives 5.
        ''' </summary>
        Protected Friend Default ReadOnly Property PageFind(IsMobile As Boolean) As Integer
            Get
                If IsMobile And _ShowOnPageMobile > 0 Then Return _ShowOnPageMobile Else Return _ShowOnPage
            End Get
        End Property

        Public Property Comments() As Boolean
            Get
                Comments = _Comments
            End Get
            Set(ByVal value As Boolean)
                _Comments = value
            End Set
        End Property
        Public Property Categories() As Boolean
            Get
                Return _Categories
            End Get
            Set(value As Boolean)
                _Categories = value
            End Set
        End Property
        Public Property Share() As Boolean
            Get
                Share = _Share
            End Get
            Set(ByVal value As Boolean)
                _Share = value
            End Set
        End Property
        Public Property DateDisplay() As Functions3DG.Dates.tDisplayType
            Get
                DateDisplay = _DateDisplay
            End Get
            Set(ByVal value As Functions3DG.Dates.tDisplayType)
                _DateDisplay = value
            End Set
        End Property
        Public Property SettingsForListOnPost() As String
            Get
                Return _SettingsForListOnPost
            End Get
            Set(value As String)
                _SettingsForListOnPost = value
            End Set
        End Property
        Public Property Active() As Boolean
            Get
                Active = _Active
            End Get
            Set(ByVal value As Boolean)
                _Active = value
            End Set
        End Property

        Public Property LanguageId As Integer
            Get
                Return _LanguageId
            End Get
            Set(value As Integer)
                _LanguageId = value
            End Set
        End Property

        ''' <summary>
        ''' Returns "" when no page is set (0), the page id is not in Pages or the page has no text
        ''' in _LanguageId.
        ''' </summary>
        Protected Friend ReadOnly Property Url(Optional IsMobile As Boolean = False) As String
            Get
                Dim returnPageId As Integer = PageFind(IsMobile)
                If returnPageId = 0 Then Return ""
                Dim p As New Page
                ' Checking Exists first means the Find on the next step always has a match.
                If Not p.Pages.Exists(Function(n) n.PageId = returnPageId) Then Return ""

                ' The empty Page is only used to reach Pages; p is then reused to hold the
                ' matching page from that list.
                p = p.Pages.Find(Function(n) n.PageId = returnPageId)
                If Not p.PageTexts.Exists(Function(n) n.Language = _LanguageId) Then Return ""
                ' If several texts share the language, Find returns the first one in list order.
                Dim returnUrl As String = p.PageTexts.Find(Function(n) n.Language = _LanguageId).URL
                Return returnUrl
            End Get
        End Property

        Public ReadOnly Property ActivityList() As List(Of Activity)
            Get
                ' i records the last stage reached (10 connect, 20 query, 30 map rows, 40 cache)
                ' and is put into the exception message, so a failure shows which stage broke.
                Dim i As Integer = 0
                Try
                    ' The database is read only when the key is absent. Otherwise the cached list
                    ' is returned as it is, so table changes show only after the entry expires or
                    ' is removed.
                    If HttpContext.Current.Cache("DataTypes.SiteFunctions.Activity") Is Nothing Then
                        i = 10
                        tData.SetConnection(Provider.DataProvider.ConnectionType.Customer)
                        tData.objConn.Open()

                        i = 20
                        ' ORDER BY id sets the order of the returned list.
                        Dim strSQL As String = "SELECT id, Name, ShowOnPage, ShowOnPageMobile, Comments, Categories, Share, DateDisplay, Active, SettingsForListOnPost FROM tbl_Activity_Settings ORDER BY id"
                        Dim adp As New SqlDataAdapter(strSQL, tData.objConn)
                        Dim ds As New DataSet()
                        adp.Fill(ds, "tblResult")
                        adp.Dispose()
                        ' The connection is closed right after the fill. The Finally block closes
                        ' it again, and SqlConnection.Close on an already closed connection does
                        ' nothing.
                        tData.objConn.Close()

                        i = 30
                        Dim list As New List(Of Activity)
                        For Each row As DataRow In ds.Tables(0).Rows
                            Dim f As New Activity
                            ' Column values are assigned with implicit conversion, so a NULL in
                            ' any mapped column fails to convert and surfaces as the wrapped
                            ' exception with step 30.
                            f.ActivityId = row.Item("id")
                            f.Name = row.Item("Name")
                            f.ShowOnPage = row.Item("ShowOnPage")
                            f.ShowOnPageMobile = row.Item("ShowOnPageMobile")
                            f.Comments = row.Item("Comments")
                            f.Categories = row.Item("Categories")
                            f.Share = row.Item("Share")
                            f.DateDisplay = CType(row.Item("DateDisplay"), Functions3DG.Dates.tDisplayType)
                            f.Active = row.Item("Active")
                            f.SettingsForListOnPost = row.Item("SettingsForListOnPost")
                            ' Each item takes the LanguageId of the instance that filled the
                            ' cache, and the cached items keep that value for as long as the entry
                            ' lives.
                            f.LanguageId = _LanguageId
                            list.Add(f)
                        Next

                        i = 40
                        ' NoAbsoluteExpiration combined with the sliding CacheExpire keeps the
                        ' entry alive as long as it is read within that span. No dependency is
                        ' attached.
                        HttpContext.Current.Cache.Insert("DataTypes.SiteFunctions.Activity", list, Nothing, Caching.Cache.NoAbsoluteExpiration, Functions.Control.CacheExpire)
                    End If
                    ' Returns the cached object converted to List(Of Activity). All callers get
                    ' the same in-memory list, so a change to one of its items is seen by every
                    ' later request.
                    Return HttpContext.Current.Cache("DataTypes.SiteFunctions.Activity")
                Catch ex As Exception
                    ' Wraps the failure with the property name and stage number and keeps the
                    ' original as the inner exception.
                    Throw New Exception("Unable to fill list with data from database (DataTypes.SiteFunctions.Activity.ActivityList) [" & i & "] " & ex.Message, ex)
                Finally
                    tData.objConn.Close()
                End Try
            End Get
        End Property

        ''' <summary>
        ''' Category records plus the cached CategoryList; unlike Activity and Post, it has no
        ''' constructor that calls CheckCache.
        ''' </summary>
        <Serializable()> _
        Public Class Category
            ''' <summary>
            ''' Its own provider, set to the customer connection each time CategoryList loads.
            ''' </summary>
            Private tData As New Provider.DataProvider
            Private _CategoryId As Integer
            Private _ActivityId As Integer
            Private _Language As Integer
            Private _Name As String
            Private _Sort As Integer
            Private _Active As Boolean

            Public Property CategoryId() As Integer
                Get
                    CategoryId = _CategoryId
                End Get
                Set(ByVal value As Integer)
                    _CategoryId = value
                End Set
            End Property
            Public Property ActivityId() As Integer
                Get
                    ActivityId = _ActivityId
                End Get
                Set(ByVal value As Integer)
                    _ActivityId = value
                End Set
            End Property
            Public Property Language() As Integer
                Get
                    Language = _Language
                End Get
                Set(ByVal value As Integer)
                    _Language = value
                End Set
            End Property
            ''' <summary>
            ''' A language id of 0 means no language and gives "". Any other id is looked up in
            ''' Language.Languages on every read.
            ''' </summary>
            Public ReadOnly Property LanguageName() As String
                Get
                    If _Language = 0 Then Return ""
                    Return (New Language).Languages.Find(Function(n) n.LanguageId = _Language).Name
                End Get
            End Property
            Public Property Name() As String
                Get
                    Name = _Name
                End Get
                Set(ByVal value As String)
                    _Name = value
                End Set
            End Property
            Public Property Sort() As Integer
                Get
                    Sort = _Sort
                End Get
                Set(ByVal Value As Integer)
                    _Sort = Value
                End Set
            End Property
            Public Property Active() As Boolean
                Get
                    Return _Active
                End Get
                Set(ByVal Value As Boolean)
                    _Active = Value
                End Set
            End Property

            ''' <summary>
            ''' Same cache-or-load pattern as ActivityList, under its own cache key.
            ''' </summary>
            Public ReadOnly Property CategoryList() As List(Of Activity.Category)
                Get
                    Dim i As Integer = 0
                    Try
                        If HttpContext.Current.Cache("DataTypes.SiteFunctions.Activity.Category") Is Nothing Then
                            i = 10
                            tData.SetConnection(Provider.DataProvider.ConnectionType.Customer)
                            tData.objConn.Open()

                            i = 20
                            ' The ordering keeps the categories of one activity and language
                            ' together, in Sort order, with ties broken by Name and then id.
                            Dim strSQL As String = "SELECT id, ActivityId, Language, Name, Sort, Active FROM tbl_Activity_Category ORDER BY ActivityId, Language, Sort, Name, id"
                            Dim adp As New SqlDataAdapter(strSQL, tData.objConn)
                            Dim ds As New DataSet()
                            adp.Fill(ds, "tblResult")
                            adp.Dispose()
                            tData.objConn.Close()

                            i = 30
                            Dim list As New List(Of Activity.Category)
                            For Each row As DataRow In ds.Tables(0).Rows
                                Dim f As New Activity.Category
                                f.CategoryId = row.Item("id")
                                f.ActivityId = row.Item("ActivityId")
                                f.Language = row.Item("Language")
                                f.Name = row.Item("Name")
                                f.Sort = row.Item("Sort")
                                ' As in the other lists, a NULL in a mapped column fails here and
                                ' is reported with step 30.
                                f.Active = row.Item("Active")
                                list.Add(f)
                            Next

                            i = 40
                            HttpContext.Current.Cache.Insert("DataTypes.SiteFunctions.Activity.Category", list, Nothing, Caching.Cache.NoAbsoluteExpiration, Functions.Control.CacheExpire)
                        End If
                        Return HttpContext.Current.Cache("DataTypes.SiteFunctions.Activity.Category")
                    Catch ex As Exception
                        Throw New Exception("Unable to fill list with data from database (DataTypes.SiteFunctions.Activity.Category.CategoryList) [" & i & "] " & ex.Message, ex)
                    Finally
                        tData.objConn.Close()
                    End Try
                End Get
            End Property
        End Class

        ''' <summary>
        ''' Post records plus the cached Posts list. Url and UrlLink combine a post with the
        ''' Activity and Category lists.
        ''' </summary>
        <Serializable()> _
        Public Class Post
            Private tData As New Provider.DataProvider
            Private _PostId As Integer
            Private _CategoryId As Integer
            Private _ActivityId As Integer
            Private _DateStart As DateTime
            Private _DateStop As DateTime
            Private _Title As String
            Private _Post As String
            Private _Comments As Boolean
            Private _Share As Boolean
            Private _Hidden As Boolean
            Private _Active As Boolean

            ''' <summary>
            ''' Runs CheckCache on every construction, including once per row built in Posts.
            ''' </summary>
            Public Sub New()
                Dim objCtrl As New Functions.Control
                objCtrl.CheckCache()
            End Sub
            Public Property PostId() As Integer
                Get
                    PostId = _PostId
                End Get
                Set(ByVal value As Integer)
                    _PostId = value
                End Set
            End Property
            Public Property CategoryId() As Integer
                Get
                    Return _CategoryId
                End Get
                Set(value As Integer)
                    _CategoryId = value
                End Set
            End Property
            ''' <summary>
            ''' Ids below 1 mean no category and give Nothing. Otherwise the id is looked up in the
            ''' cached CategoryList, and the result is Nothing if it is not found. Every read
            ''' repeats this search.
            ''' </summary>
            Public ReadOnly Property Category As Activity.Category
                Get
                    If _CategoryId < 1 Then Return Nothing Else Return New Activity.Category().CategoryList.Find(Function(n) n.CategoryId = _CategoryId)
                End Get
            End Property
            Public Property ActivityId() As Integer
                Get
                    ActivityId = _ActivityId
                End Get
                Set(ByVal value As Integer)
                    _ActivityId = value
                End Set
            End Property
            Public Property DateStart() As Date
                Get
                    DateStart = _DateStart
                End Get
                Set(ByVal value As Date)
                    _DateStart = value
                End Set
            End Property
            Public Property DateStop() As Date
                Get
                    DateStop = _DateStop
                End Get
                Set(ByVal value As Date)
                    _DateStop = value
                End Set
            End Property
            Public ReadOnly Property DatePassed() As Boolean
                Get
                    ' The stop date is turned into a short date string and converted back to a
                    ' Date for the comparison, so its time of day is dropped. A post whose stop is
                    ' late on a given day is not passed during that day; it becomes passed from
                    ' the next day on.
                    If Date.Today > _DateStop.ToShortDateString Then Return True Else Return False
                End Get
            End Property
            Public Property Title() As String
                Get
                    Title = _Title
                End Get
                Set(ByVal value As String)
                    _Title = value
                End Set
            End Property

            Public Property Post As String
                Get
                    Return _Post
                End Get
                Set(value As String)
                    _Post = value
                End Set
            End Property
            Public Property Comments() As Boolean
                Get
                    Comments = _Comments
                End Get
                Set(ByVal value As Boolean)
                    _Comments = value
                End Set
            End Property
            Public Property Share() As Boolean
                Get
                    Share = _Share
                End Get
                Set(ByVal value As Boolean)
                    _Share = value
                End Set
            End Property
            Public Property Hidden() As Boolean
                Get
                    Return _Hidden
                End Get
                Set(value As Boolean)
                    _Hidden = value
                End Set
            End Property
            Public Property Active() As Boolean
                Get
                    Active = _Active
                End Get
                Set(ByVal value As Boolean)
                    _Active = value
                End Set
            End Property

            ''' <summary>
            ''' Builds the post's address as the activity page's URL, then "/", then
            ''' UrlCharFix(Title &amp; "-aid" &amp; PostId). For title "Summer Fair" and PostId 42,
            ''' the text passed to UrlCharFix is "Summer Fair-aid42". Returns "" when the activity
            ''' is missing or inactive, when its page gives no address, or when the post has no
            ''' category, whose Language picks the address language.
            ''' </summary>
            Public ReadOnly Property Url(Optional IsMobile As Boolean = False) As String
                Get
                    ' Stays "" on every early return.
                    Dim returnUrl As String = ""

                    Dim objActivity As New Activity
                    ' Uses the same predicate as the Find below, so unknown ids and inactive
                    ' activities return "" here and the Find always has a hit.
                    If Not objActivity.ActivityList.Exists(Function(n) n.ActivityId = _ActivityId And n.Active) Then Return ""

                    Dim objFound As Activity = objActivity.ActivityList.Find(Function(n) n.ActivityId = _ActivityId And n.Active)
                    ' The copy carries only ActivityId, the two page ids and Active, which is all
                    ' that PageFind and Activity.Url read. The other fields stay at their
                    ' defaults.
                    objActivity = New Activity With {.ActivityId = objFound.ActivityId, .ShowOnPage = objFound.ShowOnPage, .ShowOnPageMobile = objFound.ShowOnPageMobile, .Active = objFound.Active}
                    ' This sets LanguageId on a copy of the activity, not on the object held in the
                    ' shared cached list. The value set here decides which page text the next line
                    ' reads. The category's language therefore picks the address language.
                    If Category Is Nothing Then Return ""
                    objActivity.LanguageId = Category.Language
                    ' Activity.Url picks the mobile or the main page through PageFind and reads
                    ' that page's text in the category's language.
                    returnUrl = objActivity.Url(IsMobile)
                    ' An empty page address returns "" instead of a bare "/" plus the title
                    ' segment.
                    If returnUrl.Length = 0 Then Return ""

                    returnUrl &= "/"
                    returnUrl &= UrlCharFix(_Title & "-aid" & _PostId)
                    Return returnUrl
                End Get
            End Property
            ''' <summary>
            ''' Default property, so post(True) gives the mobile address and post(False) the main
            ''' one.
            ''' </summary>
            Default Public ReadOnly Property Item(ByVal IsMobile As Boolean) As String
                Get
                    Return Url(IsMobile)
                End Get
            End Property
            Public ReadOnly Property UrlLink(Optional IsMobile As Boolean = False) As String
                Get
                    ' The result of Url is passed to UrlLinkFix together with
                    ' AppInfo.TopLevelExtensions, including when it is "".
                    Return UrlLinkFix(Url(IsMobile), AppInfo.TopLevelExtensions)
                End Get
            End Property

            ''' <summary>
            ''' Same cache-or-load pattern as the other lists, under its own cache key.
            ''' </summary>
            Public ReadOnly Property Posts() As List(Of Activity.Post)
                Get
                    Dim i As Integer = 0
                    Try
                        If HttpContext.Current.Cache("DataTypes.SiteFunctions.Activity.Post") Is Nothing Then
                            i = 10
                            tData.SetConnection(Provider.DataProvider.ConnectionType.Customer)
                            tData.objConn.Open()

                            i = 20
                            ' Posts come back with the earliest DateStart first and ties ordered
                            ' by id.
                            Dim strSQL As String = "SELECT id, CategoryId, ActivityId, DateStart, DateStop, Title, Post, Comments, Share, Hidden, Active FROM tbl_Activity_Posts ORDER BY DateStart, id"
                            Dim adp As New SqlDataAdapter(strSQL, tData.objConn)
                            Dim ds As New DataSet()
                            adp.Fill(ds, "tblResult")
                            adp.Dispose()
                            tData.objConn.Close()

                            i = 30
                            Dim list As New List(Of Activity.Post)
                            For Each row As DataRow In ds.Tables(0).Rows
                                Dim f As New Activity.Post
                                f.PostId = row.Item("id")
                                f.CategoryId = row.Item("CategoryId")
                                f.ActivityId = row.Item("ActivityId")
                                ' DateStart and DateStop convert from the row values, so a NULL
                                ' date makes the load fail with step 30.
                                f.DateStart = row.Item("DateStart")
                                f.DateStop = row.Item("DateStop")
                                f.Title = row.Item("Title")
                                f.Post = row.Item("Post")
                                f.Comments = row.Item("Comments")
                                f.Share = row.Item("Share")
                                f.Hidden = row.Item("Hidden")
                                f.Active = row.Item("Active")
                                list.Add(f)
                            Next

                            i = 40
                            HttpContext.Current.Cache.Insert("DataTypes.SiteFunctions.Activity.Post", list, Nothing, Caching.Cache.NoAbsoluteExpiration, Functions.Control.CacheExpire)
                        End If
                        Return HttpContext.Current.Cache("DataTypes.SiteFunctions.Activity.Post")
                    Catch ex As Exception
                        Throw New Exception("Unable to fill list with data from database (DataTypes.SiteFunctions.Activity.Post.Posts) [" & i & "] " & ex.Message, ex)
                    Finally
                        tData.objConn.Close()
                    End Try
                End Get
            End Property

        End Class

        ''' <summary>
        ''' Comment records, the cached Comments list, and Save, which writes one record and
        ''' invalidates that cache.
        ''' </summary>
        <Serializable()> _
        Public Class Comment
            Private tData As New Provider.DataProvider
            ''' <summary>
            ''' The defaults give a new comment non-Nothing strings, so the Length check on _IP and
            ''' the SafeHTML calls in Save have a string to work on. DateComment is set to the time
            ''' the object is created, and Active starts as True.
            ''' </summary>
            Private _CommentId As Integer = 0
            Private _PostId As Integer = 0
            Private _DateComment As DateTime = Date.Now
            Private _Name As String = ""
            Private _Mail As String = ""
            Private _Title As String = ""
            Private _Comment As String = ""
            Private _IP As String = ""
            Private _Active As Boolean = True

            Public Sub New()
                Dim objCtrl As New Functions.Control
                objCtrl.CheckCache()
            End Sub
            Public Property CommentId() As Integer
                Get
                    CommentId = _CommentId
                End Get
                Set(ByVal value As Integer)
                    _CommentId = value
                End Set
            End Property
            Public Property PostId() As Integer
                Get
                    PostId = _PostId
                End Get
                Set(ByVal value As Integer)
                    _PostId = value
                End Set
            End Property
            Public Property DateComment() As Date
                Get
                    DateComment = _DateComment
                End Get
                Set(ByVal value As Date)
                    _DateComment = value
                End Set
            End Property
            Public Property Name() As String
                Get
                    Name = _Name
                End Get
                Set(ByVal value As String)
                    _Name = value
                End Set
            End Property
            Public Property Mail() As String
                Get
                    Mail = _Mail
                End Get
                Set(ByVal value As String)
                    _Mail = value
                End Set
            End Property
            Public Property Title() As String
                Get
                    Title = _Title
                End Get
                Set(ByVal value As String)
                    _Title = value
                End Set
            End Property

            Public Property Comment() As String
                Get
                    Return _Comment
                End Get
                Set(ByVal value As String)
                    _Comment = value
                End Set
            End Property
            Public ReadOnly Property CommentNoHtml As String
                Get
                    ' The HTML is removed from the raw text on each read; the stored _Comment is
                    ' not changed.
                    Return RemoveHTML(_Comment, False, False)
                End Get
            End Property

            Public Property IP() As String
                Get
                    IP = _IP
                End Get
                Set(ByVal value As String)
                    _IP = value
                End Set
            End Property
            Public Property Active() As Boolean
                Get
                    Active = _Active
                End Get
                Set(ByVal value As Boolean)
                    _Active = value
                End Set
            End Property

            ''' <summary>
            ''' Same cache-or-load pattern as the other lists, under its own cache key.
            ''' </summary>
            Public ReadOnly Property Comments() As List(Of Activity.Comment)
                Get
                    Dim i As Integer = 0
                    Try
                        If HttpContext.Current.Cache("DataTypes.SiteFunctions.Activity.Comment") Is Nothing Then
                            i = 10
                            tData.SetConnection(Provider.DataProvider.ConnectionType.Customer)
                            tData.objConn.Open()

                            i = 20
                            ' Comments are grouped by post, with the newest first within each
                            ' post.
                            Dim strSQL As String = "SELECT id, PostId, DateComment, Name, Mail, Title, Comment, IP, Active FROM tbl_Activity_Comments ORDER BY PostId, DateComment DESC"
                            Dim adp As New SqlDataAdapter(strSQL, tData.objConn)
                            Dim ds As New DataSet()
                            adp.Fill(ds, "tblResult")
                            adp.Dispose()
                            tData.objConn.Close()

                            i = 30
                            Dim list As New List(Of Activity.Comment)
                            For Each row As DataRow In ds.Tables(0).Rows
                                Dim f As New Activity.Comment
                                f.CommentId = row.Item("id")
                                f.PostId = row.Item("PostId")
                                f.DateComment = row.Item("DateComment")
                                f.Name = row.Item("Name")
                                f.Mail = row.Item("Mail")
                                f.Title = row.Item("Title")
                                f.Comment = row.Item("Comment")
                                f.IP = row.Item("IP")
                                f.Active = row.Item("Active")
                                list.Add(f)
                            Next

                            i = 40
                            HttpContext.Current.Cache.Insert("DataTypes.SiteFunctions.Activity.Comment", list, Nothing, Caching.Cache.NoAbsoluteExpiration, Functions.Control.CacheExpire)
                        End If
                        Return HttpContext.Current.Cache("DataTypes.SiteFunctions.Activity.Comment")
                    Catch ex As Exception
                        Throw New Exception("Unable to fill list with data from database (DataTypes.SiteFunctions.Activity.Comment.Comments) [" & i & "] " & ex.Message, ex)
                    Finally
                        tData.objConn.Close()
                    End Try
                End Get
            End Property

            ''' <summary>
            ''' Opens the customer connection, passes every field to spActivity_Comments_Save, and
            ''' then drops the comment cache. Each stage sets i for the error message.
            ''' </summary>
            Public Sub Save()
                Dim i As Integer = 0
                Try
                    i = 10
                    Dim objCommand As New SqlCommand
                    tData.SetConnection(Provider.DataProvider.ConnectionType.Customer)
                    tData.objConn.Open()

                    i = 20
                    objCommand.Connection = tData.objConn
                    objCommand.CommandType = CommandType.StoredProcedure
                    objCommand.CommandText = "spActivity_Comments_Save"

                    i = 30
                    ' _CommentId is sent as @iId as it stands, 0 for a comment that has not been
                    ' loaded from the list.
                    objCommand.Parameters.Add("@iId", SqlDbType.Int).Value = _CommentId
                    objCommand.Parameters.Add("@PostId", SqlDbType.Int).Value = _PostId
                    ' Name, mail, title and comment pass through SafeHTML only on their way to the
                    ' parameters; the object's fields keep their raw text. The comment body uses
                    ' True as the first flag, while the other three use False.
                    objCommand.Parameters.Add("@Name", SqlDbType.NVarChar).Value = SafeHTML(_Name, False, False)
                    objCommand.Parameters.Add("@Mail", SqlDbType.NVarChar).Value = SafeHTML(_Mail, False, False)
                    objCommand.Parameters.Add("@Title", SqlDbType.NVarChar).Value = SafeHTML(_Title, False, False)
                    objCommand.Parameters.Add("@Comment", SqlDbType.NText).Value = SafeHTML(_Comment, True, False)
                    ' A value shorter than 2 characters, including the default "", is replaced by
                    ' the current request's UserHostAddress. It is written back to _IP, so the
                    ' object keeps that address after Save. This step needs a current HttpContext.
                    If _IP.Length < 2 Then _IP = HttpContext.Current.Request.UserHostAddress
                    objCommand.Parameters.Add("@IP", SqlDbType.NVarChar).Value = _IP
                    objCommand.Parameters.Add("@Active", SqlDbType.Bit).Value = _Active

                    i = 40
                    ' Registers a parameter that receives the stored procedure's return code.
                    objCommand.Parameters.Add("return_value", SqlDbType.Int).Direction = ParameterDirection.ReturnValue

                    i = 50
                    objCommand.ExecuteNonQuery()
                    tData.objConn.Close()

                    i = 60
                    ' Removing the entry makes the next Comments read reload from the table, so
                    ' the saved comment appears there. The activity, category and post caches are
                    ' left as they are.
                    HttpContext.Current.Cache.Remove("DataTypes.SiteFunctions.Activity.Comment")
                Catch ex As Exception
                    ' Wraps the failure with the method name and stage number; the Finally block
                    ' closes the connection whether or not Save failed.
                    Throw New Exception("Unable to save data to database (DataTypes.SiteFunctions.Activity.Comment.Save) [" & i & "] " & ex.Message, ex)
                Finally
                    tData.objConn.Close()
                End Try
            End Sub
        End Class
    End Class
End Namespace
