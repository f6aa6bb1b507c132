' Holds one page's text in one language (name, description, title and meta fields) and derives its
' culture tag, URL, page type and mobile flag by looking up the shared page and language lists.
' The full set of texts is loaded from the database in one query and kept in the web cache, so
' every instance reads the same list until the cache entry expires or is cleared. URL, PageType
' and IsMobile each remember their result in a private field after the first successful lookup,
' but only for certain values.
Namespace DataTypes
    <Serializable()> _
    Public Class PageText
        ''' <summary>
        ''' Per-instance data provider; only PageTexts uses it, to open the customer connection.
        ''' </summary>
        Dim tData As New QuasaDex.Provider.DataProvider
        Public Sub New()
            Dim fF As New QuasaDex.Functions.Control : fF.CheckCache()
        End Sub

        Private _TextId As Integer
        Private _PageId As Integer
        Private _Language As Integer
        ''' <summary>
        ''' Used as a URL path segment by URL, after lowercasing and UrlCharFix.
        ''' </summary>
        Private _Name As String
        ''' <summary>
        ''' For internal and external link pages this holds the link target; URL rewrites it in
        ''' place with the HTML stripped.
        ''' </summary>
        Private _Description As String


        Public Property TextId() As Integer
            Get
                Return _TextId
            End Get
            Set(ByVal Value As Integer)
                _TextId = Value
            End Set
        End Property
        Public Property PageId() As Integer
            Get
                Return _PageId
            End Get
            Set(ByVal Value As Integer)
                _PageId = Value
            End Set
        End Property
        Public Property Language() As Integer
            Get
                Return _Language
            End Get
            Set(ByVal Value As Integer)
                _Language = Value
            End Set
        End Property
        Public Property Name() As String
            Get
                Return _Name
            End Get
            Set(ByVal Value As String)
                _Name = Value
            End Set
        End Property
        Public Property Description() As String
            Get
                Return _Description
            End Get
            Set(ByVal Value As String)
                _Description = Value
            End Set
        End Property

        Private _Title As String = ""
        Public Property Title() As String
            Get
                Return _Title
            End Get
            Set(ByVal Value As String)
                _Title = Value
            End Set
        End Property
        Private _MetaKeywords As String = ""
        Public Property MetaKeywords() As String
            Get
                Return _MetaKeywords
            End Get
            Set(ByVal Value As String)
                _MetaKeywords = Value
            End Set
        End Property
        Private _MetaDescription As String = ""
        Public Property MetaDescription() As String
            Get
                Return _MetaDescription
            End Get
            Set(ByVal Value As String)
                _MetaDescription = Value
            End Set
        End Property


        Public ReadOnly Property LanguageCulture() As String
            Get
                Try
                    ' Find returns Nothing when no language has this id, so reading GlobalTag then
                    ' throws; the Catch wraps that with the language id for tracing.
                    Return New Language().Languages.Find(Function(n) n.LanguageId = _Language).GlobalTag
                Catch ex As Exception
                    Throw New Exception("Unable to get culture (DataTypes.PageText.LanguageCulture) [L: " & _Language & "]" & ex.Message, ex)
                End Try
            End Get
        End Property


        ''' <summary>
        ''' Stays empty until the first successful calculation, so a call that returns an empty
        ''' string is recalculated on the next read.
        ''' </summary>
        Private _Url As String = ""
        Public ReadOnly Property URL() As String
            Get
                Try
                    If _Url.Length = 0 Then
                        Dim oP As New Page
                        ' Link pages take their URL from the description instead of from the page
                        ' tree.
                        If oP.Pages.Exists(Function(n) n.PageId = _PageId And (n.TypeID = Page.tType.LinkInternal Or n.TypeID = Page.tType.LinkExternal)) Then
                            ' HTML is stripped twice with different flags, then spaces and line
                            ' breaks are removed, leaving a bare link or marker string.
                            _Description = Functions3DG.Security.RemoveHTML(_Description, True, False)
                            _Description = Functions3DG.Security.RemoveHTML(_Description, False, False).Replace(" ", "").Replace(vbCrLf, "")
                            ' A "|pagelink" or "|nomobile" marker, checked case-insensitively,
                            ' means the target must be resolved by the text handler rather than
                            ' used as written.
                            If _Description.ToLower().IndexOf("|pagelink") >= 0 OrElse _Description.ToLower().IndexOf("|nomobile") >= 0 Then
                                Dim TxtH As QuasaDex.Handlers.TextHandler = New QuasaDex.Handlers.TextHandler
                                TxtH.IsMobile = Me.IsMobile
                                ' The pipes are removed before the call, and the text of the
                                ' Literal the handler returns becomes the URL.
                                _Url = CType(TxtH.tcPageLink(_Description.Replace("|", "")), System.Web.UI.WebControls.Literal).Text
                            Else
                                _Url = _Description
                            End If
                            Return _Url
                        Else
                            ' Builds "~/" plus culture, then one segment per ancestor; for example
                            ' culture "en-GB" with a child page under a root page gives
                            ' "~/en-GB/root/child".
                            Dim sUrl As String = "~/"
                            Dim Pages As String = ""
                            sUrl += LanguageCulture
                            ' Starts at this page and climbs through ParentId until it reaches 0,
                            ' which ends the walk at a top-level page.
                            Dim PageLoop As Int32 = _PageId
                            Do Until PageLoop = 0
                                ' The walk returns an empty string as soon as an ancestor is
                                ' missing from the page list or has no text in this language.
                                If Not oP.Pages.Exists(Function(n) n.PageId = PageLoop) Then
                                    Return ""
                                Else
                                    Dim oPP As Page = oP.Pages.Find(Function(n) n.PageId = PageLoop)
                                    If Not oPP.PageTexts.Exists(Function(n) n.Language = _Language) Then Return ""
                                    Dim Segment As String = Functions3DG.Conversion.UrlCharFix(oPP.PageTexts.Find(Function(n) n.Language = _Language).Name.ToLower())
                                    PageLoop = oPP.ParentId.Value
                                    ' Each parent's segment is put in front, so the root comes
                                    ' first even though the walk starts at the leaf.
                                    Pages = "/" & Segment & Pages
                                End If
                            Loop
                            _Url = sUrl & Pages
                            oP = Nothing
                        End If
                    End If
                    Return _Url
                Catch ex As Exception
                    Throw New Exception("Unable to calculate URL (DataTypes.PageText.URL) " & ex.Message, ex)
                End Try
            End Get
        End Property

        ''' <summary>
        ''' Nothing here is the enum's zero value, and that value also marks "not yet looked up" in
        ''' the getter.
        ''' </summary>
        Private _PageType As Page.tType = Nothing
        Protected Friend ReadOnly Property PageType() As Page.tType
            Get
                ' A page whose TypeID is the zero value is looked up again on every read, because
                ' the cached value cannot be told apart from the unset state.
                If _PageType = Nothing Then
                    Try
                        _PageType = New Page().Pages.Find(Function(n) n.PageId = _PageId).TypeID
                    Catch ex As Exception
                        ' A missing page makes Find return Nothing and the property read throw;
                        ' the fallback is returned without being stored, so the lookup is retried
                        ' next time.
                        Return Page.tType.Vanlig
                    End Try
                End If
                Return _PageType
            End Get
        End Property

        Private _IsMobile As Boolean = False
        Protected Friend ReadOnly Property IsMobile() As Boolean
            Get
                ' Only True is remembered; a False result, or a missing page, repeats the lookup
                ' on every read.
                If Not _IsMobile Then
                    Try
                        _IsMobile = New Page().Pages.Find(Function(n) n.PageId = _PageId).IsMobile
                    Catch ex As Exception
                        Return False
                    End Try
                End If
                Return _IsMobile
            End Get
        End Property


        Public ReadOnly Property PageTexts() As List(Of PageText)
            Get
                ' Records the stage reached (1 connect, 2 query, 3 map rows, 4 cache) so the error
                ' message shows where a failure happened.
                Dim dLoop As Int32 = 0
                Try
                    ' The list is reloaded when the cache entry is missing or holds an empty list.
                    If System.Web.HttpContext.Current.Cache("DataTypes.PageTexts") Is Nothing OrElse DirectCast(System.Web.HttpContext.Current.Cache("DataTypes.PageTexts"), List(Of PageText)).Count = 0 Then
                        dLoop = 1
                        tData.SetConnection(Provider.DataProvider.ConnectionType.Customer)
                        tData.objConn.Open()
                        dLoop = 2
                        ' The WHERE filter on tbl_Sites columns keeps only texts whose page
                        ' exists, is active and is not blocked, despite the outer join; rows come
                        ' sorted by page, language, then id.
                        Dim SQL As String = "SELECT tbl_Sites_Text.id, tbl_Sites_Text.Site, tbl_Sites_Text.Language, tbl_Sites_Text.Name, tbl_Sites_Text.Description, " & _
                                            "tbl_Sites_Text.Title, tbl_Sites_Text.MetaKeywords, tbl_Sites_Text.MetaDescription " & _
                                            "FROM tbl_Sites_Text LEFT OUTER JOIN tbl_Sites ON tbl_Sites_Text.Site = tbl_Sites.id " & _
                                            "WHERE (tbl_Sites.Active = 1) AND (tbl_Sites.Blocked = 0) " & _
                                            "ORDER BY tbl_Sites_Text.Site, tbl_Sites_Text.Language, tbl_Sites_Text.id"
                        Dim da As New Data.SqlClient.SqlDataAdapter(SQL, tData.objConn)
                        Dim ds As New Data.DataSet()
                        da.Fill(ds, "tblResult")
                        da.Dispose()
                        tData.objConn.Close()
                        dLoop = 3
                        Dim lstPageTexts As New List(Of PageText)
                        For Each dRow As DataRow In ds.Tables(0).Rows()
                            ' Each new PageText also runs the constructor's cache check.
                            Dim oP As New PageText
                            oP.TextId = dRow("id")
                            oP.PageId = dRow("Site")
                            oP.Language = dRow("Language")
                            ' A DBNull in any mapped column makes the assignment throw, which
                            ' sends the whole load to the Catch.
                            oP.Name = dRow("Name")
                            oP.Description = dRow("Description")
                            oP.Title = dRow("Title")
                            oP.MetaKeywords = dRow("MetaKeywords")
                            oP.MetaDescription = dRow("MetaDescription")
                            lstPageTexts.Add(oP)
                        Next
                        dLoop = 4

                        ' Sliding expiration taken from Functions.Control.CacheExpire with no
                        ' absolute expiry, so the list stays cached while it keeps being read.
                        System.Web.HttpContext.Current.Cache.Insert("DataTypes.PageTexts", lstPageTexts, Nothing, System.Web.Caching.Cache.NoAbsoluteExpiration, Functions.Control.CacheExpire)
                    End If
                    ' The list is read back from the cache rather than returned from the local
                    ' variable, so both branches return the same cached instance.
                    Return DirectCast(System.Web.HttpContext.Current.Cache("DataTypes.PageTexts"), List(Of PageText))
                Catch ex As Exception
                    tData.objConn.Close()
                    Dim Cc As New Functions.Cache
                    ' Clears the cache before rethrowing, so the next read starts from a fresh
                    ' load.
                    Cc.ClearCache()
                    Throw New Exception("Unable to fill list with data from database (DataTypes.PageText.PageTexts) [" & dLoop & "] " & ex.Message, ex)
                Finally
                    ' Runs after the Catch's Close as well; closing an already closed
                    ' SqlConnection does not throw.
                    tData.objConn.Close()
                End Try
            End Get
        End Property


    End Class

End Namespace
