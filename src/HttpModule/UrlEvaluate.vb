' Turns an incoming request path into either an internal rewrite target or a redirect, reporting
' the outcome through UrlTo and Action. The caller fills UrlFrom, UrlFromFull and App, then calls
' the check functions, each returning True once it has set UrlTo and Action.
' RedirectionServiceCheck, RedirectionSyncCheck and HostCheck produce absolute redirect URLs,
' FirstPageCheck redirects to a start page, and Evaluate resolves content URLs to "~/Default.aspx"
' query strings. The checks share lazily loaded site data, the mobile flag held as a string, and
' the language chosen by SetLanguage. HostCheck can change both _IsMobile and _UrlFrom, and
' UrlCheck caches its value on first read, so the path must be final before Evaluate runs.
Option Strict On
Imports System.Web
Imports QuasaDex.Handlers

Namespace HttpModule


    ''' <summary>
    ''' One instance carries the state of one evaluation. The lazily filled caches below are never
    ''' cleared here; only SetLanguage replaces _Language and Evaluate replaces tPageText. An
    ''' instance reused for another URL would therefore keep the old UrlCheck and domain.
    ''' </summary>
    Public Class UrlEvaluate

#Region "Private classes"
        ''' <summary>
        ''' Supplies the fixed path segments for account and webshop URLs. SetLanguage sets its
        ''' LanguageId, so segments read in Evaluate follow the request's language.
        ''' </summary>
        Private tUrlStandard As New QuasaDex.DataTypes.UrlStandard

        Private _SiteFunctions As QuasaDex.DataTypes.Settings.SiteFunctions = Nothing
        ''' <summary>
        ''' Created on first read with the argument False. Every optional branch asks it through
        ''' IsFunctionAllowed before touching that feature's data.
        ''' </summary>
        Private ReadOnly Property tSiteFunctions As QuasaDex.DataTypes.Settings.SiteFunctions
            Get
                If _SiteFunctions Is Nothing Then
                    _SiteFunctions = New QuasaDex.DataTypes.Settings.SiteFunctions(False)
                End If
                Return _SiteFunctions
            End Get
        End Property

        Private _Pages As QuasaDex.DataTypes.Page = Nothing
        ''' <summary>
        ''' Loaded once and used by the NewsBlog and webshop branches and by BuildFirstpageString to
        ''' find the start page for the current mobile flag.
        ''' </summary>
        Private ReadOnly Property tPages As QuasaDex.DataTypes.Page
            Get
                If _Pages Is Nothing Then
                    _Pages = New QuasaDex.DataTypes.Page
                End If
                Return _Pages
            End Get
        End Property

        Private _PageText As QuasaDex.DataTypes.PageText = Nothing
        ''' <summary>
        ''' Writable because Evaluate replaces the loaded list holder with a single matched entry.
        ''' Every later read of tPageText.PageTexts in the same call runs on whatever object was
        ''' assigned last.
        ''' </summary>
        Private Property tPageText As QuasaDex.DataTypes.PageText
            Get
                If _PageText Is Nothing Then
                    _PageText = New QuasaDex.DataTypes.PageText
                End If
                Return _PageText
            End Get
            Set(value As QuasaDex.DataTypes.PageText)
                _PageText = value
            End Set
        End Property

        ''' <summary>
        ''' Starts as a plain Language used for its Languages list. SetLanguage overwrites it with
        ''' the entry matching the URL, so LanguageId and GlobalTag only reflect the request after
        ''' SetLanguage has run.
        ''' </summary>
        Private _Language As QuasaDex.DataTypes.Language = Nothing
        Private ReadOnly Property tLanguage As QuasaDex.DataTypes.Language
            Get
                If _Language Is Nothing Then
                    _Language = New QuasaDex.DataTypes.Language
                End If
                Return _Language
            End Get
        End Property

        Private _SiteDomains As QuasaDex.DataTypes.Site.Domains = Nothing
        ''' <summary>
        ''' Resolves to the domain entry for the host being requested. The list is reached through a
        ''' fresh Domains object, and the object is then replaced by the match.
        ''' </summary>
        Private ReadOnly Property tSiteDomains As QuasaDex.DataTypes.Site.Domains
            Get
                If _SiteDomains Is Nothing Then
                    _SiteDomains = New QuasaDex.DataTypes.Site.Domains
                    ' Domain must equal the full host exactly, while protocol is compared
                    ' lowercased and trimmed against the request scheme; for example, " HTTPS "
                    ' matches https. When nothing matches, Find yields Nothing, so the lookup
                    ' reruns on every read and the member access that follows throws, which the
                    ' callers wrap in their own exception.
                    _SiteDomains = _SiteDomains.dnl.Find(Function(n) n.Domain = Functions3DG.URL.GetFullHost(False, False) AndAlso n.protocol.ToLower.Trim = HttpContext.Current.Request.Url.Scheme.ToLower.Trim)
                End If
                Return _SiteDomains
            End Get
        End Property

        Private _SiteSettings As QuasaDex.DataTypes.Settings = Nothing
        Private ReadOnly Property tSiteSettings As QuasaDex.DataTypes.Settings
            Get
                If _SiteSettings Is Nothing Then
                    _SiteSettings = New QuasaDex.DataTypes.Settings(True)
                End If
                Return _SiteSettings
            End Get
        End Property

#End Region

#Region "Private methods"

        ''' <summary>
        ''' Takes no arguments; all input arrives through the properties.
        ''' </summary>
        Public Sub New()

        End Sub

        ''' <summary>
        ''' Holds the numeric ids read from a legacy query string, one slot per tRequestData value.
        ''' The upper bound of 5 gives six slots, of which indexes 0 to 4 are addressed.
        ''' </summary>
        Private _requestData(5) As Long

        ''' <summary>
        ''' Maps an enum member to its array slot, so requestData(tRequestData.KID) reads index 3.
        ''' </summary>
        Private Property requestData(thisType As tRequestData) As Long
            Get
                Return _requestData(CInt(thisType))
            End Get
            Set(value As Long)
                _requestData(CInt(thisType)) = value
            End Set
        End Property

        ''' <summary>
        ''' The declaration order fixes each id's slot in _requestData.
        ''' </summary>
        Private Enum tRequestData
            FID
            HID
            HSID
            KID
            PID
        End Enum

        Private _UrlFromFull As String
        ''' <summary>
        ''' The complete requested URL. RedirectionServiceCheck matches rules against it, and
        ''' RedirectionSyncCheck tests it for the "/system/ … .asp?" form.
        ''' </summary>
        Property UrlFromFull() As String
            Get
                Return _UrlFromFull
            End Get
            Set(ByVal value As String)
                _UrlFromFull = value
            End Set
        End Property

        Private _UrlFrom As String
        ''' <summary>
        ''' The app-relative path starting with "~/", as the comparisons with "~/default.aspx" and
        ''' the split in SetLanguage expect; for example, "~/en/page.htm" splits into "~", "en" and
        ''' "page.htm".
        ''' </summary>
        Property UrlFrom() As String
            Get
                Return _UrlFrom
            End Get
            Set(ByVal value As String)
                _UrlFrom = value
            End Set
        End Property

        Private _UrlTo As String
        ''' <summary>
        ''' The result. It is either a rewrite target of the form "~/Default.aspx?…" or, for
        ''' redirects, a full URL, or a domain-relative path when no main domain exists.
        ''' </summary>
        Property UrlTo() As String
            Get
                Return _UrlTo
            End Get
            Set(ByVal value As String)
                _UrlTo = value
            End Set
        End Property

        Private _Action As ActionType
        ''' <summary>
        ''' Tells the caller how to use UrlTo. Evaluate resets it to Rewrite, and the redirect
        ''' checks set one of the two redirect kinds.
        ''' </summary>
        Property Action() As ActionType
            Get
                Return _Action
            End Get
            Set(ByVal value As ActionType)
                _Action = value
            End Set
        End Property

        Private _UrlCheck As String = ""
        ''' <summary>
        ''' Removes everything from the last dot of the path part onward, which also drops the
        ''' query. Example: for "~/en/about.htm?x=1" the path part is "~/en/about.htm", its last dot
        ''' sits at index 10, and the result is "~/en/about". A path without a dot keeps the whole
        ''' UrlFrom, query included. The value is cached while it is non-empty, so later changes to
        ''' _UrlFrom are not seen.
        ''' </summary>
        Private ReadOnly Property UrlCheck() As String
            Get
                If _UrlCheck.Length = 0 Then
                    If _UrlFrom.Split(CChar("?"))(0).IndexOf(".") >= 0 Then
                        _UrlCheck = _UrlFrom.Substring(0, _UrlFrom.Split(CChar("?"))(0).LastIndexOf("."))
                    Else
                        _UrlCheck = _UrlFrom
                    End If
                End If
                Return _UrlCheck
            End Get
        End Property

        Private _IsMobile As String = CStr(False)
        ''' <summary>
        ''' Holds "True" or "False" as produced by CStr(Boolean). Each use converts it back with
        ''' CBool, so an assigned string must be one CBool accepts or the checks throw. UrlBuilder
        ''' emits it lowercased.
        ''' </summary>
        Property IsMobile() As String
            Get
                Return _IsMobile
            End Get
            Set(ByVal value As String)
                _IsMobile = value
            End Set
        End Property

        Private _App As HttpApplication = Nothing
        ''' <summary>
        ''' Request source for the query string reads in RedirectionSyncCheck, the only member that
        ''' uses it, so it must be set before that call.
        ''' </summary>
        Protected Friend Property App() As HttpApplication
            Get
                Return _App
            End Get
            Set(value As HttpApplication)
                _App = value
            End Set
        End Property

#End Region

#Region "Dataroutines"

#Region "Evaluate"

        ''' <summary>
        ''' Returns True when an enabled redirection rule matches both URL forms and yields a
        ''' target. The pointer value records the last step reached and goes into the exception
        ''' message to locate a failure.
        ''' </summary>
        Protected Friend Function RedirectionServiceCheck() As Boolean
            Dim pointer As Integer = 0
            Try

                pointer = 10
                If Not tSiteFunctions.IsFunctionAllowed(SiteFunctionType.Url_Redirection_Service) Then Return False

                pointer = 20
                Dim tRedirectionService As New QuasaDex.DataTypes.SiteFunctions.RedirectionService

                pointer = 30
                ' Each rule is tested by calling its indexed default member with the full URL and
                ' the relative path; that member holds the matching logic.
                If tRedirectionService.RedirectionList.Exists(Function(n) n(UrlFromFull, UrlFrom)) Then

                    pointer = 100
                    tRedirectionService = tRedirectionService.RedirectionList.Find(Function(n) n(UrlFromFull, UrlFrom))

                    pointer = 110
                    Action = If(tRedirectionService.Type = DataTypes.SiteFunctions.RedirectionService.tType.PermanentRedirect, HttpModule.UrlEvaluate.ActionType.RedirectPermanent, HttpModule.UrlEvaluate.ActionType.RedirectTemporary)

                    pointer = 200
                    ' An empty target means the start page. The "~" is stripped so a path such as
                    ' "~/en/start.htm" becomes "/en/start.htm" after the main domain, and
                    ' BuildFirstpageString(True) appends the primary extension.
                    If tRedirectionService.UrlTo.Length = 0 Then _UrlTo = GetMainDomain() & BuildFirstpageString(True).Replace("~", "")

                    pointer = 210
                    ' These tests are separate Ifs rather than one chain. A target starting with
                    ' "http" is used as is, and one starting with "/" gets the main domain in
                    ' front. A target of none of the recognised forms leaves _UrlTo as it was.
                    If tRedirectionService.UrlTo.ToLower.StartsWith("http") Then _UrlTo = tRedirectionService.UrlTo

                    pointer = 220
                    If tRedirectionService.UrlTo.ToLower.StartsWith("/") Then _UrlTo = GetMainDomain() & tRedirectionService.UrlTo

                    pointer = 230
                    ' A "|pagelink…" target is lowercased and stripped of every "|" before being
                    ' handed to TextHandler. The handler's Literal text is then lowercased,
                    ' cleared of "~", and placed after the main domain.
                    If tRedirectionService.UrlTo.ToLower.StartsWith("|pagelink") Then
                        pointer = 300
                        _UrlTo = GetMainDomain() & DirectCast(New Handlers.TextHandler With {.IsMobile = CBool(IsMobile)}.tcPageLink(tRedirectionService.UrlTo.ToLower.Replace("|", "")), Web.UI.WebControls.Literal).Text.ToLower.Replace("~", "")
                    End If

                    pointer = 400
                    ' Only a non-empty _UrlTo counts as a hit, so the rule's counter is
                    ' incremented only when a redirect will actually be returned.
                    If Not String.IsNullOrEmpty(_UrlTo) Then
                        tRedirectionService.AddCount()
                        Return True
                    End If

                End If

                pointer = 500
                tRedirectionService = Nothing

                Return False

            Catch ex As Exception
                ' Wraps the failure with the host, the relative path and the pointer, keeping the
                ' original exception as inner.
                Throw New Exception("Error evaluating redirectionservice (HttpModule.UrlEvaluate.RedirectionServiceCheck) (H:" & Functions3DG.URL.GetFullHost(False, False) & " U: " & _UrlFrom & ") [" & pointer & "] " & ex.Message, ex)
            End Try
        End Function

        ''' <summary>
        ''' Redirects legacy URLs to their new location. It only acts when the full URL contains
        ''' "/system/" followed later by ".asp?" and sync records exist. It reads the legacy ids
        ''' from the query string and maps them through the sync list to local ids. It then takes
        ''' the local record's URL in the first language that has one. Product beats category, which
        ''' beats page.
        ''' </summary>
        Protected Friend Function RedirectionSyncCheck() As Boolean
            Dim pointer As Integer = 0
            Try

                pointer = 10
                If Text.RegularExpressions.Regex.IsMatch(UrlFromFull, ".*(/system/)+.*(\.asp\?)+.*") Then
                    pointer = 20
                    Dim tSync As New QuasaDex.DataTypes.Sync
                    If tSync.SyncList.Count > 0 Then
                        pointer = 100
                        ' The current domain's Mobile flag decides which URL variant the product
                        ' and category texts return. The page branch later replaces it with the
                        ' page's own flag.
                        IsMobile = CStr(tSiteDomains.Mobile)

                        ' A missing or non-numeric value becomes 0, and a numeric one is converted
                        ' with CLng. The same rule applies to hid, hsid and pid.
                        requestData(tRequestData.FID) = If(App.Request.QueryString("fid") Is Nothing,
                                                            0,
                                                                If(IsNumeric(App.Request.QueryString("fid")),
                                                                    CLng(App.Request.QueryString("fid")),
                                                                    0))

                        requestData(tRequestData.HID) = If(App.Request.QueryString("hid") Is Nothing,
                                                            0,
                                                                If(IsNumeric(App.Request.QueryString("hid")),
                                                                    CLng(App.Request.QueryString("hid")),
                                                                   0))

                        requestData(tRequestData.HSID) = If(App.Request.QueryString("hsid") Is Nothing,
                                                            0,
                                                                If(IsNumeric(App.Request.QueryString("hsid")),
                                                                   CLng(App.Request.QueryString("hsid")),
                                                                    0))

                        ' Each menu level present with a numeric value overwrites HSID in turn, so
                        ' the deepest level wins. Example: hsid=4&actmenu=7&actsubmenu=9 leaves
                        ' HSID at 9.
                        If App.Request.QueryString("actmenu") IsNot Nothing AndAlso IsNumeric(App.Request.QueryString("actmenu")) Then requestData(tRequestData.HSID) = CLng(App.Request.QueryString("actmenu"))
                        If App.Request.QueryString("actsubmenu") IsNot Nothing AndAlso IsNumeric(App.Request.QueryString("actsubmenu")) Then requestData(tRequestData.HSID) = CLng(App.Request.QueryString("actsubmenu"))
                        If App.Request.QueryString("actsubsubmenu") IsNot Nothing AndAlso IsNumeric(App.Request.QueryString("actsubsubmenu")) Then requestData(tRequestData.HSID) = CLng(App.Request.QueryString("actsubsubmenu"))
                        If App.Request.QueryString("actsubsubsubmenu") IsNot Nothing AndAlso IsNumeric(App.Request.QueryString("actsubsubsubmenu")) Then requestData(tRequestData.HSID) = CLng(App.Request.QueryString("actsubsubsubmenu"))

                        pointer = 110
                        ' kid may be an underscore-separated chain, and only its last part is
                        ' used. Example: "3_17_42" gives 42, while "3_x" gives 0.
                        requestData(tRequestData.KID) = If(App.Request.QueryString("kid") Is Nothing,
                                                           0,
                                                                If(IsNumeric(App.Request.QueryString("kid").ToString.Split(New Char() {"_"c}).ToList.Last),
                                                                   CLng(App.Request.QueryString("kid").ToString.Split(New Char() {"_"c}).ToList.Last),
                                                                   0))

                        pointer = 120
                        requestData(tRequestData.PID) = If(App.Request.QueryString("pid") Is Nothing,
                                                           0,
                                                                If(IsNumeric(App.Request.QueryString("pid")),
                                                                   CLng(App.Request.QueryString("pid")),
                                                                    0))
                        Dim UrlFromSyncDb As String = ""
                        pointer = 150

                        'Product
                        If requestData(tRequestData.PID) <> 0 AndAlso requestData(tRequestData.PID) > 0 AndAlso tSync.SyncList.Exists(Function(n) n.SyncDbFID = requestData(tRequestData.FID) And n.SyncDbHID = requestData(tRequestData.HID) And n.SyncType = QuasaDex.DataTypes.Sync.tSyncType.Import_Gismo_Webshop_Product And n.SyncDbId = requestData(tRequestData.PID)) Then
                            pointer = 200
                            Dim ProductDbId As Integer = CInt(tSync.SyncList.Find(Function(n) n.SyncDbFID = requestData(tRequestData.FID) And n.SyncDbHID = requestData(tRequestData.HID) And n.SyncType = QuasaDex.DataTypes.Sync.tSyncType.Import_Gismo_Webshop_Product And n.SyncDbId = requestData(tRequestData.PID)).ThisDbId)
                            pointer = 210
                            If ProductDbId > 0 Then
                                pointer = 220
                                Dim tWebshopProduct As New QuasaDex.DataTypes.Webshop.Product
                                ' Queries the product table for the mapped local id and reads only
                                ' the first returned row into tWebshopProduct.
                                With tWebshopProduct.ProductsDataTable(QuasaDex.DataTypes.Webshop.Product.tListType.Products, True, 0, Nothing, ProductDbId, Nothing, 0, "", 0)
                                    If .Rows.Count > 0 Then
                                        tWebshopProduct.setFromDatarow(.Rows(0))
                                        pointer = 230
                                        ' Walks the languages in list order, and the first
                                        ' language whose text yields a non-empty URL wins. The
                                        ' text's default member takes the mobile flag to pick the
                                        ' URL variant.
                                        For Each thisLanguage As QuasaDex.DataTypes.Language In tLanguage.Languages
                                            pointer = 240
                                            If tWebshopProduct.ProductTexts.Exists(Function(n) n.Language = thisLanguage.LanguageId) Then UrlFromSyncDb = tWebshopProduct.ProductTexts.Find(Function(n) n.Language = thisLanguage.LanguageId)(CBool(Me.IsMobile))
                                            If UrlFromSyncDb.Length > 0 Then Exit For
                                        Next
                                    End If
                                End With
                                tWebshopProduct = Nothing
                            End If

                            'Category
                        ElseIf requestData(tRequestData.KID) <> 0 AndAlso requestData(tRequestData.KID) > 0 AndAlso tSync.SyncList.Exists(Function(n) n.SyncDbFID = requestData(tRequestData.FID) And n.SyncDbHID = requestData(tRequestData.HID) And n.SyncType = QuasaDex.DataTypes.Sync.tSyncType.Import_Gismo_Webshop_Category And n.SyncDbId = requestData(tRequestData.KID)) Then
                            pointer = 300
                            Dim CategoryDbId As Integer = CInt(tSync.SyncList.Find(Function(n) n.SyncDbFID = requestData(tRequestData.FID) And n.SyncDbHID = requestData(tRequestData.HID) And n.SyncType = QuasaDex.DataTypes.Sync.tSyncType.Import_Gismo_Webshop_Category And n.SyncDbId = requestData(tRequestData.KID)).ThisDbId)
                            pointer = 310
                            Dim tWebshopCategory As New QuasaDex.DataTypes.Webshop.Category
                            ' The category branch runs only when the mapped local id exists in the
                            ' category list. Otherwise UrlFromSyncDb stays empty and the function
                            ' returns False.
                            If tWebshopCategory.Categories.Exists(Function(n) n.CategoryId = CategoryDbId) Then
                                pointer = 320
                                tWebshopCategory = tWebshopCategory.Categories.Find(Function(n) n.CategoryId = CategoryDbId)
                                pointer = 330
                                For Each thisLanguage As QuasaDex.DataTypes.Language In tLanguage.Languages
                                    pointer = 340
                                    ' The category text's default member takes the mobile flag
                                    ' plus a second flag passed as False, matching how Evaluate
                                    ' matches category URLs.
                                    If tWebshopCategory.CategoryTexts.Exists(Function(n) n.Language = thisLanguage.LanguageId) Then UrlFromSyncDb = tWebshopCategory.CategoryTexts.Find(Function(n) n.Language = thisLanguage.LanguageId)(CBool(Me.IsMobile), False)
                                    If UrlFromSyncDb.Length > 0 Then Exit For
                                Next
                            End If
                            pointer = 350
                            tWebshopCategory = Nothing

                            'Page
                        ElseIf requestData(tRequestData.HSID) > 0 AndAlso tSync.SyncList.Exists(Function(n) n.SyncDbFID = requestData(tRequestData.FID) And n.SyncDbHID = requestData(tRequestData.HID) And n.SyncType = QuasaDex.DataTypes.Sync.tSyncType.Import_Gismo_Page And n.SyncDbId = requestData(tRequestData.HSID)) Then
                            pointer = 400
                            Dim pageId As Integer = CInt(tSync.SyncList.Find(Function(n) n.SyncDbFID = requestData(tRequestData.FID) And n.SyncDbHID = requestData(tRequestData.HID) And n.SyncType = QuasaDex.DataTypes.Sync.tSyncType.Import_Gismo_Page And n.SyncDbId = requestData(tRequestData.HSID)).ThisDbId)
                            pointer = 410
                            Dim tPage As New QuasaDex.DataTypes.Page
                            ' A sync record pointing to a page that no longer exists ends the
                            ' check at once with False.
                            If Not tPage.Pages.Exists(Function(n) n.PageId = pageId) Then Return False
                            pointer = 420
                            tPage = tPage.Pages.Find(Function(n) n.PageId = pageId)
                            ' The page's own mobile flag replaces the domain's, so GetMainDomain
                            ' below picks the main domain of the matching kind.
                            IsMobile = CStr(tPage.IsMobile)
                            pointer = 430
                            For Each thisLanguage As QuasaDex.DataTypes.Language In tLanguage.Languages
                                pointer = 340
                                If tPage.PageTexts.Exists(Function(n) n.Language = thisLanguage.LanguageId) Then UrlFromSyncDb = tPage.PageTexts.Find(Function(n) n.Language = thisLanguage.LanguageId).URL
                                If UrlFromSyncDb.Length > 0 Then Exit For
                            Next
                            pointer = 450
                            tPage = Nothing
                        End If

                        pointer = 1000
                        If UrlFromSyncDb.Length > 0 Then
                            pointer = 1010
                            ' Adds the main domain in front of the URL after removing "~", and
                            ' appends the primary extension only when the URL has no dot. Example:
                            ' "~/en/shoes" becomes "<domain>/en/shoes.<extension>".
                            UrlTo = GetMainDomain() & UrlFromSyncDb.Replace("~", "") & If(UrlFromSyncDb.IndexOf(".") < 0, "." & AppInfo.TopLevelExtensionPrimary, "")
                            pointer = 1020
                            Action = ActionType.RedirectPermanent
                            Return True
                        End If

                    End If
                    tSync = Nothing
                End If

                Return False

            Catch ex As Exception
                Throw New Exception("Error evaluating redirection from syncdata (HttpModule.UrlEvaluate.RedirectionSyncCheck) (H:" & Functions3DG.URL.GetFullHost(False, False) & " U: " & _UrlFrom & ") [" & pointer & "] " & ex.Message, ex)
            End Try
        End Function

        ''' <summary>
        ''' Decides whether the visitor gets the mobile variant and, if the requested host is not
        ''' the right main domain, builds a permanent redirect to it. When it returns False it also
        ''' strips the mobile=false switch from _UrlFrom.
        ''' </summary>
        Protected Friend Function HostCheck() As Boolean
            Dim point As Integer = 0
            Try

                point = 10
                ' Device detection only runs when the mobile web function is allowed and the
                ' domain list holds at least one mobile entry.
                If tSiteFunctions.IsFunctionAllowed(SiteFunctionType.Mobilweb) Then
                    If tSiteDomains.dnl.Exists(Function(n) n.Mobile) Then
                        point = 100
                        _IsMobile = CStr(IsMobileDevice())
                        point = 110
                        If CBool(_IsMobile) Then
                            point = 120
                            Dim tCookies As New QuasaDex.Functions.Cookies
                            ' A stored cookie "mobile=no" opts a detected device out. A
                            ' mobile=false parameter in the path opts out too and sets that cookie
                            ' for later requests.
                            If tCookies("mobile") = "no" Then
                                _IsMobile = CStr(False)
                            ElseIf Text.RegularExpressions.Regex.IsMatch(_UrlFrom, "([\?|\&]mobile=false)") Then
                                _IsMobile = CStr(False)
                                tCookies("mobile") = "no"
                            End If
                            point = 130
                            ' When the mobile settings are in test mode, detected devices are
                            ' still served the desktop variant.
                            If CBool(_IsMobile) Then If New DataTypes.Settings.MobileSettings(True).TestMode Then _IsMobile = CStr(False)

                        End If
                        point = 140
                        ' A request to a mobile host is always treated as mobile, overriding the
                        ' opt-outs above.
                        If tSiteDomains.Mobile Then _IsMobile = CStr(True)
                    End If
                End If

                point = 150
                ' Redirects when the host is not a main domain, or is a desktop host while the
                ' visitor is mobile, and a main domain of the visitor's kind exists. Example:
                ' Main=True, Mobile=False and _IsMobile "True" give (False Or True) for the first
                ' part, so the request redirects.
                If (Not tSiteDomains.Main Or (Not tSiteDomains.Mobile And CBool(_IsMobile))) AndAlso tSiteDomains.dnl.Exists(Function(n) n.Main And n.Mobile = CBool(_IsMobile)) Then
                    point = 200
                    ' Switching between the mobile and desktop sites, or requesting the front
                    ' page, lands on the start page. Otherwise the same path is kept on the main
                    ' domain.
                    If tSiteDomains.Mobile <> CBool(_IsMobile) Or _UrlFrom.Length < 3 Or _UrlFrom.ToLower = "~/default.aspx" Then
                        point = 210
                        _UrlTo = GetMainDomain() & BuildFirstpageString(True).Replace("~", "")
                    Else
                        point = 220
                        _UrlTo = GetMainDomain() & _UrlFrom.Replace("~", "")
                    End If
                    point = 230
                    _Action = ActionType.RedirectPermanent
                    Return True
                End If

                point = 250
                ' Removes "?mobile=false" or "&mobile=false" so the later path matching sees the
                ' path without the switch. Example: "~/en/a.htm?mobile=false" becomes
                ' "~/en/a.htm".
                _UrlFrom = Text.RegularExpressions.Regex.Replace(_UrlFrom, "([\?|\&]mobile=false)", "")

                Return False
            Catch ex As Exception
                Throw New Exception("Error evaluating site host (HttpModule.UrlEvaluate.HostCheck) (H:" & Functions3DG.URL.GetFullHost(False, False) & " U: " & _UrlFrom & ") [" & point & "] " & ex.Message, ex)
            End Try
        End Function

        ''' <summary>
        ''' Treats "~/" and shorter, "~/default.aspx" in any case, and a bare lowercase two-letter
        ''' segment such as "~/en" or "~/en/" as the front page. These redirect permanently to the
        ''' start page's relative URL without an extension.
        ''' </summary>
        Protected Friend Function FirstPageCheck() As Boolean
            If _UrlFrom.Length < 3 Or _UrlFrom.ToLower = "~/default.aspx" Or Text.RegularExpressions.Regex.IsMatch(_UrlFrom, "(^~\/[a-z]{2}$|^~\/[a-z]{2}\/$)") Then
                _UrlTo = BuildFirstpageString()
                _Action = ActionType.RedirectPermanent
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Resolves the path to an internal target. The branches run in order: standard pages,
        ''' NewsBlog, account pages, page search, activity, webshop, forum. The first hit sets
        ''' _UrlTo through UrlBuilder and returns True. A path whose first segment is no language
        ''' tag returns False before any matching.
        ''' </summary>
        Public Function Evaluate() As Boolean
            Dim point As Integer = 0

            Try
                point = 10
                point = 100
                If Not SetLanguage() Then Return False

                ' Rewrite is the default, and only the NewsBlog permalink branch changes it to a
                ' permanent redirect.
                _Action = ActionType.Rewrite

                point = 200
                ' An ordinary page matches when its URL equals the extensionless path exactly and
                ' its mobile flag equals the visitor's.
                If tPageText.PageTexts.Exists(Function(n) n.URL = UrlCheck And n.PageType = DataTypes.Page.tType.Vanlig And n.IsMobile = CBool(_IsMobile)) Then
                    point = 210
                    _UrlTo = UrlBuilder(tPageText.PageTexts.Find(Function(n) n.URL = UrlCheck And n.PageType = DataTypes.Page.tType.Vanlig And n.IsMobile = CBool(_IsMobile)).PageId, MainHandler.PageType.Standard)
                    Return True
                End If

                ' The NewsBlog branch is entered when the feature is allowed and some NewsBlog
                ' page exists for which the path is a permalink, or which has a named text in the
                ' current language whose URL occurs inside UrlCheck with a matching mobile flag.
                ' The permalink test does not depend on which page it is.
                point = 300

                'NewsBlog
                If tSiteFunctions.IsFunctionAllowed(SiteFunctionType.Page_NewsBlog) _
                    AndAlso tPages.Pages.Exists(Function(n) n.TypeID = DataTypes.Page.tType.NewsBlog AndAlso (_UrlFrom.ToLower.IndexOf("/permalink.htm?nbi=") >= 0 OrElse (n.PageTexts.Exists(Function(x) x.Language = tLanguage.LanguageId And x.Name.Length > 0) AndAlso UrlCheck.IndexOf(n.PageTexts.Find(Function(x) x.Language = tLanguage.LanguageId).URL) >= 0 AndAlso n.IsMobile = CBool(_IsMobile)))) Then
                    point = 310
                    Dim tNewsBlogCategory As New QuasaDex.DataTypes.SiteFunctions.NewsBlog.NewsBlogCategory
                    Dim tNewsBlogPost As New QuasaDex.DataTypes.SiteFunctions.NewsBlog.NewsBlogPost
                    ' The id is everything after the first "=" of the raw path, so
                    ' "~/en/permalink.htm?nbi=57" yields 57. _UrlFrom is used rather than UrlCheck
                    ' because UrlCheck has dropped the query.
                    If _UrlFrom.ToLower.IndexOf("/permalink.htm?nbi=") >= 0 AndAlso IsNumeric(_UrlFrom.Substring(_UrlFrom.IndexOf("=") + 1)) Then
                        point = 320
                        Dim NewsBlogPostId As Integer = CInt(_UrlFrom.Substring(_UrlFrom.IndexOf("=") + 1))
                        ' The post must be active, not hidden, inside its start and stop dates,
                        ' and have a non-empty desktop URL. The redirect target is its URL for the
                        ' visitor's mobile flag.
                        If tNewsBlogPost.Posts.Exists(Function(n) n.PostId = NewsBlogPostId And n.Active And Not n.Hidden And n.DateStart <= Date.Now And n.DateStop >= Date.Now And n(False).Length > 0) Then
                            point = 330
                            _Action = ActionType.RedirectPermanent
                            _UrlTo = tNewsBlogPost.Posts.Find(Function(n) n.PostId = NewsBlogPostId)(CBool(_IsMobile))
                            Return True
                        End If
                    Else

                        ' A request for the NewsBlog page itself is rewritten with the id of the
                        ' NewsBlog shown on that page, on either its desktop or its mobile
                        ' placement.
                        If tPageText.PageTexts.Exists(Function(n) n.URL = UrlCheck And n.PageType = DataTypes.Page.tType.NewsBlog And n.IsMobile = CBool(_IsMobile)) Then
                            point = 340
                            tPageText = tPageText.PageTexts.Find(Function(n) n.URL = UrlCheck And n.PageType = DataTypes.Page.tType.NewsBlog And n.IsMobile = CBool(_IsMobile))
                            point = 345
                            _UrlTo = UrlBuilder(tPageText.PageId, MainHandler.PageType.NewsBlog) & "&NewsBlogId=" & New DataTypes.SiteFunctions.NewsBlog().NewsBlogList.Find(Function(n) n.ShowOnPage = tPageText.PageId Or n.ShowOnPageMobile = tPageText.PageId).NewsBlogId
                            Return True
                        End If
                        ' For category and post URLs, the NewsBlog's default member, called with
                        ' the mobile flag, supplies the page id passed to UrlBuilder. The category
                        ' or post ids are then appended to the query.
                        If tNewsBlogCategory.NewsBlogCategoryList.Exists(Function(n) n.Active And n(CBool(_IsMobile)) = UrlCheck) Then
                            point = 350
                            tNewsBlogCategory = tNewsBlogCategory.NewsBlogCategoryList.Find(Function(n) n(CBool(_IsMobile)) = UrlCheck)
                            point = 355
                            _UrlTo = UrlBuilder(New DataTypes.SiteFunctions.NewsBlog().NewsBlogList.Find(Function(n) n.NewsBlogId = tNewsBlogCategory.NewsBlogId)(CBool(_IsMobile)), MainHandler.PageType.NewsBlog) & "&NewsBlogId=" & tNewsBlogCategory.NewsBlogId & "&CategoryId=" & tNewsBlogCategory.CategoryId
                            Return True
                        End If
                        If tNewsBlogPost.Posts.Exists(Function(n) n.Active And Not n.Hidden And n.DateStart <= Date.Now And n.DateStop >= Date.Now And n(CBool(_IsMobile)) = UrlCheck) Then
                            point = 360
                            tNewsBlogPost = tNewsBlogPost.Posts.Find(Function(n) n(CBool(_IsMobile)) = UrlCheck)
                            point = 365
                            _UrlTo = UrlBuilder(New DataTypes.SiteFunctions.NewsBlog().NewsBlogList.Find(Function(n) n.NewsBlogId = tNewsBlogPost.NewsBlogId)(CBool(_IsMobile)), MainHandler.PageType.NewsBlog) & "&NewsBlogId=" & tNewsBlogPost.NewsBlogId & "&PostId=" & tNewsBlogPost.PostId
                            Return True
                        End If

                        point = 370
                        ' Archive URLs start with a NewsBlog page URL. The remainder must have the
                        ' form "/dddd/dd/default", and splitting it on "/" gives "", year, month
                        ' and "default", so indexes 1 and 2 become NewsBlogYear and NewsBlogMonth.
                        If tPageText.PageTexts.Exists(Function(n) UrlCheck.StartsWith(n.URL) And n.PageType = DataTypes.Page.tType.NewsBlog And n.IsMobile = CBool(_IsMobile)) Then
                            point = 380
                            tPageText = tPageText.PageTexts.Find(Function(n) UrlCheck.StartsWith(n.URL) And n.PageType = DataTypes.Page.tType.NewsBlog And n.IsMobile = CBool(_IsMobile))
                            Dim tParameters As String = UrlCheck.Replace(tPageText.URL, "")

                            If Text.RegularExpressions.Regex.Match(tParameters, "^/\d{4}/\d{2}/default$", Text.RegularExpressions.RegexOptions.IgnoreCase).Length > 0 Then
                                point = 390
                                _UrlTo = UrlBuilder(tPageText.PageId, MainHandler.PageType.NewsBlog) & "&NewsBlogId=" & New DataTypes.SiteFunctions.NewsBlog().NewsBlogList.Find(Function(n) n.ShowOnPage = tPageText.PageId Or n.ShowOnPageMobile = tPageText.PageId).NewsBlogId & "&NewsBlogYear=" & tParameters.Split(CChar("/"))(1) & "&NewsBlogMonth=" & tParameters.Split(CChar("/"))(2)
                                Return True
                            End If

                        End If
                        point = 395
                    End If
                End If

                point = 400
                ' Account pages sit under "~/<global tag>/<account catalog>/". The suffix tests
                ' run in sequence, so when several suffixes match, the last one tested wins. Page
                ' id 0 together with memtype selects the section.
                If UrlFrom.StartsWith("~/" & tLanguage.GlobalTag & "/" & tUrlStandard.AccountCatalog & "/") Then
                    point = 410
                    Dim Member As Integer = -1
                    If UrlCheck.EndsWith(tUrlStandard.Register) Then Member = 0
                    If UrlCheck.EndsWith(tUrlStandard.Settings) Then Member = 1
                    If UrlCheck.EndsWith(tUrlStandard.MyBookings) Then Member = 5
                    If UrlCheck.EndsWith(tUrlStandard.Order) Then Member = 2
                    If UrlCheck.EndsWith(tUrlStandard.Wishlist) Then Member = 3
                    If UrlCheck.EndsWith(tUrlStandard.Bonus) Then Member = 4
                    point = 420
                    If Member >= 0 Then
                        point = 430
                        _UrlTo = UrlBuilder(0, MainHandler.PageType.MyPages) & "&memtype=" & Member
                        Return True
                    End If
                End If

                point = 500 'PageSearch
                If tSiteFunctions.IsFunctionAllowed(SiteFunctionType.Page_PageSearch) Then
                    ' The search page URL comes from the PageSearch control for the current
                    ' language and mobile flag. It is prefixed with "~" and matched as a prefix of
                    ' the raw path.
                    If UrlFrom.StartsWith("~" & New QuasaDex.Handlers.SiteFunctions.Controls.PageSearch With {.IsMobile = CBool(IsMobile), .LanguageId = tLanguage.LanguageId}.SearchPageURL) Then
                        point = 510
                        _UrlTo = UrlBuilder(0, MainHandler.PageType.PageSearch)
                        Return True
                    End If

                End If

                point = 600 'Activity
                ' The activity branch is entered when an active activity's URL for the visitor's
                ' flag is a prefix of UrlCheck. Only a post that is active, visible and not yet
                ' past, with an exact URL match, produces a rewrite.
                If tSiteFunctions.IsFunctionAllowed(SiteFunctionType.Activity) _
                    AndAlso New DataTypes.SiteFunctions.Activity With {.LanguageId = tLanguage.LanguageId}.ActivityList.Exists(Function(n) n.Active AndAlso UrlCheck.StartsWith(n.Url(CBool(_IsMobile)))) Then
                    point = 610
                    Dim tActivityPost As New DataTypes.SiteFunctions.Activity.Post
                    If tActivityPost.Posts.Exists(Function(n) n(CBool(_IsMobile)) = UrlCheck And n.Active And Not n.Hidden And Not n.DatePassed) Then
                        point = 620
                        tActivityPost = tActivityPost.Posts.Find(Function(n) n(CBool(_IsMobile)) = UrlCheck And n.Active And Not n.Hidden And Not n.DatePassed)
                        point = 630
                        _UrlTo = UrlBuilder(New DataTypes.SiteFunctions.Activity With {.LanguageId = tLanguage.LanguageId}.ActivityList.Find(Function(n) n.ActivityId = tActivityPost.ActivityId)(CBool(_IsMobile)), MainHandler.PageType.Activity) & "&PostId=" & tActivityPost.PostId
                        Return True
                    End If
                End If


                point = 700 'Webshop
                ' Gated by passing the literal 1 to IsFunctionAllowed. The branch is entered when
                ' a shop page with a named text in the current language has a URL contained in
                ' UrlCheck and the same mobile flag.
                If tSiteFunctions.IsFunctionAllowed(1) _
                    AndAlso tPages.Pages.Exists(Function(n) n.TypeID = DataTypes.Page.tType.Webshop AndAlso n.PageTexts.Exists(Function(x) x.Language = tLanguage.LanguageId And x.Name.Length > 0) AndAlso UrlCheck.IndexOf(n.PageTexts.Find(Function(x) x.Language = tLanguage.LanguageId).URL) >= 0 AndAlso n.IsMobile = CBool(_IsMobile)) Then
                    point = 710
                    ' The page id is that of the first shop page with the visitor's mobile flag,
                    ' whichever language matched above. Every target in this branch uses it.
                    Dim PageId As Integer = tPages.Pages.Find(Function(n) n.TypeID = DataTypes.Page.tType.Webshop And n.IsMobile = CBool(_IsMobile)).PageId
                    If tPageText.PageTexts.Exists(Function(n) n.URL = UrlCheck And n.PageType = DataTypes.Page.tType.Webshop And n.IsMobile = CBool(_IsMobile)) Then
                        point = 720
                        _UrlTo = UrlBuilder(PageId, MainHandler.PageType.Standard)
                        Return True
                    End If

                    point = 730
                    Dim tWebshopCategoryText As New DataTypes.Webshop.Category.CategoryText
                    ' A category URL matches through the text's default member, called with the
                    ' mobile flag and False, and its CategoryId goes into catid.
                    If tWebshopCategoryText.CategoryTexts.Exists(Function(n) n(CBool(_IsMobile), False) = UrlCheck) Then
                        point = 740
                        _UrlTo = UrlBuilder(PageId, MainHandler.PageType.WebshopCategory) & "&catid=" & tWebshopCategoryText.CategoryTexts.Find(Function(n) n(CBool(_IsMobile), False) = UrlCheck).CategoryId
                        Return True
                    End If

                    point = 750
                    ' Product URLs end in "pid" followed by digits, and the trailing digits give
                    ' the id to load. Example: "~/en/shop/red-shoe-pid42" yields 42. The product
                    ' text for that id must match the whole path before a rewrite is built.
                    If Text.RegularExpressions.Regex.IsMatch(UrlCheck, "(.*)(pid)(\d+)$", Text.RegularExpressions.RegexOptions.IgnoreCase) Then
                        point = 760
                        Dim ProductId As Integer = CInt(Text.RegularExpressions.Regex.Match(UrlCheck, "(\d*)$", Text.RegularExpressions.RegexOptions.IgnoreCase).Value)
                        Dim WebshopProductTexts As New DataTypes.Webshop.ProductText() With {.Product = ProductId}
                        If WebshopProductTexts.ProductTexts.Exists(Function(n) n(CBool(_IsMobile)) = UrlCheck) Then
                            point = 761
                            WebshopProductTexts = WebshopProductTexts.ProductTexts.Find(Function(n) n(CBool(_IsMobile)) = UrlCheck)
                            point = 765
                            _UrlTo = UrlBuilder(PageId, MainHandler.PageType.WebshopProduct) & "&catid=" & WebshopProductTexts.MainCategoryId & "&prodid=" & WebshopProductTexts.Product
                            Return True
                        End If
                    End If

                    point = 770
                    ' Reads the shop page's text in the request language, using _Language directly
                    ' since SetLanguage has filled it by now. Its URL is the base for the search,
                    ' manufacturer, cart and checkout paths.
                    tPageText = tPageText.PageTexts.Find(Function(n) n.PageId = PageId And n.Language = _Language.LanguageId)
                    If UrlCheck = tPageText.URL & "/" & tUrlStandard.SearchProduct Then
                        point = 780
                        _UrlTo = UrlBuilder(PageId, MainHandler.PageType.WebshopProductSearch)
                        Return True
                    End If

                    point = 790
                    ' Everything after "<shop URL>/<manufacturer segment>/" is lowercased, passed
                    ' through UrlCharFix, and sent as the m parameter.
                    If UrlCheck.StartsWith(tPageText.URL & "/" & tUrlStandard.ShopManufacturer & "/") Then
                        point = 780
                        _UrlTo = UrlBuilder(PageId, MainHandler.PageType.WebshopManufacturer) & "&m=" & Functions3DG.Conversion.UrlCharFix(UrlCheck.Replace(tPageText.URL & "/" & tUrlStandard.ShopManufacturer & "/", "").ToLower)
                        Return True
                    End If

                    point = 799
                    ' The cart and checkout paths are only resolved when the shop settings do not
                    ' restrict the site to showing products.
                    If New QuasaDex.DataTypes.Webshop.Settings(True).OnlyShowProducts <> QuasaDex.DataTypes.Webshop.Settings.tOnlyShowProducts.Yes Then

                        point = 800
                        tPageText = tPageText.PageTexts.Find(Function(n) n.PageId = PageId And n.Language = _Language.LanguageId)
                        If UrlCheck = tPageText.URL & "/" & tUrlStandard.ShoppingCart Then
                            point = 810
                            _UrlTo = UrlBuilder(PageId, MainHandler.PageType.WebshopShoppingCart)
                            Return True
                        End If

                        point = 815
                        If UrlCheck = tPageText.URL & "/" & tUrlStandard.CheckOut Then
                            point = 820
                            _UrlTo = UrlBuilder(PageId, MainHandler.PageType.WebshopCheckOut)
                            Return True
                        End If

                    End If

                    point = 830
                End If

                point = 900 'Forum
                ' The forum branch is entered when some forum URL for the visitor's flag is a
                ' prefix of UrlCheck. Category pages, then top-level posts, then new-post pages
                ' are tried in that order, and New=true marks only the last kind.
                If tSiteFunctions.IsFunctionAllowed(SiteFunctionType.Forum) _
                    AndAlso New DataTypes.SiteFunctions.Forum With {.LanguageId = tLanguage.LanguageId}.ForumList.Exists(Function(n) UrlCheck.StartsWith(n.Url(CBool(_IsMobile)))) Then
                    point = 910
                    Dim tForumCategory As New DataTypes.SiteFunctions.Forum.Category
                    Dim tForumPost As New DataTypes.SiteFunctions.Forum.Post
                    point = 920
                    If tForumCategory.CategoryList.Exists(Function(n) n.Active And n(CBool(_IsMobile)) = UrlCheck) Then
                        point = 930
                        tForumCategory = tForumCategory.CategoryList.Find(Function(n) n.Active And n(CBool(_IsMobile)) = UrlCheck)
                        point = 935
                        _UrlTo = UrlBuilder(New DataTypes.SiteFunctions.Forum().ForumList.Find(Function(n) n.ForumId = tForumCategory.ForumId)(CBool(_IsMobile)), MainHandler.PageType.Forum) & "&ForumId=" & tForumCategory.ForumId & "&CategoryId=" & tForumCategory.CategoryId & "&PostId=0&New=false"
                        Return True
                    End If
                    ' Only posts with ParentId 0 have their own URL, so a reply's path never
                    ' matches here.
                    If tForumPost.Posts.Exists(Function(n) n.ParentId = 0 And n.Active And Not n.Hidden And n(CBool(_IsMobile)) = UrlCheck) Then
                        point = 940
                        tForumPost = tForumPost.Posts.Find(Function(n) n.ParentId = 0 And n.Active And Not n.Hidden And n(CBool(_IsMobile)) = UrlCheck)

                        point = 945
                        _UrlTo = UrlBuilder(New DataTypes.SiteFunctions.Forum().ForumList.Find(Function(n) n.ForumId = tForumPost.ForumId)(CBool(_IsMobile)), MainHandler.PageType.Forum) & "&ForumId=" & tForumPost.ForumId & "&CategoryId=" & tForumPost.CategoryId & "&PostId=" & tForumPost.PostId & "&New=false"
                        Return True
                    End If

                    If tForumCategory.CategoryList.Exists(Function(n) n.Active And n.AddPostUrl(CBool(_IsMobile)) = UrlCheck) Then
                        point = 950
                        tForumCategory = tForumCategory.CategoryList.Find(Function(n) n.Active And n.AddPostUrl(CBool(_IsMobile)) = UrlCheck)
                        point = 960
                        _UrlTo = UrlBuilder(New DataTypes.SiteFunctions.Forum().ForumList.Find(Function(n) n.ForumId = tForumCategory.ForumId)(CBool(_IsMobile)), MainHandler.PageType.Forum) & "&ForumId=" & tForumCategory.ForumId & "&CategoryId=" & tForumCategory.CategoryId & "&PostId=0&New=true"
                        Return True
                    End If

                End If

                point = 10000
                ' Clearing the target keeps the caller from acting on a value left by an earlier
                ' branch.
                _UrlTo = ""
                Return False

            Catch ex As Exception
                Throw New Exception("Error evaluating site url (HttpModule.UrlEvaluate.Evaluate) (" & _UrlFrom & ") [" & point & "] " & ex.Message, ex)
            End Try
        End Function

        ''' <summary>
        ''' Example: page 12 in language 3 for a desktop visitor gives
        ''' "~/Default.aspx?id=12&amp;lang=3&amp;type=&lt;numeric PageType&gt;&amp;ismobile=false".
        ''' </summary>
        Private Function UrlBuilder(ByVal PageId As Integer, ByVal PageType As MainHandler.PageType) As String
            Return "~/Default.aspx?id=" & PageId & "&lang=" & tLanguage.LanguageId & "&type=" & CInt(PageType) & "&ismobile=" & _IsMobile.ToString.ToLower
        End Function

        ''' <summary>
        ''' Finds the start page's URL. The first page in tPages with the visitor's mobile flag is
        ''' taken as the start page, and its text in the chosen language is preferred over its first
        ''' text. Any failure clears the cache before the error propagates.
        ''' </summary>
        Private Function BuildFirstpageString(Optional AddExtention As Boolean = False) As String
            Dim pointer As Integer = 0
            Try
                pointer = 10
                Dim pExtenstion As String = ""
                If AddExtention Then pExtenstion = "." & AppInfo.TopLevelExtensionPrimary

                pointer = 20
                ' The default language is the first two letters of the current UI culture; for
                ' example, "en-GB" gives "en".
                Dim UrlLanguageTag As String = Threading.Thread.CurrentThread.CurrentUICulture.ToString.Substring(0, 2)

                pointer = 30
                ' A bare language path overrides that default, so "~/de/" yields "de".
                If Text.RegularExpressions.Regex.IsMatch(_UrlFrom, "(^~\/[a-z]{2}$|^~\/[a-z]{2}\/$)") Then
                    pointer = 40
                    UrlLanguageTag = Text.RegularExpressions.Regex.Match(_UrlFrom, "[a-z]{2}").Value
                End If

                pointer = 100
                If tPages.Pages.Find(Function(n) n.IsMobile = CBool(IsMobile)).PageTexts.Exists(Function(n) n.LanguageCulture = UrlLanguageTag) Then
                    pointer = 110
                    Return tPages.Pages.Find(Function(n) n.IsMobile = CBool(IsMobile)).PageTexts.Find(Function(n) n.LanguageCulture = UrlLanguageTag).URL & pExtenstion
                End If
                pointer = 120
                Return tPages.Pages.Find(Function(n) n.IsMobile = CBool(IsMobile)).PageTexts(0).URL & pExtenstion
            Catch ex As Exception
                Dim tCache As New QuasaDex.Functions.Cache()
                tCache.ClearCache()
                Throw New Exception("Unable to find URL for first page (HttpModule.UrlEvaluate.BuildFirstpageString) [" & pointer & "] " & ex.Message, ex)
            End Try
        End Function

        Private Function GetMainDomain() As String
            If tSiteDomains.dnl.Exists(Function(n) n.Main And n.Mobile = CBool(_IsMobile)) Then
                Dim tDomains As QuasaDex.DataTypes.Site.Domains = tSiteDomains.dnl.Find(Function(n) n.Main And n.Mobile = CBool(_IsMobile))
                Dim tDomain As String = tDomains.Domain.ToLower
                If tDomain.IndexOf("å") >= 0 Or tDomain.IndexOf("ä") >= 0 Or tDomain.IndexOf("ö") >= 0 Then
                    Dim idn As New System.Globalization.IdnMapping()
                    tDomain = idn.GetAscii(tDomain)
                End If
                Return String.Format("{0}://{1}", tDomains.protocol.ToLower.Trim, tDomain)
            Else
                Return ""
            End If
        End Function

        ''' <summary>
        ''' An iPad always counts as desktop. After that the framework's browser capabilities
        ''' decide, and finally a token list matched anywhere in the lowercased user agent. Any
        ''' exception, such as a missing user agent, counts as desktop.
        ''' </summary>
        Private Function IsMobileDevice() As Boolean
            Try
                Dim userAgent As String = HttpContext.Current.Request.UserAgent.ToLower
                If userAgent.Contains("ipad") Then
                    Return False
                ElseIf HttpContext.Current.Request.Browser.IsMobileDevice Then
                    Return True
                ElseIf Text.RegularExpressions.Regex.IsMatch(userAgent, "(240x320|alcatel|amoi|android|audio|avant|benq|bird|blackberry|cdm|chtml|compal|dbt|dddi|docomo|eric|gradi|hand|htc|iphone|j2me|java|jb|kdd|kg|lg|mib/|midp|mini|mitsu|mmm|mmp|mobi|mobile|mot-|moto|nec|nokia|novarra|opwv|palm|panasonic|pda|pg|philips|phone|pocket|pt|rover|sagem|samsung|sany|sch|sec-|sendo|sgh|sharp|sie-|smartphone|sony|symbian|up.b|up.link|wap|windows ce|wireless|voda|vox|vx|xx)") Then
                    Return True
                End If
                Return False
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' The second path segment must equal a language's GlobalTag; for example, "~/en/x" gives
        ''' "en". A path without a second segment throws inside the lookup, and the error is
        ''' rewrapped. On a match the language is stored and pushed into tUrlStandard.
        ''' </summary>
        Private Function SetLanguage() As Boolean
            Try
                Dim tSplit() As String = UrlFrom.Split(CChar("/"))

                If Not tLanguage.Languages.Exists(Function(n) n.GlobalTag = tSplit(1)) Then Return False
                _Language = tLanguage.Languages.Find(Function(n) n.GlobalTag = tSplit(1))
                tUrlStandard.LanguageId = _Language.LanguageId
                Return True

            Catch ex As Exception
                Throw New Exception("Unable to determin language (HttpModule.UrlEvaluate.SetLanguage) " & ex.Message, ex)
            End Try
        End Function

        ''' <summary>
        ''' Rewrite means UrlTo is an internal target; the two redirect kinds say whether
        ''' RedirectionServiceCheck's rule or the other checks asked for a temporary or permanent
        ''' move.
        ''' </summary>
        Public Enum ActionType
            Rewrite
            RedirectPermanent
            RedirectTemporary
        End Enum

#End Region

#End Region

    End Class


End Namespace
