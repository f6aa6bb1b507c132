' Builds the forum part of a page as ASP.NET controls and handles saving forum posts. GetPage
' reads ForumId, CategoryId, PostId and New from the query string and passes control to one of
' three builders: ShowControl for a category overview or topic list, ShowThread for one topic with
' its replies, or WriteNewPost for the new-topic editor. Each builder, and also AddPost and
' UpdatePost, first creates an AccessStatus for the target forum and category, and that object
' decides which controls appear. The builders load .ascx user controls and set their properties by
' reflection. They also write the page title into GlobalData, so GlobalData and LanguageId must be
' assigned before GetPage runs.
Namespace Handlers.SiteFunctions.Controls
Public Class Forum
    Inherits System.Web.UI.Page

#Region "Enum and Sub-Class"
    ''' <summary>
    ''' Works out, once and in its constructor only, what the current visitor may do in one forum,
    ''' category and post. The read-only properties then expose that result to the page builders and
    ''' to AddPost and UpdatePost.
    ''' </summary>
    Private Class AccessStatus

        ''' <summary>
        ''' User is logedin ?
        ''' </summary>
        ''' <remarks></remarks>
        Private _IsLogedIn As Boolean = False

        ''' <summary>
        ''' Has access to read the topic or not.
        ''' </summary>
        ''' <remarks></remarks>
        Private _AllowRead As Boolean = False

        ''' <summary>
        ''' Has access to write the topic or not.
        ''' </summary>
        ''' <remarks></remarks>
        Private _AllowWrite As Boolean = False

        ''' <summary>
        ''' Is the user a moderator or not.
        ''' </summary>
        ''' <remarks></remarks>
        Private _IsModerator As Boolean = False

        ''' <summary>
        ''' The loginguid if avalible.
        ''' </summary>
        ''' <remarks></remarks>
        Private _LoginGUID As String = ""

        ''' <summary>
        ''' Current logingroup
        ''' </summary>
        ''' <remarks></remarks>
        Private _LoginGroup As Integer = 0

        ''' <summary>
        ''' Username
        ''' </summary>
        ''' <remarks></remarks>
        Private _Username As String = ""

        ''' <summary>
        ''' All can add without being logedin
        ''' </summary>
        ''' <remarks></remarks>
        Private _AllCanAdd As Boolean = False

        ''' <summary>
        ''' Users can subscribe or not.
        ''' </summary>
        ''' <remarks></remarks>
        Private _Subscription As Boolean = False

        ''' <summary>
        ''' Check if people can view the topic or not plus adding and subscription
        ''' </summary>
        ''' <param name="ForumId"></param>
        ''' <param name="CategoryId"></param>
        ''' <param name="PostId"></param>
        ''' <remarks></remarks>
        Protected Friend Sub New(ForumId As Integer, CategoryId As Integer, PostId As Integer)

            ' CheckPartStep marks how far the checks got, so a wrapped exception shows the stage
            ' in brackets; for example, a failure while copying the user's details reports [50].
            Dim CheckPartStep As Integer = 0
            Try

                CheckPartStep = 10
                Dim LoginHandler As New LoginHandler
                CheckPartStep = 20
                ' A login only counts when LoginHandler reports a forum login and GetUserForum
                ' lists this forum for the user. Otherwise the visitor stays anonymous with login
                ' group 0 and moderator False, even if logged in.
                If LoginHandler.IsLogedIn(DataTypes.SiteFunctions.PasswordProtection.tFromFunction.Forum, 0) Then
                    ' A second Forum page instance is created only to call GetUserForum, which
                    ' returns the forums that are open to all or that match the user's login
                    ' group.
                    If New Forum().GetUserForum(LoginHandler.GetUserGUID).ToList.Exists(Function(n) n = ForumId) Then
                        CheckPartStep = 30
                        _IsLogedIn = True
                        _LoginGUID = LoginHandler.GetUserGUID
                        CheckPartStep = 40
                        Dim UserList As New DataTypes.SiteFunctions.PasswordProtection
                        ' The variable is reused to hold the user record found by GUID, from which
                        ' the name, moderator flag and login group are copied.
                        UserList = UserList.Users.Find(Function(n) n.LoginGUID = _LoginGUID)
                        CheckPartStep = 50
                        _Username = UserList.UserName
                        _IsModerator = UserList.ForumData.Moderator
                        _LoginGroup = UserList.LoginGroup
                        UserList = Nothing
                    End If
                End If
                LoginHandler = Nothing

                CheckPartStep = 100
                Dim ForumAdmin As New DataTypes.SiteFunctions.Forum
                ' AllCanAdd and Subscribe are copied as they stand from the forum's settings.
                ' AllCanRead and RequireLogin feed the read and write rules below.
                ForumAdmin = ForumAdmin.ForumList.Find(Function(n) n.ForumId = ForumId)
                _AllCanAdd = ForumAdmin.AllCanAdd
                _Subscription = ForumAdmin.Subscribe

                CheckPartStep = 110
                ' When CategoryId is 0, no lookup is done, and the newly constructed Category
                ' object's own AccessLevel drives the read rules below.
                Dim CategoryUser As New DataTypes.SiteFunctions.Forum.Category
                If CategoryId > 0 Then
                    CategoryUser = CategoryUser.CategoryList.Find(Function(n) n.CategoryId = CategoryId)
                End If

                CheckPartStep = 120
                ' Read rules, checked in order: a category with AccessLevel above 0 admits only
                ' visitors whose login group equals it, so an anonymous visitor (group 0) never
                ' passes. An open category admits any logged-in user of this forum, and after that
                ' anyone if the forum has AllCanRead. If no branch matches, _AllowRead stays
                ' False. Example: AccessLevel 3 with user group 3 reads; user group 2 is refused,
                ' even as a moderator.
                If CategoryUser.AccessLevel > 0 AndAlso CategoryUser.AccessLevel = _LoginGroup Then
                    CheckPartStep = 130
                    _AllowRead = True
                ElseIf CategoryUser.AccessLevel > 0 Then
                    CheckPartStep = 140
                    _AllowRead = False
                ElseIf _IsLogedIn Then
                    CheckPartStep = 150
                    _AllowRead = True
                ElseIf ForumAdmin.AllCanRead Then
                    CheckPartStep = 160
                    _AllowRead = True
                End If

                CheckPartStep = 200
                ' Write rules, checked in order: no read access means no write, and moderators may
                ' always write. In a login-required forum without AllCanAdd, a new topic (PostId
                ' 0) is refused. A login-required forum otherwise needs a logged-in user, and a
                ' forum without RequireLogin lets every reader write. Example: RequireLogin on,
                ' AllCanAdd off, logged-in non-moderator: PostId 0 stops at step 230 with False,
                ' and PostId 12 reaches step 240 with True.
                If _AllowRead = False Then
                    CheckPartStep = 210
                    _AllowWrite = False
                ElseIf _IsModerator Then
                    CheckPartStep = 220
                    _AllowWrite = True
                ElseIf ForumAdmin.RequireLogin AndAlso Not ForumAdmin.AllCanAdd AndAlso PostId = 0 AndAlso Not _IsModerator Then
                    CheckPartStep = 230
                    _AllowWrite = False
                ElseIf ForumAdmin.RequireLogin AndAlso _IsLogedIn Then
                    CheckPartStep = 240
                    _AllowWrite = True
                ElseIf Not ForumAdmin.RequireLogin Then
                    CheckPartStep = 250
                    _AllowWrite = True
                End If
                ForumAdmin = Nothing
                CategoryUser = Nothing

            Catch ex As Exception
                ' Any failure is rethrown with the reached step number, and the original exception
                ' is kept as InnerException.
                Throw New Exception("Unable to check access status (Handlers.SiteFunctions.Controls.Forum.AccessStatus.New) [" & CheckPartStep & "] " & ex.Message, ex)
            End Try
        End Sub
        Public ReadOnly Property IsLogedin() As Boolean
            Get
                Return _IsLogedIn
            End Get
        End Property
        Public ReadOnly Property AllowRead() As Boolean
            Get
                Return _AllowRead
            End Get
        End Property
        Public ReadOnly Property AllowWrite() As Boolean
            Get
                Return _AllowWrite
            End Get
        End Property
        Public ReadOnly Property IsModerator() As Boolean
            Get
                Return _IsModerator
            End Get
        End Property
        Public ReadOnly Property LoginGUID() As String
            Get
                Return _LoginGUID
            End Get
        End Property
        Public ReadOnly Property LoginGroup() As Integer
            Get
                Return _LoginGroup
            End Get
        End Property
        Public ReadOnly Property Username() As String
            Get
                Return _Username
            End Get
        End Property
        ''' <summary>
        ''' This is the forum's raw AllCanAdd flag, not combined with login or read rights.
        ''' ShowControl and WriteNewPost use it to decide whether adding a topic is offered at all.
        ''' </summary>
        Public ReadOnly Property AllCanAdd() As Boolean
            Get
                Return _AllCanAdd
            End Get
        End Property
        ''' <summary>
        ''' This is the forum's Subscribe flag; AddPost mails subscribers only when it is True.
        ''' </summary>
        Public ReadOnly Property Subscription() As Boolean
            Get
                Return _Subscription
            End Get
        End Property
    End Class
#End Region

    ''' <summary>
    ''' Write-only holder for page-wide data. ShowControl, ShowThread and WriteNewPost assign its
    ''' Title, and the login and share controls receive it.
    ''' </summary>
    Private _GlobalData As DataTypes.GlobalData = Nothing
    Public WriteOnly Property GlobalData() As DataTypes.GlobalData
        Set(ByVal Value As DataTypes.GlobalData)
            _GlobalData = Value
        End Set
    End Property

    ''' <summary>
    ''' Defines the language it will use
    ''' </summary>
    ''' <remarks></remarks>
    Private _LanguageId As Integer
    ''' <summary>
    ''' Picks the language for category filtering (Category.Language), for standard texts, and for
    ''' every loaded user control.
    ''' </summary>
    Public Property LanguageId() As Integer
        Get
            Return _LanguageId
        End Get
        Set(ByVal Value As Integer)
            _LanguageId = Value
        End Set
    End Property

    ''' <summary>
    ''' Defines if the control is for mobilephones or not.
    ''' </summary>
    ''' <remarks></remarks>
    Private _IsMobile As Boolean = False
    Public Property IsMobile() As Boolean
        Get
            Return _IsMobile
        End Get
        Set(ByVal Value As Boolean)
            _IsMobile = Value
        End Set
    End Property

    ''' <summary>
    ''' Select ForumId
    ''' </summary>
    ''' <remarks></remarks>
    Private _ForumId As Integer = 0
    ''' <summary>
    ''' Values set from outside are replaced in GetPage by the query string, and ShowThread replaces
    ''' them again with the forum of the shown post.
    ''' </summary>
    Public Property ForumId() As Integer
        Get
            Return _ForumId
        End Get
        Set(ByVal Value As Integer)
            _ForumId = Value
        End Set
    End Property

    ''' <summary>
    ''' Select Category
    ''' </summary>
    ''' <remarks></remarks>
    Private _CategoryId As Integer = 0
    Public Property CategoryId() As Integer
        Get
            Return _CategoryId
        End Get
        Set(ByVal Value As Integer)
            _CategoryId = Value
        End Set
    End Property

    ''' <summary>
    ''' Defines if threads should be shown or not.
    ''' </summary>
    ''' <remarks></remarks>
    Private _DisplayThreads As Boolean = False
    Public Property DisplayThreads() As Boolean
        Get
            Return _DisplayThreads
        End Get
        Set(ByVal Value As Boolean)
            _DisplayThreads = Value
        End Set
    End Property

    ''' <summary>
    ''' Defines the max number of threads to display.
    ''' When set to 0, it will not be used.
    ''' </summary>
    ''' <remarks></remarks>
    Private _ThreadNumber As Integer = 0
    ''' <summary>
    ''' When above 0, this caps how many topics ShowControl keeps and also serves as the list's page
    ''' size.
    ''' </summary>
    Public Property ThreadNumber() As Integer
        Get
            Return _ThreadNumber
        End Get
        Set(ByVal Value As Integer)
            _ThreadNumber = Value
        End Set
    End Property

    ''' <summary>
    ''' Define if you will show with debug. 
    ''' These settings overrides any settings in CMS.
    ''' </summary>
    ''' <remarks></remarks>
    Private _AlwaysShow As Boolean = False
    ''' <summary>
    ''' When True, ShowControl lists categories and topics without filtering by category access
    ''' level. ShowControl also sets it to True when the forum has AllCanRead, and it then stays
    ''' True on this instance.
    ''' </summary>
    Public Property AlwaysShow() As Boolean
        Get
            Return _AlwaysShow
        End Get
        Set(ByVal Value As Boolean)
            _AlwaysShow = Value
        End Set
    End Property


    ''' <summary>
    ''' Lazy cache: the settings are read on the first access only, and later reads return the
    ''' stored result.
    ''' </summary>
    Private _check_isResponsive As Boolean = True
    Private _isResponsive As Boolean = False
    Protected Friend ReadOnly Property isResponsive As Boolean
        Get
            If _check_isResponsive Then
                _check_isResponsive = False
                Dim _settings As New DataTypes.Settings(True)
                ' The result is True only for the three menu-type values tested here; every other
                ' combination leaves it False.
                If _settings.MenuType = 6 Or _settings.MenuType = 7 Or _settings.MenuTypeWebshop = 8 Then
                    _isResponsive = True
                End If
                _settings = Nothing
            End If
            Return _isResponsive
        End Get
    End Property


    Protected Friend ReadOnly Property GetPage() As System.Web.UI.Control
        Get
            ' Query-string values are converted implicitly, so a missing parameter becomes 0 or
            ' False. ForumId and CategoryId overwrite whatever was set through the properties.
            _ForumId = Web.HttpContext.Current.Request.QueryString("ForumId")
            _CategoryId = Web.HttpContext.Current.Request.QueryString("CategoryId")
            Dim PostId As Integer = Web.HttpContext.Current.Request.QueryString("PostId")
            Dim NewPost As Boolean = Web.HttpContext.Current.Request.QueryString("New")
            ' Routing: no PostId and no New shows the listing, and a positive PostId shows that
            ' thread. New=True always opens the editor, even when a PostId is given. A negative
            ' PostId without New gives the error label. Example: ?ForumId=2&PostId=15 calls
            ' ShowThread(15).
            If PostId = 0 And NewPost = False Then
                Return ShowControl()
            ElseIf PostId > 0 And NewPost = False Then
                Return ShowThread(PostId)
            ElseIf NewPost = True Then
                Return WriteNewPost
            Else
                Return New System.Web.UI.WebControls.Label With {.Text = "Error: Data can not be processed.", .CssClass = "obs"}
            End If
        End Get
    End Property



    ''' <summary>
    ''' Show forum information
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Protected Friend ReadOnly Property ShowControl() As System.Web.UI.Control
        Get
            Dim ProcessStep As Integer = 0

            Try
                ProcessStep = 10
                Dim Forum As New DataTypes.SiteFunctions.Forum
                ' An unknown or inactive forum returns an error label instead of throwing, so the
                ' page still renders.
                If Not Forum.ForumList.Exists(Function(n) n.ForumId = _ForumId And n.Active = True) Then
                    Return New System.Web.UI.WebControls.Label With {.Text = "Error: Wrong forumid (" & _ForumId & ")", .CssClass = "obs"}
                End If
                Forum = Forum.ForumList.Find(Function(n) n.ForumId = _ForumId)

                ProcessStep = 20
                ' A forum readable by everyone is treated like AlwaysShow, which removes the
                ' access-level filters used further down.
                If _AlwaysShow = False AndAlso Forum.AllCanRead Then _AlwaysShow = True

                ' The category overview is used only when the forum has categories, DisplayThreads
                ' is off, and no category is selected.
                Dim ShowCategories As Boolean = Forum.Categories
                If ShowCategories AndAlso _DisplayThreads Then ShowCategories = False
                If ShowCategories AndAlso _CategoryId > 0 Then ShowCategories = False

                Dim Category As New DataTypes.SiteFunctions.Forum.Category
                ' With fewer than two active categories in this language, the overview is skipped.
                ' If exactly one exists, its id becomes _CategoryId, so its topics are listed and
                ' the title, subscribe and add links refer to it. Example: only category 7 is
                ' active, so _CategoryId becomes 7.
                If ShowCategories AndAlso Category.CategoryList.FindAll(Function(n) n.Active = True AndAlso n.ForumId = _ForumId AndAlso n.Language = _LanguageId).Count < 2 Then
                    ShowCategories = False
                    If Category.CategoryList.Exists(Function(n) n.Active = True AndAlso n.ForumId = _ForumId AndAlso n.Language = _LanguageId) Then
                        _CategoryId = Category.CategoryList.Find(Function(n) n.Active = True AndAlso n.ForumId = _ForumId AndAlso n.Language = _LanguageId).CategoryId
                    End If
                End If

                ' Access is checked after _CategoryId may have been chosen above, and PostId 0
                ' applies the new-topic rules to write access.
                Dim CurAccessLevel As New AccessStatus(_ForumId, _CategoryId, 0)
                Dim Container As New System.Web.UI.HtmlControls.HtmlGenericControl("div")
                If CurAccessLevel.AllowRead Then

                    Dim UserControl As New System.Web.UI.UserControl
                    If ShowCategories Then
                        Dim CategoryList As New List(Of DataTypes.SiteFunctions.Forum.Category)
                        ' With AlwaysShow, every active category of this forum and language is
                        ' listed. Otherwise only open categories (AccessLevel 0) and those equal
                        ' to the user's login group are listed.
                        If _AlwaysShow Then
                            CategoryList.AddRange(Category.CategoryList.FindAll(Function(n) n.Active = True AndAlso n.ForumId = _ForumId AndAlso n.Language = _LanguageId))
                        Else
                            CategoryList.AddRange(Category.CategoryList.FindAll(Function(n) n.Active = True AndAlso n.ForumId = _ForumId AndAlso n.Language = _LanguageId AndAlso (n.AccessLevel = 0 OrElse n.AccessLevel = CurAccessLevel.LoginGroup)))
                        End If
                        UserControl = Me.LoadControl("~/UserControls/SiteFunctions/Forum/CategoryList01/CategoryList01.ascx")
                        UserControl.GetType.GetProperty("LanguageId").SetValue(UserControl, _LanguageId, Nothing)
                        UserControl.GetType.GetProperty("IsMobile").SetValue(UserControl, _IsMobile, Nothing)
                        UserControl.GetType.GetProperty("CategoryList").SetValue(UserControl, CategoryList, Nothing)

                        Container.Controls.Add(UserControl)
                    Else
                        Dim PostList As New List(Of DataTypes.SiteFunctions.Forum.Post)
                        Dim Topics As New DataTypes.SiteFunctions.Forum.Post
                        Dim ShowCategory As Boolean = Forum.Categories
                        ' Only top-level topics (ParentId 0) that are active and not hidden are
                        ' listed. With a category chosen, only its topics are taken, the category
                        ' column is hidden, and the page title gets the category name. Without
                        ' one, the forum's topics whose category is active and in the current
                        ' language are taken, filtered by access level unless AlwaysShow.
                        If _CategoryId > 0 Then
                            PostList.AddRange(Topics.Posts.FindAll(Function(n) n.ParentId = 0 And n.Active = True And n.Hidden = False AndAlso n.CategoryId = _CategoryId))
                            ShowCategory = False
                            _GlobalData.Title = Category.CategoryList.Find(Function(n) n.CategoryId = _CategoryId).Name & " - "
                        ElseIf _AlwaysShow Then
                            PostList.AddRange(Topics.Posts.FindAll(Function(n) n.ParentId = 0 And n.Active = True And n.Hidden = False And n.ForumId = _ForumId And (n.Category IsNot Nothing AndAlso n.Category.Active = True AndAlso n.Category.Language = _LanguageId)))
                        Else
                            PostList.AddRange(Topics.Posts.FindAll(Function(n) n.ParentId = 0 And n.Active = True And n.Hidden = False And n.ForumId = _ForumId And (n.Category IsNot Nothing AndAlso n.Category.Active = True AndAlso n.Category.Language = _LanguageId) AndAlso (n.Category.AccessLevel = 0 OrElse n.Category.AccessLevel = CurAccessLevel.LoginGroup)))
                        End If

                        ' Both comparers put lower LockedPosition first; any other TopicsSortBy
                        ' value leaves the list in collection order.
                        Select Case Forum.TopicsSortBy
                            Case QuasaDex.DataTypes.SiteFunctions.Forum.tTopicsSortBy.Reply
                                PostList.Sort(AddressOf TopicsSortByReply)
                            Case QuasaDex.DataTypes.SiteFunctions.Forum.tTopicsSortBy.Main
                                PostList.Sort(AddressOf TopicsSortByMain)
                        End Select
                        ' Trimming happens after sorting; for example, 25 topics with ThreadNumber
                        ' 10 gives RemoveRange(10, 15), which keeps the first 10.
                        If _ThreadNumber > 0 AndAlso PostList.Count > _ThreadNumber Then PostList.RemoveRange(_ThreadNumber, PostList.Count - _ThreadNumber)

                        ' Each .ascx is configured by property name through reflection, so these
                        ' names must match public properties on the loaded control.
                        UserControl = Me.LoadControl("~/UserControls/SiteFunctions/Forum/ThreadList01/ThreadList01.ascx")
                        UserControl.GetType.GetProperty("LanguageId").SetValue(UserControl, _LanguageId, Nothing)
                        UserControl.GetType.GetProperty("IsMobile").SetValue(UserControl, _IsMobile, Nothing)
                        UserControl.GetType.GetProperty("PostList").SetValue(UserControl, PostList, Nothing)
                        UserControl.GetType.GetProperty("ShowCategory").SetValue(UserControl, ShowCategory, Nothing)
                        ' The page size is ThreadNumber when it is set, otherwise the forum's
                        ' TopicsPerPage.
                        If _ThreadNumber > 0 Then
                            UserControl.GetType.GetProperty("PageSize").SetValue(UserControl, _ThreadNumber, Nothing)
                        Else
                            UserControl.GetType.GetProperty("PageSize").SetValue(UserControl, Forum.TopicsPerPage, Nothing)
                        End If

                        'Should the subscribe link be avalible for this topic.
                        If _CategoryId > 0 AndAlso CurAccessLevel.IsLogedin AndAlso Forum.Subscribe Then
                            ' PostId 0 makes this a category-level subscription. AddPost matches
                            ' such rows by CategoryId when it mails subscribers.
                            Dim SubscribeLink As New System.Web.UI.UserControl
                            SubscribeLink = Me.LoadControl("~/UserControls/SiteFunctions/Forum/Subscribe01/Subscribe01.ascx")
                            SubscribeLink.GetType.GetProperty("LanguageId").SetValue(SubscribeLink, _LanguageId, Nothing)
                            SubscribeLink.GetType.GetProperty("IsMobile").SetValue(SubscribeLink, _IsMobile, Nothing)
                            SubscribeLink.GetType.GetProperty("LoginGUID").SetValue(SubscribeLink, CurAccessLevel.LoginGUID, Nothing)
                            SubscribeLink.GetType.GetProperty("CategoryId").SetValue(SubscribeLink, _CategoryId, Nothing)
                            SubscribeLink.GetType.GetProperty("PostId").SetValue(SubscribeLink, 0, Nothing)

                            Container.Controls.Add(SubscribeLink)
                        End If

                        ' The add-topic link depends only on a chosen category and on AllCanAdd or
                        ' moderator rights, not on AllowWrite. WriteNewPost, the target page,
                        ' repeats the full check. The same link is placed above and below the
                        ' topic list.
                        If _CategoryId > 0 AndAlso (CurAccessLevel.AllCanAdd Or CurAccessLevel.IsModerator) Then
                            'Show option to add thread.
                            Category = Category.CategoryList.Find(Function(n) n.CategoryId = _CategoryId)
                            ' Standard text 240 in the current language is the link caption;
                            ' WriteNewPost also uses it as the page title.
                            Dim BtnAddPost As String = New DataTypes.TextsStandard With {.LanguageId = _LanguageId}.Text(240, 0)
                            Dim AddPostTop As New System.Web.UI.HtmlControls.HtmlGenericControl("div")
                            AddPostTop.Attributes.Add("class", "ForumAddthreadLink ForumAddthreadLinkTop")
                            AddPostTop.Controls.Add(New System.Web.UI.WebControls.HyperLink With {.NavigateUrl = Category.AddPostUrlLink(_IsMobile), .Text = BtnAddPost})
                            Dim AddPostBottom As New System.Web.UI.HtmlControls.HtmlGenericControl("div")
                            AddPostBottom.Attributes.Add("class", "ForumAddthreadLink ForumAddthreadLinkBottom")
                            AddPostBottom.Controls.Add(New System.Web.UI.WebControls.HyperLink With {.NavigateUrl = Category.AddPostUrlLink(_IsMobile), .Text = BtnAddPost})

                            Container.Controls.Add(AddPostTop)
                            Container.Controls.Add(UserControl)
                            Container.Controls.Add(AddPostBottom)
                        Else
                            Container.Controls.Add(UserControl)
                        End If
                    End If
                    UserControl = Nothing
                Else
                    ' Without read access, the visitor gets the login form for the forum's login
                    ' group instead of any content.
                    Dim LoginControl As New PasswordProtection With {.FromFunction = QuasaDex.DataTypes.SiteFunctions.PasswordProtection.tFromFunction.Forum, .RegId = Forum.LoginGroup, .GlobalData = _GlobalData, .IsMobile = _IsMobile, .LanguageId = _LanguageId}
                    Container.Controls.Add(LoginControl.LoginSiteControl)
                    LoginControl = Nothing
                End If

                CurAccessLevel = Nothing

                Return Container
            Catch ex As Exception
                Throw New Exception("Unable to create control (Handlers.SiteFunctions.Controls.Forum.ShowControl) [" & ProcessStep & "] " & ex.Message, ex)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Comparer for List.Sort: ascending LockedPosition first, then newest DatePost first, because
    ''' b is compared to a. Example: equal positions, with a posted later, gives a negative value,
    ''' so a comes first.
    ''' </summary>
    Private Function TopicsSortByMain(ByVal a As DataTypes.SiteFunctions.Forum.Post, ByVal b As DataTypes.SiteFunctions.Forum.Post) As Integer
        Dim tVal As Integer

        tVal = a.LockedPosition.CompareTo(b.LockedPosition)

        If tVal = 0 Then
            tVal = b.DatePost.CompareTo(a.DatePost)
        End If

        Return tVal
    End Function

    ''' <summary>
    ''' Same ordering, except that ties on LockedPosition are decided by the newest LastReply, and
    ''' only then by the newest DatePost.
    ''' </summary>
    Private Function TopicsSortByReply(ByVal a As DataTypes.SiteFunctions.Forum.Post, ByVal b As DataTypes.SiteFunctions.Forum.Post) As Integer
        Dim tVal As Integer

        tVal = a.LockedPosition.CompareTo(b.LockedPosition)

        If tVal = 0 Then
            tVal = b.LastReply.CompareTo(a.LastReply)
            If tVal = 0 Then
                tVal = b.DatePost.CompareTo(a.DatePost)
            End If
        End If

        Return tVal
    End Function

    ''' <summary>
    ''' Show thread
    ''' </summary>
    ''' <remarks></remarks>
    Private ReadOnly Property ShowThread(ByVal _PostId As Integer) As System.Web.UI.Control
        Get
            Dim ProcessStep As Integer = 0

            Try
                ProcessStep = 10

                Dim sThread As New System.Web.UI.HtmlControls.HtmlGenericControl("div")
                sThread.Attributes.Add("class", "ForumThread")

                Dim ForumAdmin As New DataTypes.SiteFunctions.Forum
                ' At this point _ForumId still comes from the query string, and the forum settings
                ' loaded here drive subscribe, share, sort and page size.
                If Not ForumAdmin.ForumList.Exists(Function(n) n.ForumId = _ForumId And n.Active = True) Then Return New System.Web.UI.WebControls.Label With {.Text = "Error: Wrong forumid (" & _ForumId & ")", .CssClass = "obs"}
                ForumAdmin = ForumAdmin.ForumList.Find(Function(n) n.ForumId = _ForumId)

                Dim Row As New DataTypes.SiteFunctions.Forum.Post
                ' The post must be active and not hidden, so a hidden post gives the error label
                ' for every visitor, moderators included.
                If Not Row.Posts.Exists(Function(n) n.Active = True And n.Hidden = False And n.PostId = _PostId) Then
                    Return New System.Web.UI.WebControls.Label With {.Text = "Error: Post is not found in collection (" & _PostId & ").", .CssClass = "obs"}
                End If
                Row = Row.Posts.Find(Function(n) n.Active = True And n.Hidden = False And n.PostId = _PostId)
                ' Forum and category are taken from the post itself, so the access check applies
                ' to where the post is stored.
                _ForumId = Row.ForumId
                _CategoryId = Row.CategoryId

                ' A non-zero PostId keeps the new-topic restriction in AccessStatus from applying
                ' to replies.
                Dim CurAccessLevel As New AccessStatus(_ForumId, _CategoryId, _PostId)

                If CurAccessLevel.AllowRead Then

                    _GlobalData.Title = Row.Title & " - "

                    ' Thread-level subscription: the control gets this post's id, which AddPost
                    ' later matches against the parent id of new replies.
                    If _CategoryId > 0 AndAlso CurAccessLevel.IsLogedin AndAlso ForumAdmin.Subscribe Then
                        Dim SubscribeLink As New System.Web.UI.UserControl
                        SubscribeLink = Me.LoadControl("~/UserControls/SiteFunctions/Forum/Subscribe01/Subscribe01.ascx")
                        SubscribeLink.GetType.GetProperty("LanguageId").SetValue(SubscribeLink, _LanguageId, Nothing)
                        SubscribeLink.GetType.GetProperty("IsMobile").SetValue(SubscribeLink, _IsMobile, Nothing)
                        SubscribeLink.GetType.GetProperty("LoginGUID").SetValue(SubscribeLink, CurAccessLevel.LoginGUID, Nothing)
                        SubscribeLink.GetType.GetProperty("CategoryId").SetValue(SubscribeLink, _CategoryId, Nothing)
                        SubscribeLink.GetType.GetProperty("PostId").SetValue(SubscribeLink, _PostId, Nothing)
                        sThread.Controls.Add(SubscribeLink)
                    End If

                    Dim sHead As New System.Web.UI.UserControl
                    sHead = Me.LoadControl("~/UserControls/SiteFunctions/Forum/PostMain01/PostMain01.ascx")
                    sHead.GetType.GetProperty("LanguageId").SetValue(sHead, _LanguageId, Nothing)
                    sHead.GetType.GetProperty("IsMobile").SetValue(sHead, _IsMobile, Nothing)
                    sHead.GetType.GetProperty("Post").SetValue(sHead, Row, Nothing)
                    sHead.GetType.GetProperty("Moderator").SetValue(sHead, CurAccessLevel.IsModerator, Nothing)
                    sThread.Controls.Add(sHead)
                    ' The share control is labelled with the thread title.
                    If ForumAdmin.Share Then
                        Dim tmpshare As New QuasaDex.Handlers.SiteFunctions.Controls.Share(QuasaDex.DataTypes.SiteFunctions.Share.tShareType.Forum) With {.LanguageId = _LanguageId, .GlobalData = _GlobalData, .IsMobile = _IsMobile}
                        tmpshare.ShareSettings.ShareTitle = Row.Title
                        sThread.Controls.Add(tmpshare.SiteControl)
                        tmpshare = Nothing
                    End If

                    ' The reply editor appears only when writing is allowed and the thread is not
                    ' reply-locked. An unlocked thread without write access shows a collapsed
                    ' login form. A locked thread shows the locked notice, even to visitors with
                    ' write access.
                    If CurAccessLevel.AllowWrite And Not Row.ReplyLock Then
                        Dim PostContent As New System.Web.UI.UserControl

                        PostContent = Me.LoadControl("~/UserControls/SiteFunctions/Forum/Editor01/Editor01.ascx")
                        PostContent.GetType.GetProperty("LanguageId").SetValue(PostContent, _LanguageId, Nothing)
                        PostContent.GetType.GetProperty("IsMobile").SetValue(PostContent, _IsMobile, Nothing)
                        PostContent.GetType.GetProperty("Moderator").SetValue(PostContent, CurAccessLevel.IsModerator, Nothing)
                        PostContent.GetType.GetProperty("ForumId").SetValue(PostContent, _ForumId, Nothing)
                        PostContent.GetType.GetProperty("CategoryId").SetValue(PostContent, _CategoryId, Nothing)
                        PostContent.GetType.GetProperty("PostId").SetValue(PostContent, _PostId, Nothing)
                        PostContent.GetType.GetProperty("Title").SetValue(PostContent, Row.Title, Nothing)
                        PostContent.GetType.GetProperty("Name").SetValue(PostContent, CurAccessLevel.Username, Nothing)

                        sThread.Controls.Add(PostContent)
                    ElseIf Not Row.ReplyLock Then
                        Dim LoginTools As New PasswordProtection With {.FromFunction = QuasaDex.DataTypes.SiteFunctions.PasswordProtection.tFromFunction.Forum, .RegId = ForumAdmin.LoginGroup, .GlobalData = _GlobalData, .IsMobile = _IsMobile, .LanguageId = _LanguageId}

                        ' The inline script hides ForumEditorShow and shows ForumEditorForm, so
                        ' these element ids must match the markup opened here and closed after the
                        ' login control.
                        sThread.Controls.Add(New System.Web.UI.WebControls.Literal With {.Text = "<div id=""ForumEditor""><div id=""ForumEditorShow""><a href=""javascript: //;"" onclick=""document.getElementById('ForumEditorForm').style.display = 'block';document.getElementById('ForumEditorShow').style.display = 'none';"">" & New QuasaDex.DataTypes.TextsStandard With {.LanguageId = _LanguageId}.Text(241, 0) & "</a></div><div id=""ForumEditorForm"" style=""display:none;width:100%"">"})
                        sThread.Controls.Add(LoginTools.LoginControl(True))
                        sThread.Controls.Add(New System.Web.UI.WebControls.Literal With {.Text = "</div></div>"})

                        LoginTools = Nothing
                    Else
                        sThread.Controls.Add(New System.Web.UI.WebControls.Literal With {.Text = "<div id=""ForumEditor"">"})
                        sThread.Controls.Add(New System.Web.UI.WebControls.Label With {.Text = New QuasaDex.DataTypes.TextsStandard With {.LanguageId = _LanguageId}.Text(245, 0), .CssClass = "ForumEditorThreadLocked"})
                        sThread.Controls.Add(New System.Web.UI.WebControls.Literal With {.Text = "</div>"})
                    End If

                    Dim PostList As New List(Of DataTypes.SiteFunctions.Forum.Post)
                    ' Only direct replies (ParentId equal to this post) that are active and
                    ' visible are collected; deeper replies are not included.
                    PostList.AddRange(Row.Posts.FindAll(Function(n) n.Active = True And n.Hidden = False And n.ParentId = Row.PostId))
                    ' Replies are ordered by DatePost in either direction; any other setting keeps
                    ' collection order.
                    Select Case ForumAdmin.ReplysSortBy
                        Case QuasaDex.DataTypes.SiteFunctions.Forum.tReplysSortBy.Descending
                            PostList.Sort(Function(a, b)
                                              Return b.DatePost.CompareTo(a.DatePost)
                                          End Function)
                        Case QuasaDex.DataTypes.SiteFunctions.Forum.tReplysSortBy.Ascending
                            PostList.Sort(Function(a, b)
                                              Return a.DatePost.CompareTo(b.DatePost)
                                          End Function)
                    End Select


                    Dim sList As New System.Web.UI.UserControl
                    sList = Me.LoadControl("~/UserControls/SiteFunctions/Forum/PostReplyList01/PostReplyList01.ascx")
                    sList.GetType.GetProperty("LanguageId").SetValue(sList, _LanguageId, Nothing)
                    sList.GetType.GetProperty("IsMobile").SetValue(sList, _IsMobile, Nothing)
                    sList.GetType.GetProperty("Post").SetValue(sList, PostList, Nothing)
                    sList.GetType.GetProperty("Moderator").SetValue(sList, CurAccessLevel.IsModerator, Nothing)
                    ' The reply list's page size comes from the forum's ReplysPerPage.
                    sList.GetType.GetProperty("PageSize").SetValue(sList, ForumAdmin.ReplysPerPage, Nothing)
                    sThread.Controls.Add(sList)

                Else
                    Dim LoginControl As New PasswordProtection With {.FromFunction = QuasaDex.DataTypes.SiteFunctions.PasswordProtection.tFromFunction.Forum, .RegId = ForumAdmin.LoginGroup, .GlobalData = _GlobalData, .IsMobile = _IsMobile, .LanguageId = _LanguageId}
                    sThread.Controls.Add(LoginControl.LoginSiteControl)
                    LoginControl = Nothing
                End If

                Return sThread
            Catch ex As Exception
                Throw New Exception("Unable to create control (Handlers.SiteFunctions.Controls.Forum.ShowThread) [" & ProcessStep & "] " & ex.Message, ex)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Used to add a new thread to the forum database
    ''' </summary>
    ''' <remarks></remarks>
    Private ReadOnly Property WriteNewPost() As System.Web.UI.Control
        Get
            Dim ProcessStep As Integer = 0

            Try
                ProcessStep = 10
                'Check if post can be writen
                Dim sInput As New System.Web.UI.HtmlControls.HtmlGenericControl("div")
                sInput.Attributes.Add("class", "ForumThreadAdd")

                ' The forum and category come from the query string, and PostId 0 applies the
                ' new-topic write rules.
                Dim CurAccessLevel As New AccessStatus(_ForumId, _CategoryId, 0)
                ' Without AllCanAdd and moderator rights, a fixed message is shown whatever the
                ' login state. Otherwise the editor opens with PostId 0 and an empty title if
                ' writing is allowed, and in every other case the login form is shown.
                If CurAccessLevel.AllCanAdd = False And CurAccessLevel.IsModerator = False Then
                    sInput.Controls.Add(New System.Web.UI.WebControls.Label With {.CssClass = "obs", .Text = "Only moderators can add threads."})
                ElseIf CurAccessLevel.AllowWrite Then

                    _GlobalData.Title = New QuasaDex.DataTypes.TextsStandard With {.LanguageId = _LanguageId}.Text(240, 0) & " - "

                    Dim PostContent As New System.Web.UI.UserControl
                    PostContent = Me.LoadControl("~/UserControls/SiteFunctions/Forum/Editor01/Editor01.ascx")
                    PostContent.GetType.GetProperty("LanguageId").SetValue(PostContent, _LanguageId, Nothing)
                    PostContent.GetType.GetProperty("IsMobile").SetValue(PostContent, _IsMobile, Nothing)
                    PostContent.GetType.GetProperty("Moderator").SetValue(PostContent, CurAccessLevel.IsModerator, Nothing)
                    PostContent.GetType.GetProperty("ForumId").SetValue(PostContent, _ForumId, Nothing)
                    PostContent.GetType.GetProperty("CategoryId").SetValue(PostContent, _CategoryId, Nothing)
                    PostContent.GetType.GetProperty("PostId").SetValue(PostContent, 0, Nothing)
                    PostContent.GetType.GetProperty("Title").SetValue(PostContent, "", Nothing)
                    PostContent.GetType.GetProperty("Name").SetValue(PostContent, CurAccessLevel.Username, Nothing)
                    sInput.Controls.Add(PostContent)
                Else
                    ' The login group for the form is looked up from a fresh forum list by
                    ' _ForumId.
                    Dim LoginControl As New PasswordProtection With {.FromFunction = QuasaDex.DataTypes.SiteFunctions.PasswordProtection.tFromFunction.Forum, .RegId = (New DataTypes.SiteFunctions.Forum).ForumList.Find(Function(n) n.ForumId = _ForumId).LoginGroup, .GlobalData = _GlobalData, .IsMobile = _IsMobile, .LanguageId = _LanguageId}
                    sInput.Controls.Add(LoginControl.LoginSiteControl)
                    LoginControl = Nothing
                End If
                CurAccessLevel = Nothing
                Return sInput
            Catch ex As Exception
                Throw New Exception("Unable to create control (Handlers.SiteFunctions.Controls.Forum.WriteNewPost) [" & ProcessStep & "] " & ex.Message, ex)
            End Try
        End Get
    End Property


    ''' <summary>
    ''' Used to get a list of forums that a customer post to.
    ''' </summary>
    ''' <param name="LoginGUID">UserId as GUID</param>
    ''' <returns>List of ForumIds</returns>
    ''' <remarks></remarks>
    Protected Friend Function GetUserForum(LoginGUID As String) As Integer()
        ' Returns the ids of active forums that are open to all (LoginGroup 0) or whose LoginGroup
        ' equals the user's. An unknown or inactive user gives an empty array. Example: a user in
        ' group 4 with forums 1 (group 0), 2 (group 4) and 3 (group 5) gets [1, 2].
        Dim ProcessStep As Integer = 0
        Try
            ProcessStep = 10
            Dim ReturnList As New List(Of Integer)
            Dim UserList As New DataTypes.SiteFunctions.PasswordProtection
            ProcessStep = 20
            If UserList.Users.Exists(Function(n) n.LoginGUID = LoginGUID And n.Active = True) Then
                UserList = UserList.Users.Find(Function(n) n.LoginGUID = LoginGUID And n.Active = True)
            Else
                Return ReturnList.ToArray
            End If

            ProcessStep = 30
            For Each row As QuasaDex.DataTypes.SiteFunctions.Forum In New DataTypes.SiteFunctions.Forum().ForumList.FindAll(Function(n) n.Active = True And (n.LoginGroup = 0 Or n.LoginGroup = UserList.LoginGroup))
                ProcessStep = 40
                ReturnList.Add(row.ForumId)
            Next
            ProcessStep = 50
            Return ReturnList.ToArray
        Catch ex As Exception
            Throw New Exception("Unable to find id (Handlers.SiteFunctions.Controls.Forum.GetUserForum) [" & ProcessStep & "] " & ex.Message, ex)
        End Try
    End Function


    ''' <summary>
    ''' Adds Post to the database.
    ''' </summary>
    ''' <param name="tPost"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function AddPost(ByRef tPost As QuasaDex.DataTypes.SiteFunctions.Forum.Post) As String
        ' Returns an empty string on success and an error text on any failure, because the catch
        ' below turns exceptions into the return value. tPost is changed in place.
        Dim ProcessStep As Integer = 0

        Try
            ProcessStep = 10
            'First check if user can write a post
            Dim CurAccessLevel As New AccessStatus(tPost.ForumId, tPost.CategoryId, tPost.ParentId)
            ProcessStep = 20
            If CurAccessLevel.AllowWrite = False Then Throw New Exception("Not allowed to write!")

            ' Logged-in posts are tied to the account by GUID, with the typed name and mail
            ' cleared. Anonymous posts lose any GUID and must carry a valid mail address.
            If CurAccessLevel.IsLogedin Then
                ProcessStep = 30
                tPost.Name = ""
                tPost.Mail = ""
                tPost.LoginGUID = CurAccessLevel.LoginGUID
            Else
                ProcessStep = 40
                tPost.LoginGUID = ""
                If Not Functions3DG.Mail.SharedFunctions.IsEmail(tPost.Mail) Then
                    Throw New Exception(New ErrorHandler().MailInvalid(tPost.Mail))
                End If
            End If
            ProcessStep = 50
            ' Required lengths: an anonymous name of at least 2 characters, a title of at least 1,
            ' and a body of at least 5. A body of "Hi!" fails.
            If (tPost.LoginGUID.Length = 0 And tPost.Name.Length < 2) Or tPost.Title.Length < 1 Or tPost.Post.Length < 5 Then
                Throw New Exception(New ErrorHandler().FieldDataMissing)
            End If

            ProcessStep = 60
            ' Non-moderators cannot set position, lock or visibility: their posts are forced
            ' active, visible, unlocked and unpinned. Moderators keep the values they sent.
            If Not CurAccessLevel.IsModerator Then
                ProcessStep = 70
                tPost.LockedPosition = 0
                tPost.ReplyLock = False
                tPost.Hidden = False
                tPost.Active = True
            End If

            ProcessStep = 100
            ' The post is saved before any mail is sent, and the mail loop catches errors per
            ' recipient, so a mail failure never undoes the save.
            tPost.Save()

            ProcessStep = 200
            If CurAccessLevel.Subscription = True Then
                'Need to send mail out to all users that subscribes on this forum.

                ProcessStep = 210
                Dim mail As New Functions3DG.Mail.Sender
                'Standard settings
                mail.UseSystemAddress = False
                mail.IsHTML = True
                mail.Priority = Net.Mail.MailPriority.Normal

                '--------------------------------------------------------------------------------------------------
                '--------------------------------------------------------------------------------------------------
                '-------------------------------------------------------------------------------------------- SENDER
                '--------------------------------------------------------------------------------------------------
                '--------------------------------------------------------------------------------------------------
                ProcessStep = 220
                ' The sender name is the site title from the settings.
                mail.FromName = (New DataTypes.Settings(True)).Title
                '--------------------------------------------------------------------------------------------------
                '--------------------------------------------------------------------------------------------------
                '---------------------------------------------------------------------------------------- RECEIVER
                '--------------------------------------------------------------------------------------------------
                '--------------------------------------------------------------------------------------------------
                '--------------------------------------------------------------------------------------------------
                'To add only HTML or NON HTML (include code= HTML, * = Non HTML) and all (* + include code=) = All

                ProcessStep = 230
                Dim t As New QuasaDex.DataTypes.TextsStandard With {.LanguageId = _LanguageId}
                mail.Subject = t.Text(249, 0)

                ' The absolute link is the full host plus the post's URL, with the "~" application
                ' marker removed.
                Dim PostLink As String = Functions3DG.URL.GetFullHost(True, True) & tPost.UrlLink(False).Replace("~", "")
                ' The title and link are encoded before they go into the HTML body.
                mail.Message = t.Text(250, 0) & "<br /><br />" & System.Web.HttpUtility.HtmlEncode(tPost.Title) & "<br /><a href=""" & System.Web.HttpUtility.HtmlAttributeEncode(PostLink) & """>" & System.Web.HttpUtility.HtmlEncode(PostLink) & "</a><br /><br />"

                ProcessStep = 240
                ' Header, CSS, footer and SMTP account all come from the shared mail helper.
                Dim htmlInfo As New QuasaDex.Functions.Mail
                mail.AddHTML = htmlInfo.HasMailextras
                mail.Header = htmlInfo.MailHeader
                mail.CSS = htmlInfo.MailCSS
                mail.Footer = htmlInfo.MailFooter
                mail.SMTP_Account = htmlInfo.MailSettings
                htmlInfo = Nothing

                ProcessStep = 250
                ' Local copies are taken for use inside the lambdas below.
                Dim tmpLoginGUID As String = tPost.LoginGUID
                Dim tmpCategoryId As Integer = tPost.CategoryId
                Dim tmpParentId As Integer = tPost.ParentId
                If tmpParentId = 0 Then
                    tmpParentId = -1                    'A main post has parentid 0, so -1 is used to avoid matching subscriptions without a post when searching for subscribers below.
                End If

                ProcessStep = 260
                ' Recipients are active users with a mail address, other than the author's GUID.
                ' Subscriptions match either the whole category (PostId 0) or the parent thread.
                ' Example: a reply to post 15 in category 7 matches rows (PostId 0, category 7)
                ' and (PostId 15).
                Dim UserList As List(Of DataTypes.SiteFunctions.PasswordProtection) = New DataTypes.SiteFunctions.PasswordProtection().Users.FindAll(Function(n) n.Active = True AndAlso n.Mail.Length > 0 AndAlso n.LoginGUID <> tmpLoginGUID)
                Dim SubscriberList As List(Of DataTypes.SiteFunctions.Forum.Subscription) = New DataTypes.SiteFunctions.Forum.Subscription().Subscriptions.FindAll(Function(n) (n.PostId = 0 And n.CategoryId = tmpCategoryId) Or n.PostId = tmpParentId)

                ' The join pairs each user with each of their matching subscription rows, so one
                ' mail is sent per pair.
                Dim joinUserSub = From tUsers In UserList
                                  Join tSubscribers In SubscriberList
                                  On tUsers.LoginGUID Equals tSubscribers.LoginGUID
                                  Select tUsers, tSubscribers


                ProcessStep = 270
                For Each row In joinUserSub
                    Try
                        ' Addresses must be longer than 6 characters and pass IsEmail. Errors for
                        ' one recipient are caught here so the loop goes on to the others.
                        If (row.tUsers.Mail.Length > 6 AndAlso mail.IsEmail(row.tUsers.Mail)) Then
                            ' Addresses are cleared before each send, so each mail goes to exactly
                            ' one recipient.
                            mail.ClearAddress()
                            mail.AddAddress(row.tUsers.Mail, row.tUsers.FirstName & " " & row.tUsers.LastName, Functions3DG.Mail.Sender.tAddressType.all)
                            mail.SendMail()
                        Else
                            'Faulty email
                        End If
                    Catch ex2 As Exception
                        'Faulty email
                    End Try
                Next

                mail = Nothing
            End If

            ProcessStep = 500
            CurAccessLevel = Nothing
            Return ""

        Catch ex As Exception
            ' The message carries the reached step, for example [20] when writing was refused.
            Return "Error while saving post (Handlers.SiteFunctions.Controls.Forum.AddPost) [" & ProcessStep & "] " & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Updateses thread in database
    ''' </summary>
    ''' <param name="tPost"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function UpdatePost(ByRef tPost As QuasaDex.DataTypes.SiteFunctions.Forum.Post) As String
        ' Only moderators may update, and the post is saved exactly as given, without the field
        ' resets that AddPost applies.
        Dim ProcessStep As Integer = 0
        Try
            ProcessStep = 10
            'First check if user can write a post
            Dim CurAccessLevel As New AccessStatus(tPost.ForumId, tPost.CategoryId, tPost.ParentId)
            ProcessStep = 20
            ' The check uses the post's own forum, category and parent id, so moderator status is
            ' taken from the forum the post claims to belong to.
            If CurAccessLevel.IsModerator = False Then Throw New Exception("Not allowed to update!")

            ProcessStep = 50
            tPost.Save()

            ProcessStep = 100
            Return ""

        Catch ex As Exception
            Return "Unable to save post (Handlers.SiteFunctions.Controls.Forum.UpdatePost) [" & ProcessStep & "] " & ex.Message
        End Try
    End Function

End Class
End Namespace
