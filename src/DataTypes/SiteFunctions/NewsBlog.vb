' Holds the news/blog settings, their categories, posts and visitor comments, each mapped from one
' database table. Every class reads its whole table once into the ASP.NET cache under a fixed key
' and serves later reads from that shared list until the sliding expiry drops it. Category and
' post URLs are built by finding the active parent NewsBlog in the cached settings list, copying
' its page ids with a language into a fresh instance, and asking NewsBlog.Url for the page address
' before appending a slug. Comments are written through a stored procedure, and Save removes the
' comment cache key so the next read reloads the table.
Imports System.Web

Namespace DataTypes.SiteFunctions

    ''' <summary>
    ''' Each NewsBlog instance is both one row of tbl_NewsBlog_Settings and an entry point:
    ''' NewsBlogList on any instance returns every row, so callers construct a throwaway instance
    ''' just to reach the list.
    ''' </summary>
    <Serializable()> _
    Public Class NewsBlog
        ''' <summary>
        ''' Each instance owns its own provider; the list property sets it to the Customer
        ''' connection, opens objConn for the read and closes it again, both after the fill and in
        ''' Finally.
        ''' </summary>
        Private tData As New QuasaDex.Provider.DataProvider

        ''' <summary>
        ''' Stored as the TypeID column; because the property is backed by an Integer, a database
        ''' value other than 1 or 2 is kept unchanged as an undefined enum value rather than
        ''' rejected.
        ''' </summary>
        Public Enum tType
            News = 1
            Blog = 2
        End Enum

        ''' <summary>
        ''' MenuPlacement starts at 0, so a new instance defaults to Contents until a loaded row
        ''' sets it.
        ''' </summary>
        Public Enum tMenuPlacement
            Contents = 0
            Nav = 1
        End Enum

        ''' <summary>
        ''' CheckCache runs on every construction, including each row object built while loading a
        ''' list, so loading N rows calls it N + 1 times.
        ''' </summary>
        Sub New()
            Dim tControl As New QuasaDex.Functions.Control
            tControl.CheckCache()
        End Sub


        '---------------------------------------------------------------------------
        ' Properties [tbl_NewsBlog_Settings]
        '---------------------------------------------------------------------------
#Region "Properties"
        ''' <summary>
        ''' Not a column of tbl_NewsBlog_Settings and never set by NewsBlogList, so cached rows keep
        ''' 0 here; the category and post Url properties set it only on a fresh copy before calling
        ''' Url.
        ''' </summary>
        Private _LanguageId As Integer
        Public Property LanguageId() As Integer
            Get
                Return _LanguageId
            End Get
            Set(ByVal Value As Integer)
                _LanguageId = Value
            End Set
        End Property

        ''' <summary>
        ''' Filled from the id column; categories and posts refer to a blog through this value.
        ''' </summary>
        Private _NewsBlogId As Integer
        Public Property NewsBlogId() As Integer
            Get
                Return _NewsBlogId
            End Get
            Set(ByVal Value As Integer)
                _NewsBlogId = Value
            End Set
        End Property

        Private _Name As String
        Public Property Name() As String
            Get
                Return _Name
            End Get
            Set(ByVal Value As String)
                _Name = Value
            End Set
        End Property

        ''' <summary>
        ''' Page id of the page that shows this news/blog; 0 means no page, which makes Url return
        ''' an empty string.
        ''' </summary>
        Private _ShowOnPage As Integer = 0
        Public Property ShowOnPage() As Integer
            Get
                Return _ShowOnPage
            End Get
            Set(ByVal Value As Integer)
                _ShowOnPage = Value
            End Set
        End Property

        ''' <summary>
        ''' Optional separate page for mobile requests; 0 means none, and only PageFind then falls
        ''' back to ShowOnPage.
        ''' </summary>
        Private _ShowOnPageMobile As Integer = 0
        Public Property ShowOnPageMobile() As Integer
            Get
                Return _ShowOnPageMobile
            End Get
            Set(ByVal Value As Integer)
                _ShowOnPageMobile = Value
            End Set
        End Property

        ''' <summary>
        ''' Default property, so within the assembly obj(True) picks the page for a mobile request.
        ''' With ShowOnPage 12: ShowOnPageMobile 0 and IsMobile True gives 12, ShowOnPageMobile 15
        ''' gives 15, and IsMobile False gives 12 whatever the mobile value is.
        ''' </summary>
        Protected Friend Default ReadOnly Property PageFind(ByVal IsMobile As Boolean) As Integer
            Get
                Dim ShowOnPageCurrent As Integer
                If IsMobile And _ShowOnPageMobile > 0 Then
                    ShowOnPageCurrent = _ShowOnPageMobile
                Else
                    ShowOnPageCurrent = _ShowOnPage
                End If
                Return ShowOnPageCurrent
            End Get
        End Property

        ''' <summary>
        ''' The getter and setter convert between the Integer field and tType implicitly, so the
        ''' loader can assign the raw column value.
        ''' </summary>
        Private _TypeID As Integer
        Public Property TypeID() As tType
            Get
                Return _TypeID
            End Get
            Set(ByVal Value As tType)
                _TypeID = Value
            End Set
        End Property

        ''' <summary>
        ''' The blog-level flag; a post's CommentsList checks the post's own Comments flag, not this
        ''' one.
        ''' </summary>
        Private _Comments As Boolean
        Public Property Comments() As Boolean
            Get
                Return _Comments
            End Get
            Set(ByVal Value As Boolean)
                _Comments = Value
            End Set
        End Property

        Private _Categories As Boolean
        Public Property Categories() As Boolean
            Get
                Return _Categories
            End Get
            Set(ByVal Value As Boolean)
                _Categories = Value
            End Set
        End Property

        Private _Share As Boolean
        Public Property Share() As Boolean
            Get
                Return _Share
            End Get
            Set(ByVal Value As Boolean)
                _Share = Value
            End Set
        End Property

        Private _Permalink As Boolean
        Public Property Permalink() As Boolean
            Get
                Return _Permalink
            End Get
            Set(ByVal Value As Boolean)
                _Permalink = Value
            End Set
        End Property

        ''' <summary>
        ''' Kept as an Integer and converted to tMenuPlacement in the property, like TypeID.
        ''' </summary>
        Private _MenuPlacement As Integer = 0
        Public Property MenuPlacement() As tMenuPlacement
            Get
                Return _MenuPlacement
            End Get
            Set(ByVal Value As tMenuPlacement)
                _MenuPlacement = Value
            End Set
        End Property

        ''' <summary>
        ''' Category and post URLs are only built for a blog whose Active is True; inactive blogs
        ''' stay in the cached list.
        ''' </summary>
        Private _Active As Boolean
        Public Property Active() As Boolean
            Get
                Return _Active
            End Get
            Set(ByVal Value As Boolean)
                _Active = Value
            End Set
        End Property
#End Region

        ''' <summary>
        ''' Unlike PageFind, this has no fallback. A mobile request with ShowOnPageMobile 0 returns
        ''' an empty string, just like a page id that is not in the page list or a page with no
        ''' text in LanguageId.
        ''' </summary>
        Public ReadOnly Property Url(Optional ByVal IsMobile As Boolean = False) As String
            Get
                ' The device decides which page id is used, with no fallback from mobile to
                ' desktop.
                Dim ShowOnPageCurrent As Integer = 0
                If IsMobile = False Then
                    ShowOnPageCurrent = _ShowOnPage
                Else
                    ShowOnPageCurrent = _ShowOnPageMobile
                End If
                If ShowOnPageCurrent = 0 Then Return ""

                ' A new Page is created only to reach its Pages list.
                Dim tPage As New Page
                ' Exists is checked before Find so a missing page id returns an empty string
                ' instead of dereferencing Nothing on the next lines.
                If tPage.Pages.Exists(Function(n) (n.PageId = ShowOnPageCurrent)) = False Then Return ""
                ' tPage is replaced by the matching element of the list.
                tPage = tPage.Pages.Find(Function(n) (n.PageId = ShowOnPageCurrent))

                ' Same guard for the page text, matched on LanguageId; on an element read straight
                ' from NewsBlogList this looks for language 0, since LanguageId is never loaded.
                If tPage.PageTexts.Exists(Function(n) (n.Language = _LanguageId)) = False Then Return ""
                Return tPage.PageTexts.Find(Function(n) (n.Language = _LanguageId)).URL
            End Get
        End Property

        ''' <summary>
        ''' On a cache miss the whole table is read, mapped to NewsBlog objects, cached and
        ''' returned; on a hit the cached list itself is returned, so all callers share the same
        ''' instances and a change to one element is seen by every later reader until the entry
        ''' expires. iReadStep records how far the load got and ends up in the error message: [0]
        ''' cache read, [1] connection setup or open, [2] query and fill, [3] row mapping, [4] cache
        ''' insert.
        ''' </summary>
        Public ReadOnly Property NewsBlogList() As List(Of NewsBlog)
            Get
                Dim iReadStep As Integer = 0
                Try
                    ' HttpContext.Current is Nothing outside a request, so calling this there
                    ' fails at step [0].
                    Dim tCached As Object = HttpContext.Current.Cache("DataTypes.SiteFunctions.NewsBlog")
                    If tCached Is Nothing Then
                        iReadStep = 1
                        Me.tData.SetConnection(tData.ConnectionType.Customer)

                        Me.tData.objConn.Open()
                        iReadStep = 2
                        ' No WHERE clause: inactive blogs are loaded too, and callers filter on
                        ' Active themselves.
                        Dim sSql As String = "SELECT id, Name, ShowOnPage, ShowOnPageMobile, TypeID, Comments, Categories, Share, Permalink, MenuPlacement, Active FROM tbl_NewsBlog_Settings ORDER BY id"
                        Dim tDA As New SqlClient.SqlDataAdapter(sSql, Me.tData.objConn)
                        Dim tDs As New DataSet
                        ' The single query result is the DataSet's only table, which the loop
                        ' reads as Tables(0).
                        tDA.Fill(tDs, "tblResult")
                        tDA.Dispose()
                        ' Closing here returns the connection before the mapping loop; the Close
                        ' in Finally then runs on an already closed SqlConnection, which
                        ' SqlConnection permits.
                        Me.tData.objConn.Close()

                        iReadStep = 3
                        Dim tList As New List(Of NewsBlog)
                        ' Each column is converted implicitly to the property type, so a NULL in
                        ' any mapped column throws during mapping and is reported with step [3].
                        For Each tRowData As DataRow In tDs.Tables(0).Rows
                            Dim t As New NewsBlog
                            t.NewsBlogId = tRowData("id")
                            t.Name = tRowData("Name")
                            t.ShowOnPage = tRowData("ShowOnPage")
                            t.ShowOnPageMobile = tRowData("ShowOnPageMobile")
                            t.TypeID = tRowData("TypeID")
                            t.Comments = tRowData("Comments")
                            t.Categories = tRowData("Categories")
                            t.Share = tRowData("Share")
                            t.Permalink = tRowData("Permalink")
                            t.MenuPlacement = tRowData("MenuPlacement")
                            t.Active = tRowData("Active")
                            tList.Add(t)
                        Next

                        iReadStep = 4
                        ' No dependency and no absolute expiry; the entry slides, staying alive as
                        ' long as it is read within each CacheExpire window.
                        HttpContext.Current.Cache.Insert("DataTypes.SiteFunctions.NewsBlog", tList, Nothing, Caching.Cache.NoAbsoluteExpiration, QuasaDex.Functions.Control.CacheExpire)
                        ' The freshly built list is returned as the same object that was just
                        ' cached.
                        tCached = tList
                    End If
                    ' tCached is an Object and is converted to List(Of NewsBlog) on return;
                    ' whatever is stored under this key must be that type.
                    Return tCached

                Catch ex As Exception
                    ' The original exception is kept as the inner exception; the bracketed step
                    ' shows where the load stopped.
                    Throw New Exception("Unable to fill list with data from database (DataTypes.SiteFunctions.NewsBlog.NewsBlogList) [" & iReadStep & "] " & ex.Message, ex)

                Finally
                    Me.tData.objConn.Close()

                End Try
            End Get
        End Property


        '---------------------------------------------------------------------------
        ' Category
        '---------------------------------------------------------------------------
        <Serializable()> _
        Public Class NewsBlogCategory
            ''' <summary>
            ''' NewsBlogCategory maps tbl_NewsBlog_Category: each category belongs to one blog
            ''' through NewsBlogId and to one language, and an instance also serves as the entry
            ''' point to the cached NewsBlogCategoryList.
            ''' </summary>
            Private tData As New QuasaDex.Provider.DataProvider

            ''' <summary>
            ''' Calls CheckCache on every construction, like the outer class, including for each
            ''' loaded row.
            ''' </summary>
            Sub New()
                Dim tControl As New QuasaDex.Functions.Control
                tControl.CheckCache()
            End Sub


            '---------------------------------------------------------------------------
            ' Properties [tbl_NewsBlog_Category]
            '---------------------------------------------------------------------------
#Region "Properties"
            ''' <summary>
            ''' Filled from the id column and appended to the URL slug after "-nbc".
            ''' </summary>
            Private _CategoryId As Integer
            Public Property CategoryId() As Integer
                Get
                    Return _CategoryId
                End Get
                Set(ByVal Value As Integer)
                    _CategoryId = Value
                End Set
            End Property

            ''' <summary>
            ''' Links to NewsBlog.NewsBlogId; Url gives an empty string unless that blog exists and
            ''' is Active.
            ''' </summary>
            Private _NewsBlogId As Integer
            Public Property NewsBlogId() As Integer
                Get
                    Return _NewsBlogId
                End Get
                Set(ByVal Value As Integer)
                    _NewsBlogId = Value
                End Set
            End Property

            ''' <summary>
            ''' One language id drives both LanguageName and which page text Url reads from the
            ''' blog's page.
            ''' </summary>
            Private _Language As Integer
            Public Property Language() As Integer
                Get
                    Return _Language
                End Get
                Set(ByVal Value As Integer)
                    _Language = Value
                End Set
            End Property

            ''' <summary>
            ''' Language 0 is treated as no language and gives an empty name without reading the
            ''' language list.
            ''' </summary>
            Public ReadOnly Property LanguageName() As String
                Get
                    If _Language = 0 Then Return ""

                    Dim tLanguage As New Language
                    Return tLanguage.Languages.Find(Function(n) (n.LanguageId = _Language)).Name
                End Get
            End Property

            Private _Name As String
            Public Property Name() As String
                Get
                    Return _Name
                End Get
                Set(ByVal Value As String)
                    _Name = Value
                End Set
            End Property

            ''' <summary>
            ''' Used in the ORDER BY of the list query, after NewsBlogId and Language and before
            ''' Name.
            ''' </summary>
            Private _Sort As Integer
            Public Property Sort() As Integer
                Get
                    Return _Sort
                End Get
                Set(ByVal Value As Integer)
                    _Sort = Value
                End Set
            End Property

            ''' <summary>
            ''' Url does not check this flag; only the parent blog's Active is checked there.
            ''' </summary>
            Private _Active As Boolean
            Public Property Active() As Boolean
                Get
                    Return _Active
                End Get
                Set(ByVal Value As Boolean)
                    _Active = Value
                End Set
            End Property
#End Region

            ''' <summary>
            ''' Example: blog 3 is active with ShowOnPage 12, page 12 has text in language 2 with
            ''' URL "/news", and this category has Name "Sports", CategoryId 7 and Language 2; the
            ''' result is "/news/" followed by UrlCharFix of "Sports-nbc7".
            ''' </summary>
            Public ReadOnly Property Url(Optional ByVal IsMobile As Boolean = False) As String
                Get
                    Dim tResult As String = ""
                    Dim tNewsBlog As New DataTypes.SiteFunctions.NewsBlog
                    ' Exists before Find so a missing or inactive blog gives an empty string
                    ' rather than a Nothing reference on the next lines.
                    If tNewsBlog.NewsBlogList.Exists(Function(n) (n.NewsBlogId = _NewsBlogId And n.Active = True)) = False Then Return ""
                    tNewsBlog = tNewsBlog.NewsBlogList.Find(Function(n) (n.NewsBlogId = _NewsBlogId And n.Active = True))
                    ' List.Find returns the element itself, shared through the cached list, so
                    ' LanguageId is set on a copy. The Url call on the next line reads it.
                    tNewsBlog = New DataTypes.SiteFunctions.NewsBlog With {.ShowOnPage = tNewsBlog.ShowOnPage, .ShowOnPageMobile = tNewsBlog.ShowOnPageMobile, .LanguageId = _Language}

                    ' Empty when the blog has no page for this device, the page is not in the page
                    ' list, or the page has no text in this category's language.
                    tResult = tNewsBlog.Url(IsMobile)
                    ' Stopping here keeps a bare slug from being returned without a page address
                    ' in front of it.
                    If tResult.Length = 0 Then Return ""

                    ' The slug joins the category name and id with "-nbc" before UrlCharFix is
                    ' applied to the whole string.
                    tResult &= "/" & Functions3DG.Conversion.UrlCharFix(_Name & "-nbc" & _CategoryId)
                    Return tResult
                End Get
            End Property
            ''' <summary>
            ''' Default property, so category(True) is the same as Url(True).
            ''' </summary>
            Default Public ReadOnly Property Item(ByVal IsMobile As Boolean) As String
                Get
                    Return Url(IsMobile)
                End Get
            End Property

            ''' <summary>
            ''' The raw Url, empty or not, is passed to UrlLinkFix together with
            ''' AppInfo.TopLevelExtensions.
            ''' </summary>
            Public ReadOnly Property URLlink(Optional ByVal IsMobile As Boolean = False) As String
                Get
                    Return Functions3DG.Conversion.UrlLinkFix(Url(IsMobile), AppInfo.TopLevelExtensions)
                End Get
            End Property

            ''' <summary>
            ''' Shorthand for URLlink(True), visible only within the assembly and derived classes.
            ''' </summary>
            Protected Friend ReadOnly Property URLlinkMobile() As String
                Get
                    Return URLlink(True)
                End Get
            End Property

            ''' <summary>
            ''' Same load-once pattern as NewsBlogList, under its own cache key and with its own
            ''' step numbers; every language and inactive categories are included, so callers filter
            ''' by NewsBlogId, Language and Active.
            ''' </summary>
            Public ReadOnly Property NewsBlogCategoryList() As List(Of NewsBlogCategory)
                Get
                    Dim iReadStep As Integer = 0
                    Try
                        Dim tCached As Object = HttpContext.Current.Cache("DataTypes.SiteFunctions.NewsBlog.NewsBlogCategory")
                        If tCached Is Nothing Then
                            iReadStep = 1
                            Me.tData.SetConnection(tData.ConnectionType.Customer)

                            Me.tData.objConn.Open()
                            iReadStep = 2
                            ' Sorted by blog, then language, then Sort, then Name; List.FindAll
                            ' keeps that order, so a filtered result for one blog and language is
                            ' already in display order.
                            Dim sSql As String = "SELECT id, NewsBlogId, Language, Name, Sort, Active FROM tbl_NewsBlog_Category ORDER BY NewsBlogId, Language, Sort, Name"
                            Dim tDA As New SqlClient.SqlDataAdapter(sSql, Me.tData.objConn)
                            Dim tDs As New DataSet
                            tDA.Fill(tDs, "tblResult")
                            tDA.Dispose()
                            Me.tData.objConn.Close()

                            iReadStep = 3
                            Dim tList As New List(Of NewsBlogCategory)
                            For Each tRowData As DataRow In tDs.Tables(0).Rows
                                Dim t As New NewsBlogCategory
                                t.CategoryId = tRowData("id")
                                t.NewsBlogId = tRowData("NewsBlogId")
                                t.Language = tRowData("Language")
                                t.Name = tRowData("Name")
                                t.Sort = tRowData("Sort")
                                t.Active = tRowData("Active")
                                tList.Add(t)
                            Next

                            iReadStep = 4
                            HttpContext.Current.Cache.Insert("DataTypes.SiteFunctions.NewsBlog.NewsBlogCategory", tList, Nothing, Caching.Cache.NoAbsoluteExpiration, QuasaDex.Functions.Control.CacheExpire)
                            tCached = tList
                        End If
                        Return tCached

                    Catch ex As Exception
                        Throw New Exception("Unable to fill list with data from database (DataTypes.SiteFunctions.NewsBlog.NewsBlogCategory.NewsBlogCategoryList) [" & iReadStep & "] " & ex.Message, ex)

                    Finally
                        Me.tData.objConn.Close()

                    End Try
                End Get
            End Property

        End Class


        '---------------------------------------------------------------------------
        ' Post
        '---------------------------------------------------------------------------
        <Serializable()> _
        Public Class NewsBlogPost
            ''' <summary>
            ''' NewsBlogPost maps tbl_NewsBlog_Posts; each post points to a blog by NewsBlogId and
            ''' to a category by CategoryId, and an instance also serves as the entry point to the
            ''' cached Posts list.
            ''' </summary>
            Private tData As New QuasaDex.Provider.DataProvider

            ''' <summary>
            ''' Calls CheckCache on every construction, like the other classes here.
            ''' </summary>
            Sub New()
                Dim tControl As New QuasaDex.Functions.Control
                tControl.CheckCache()
            End Sub


            '---------------------------------------------------------------------------
            ' Properties [tbl_NewsBlog_Posts]
            '---------------------------------------------------------------------------
#Region "Properties"
            ''' <summary>
            ''' Filled from the id column and appended to the URL slug after "-nbi".
            ''' </summary>
            Private _PostId As Integer
            Public Property PostId() As Integer
                Get
                    Return _PostId
                End Get
                Set(ByVal Value As Integer)
                    _PostId = Value
                End Set
            End Property

            ''' <summary>
            ''' Values below 1 mean no category, so Category returns Nothing and Url returns an
            ''' empty string.
            ''' </summary>
            Private _CategoryId As Integer
            Public Property CategoryId() As Integer
                Get
                    Return _CategoryId
                End Get
                Set(ByVal Value As Integer)
                    _CategoryId = Value
                End Set
            End Property

            ''' <summary>
            ''' Returns the shared instance from the cached category list, or Nothing when
            ''' CategoryId is below 1 or no category has that id; the category's own Active flag is
            ''' not checked.
            ''' </summary>
            Public ReadOnly Property Category() As NewsBlogCategory
                Get
                    If _CategoryId < 1 Then Return Nothing
                    Dim TCategory As New NewsBlogCategory
                    Return TCategory.NewsBlogCategoryList.Find(Function(n) (n.CategoryId = _CategoryId))
                End Get
            End Property

            ''' <summary>
            ''' Links the post to NewsBlog.NewsBlogId; Url needs that blog to exist and be Active.
            ''' </summary>
            Private _NewsBlogId As Integer
            Public Property NewsBlogId() As Integer
                Get
                    Return _NewsBlogId
                End Get
                Set(ByVal Value As Integer)
                    _NewsBlogId = Value
                End Set
            End Property

            ''' <summary>
            ''' Gives the year/month/day path in Url and, in descending order, the order of the
            ''' Posts list.
            ''' </summary>
            Private _DateStart As DateTime
            Public Property DateStart() As DateTime
                Get
                    Return _DateStart
                End Get
                Set(ByVal Value As DateTime)
                    _DateStart = Value
                End Set
            End Property

            Private _DateStop As DateTime
            Public Property DateStop() As DateTime
                Get
                    Return _DateStop
                End Get
                Set(ByVal Value As DateTime)
                    _DateStop = Value
                End Set
            End Property

            Private _Title As String
            Public Property Title() As String
                Get
                    Return _Title
                End Get
                Set(ByVal Value As String)
                    _Title = Value
                End Set
            End Property

            ''' <summary>
            ''' The post body as stored in the table.
            ''' </summary>
            Private _Post As String
            Public Property Post() As String
                Get
                    Return _Post
                End Get
                Set(ByVal Value As String)
                    _Post = Value
                End Set
            End Property

            ''' <summary>
            ''' The post's own switch; when False, CommentsList returns Nothing rather than an empty
            ''' list, so callers must check for Nothing.
            ''' </summary>
            Private _Comments As Boolean
            Public Property Comments() As Boolean
                Get
                    Return _Comments
                End Get
                Set(ByVal Value As Boolean)
                    _Comments = Value
                End Set
            End Property

            Private _Share As Boolean
            Public Property Share() As Boolean
                Get
                    Return _Share
                End Get
                Set(ByVal Value As Boolean)
                    _Share = Value
                End Set
            End Property

            Private _Permalink As Boolean
            Public Property Permalink() As Boolean
                Get
                    Return _Permalink
                End Get
                Set(ByVal Value As Boolean)
                    _Permalink = Value
                End Set
            End Property

            Private _Hidden As Boolean
            Public Property Hidden() As Boolean
                Get
                    Return _Hidden
                End Get
                Set(ByVal Value As Boolean)
                    _Hidden = Value
                End Set
            End Property

            Private _Active As Boolean
            Public Property Active() As Boolean
                Get
                    Return _Active
                End Get
                Set(ByVal Value As Boolean)
                    _Active = Value
                End Set
            End Property
#End Region


            ''' <summary>
            ''' Example: blog 3 is active with ShowOnPage 12, the post's category has Language 2,
            ''' and page 12's text in language 2 has URL "/news"; a post with Title "Opening" and
            ''' PostId 40 gives "/news/", then the year, the month and the day from DateStart
            ''' formatted by IntToString with width 2, each followed by "/", then UrlCharFix of
            ''' "Opening-nbi40".
            ''' </summary>
            Public ReadOnly Property Url(Optional ByVal IsMobile As Boolean = False) As String
                Get
                    Dim tResult As String = ""
                    Dim tNewsBlog As New DataTypes.SiteFunctions.NewsBlog
                    ' The blog lookup is the same as in the category's Url: Exists before Find,
                    ' matching both the id and Active.
                    If tNewsBlog.NewsBlogList.Exists(Function(n) (n.NewsBlogId = _NewsBlogId And n.Active = True)) = False Then Return ""
                    tNewsBlog = tNewsBlog.NewsBlogList.Find(Function(n) (n.NewsBlogId = _NewsBlogId And n.Active = True))
                    ' The language for the blog page comes from the post's category, set on a copy
                    ' as in the category's Url. A post without a category has no URL.
                    If Category Is Nothing Then Return ""
                    tNewsBlog = New DataTypes.SiteFunctions.NewsBlog With {.ShowOnPage = tNewsBlog.ShowOnPage, .ShowOnPageMobile = tNewsBlog.ShowOnPageMobile, .LanguageId = Category.Language}

                    ' Empty when the blog has no page for this device, the page is missing, or it
                    ' has no text in the category's language.
                    tResult = tNewsBlog.Url(IsMobile)
                    ' Stopping here keeps the date path and slug from being returned without a
                    ' page address in front of them.
                    If tResult.Length = 0 Then Return ""

                    ' The year is read from the field and month and day through the property; both
                    ' give the same DateStart value.
                    tResult &= "/" & _DateStart.Year & "/" & Functions3DG.Conversion.IntToString(DateStart.Month, 2) & "/" & Functions3DG.Conversion.IntToString(DateStart.Day, 2) & "/"
                    ' The slug joins the title and the post id with "-nbi" before UrlCharFix is
                    ' applied to the whole string.
                    tResult &= Functions3DG.Conversion.UrlCharFix(_Title & "-nbi" & _PostId)
                    Return tResult
                End Get
            End Property
            ''' <summary>
            ''' Default property, so post(True) is the same as Url(True).
            ''' </summary>
            Default Public ReadOnly Property Item(ByVal IsMobile As Boolean) As String
                Get
                    Return Url(IsMobile)
                End Get
            End Property

            ''' <summary>
            ''' The raw Url, empty or not, is passed to UrlLinkFix together with
            ''' AppInfo.TopLevelExtensions.
            ''' </summary>
            Public ReadOnly Property URLlink(Optional ByVal IsMobile As Boolean = False) As String
                Get
                    Return Functions3DG.Conversion.UrlLinkFix(Url(IsMobile), AppInfo.TopLevelExtensions)
                End Get
            End Property

            ''' <summary>
            ''' FindAll returns a new list but holds the same cached comment instances; only active
            ''' comments for this PostId are kept, newest first because of the comment query's
            ''' order, and ParentId is not filtered, so all of the post's comments come back in one
            ''' flat list.
            ''' </summary>
            Public ReadOnly Property CommentsList() As List(Of NewsBlogComment)
                Get
                    If _Comments = False Then Return Nothing
                    Dim tComment As New NewsBlogComment
                    Return tComment.Comments.FindAll(Function(n) (n.PostId = _PostId And n.Active = True))
                End Get
            End Property

            ''' <summary>
            ''' Same load-once pattern as the other lists, under its own cache key; posts of every
            ''' blog are included, hidden and inactive ones too, so callers filter on NewsBlogId,
            ''' Active and Hidden themselves.
            ''' </summary>
            Public ReadOnly Property Posts() As List(Of NewsBlogPost)
                Get
                    Dim iReadStep As Integer = 0
                    Try
                        Dim tCached As Object = HttpContext.Current.Cache("DataTypes.SiteFunctions.NewsBlog.NewsBlogPost")
                        If tCached Is Nothing Then
                            iReadStep = 1
                            Me.tData.SetConnection(tData.ConnectionType.Customer)

                            Me.tData.objConn.Open()
                            iReadStep = 2
                            Dim sSql As String = "SELECT id, CategoryId, NewsBlogId, DateStart, DateStop, Title, Post, Comments, Share, Permalink, Hidden, Active"
                            ' Newest DateStart first, and for equal start dates the higher id
                            ' first, so the order is fully determined.
                            sSql &= " FROM tbl_NewsBlog_Posts ORDER BY DateStart DESC, id DESC"
                            Dim tDA As New SqlClient.SqlDataAdapter(sSql, Me.tData.objConn)
                            Dim tDs As New DataSet
                            tDA.Fill(tDs, "tblResult")
                            tDA.Dispose()
                            Me.tData.objConn.Close()

                            iReadStep = 3
                            Dim tList As New List(Of NewsBlogPost)
                            For Each tRowData As DataRow In tDs.Tables(0).Rows
                                Dim t As New NewsBlogPost
                                t.PostId = tRowData("id")
                                t.CategoryId = tRowData("CategoryId")
                                t.NewsBlogId = tRowData("NewsBlogId")
                                t.DateStart = tRowData("DateStart")
                                t.DateStop = tRowData("DateStop")
                                t.Title = tRowData("Title")
                                t.Post = tRowData("Post")
                                t.Comments = tRowData("Comments")
                                t.Share = tRowData("Share")
                                t.Permalink = tRowData("Permalink")
                                t.Hidden = tRowData("Hidden")
                                t.Active = tRowData("Active")
                                tList.Add(t)
                            Next

                            iReadStep = 4
                            HttpContext.Current.Cache.Insert("DataTypes.SiteFunctions.NewsBlog.NewsBlogPost", tList, Nothing, Caching.Cache.NoAbsoluteExpiration, QuasaDex.Functions.Control.CacheExpire)
                            tCached = tList
                        End If
                        Return tCached

                    Catch ex As Exception
                        Throw New Exception("Unable to fill list with data from database (DataTypes.SiteFunctions.NewsBlog.NewsBlogPost.Posts) [" & iReadStep & "] " & ex.Message, ex)

                    Finally
                        Me.tData.objConn.Close()

                    End Try
                End Get
            End Property

        End Class


        '---------------------------------------------------------------------------
        ' Comment
        '---------------------------------------------------------------------------
        <Serializable()> _
        Public Class NewsBlogComment
            ''' <summary>
            ''' NewsBlogComment maps tbl_NewsBlog_Comments; it is the only class here that writes,
            ''' through Save, and it also serves as the entry point to the cached Comments list.
            ''' </summary>
            Private tData As New QuasaDex.Provider.DataProvider

            ''' <summary>
            ''' Calls CheckCache on every construction, like the other classes here.
            ''' </summary>
            Sub New()
                Dim tControl As New QuasaDex.Functions.Control
                tControl.CheckCache()
            End Sub


            '---------------------------------------------------------------------------
            ' Properties [tbl_NewsBlog_Comments]
            '---------------------------------------------------------------------------
#Region "Properties"
            Private _CommentId As Integer
            Public Property CommentId() As Integer
                Get
                    Return _CommentId
                End Get
                Set(ByVal Value As Integer)
                    _CommentId = Value
                End Set
            End Property

            ''' <summary>
            ''' Defaults to 0 for a new comment; it is loaded and saved, but CommentsList does not
            ''' filter on it.
            ''' </summary>
            Private _ParentId As Integer = 0
            Public Property ParentId() As Integer
                Get
                    Return _ParentId
                End Get
                Set(ByVal Value As Integer)
                    _ParentId = Value
                End Set
            End Property

            Private _PostId As Integer
            Public Property PostId() As Integer
                Get
                    Return _PostId
                End Get
                Set(ByVal Value As Integer)
                    _PostId = Value
                End Set
            End Property

            ''' <summary>
            ''' Gives the newest-first order of comments within each post in the list query.
            ''' </summary>
            Private _DateComment As DateTime
            Public Property DateComment() As DateTime
                Get
                    Return _DateComment
                End Get
                Set(ByVal Value As DateTime)
                    _DateComment = Value
                End Set
            End Property

            Private _Name As String
            Public Property Name() As String
                Get
                    Return _Name
                End Get
                Set(ByVal Value As String)
                    _Name = Value
                End Set
            End Property

            Private _Mail As String
            Public Property Mail() As String
                Get
                    Return _Mail
                End Get
                Set(ByVal Value As String)
                    _Mail = Value
                End Set
            End Property

            Private _Title As String
            Public Property Title() As String
                Get
                    Return _Title
                End Get
                Set(ByVal Value As String)
                    _Title = Value
                End Set
            End Property

            ''' <summary>
            ''' Held in memory exactly as loaded or assigned; Save passes it through SafeHTML with
            ''' the second argument True, unlike the other text fields, and CommentNoHtml gives a
            ''' RemoveHTML version.
            ''' </summary>
            Private _Comment As String
            Public Property Comment() As String
                Get
                    Return _Comment
                End Get
                Set(ByVal Value As String)
                    _Comment = Value
                End Set
            End Property

            ''' <summary>
            ''' Computed anew on every read from the current Comment value; nothing is cached.
            ''' </summary>
            Public ReadOnly Property CommentNoHtml() As String
                Get
                    Return Functions3DG.Security.RemoveHTML(_Comment, False, False)
                End Get
            End Property

            ''' <summary>
            ''' Starts as "" so the Length check in Save works on a new comment without a Nothing
            ''' check.
            ''' </summary>
            Private _IP As String = ""
            Public Property IP() As String
                Get
                    Return _IP
                End Get
                Set(ByVal Value As String)
                    _IP = Value
                End Set
            End Property

            Private _Active As Boolean
            Public Property Active() As Boolean
                Get
                    Return _Active
                End Get
                Set(ByVal Value As Boolean)
                    _Active = Value
                End Set
            End Property
#End Region


            ''' <summary>
            ''' Same load-once pattern as the other lists, under the key that Save removes; sorted
            ''' by PostId and then newest DateComment first, with every post's comments, inactive
            ''' ones included.
            ''' </summary>
            Public ReadOnly Property Comments() As List(Of NewsBlogComment)
                Get
                    Dim iReadStep As Integer = 0
                    Try
                        Dim tCached As Object = HttpContext.Current.Cache("DataTypes.SiteFunctions.NewsBlog.NewsBlogComment")
                        If tCached Is Nothing Then
                            iReadStep = 1
                            Me.tData.SetConnection(tData.ConnectionType.Customer)

                            Me.tData.objConn.Open()
                            iReadStep = 2
                            Dim sSql As String = "SELECT id, PostId, DateComment, Name, Mail, Title, Comment, IP, Active, ParentId"
                            sSql &= " FROM tbl_NewsBlog_Comments ORDER BY PostId, DateComment DESC"
                            Dim tDA As New SqlClient.SqlDataAdapter(sSql, Me.tData.objConn)
                            Dim tDs As New DataSet
                            tDA.Fill(tDs, "tblResult")
                            tDA.Dispose()
                            Me.tData.objConn.Close()

                            iReadStep = 3
                            Dim tList As New List(Of NewsBlogComment)
                            For Each tRowData As DataRow In tDs.Tables(0).Rows
                                Dim t As New NewsBlogComment
                                t.CommentId = tRowData("id")
                                t.PostId = tRowData("PostId")
                                t.DateComment = tRowData("DateComment")
                                t.Name = tRowData("Name")
                                t.Mail = tRowData("Mail")
                                t.Title = tRowData("Title")
                                t.Comment = tRowData("Comment")
                                t.IP = tRowData("IP")
                                t.Active = tRowData("Active")
                                t.ParentId = tRowData("ParentId")
                                tList.Add(t)
                            Next

                            iReadStep = 4
                            HttpContext.Current.Cache.Insert("DataTypes.SiteFunctions.NewsBlog.NewsBlogComment", tList, Nothing, Caching.Cache.NoAbsoluteExpiration, QuasaDex.Functions.Control.CacheExpire)
                            tCached = tList
                        End If
                        Return tCached

                    Catch ex As Exception
                        Throw New Exception("Unable to fill list with data from database (DataTypes.SiteFunctions.NewsBlog.NewsBlogComment.Comments) [" & iReadStep & "] " & ex.Message, ex)

                    Finally
                        Me.tData.objConn.Close()

                    End Try
                End Get
            End Property

            ''' <summary>
            ''' Opens the Customer connection, calls spNewsBlog_Comments_Save with every field as a
            ''' typed parameter, executes, closes, and only then removes the comment cache entry so
            ''' the next Comments read reloads the table. A failure at any step skips the cache
            ''' removal, so the cached list stays as it was; the bracketed step in the error message
            ''' tells which stage failed.
            ''' </summary>
            Public Sub Save()
                Dim iReadStep As Integer = 0
                Try
                    iReadStep = 1
                    Dim tCmd As New SqlClient.SqlCommand
                    Me.tData.SetConnection(tData.ConnectionType.Customer)
                    Me.tData.objConn.Open()

                    iReadStep = 2
                    tCmd.Connection = Me.tData.objConn
                    ' The command runs the stored procedure by name, so the parameter names below
                    ' have to match the procedure's parameters.
                    tCmd.CommandType = CommandType.StoredProcedure
                    tCmd.CommandText = "spNewsBlog_Comments_Save"

                    iReadStep = 3
                    ' The current CommentId is always sent as @iId, whether or not the comment has
                    ' been stored before.
                    tCmd.Parameters.Add("@iId", SqlDbType.Int).Value = _CommentId
                    tCmd.Parameters.Add("@PostId", SqlDbType.Int).Value = _PostId
                    ' Name, Mail and Title go through SafeHTML with both flags False, while
                    ' Comment below passes True as the second argument; the instance fields keep
                    ' their unprocessed values.
                    tCmd.Parameters.Add("@Name", SqlDbType.NVarChar).Value = Functions3DG.Security.SafeHTML(_Name, False, False)
                    tCmd.Parameters.Add("@Mail", SqlDbType.NVarChar).Value = Functions3DG.Security.SafeHTML(_Mail, False, False)
                    tCmd.Parameters.Add("@Title", SqlDbType.NVarChar).Value = Functions3DG.Security.SafeHTML(_Title, False, False)
                    tCmd.Parameters.Add("@Comment", SqlDbType.NText).Value = Functions3DG.Security.SafeHTML(_Comment, True, False)
                    ' An IP shorter than two characters, including the initial "", is replaced by
                    ' the request's UserHostAddress, and the field is updated, so a second Save of
                    ' the same instance sends the same address.
                    If _IP.Length < 2 Then _IP = HttpContext.Current.Request.UserHostAddress
                    tCmd.Parameters.Add("@IP", SqlDbType.NVarChar).Value = _IP
                    tCmd.Parameters.Add("@Active", SqlDbType.Bit).Value = _Active
                    tCmd.Parameters.Add("@ParentId", SqlDbType.Int).Value = _ParentId
                    iReadStep = 4
                    tCmd.Parameters.Add("return_value", SqlDbType.Int).Direction = ParameterDirection.ReturnValue

                    iReadStep = 5
                    ' Executed before the cache key is removed, so an exception here leaves the
                    ' cached list untouched.
                    tCmd.ExecuteNonQuery()
                    Me.tData.objConn.Close()

                    iReadStep = 6
                    ' Only the comment list is invalidated; posts, categories and settings stay
                    ' cached, and any list reference obtained before this call still holds the old
                    ' comments.
                    HttpContext.Current.Cache.Remove("DataTypes.SiteFunctions.NewsBlog.NewsBlogComment")

                Catch ex As Exception
                    ' The original exception is kept as the inner exception; the step number shows
                    ' whether opening, building parameters, executing or cache removal failed.
                    Throw New Exception("Unable to save data to database (DataTypes.SiteFunctions.NewsBlog.NewsBlogComment.Save) [" & iReadStep & "] " & ex.Message, ex)

                Finally
                    Me.tData.objConn.Close()

                End Try
            End Sub

        End Class

    End Class

End Namespace
