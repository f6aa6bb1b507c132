' Assembles what a site page template needs for one web request: the master page path, title, meta
' and CSS markup, head and footer content, navigation controls, the main content control and a
' block of script and stylesheet tags. Request values (page id, language, mobile flag, category,
' product and page type) are read lazily from the current HTTP request and cached in fields. The
' page type then picks which content handler builds the body. The constructor builds the menu at
' once, so an HTTP context must exist when the object is created. One GlobalData object is handed
' to the text, menu and content handlers and is later read for meta data, scripts and tracking.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports Functions3DG
Imports QuasaDex.DataTypes
Imports QuasaDex.DataTypes.Webshop
Imports QuasaDex.Functions.Security
Imports QuasaDex.Handlers.SiteFunctions

Namespace Handlers
''' <summary>
''' Meant to be created once per page request. Only the request values and the page and text lookups
''' are cached in the private fields below; every other getter rebuilds its markup or control on
''' each call.
''' </summary>
Public Class MainHandler

#Region "Variables"
    ''' <summary>
    ''' Site-wide and mobile settings are loaded when the handler is created, and the template
    ''' getters choose between the two by IsMobile.
    ''' </summary>
    Private tSettings As New DataTypes.Settings(True)
    Private tMobileSettings As New DataTypes.Settings.MobileSettings(True)
    ''' <summary>
    ''' Serves only as the source of the page list that ThisPage searches.
    ''' </summary>
    Private tPage As New DataTypes.Page
    Private hTextHandler As New TextHandler
    Private hMenuHandler As MenuHandler = Nothing

    ''' <summary>
    ''' Starts as an empty Page whose PageId is 0, which ThisPage treats as not yet loaded.
    ''' </summary>
    Private _ThisPage As New DataTypes.Page
    Private _ThisText As New PageText
    ''' <summary>
    ''' These request caches use 0, False or Nothing to mean "not read yet", so a request that
    ''' really lacks the value is read again on every access.
    ''' </summary>
    Private _PageId As Integer = 0
    ''' <summary>
    ''' Protected Friend lets other code in the assembly preset the language, which the LanguageId
    ''' getter then keeps instead of reading "lang".
    ''' </summary>
    Protected Friend _LanguageId As Integer = 0
    Private _IsMobile As Boolean = False
    Private _CategoryId As Integer = 0
    Private _ProductId As Integer = 0
    ''' <summary>
    ''' Nothing for an enum is 0, which matches no PageType member, so the Type getter uses it as
    ''' its unset marker.
    ''' </summary>
    Private _Type As PageType = Nothing

    Private _GlobalData As New GlobalData

    Private _IsPostBack As Boolean

    ''' <summary>
    ''' Used only as the parameter type of Canonical.
    ''' </summary>
    Public Enum tCanonical
        StandardDomain = 1
        WebshopProduct = 2
    End Enum

    Private _ContentHeadExtra As String = ""

    ''' <summary>
    ''' NavigateExtra hands this out as it is; nothing in this class adds children to it.
    ''' </summary>
    Protected Friend _NavigateExtra As New Control

#End Region

#Region "New"
    ''' <summary>
    ''' The order of steps matters. The text handler gets GlobalData before any content is rendered,
    ''' and the menu is built last from the request properties, whose getters run here for the first
    ''' time. Reading IsMobile here also pushes the mobile flag into hTextHandler.
    ''' </summary>
    Public Sub New()
        hTextHandler.GlobalData = _GlobalData

        Dim hCookies As New Functions.Cookies
        hCookies.CookieMainExpires()

        hMenuHandler = New MenuHandler
        hMenuHandler.GlobalData = _GlobalData
        ' LanguageId, IsMobile, PageId, Type and CategoryId are copied as values at this point, so
        ' the menu reflects the request as it stood at construction. Changing _LanguageId later
        ' does not rebuild it.
        hMenuHandler.LanguageId = LanguageId
        hMenuHandler.IsMobile = IsMobile
        hMenuHandler.PageId = PageId
        hMenuHandler.PageType = Type
        hMenuHandler.CategoryId = CategoryId
        hMenuHandler.ShopCartHide = False

        ' MakeMenu fills the navigation controls that NavigateMain, NavigateSub, NavigateShop and
        ' the cart getters return later. Those getters never rebuild the menu.
        hMenuHandler.MakeMenu()
    End Sub

#End Region

    Private Function ThisPage() As DataTypes.Page
        ' The cache counts as empty while the held page has PageId 0. A failed Find leaves
        ' an empty Page, which is retried on the next call. With no id, the default empty Page is
        ' returned.
        If IsNothing(_ThisPage) OrElse _ThisPage.PageId = 0 Then
            If PageId <> 0 Then
                _ThisPage = If(tPage.Pages.Find(Function(n) n.PageId = PageId), New DataTypes.Page)
            End If
        End If
        Return _ThisPage
    End Function

    ''' <summary>
    ''' Uses the same caching rule as ThisPage, keyed on the text's PageId. The text is picked from
    ''' the current page's PageTexts by LanguageId. If no text exists for that language, an empty
    ''' PageText is returned and the lookup runs again on the next call.
    ''' </summary>
    Private Function ThisText() As PageText
        If IsNothing(_ThisText) OrElse _ThisText.PageId = 0 Then
            If PageId <> 0 Then
                _ThisText = If(ThisPage.PageTexts.Find(Function(n) n.Language = LanguageId), New PageText)
            End If
        End If
        Return _ThisText
    End Function

#Region "Request Variables"
    Public ReadOnly Property PageId() As Integer
        Get
            ' Request("id") is converted to Integer implicitly, and a missing parameter becomes 0.
            ' A request without an id therefore leaves PageId at 0, and ThisPage and ThisText
            ' return empty objects.
            If _PageId = 0 Then _PageId = HttpContext.Current.Request("id")
            Return _PageId
        End Get
    End Property
    Public ReadOnly Property LanguageId() As Integer
        Get
            ' A value already set in _LanguageId is kept. Otherwise "lang" is read from the
            ' request, and a missing value gives 0.
            If _LanguageId = 0 Then _LanguageId = HttpContext.Current.Request("lang")
            Return _LanguageId
        End Get
    End Property
    Public ReadOnly Property IsMobile() As Boolean
        Get
            ' Only a False value is read again, so once the query string says true the flag stays
            ' true for this instance. Each such read also copies the flag into hTextHandler, which
            ' renders the header, body and footer texts.
            If _IsMobile = False Then
                If HttpContext.Current.Request.QueryString("ismobile") IsNot Nothing Then
                    ' The query string text is converted to Boolean, so "true" gives True and
                    ' "false" gives False.
                    _IsMobile = HttpContext.Current.Request.QueryString("ismobile")
                Else
                    _IsMobile = False
                End If
                hTextHandler.IsMobile = _IsMobile
            End If
            Return _IsMobile
        End Get
    End Property
    Public ReadOnly Property CategoryId() As Integer
        Get
            If _CategoryId = 0 Then
                ' IsNumeric guards the conversion. A non-numeric or missing catid leaves 0, and 0
                ' is checked again on every call.
                If IsNumeric(HttpContext.Current.Request.QueryString("catid")) Then
                    _CategoryId = HttpContext.Current.Request("catid")
                Else
                    _CategoryId = 0
                End If
            End If
            Return _CategoryId
        End Get
    End Property
    Public ReadOnly Property ProductId() As Integer
        Get
            If _ProductId = 0 Then
                If IsNumeric(HttpContext.Current.Request.QueryString("prodid")) Then
                    _ProductId = HttpContext.Current.Request("prodid")
                Else
                    _ProductId = 0
                End If
            End If
            Return _ProductId
        End Get
    End Property
    Public ReadOnly Property Type() As PageType
        Get
            If _Type = Nothing Then
                ' The "type" query value converts to the enum's number, so "3" becomes
                ' WebshopProduct. A missing value stays 0. That case falls to Case Else in
                ' UrlRedirect and to the empty control at the end of ContainerContents.
                _Type = HttpContext.Current.Request.QueryString("type")
            End If
            Return _Type
        End Get
    End Property
    ''' <summary>
    ''' These values are the numbers sent in the "type" query parameter.
    ''' </summary>
    Public Enum PageType
        Standard = 1
        WebshopCategory = 2
        WebshopProduct = 3
        WebshopShoppingCart = 4
        WebshopCheckOut = 5
        MyPages = 6
        NewsBlog = 7
        Activity = 8
        Forum = 9
        WebshopProductSearch = 10
        PageSearch = 11
        WebshopManufacturer = 12
    End Enum

    Public ReadOnly Property GlobalData() As GlobalData
        Get
            Return _GlobalData
        End Get
    End Property

    Public Property IsPostBack() As Boolean
        Get
            Return _IsPostBack
        End Get
        Set(value As Boolean)
            _IsPostBack = value
        End Set
    End Property
#End Region

#Region "Template"

    Public ReadOnly Property MasterPageFile() As String
        Get
            ' Mobile layouts use the number as it is, so layout 3 gives
            ' "~/inc/LayoutMobile3.master". Desktop layouts are padded to two digits, so layout 7
            ' gives "~/inc/Layout07.master" and layout 12 gives "~/inc/Layout12.master".
            If IsMobile Then
                Return "~/inc/LayoutMobile" & CInt(tMobileSettings.Layout) & ".master"
            Else
                Dim LayoutPrepend As String = ""
                If tSettings.Layout < 10 Then LayoutPrepend = "0"
                Return "~/inc/Layout" & LayoutPrepend & CStr(tSettings.Layout) & ".master"
            End If
        End Get
    End Property

    Public ReadOnly Property UrlRedirect() As String
        Get
            ' Most page types ask the handler that owns them for their URL. The category, product
            ' and fallback branches get a URL without an extension and append the primary
            ' top-level extension themselves.
            Select Case Type
                Case PageType.MyPages
                    'Logintyp - Alltid 1:MEDLEMSKAP 
                    Dim PWprot As New Controls.PasswordProtection
                    PWprot.LanguageId = LanguageId
                    PWprot.IsMobile = IsMobile
                    Return PWprot(PWprot.ThisMemType)
                Case PageType.WebshopCategory
                    ' A missing category, or a category with no text in this language, makes Find
                    ' return Nothing and the chained call throw. The catch then falls back to the
                    ' page text URL.
                    Try
                        Return (New Category).Categories.Find(Function(n) n.CategoryId = CategoryId).CategoryTexts.Find(Function(n) n.Language = LanguageId).URL(False, False) & "." & AppInfo.TopLevelExtensionPrimary
                    Catch ex As Exception
                        Return ThisText().URL & "." & AppInfo.TopLevelExtensionPrimary
                    End Try
                Case PageType.WebshopProduct
                    Try
                        ' The product's texts are loaded by setting Product on a ProductText.
                        ' Every "~" in the returned URL is removed before the extension is added.
                        Dim hProduct As New ProductText
                        hProduct.Product = ProductId
                        Return hProduct.ProductTexts.Find(Function(n) n.Language = LanguageId).URL(False).Replace("~", "") & "." & AppInfo.TopLevelExtensionPrimary
                    Catch ex As Exception
                        Return ThisText().URL & "." & AppInfo.TopLevelExtensionPrimary
                    End Try
                Case PageType.WebshopShoppingCart
                    Dim newhandler As New Webshop.ShoppingCartHandler
                    newhandler.LanguageId = LanguageId
                    newhandler.IsMobile = IsMobile
                    Return newhandler.URL_ShoppingCart
                Case PageType.WebshopCheckOut
                    Dim newhandler As New Webshop.ShoppingCartHandler
                    newhandler.LanguageId = LanguageId
                    newhandler.IsMobile = IsMobile
                    Return newhandler.URL_Checkout
                Case PageType.WebshopProductSearch
                    Dim newhandler As New Webshop.ProductSearch
                    newhandler.LanguageId = LanguageId
                    newhandler.IsMobile = IsMobile
                    Return newhandler.SearchPageURL
                Case PageType.PageSearch
                    Dim newhandler As New Controls.PageSearch
                    newhandler.LanguageId = LanguageId
                    newhandler.IsMobile = IsMobile
                    Return newhandler.SearchPageURL
                ' Standard, NewsBlog, Activity, Forum, WebshopManufacturer and unset types all use
                ' the current page text URL.
                Case Else
                    Return ThisText().URL & "." & AppInfo.TopLevelExtensionPrimary
            End Select
        End Get
    End Property

    Public ReadOnly Property Title() As String
        Get
            ' Starts from any title already held in GlobalData, then appends a part that depends
            ' on the page type.
            Dim ToTitle As String = _GlobalData.Title
            Select Case Type
                Case PageType.Standard, PageType.NewsBlog
                    ' Standard and news pages use the text's Title and fall back to its Name when
                    ' the Title is empty.
                    If ThisText().Title.Length > 0 Then
                        ToTitle &= ThisText().Title
                    Else
                        ToTitle &= ThisText().Name
                    End If
                Case PageType.WebshopShoppingCart
                    ' The cart, checkout and My Pages parts end in " - " themselves. The step
                    ' after the Select appends the site title from settings, adding " - " only
                    ' when the title so far is non-empty, does not already end in "- ", and the
                    ' site title is non-empty. For example, page title "About" with site title
                    ' "Shop" gives "About - Shop", and a cart text "Cart" gives "Cart - Shop" with
                    ' no doubled dash.
                    ToTitle &= (New TextsStandard With {.LanguageId = LanguageId}).Text(TextsStandardEnum.Standard.Nothing, TextsStandardEnum.Webshop.TITLE_ShoppingCart) & " - "
                Case PageType.WebshopCheckOut
                    ToTitle &= (New TextsStandard With {.LanguageId = LanguageId}).Text(TextsStandardEnum.Standard.Nothing, TextsStandardEnum.Webshop.TITLE_CheckOut) & " - "
                Case PageType.MyPages
                    ToTitle &= (New TextsStandard With {.LanguageId = LanguageId}).Text(TextsStandardEnum.Standard.MyPages, TextsStandardEnum.Webshop.Nothing) & " - "
            End Select
            'Ingen förgrund jämte Bakgrund
            ToTitle &= If(ToTitle.Length > 0 AndAlso Not ToTitle.EndsWith("- ") AndAlso tSettings.Title.Length > 0, " - ", "") & tSettings.Title
            Return ToTitle
        End Get
    End Property

    ''' <summary>
    ''' Accepts a tCanonical choice but returns an empty string for every input.
    ''' </summary>
    Public ReadOnly Property Canonical(Optional ByVal Type As tCanonical = tCanonical.StandardDomain) As String
        Get
            Return ""
        End Get
    End Property

    Public ReadOnly Property Meta_Top() As String
        Get
            ' The output always starts with the charset meta tag and the configured top meta
            ' markup. Open Graph tags are added only when GlobalData holds a Meta_Image. Their
            ' description is the first non-empty one of GlobalData, page text and settings. An
            ' image path that starts with "/" is prefixed with the full host so it becomes
            ' absolute.
            Return "<meta http-equiv=""content-type"" content=""text/html; charset=iso-8859-1"" />" & vbNewLine & tSettings.Meta_Top & vbNewLine & If(_GlobalData.Meta_Image.Length > 0, String.Format("<meta property=""og:url"" content=""{1}"" />{0}<meta property=""og:title"" content=""{2}"" />{0}<meta property=""og:description"" content=""{3}"" />{0}<meta property=""og:image"" content=""{4}"" />{0}", vbNewLine, URL.GetFullRawURL(True, True), Title, If(_GlobalData.Meta_Description.Length > 0, _GlobalData.Meta_Description, If(ThisText.MetaDescription.Length > 0, ThisText.MetaDescription, tSettings.Meta_Description)), If(_GlobalData.Meta_Image.StartsWith("/"), URL.GetFullHost(True, True) & _GlobalData.Meta_Image, _GlobalData.Meta_Image)), "")
        End Get
    End Property

    Public ReadOnly Property Meta_Keywords() As String
        Get
            ' Later assignments win, so the priority is GlobalData, then the page text, then
            ' settings. When all three are empty, no tag is written.
            Dim Keywords As String = ""
            If tSettings.Meta_Keywords.Length > 0 Then Keywords = tSettings.Meta_Keywords
            If ThisText.MetaKeywords.Length > 0 Then Keywords = ThisText.MetaKeywords
            If _GlobalData.Meta_Keywords.Length > 0 Then Keywords = _GlobalData.Meta_Keywords
            If Keywords.Length > 0 Then
                Return "<meta name=""keywords"" content=""" & Keywords & """ />"
            Else
                Return ""
            End If
        End Get
    End Property

    Public ReadOnly Property Meta_Description() As String
        Get
            ' Uses the same priority and empty rule as Meta_Keywords.
            Dim Description As String = ""
            If tSettings.Meta_Description.Length > 0 Then Description = tSettings.Meta_Description
            If ThisText.MetaDescription.Length > 0 Then Description = ThisText.MetaDescription
            If _GlobalData.Meta_Description.Length > 0 Then Description = _GlobalData.Meta_Description
            If Description.Length > 0 Then
                Return "<meta name=""description"" content=""" & Description & """ />"
            Else
                Return ""
            End If
        End Get
    End Property

    Public ReadOnly Property CSSfiles() As String
        Get
            ' Files are collected per type first, so the output order is fixed whatever order
            ' CssList returns them in: all-media files, then either the mobile or the desktop
            ' screen files, then print files. A file of any other type is ignored.
            Dim CSSal As String = ""
            Dim CSSd As String = ""
            Dim CSSm As String = ""
            Dim CSSp As String = ""

            Dim CSSfolder As String = "/" & Files.BaseFolderName & "/" & Files.CSS & "/"

            For Each cssFile In (New DataTypes.Settings.CSS).CssList
                Select Case cssFile.TypeId
                    Case QuasaDex.DataTypes.Settings.CSS.tTypeId.Main
                        CSSal &= CssLink(CSSfolder & cssFile.Filename, cssFile.FileVersion, "all")
                    Case QuasaDex.DataTypes.Settings.CSS.tTypeId.Desktop
                        CSSd &= CssLink(CSSfolder & cssFile.Filename, cssFile.FileVersion, "screen")
                    Case QuasaDex.DataTypes.Settings.CSS.tTypeId.Mobile
                        CSSm &= CssLink(CSSfolder & cssFile.Filename, cssFile.FileVersion, "screen")
                    Case QuasaDex.DataTypes.Settings.CSS.tTypeId.Print
                        CSSp &= CssLink(CSSfolder & cssFile.Filename, cssFile.FileVersion, "print")
                End Select
            Next

            Dim cut As String = CSSal

            If IsMobile Then cut &= CSSm Else cut &= CSSd

            cut &= CSSp

            Return cut
        End Get
    End Property

    Private Function CssLink(ByVal FileString As String, ByVal fileVersion As String, Optional ByVal media As String = "screen") As String
        ' The version is added as a query string, so a changed FileVersion produces a new URL for
        ' the same file.
        Return "<link href=""" & FileString & "?v=" & fileVersion & """ rel=""stylesheet"" type=""text/css"" media=""" & media & """ />" & vbCrLf
    End Function

    Public ReadOnly Property CSSspecific() As String
        Get
            ' Page-specific CSS from the page record is wrapped in an inline style block. A page
            ' without CSS, or a request without a page id, yields nothing.
            If ThisPage.CSS.Length > 0 Then
                Return "<style type=""text/css"">" & vbCrLf & ThisPage.CSS & vbCrLf & "</style>"
            Else
                Return ""
            End If
        End Get
    End Property

    Public ReadOnly Property Head() As String
        Get
            Dim HeadText As String = ""
            ' Mobile requests use only the mobile head contents and desktop requests only the
            ' desktop ones. The page's own head contents are appended in both cases.
            If IsMobile Then
                If tMobileSettings.Contents_Head.Length > 0 Then HeadText &= tMobileSettings.Contents_Head & vbNewLine
            Else
                If tSettings.Contents_Head.Length > 0 Then HeadText &= tSettings.Contents_Head & vbNewLine
            End If
            If ThisPage.HeadContents.Length > 0 Then HeadText &= ThisPage.HeadContents & vbNewLine
            Return HeadText
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Rendered through hTextHandler, which received its mobile flag when IsMobile was first read
    ''' in the constructor.
    ''' </summary>
    Public ReadOnly Property ContainerHeader() As Control
        Get
            If IsMobile Then
                Return hTextHandler.Text(tMobileSettings.Contents_Top, False)
            Else
                Return hTextHandler.Text(tSettings.Contents_Top, False)
            End If
        End Get
    End Property

    Public ReadOnly Property ContainerExtra() As Control
        Get
            If IsMobile Then
                Return hTextHandler.Text(tMobileSettings.Contents_Body, False)
            Else
                Return hTextHandler.Text(tSettings.Contents_Body, False)
            End If
        End Get
    End Property

    Public ReadOnly Property ContainerContents() As Control
        Get
            Dim liter As Literal
            Dim DivContent As New System.Web.UI.HtmlControls.HtmlGenericControl("div")
            Dim DivClass As String = ""

            ' The div's class list records which side elements are present. A sub-navigation
            ' counts as present when it is a plain Control with children, a Literal whose text is
            ' not blank, or the tree control matched by its full type name. The shop menu and the
            ' two carts count whenever the menu handler returned anything other than a plain
            ' Control.
            If (NavigateSub.GetType.FullName.Equals("System.Web.UI.Control") AndAlso NavigateSub.Controls.Count > 0) _
            OrElse (NavigateSub.GetType.FullName.Equals("System.Web.UI.WebControls.Literal") AndAlso (CType(NavigateSub, Literal).Text.Trim.Length > 0)) _
            OrElse NavigateSub.GetType.FullName.Equals("Obout.Ajax.UI.TreeView.Tree") Then DivClass &= "ContentWithSubnav "
            If Not NavigateShop.GetType.FullName.Equals("System.Web.UI.Control") Then DivClass &= "ContentWithShopnav "

            If Not NavigateShopCart1.GetType.FullName.Equals("System.Web.UI.Control") Then DivClass &= "ContentWithShopcartTop "
            If Not NavigateShopCart2.GetType.FullName.Equals("System.Web.UI.Control") Then DivClass &= "ContentWithShopcartBottom "

            Select Case Type
                Case PageType.MyPages
                    DivClass &= "ContentUserSettings "
            End Select

            ' The webshop classes apply only when the page record is a webshop page. For example,
            ' category 5 whose MainParent is 2 adds "ContentShopCategory
            ' ContentShopCategoryMainParent2 ContentShopCategory5".
            If ThisPage.TypeID = DataTypes.Page.tType.Webshop AndAlso CategoryId = 0 AndAlso Type = PageType.Standard Then DivClass &= "ContentShopMain "
            If ThisPage.TypeID = DataTypes.Page.tType.Webshop AndAlso CategoryId > 0 AndAlso Type = PageType.WebshopCategory AndAlso (New Category).Categories.Exists(Function(n) n.CategoryId = CategoryId) Then DivClass &= "ContentShopCategory ContentShopCategoryMainParent" & (New Category).Categories.Find(Function(n) n.CategoryId = CategoryId).MainParent & " ContentShopCategory" & CategoryId & " "
            If ThisPage.TypeID = DataTypes.Page.tType.Webshop AndAlso Type = PageType.WebshopProduct Then DivClass &= "ContentShopProduct "
            If ThisPage.TypeID = DataTypes.Page.tType.Webshop AndAlso Type = PageType.WebshopCheckOut Then DivClass &= "ContentShopCheckOut "

            ' Trimming removes the trailing space left by the concatenation. No class attribute is
            ' written when no class applied.
            If DivClass.Trim.Length > 0 Then DivContent.Attributes.Add("class", DivClass.Trim)

            ' On a protected page, a visitor who is not logged in gets only the login control for
            ' PageProtect. It is returned before the menu top content and the page body are added.
            If ThisPage.PageProtect > 0 Then
                Dim hLogin As New LoginHandler
                If Not (hLogin.IsLogedIn(QuasaDex.DataTypes.SiteFunctions.PasswordProtection.tFromFunction.None, ThisPage.PageProtect)) Then
                    Dim PWprot As New Controls.PasswordProtection
                    PWprot.LanguageId = LanguageId
                    PWprot.GlobalData = _GlobalData
                    PWprot.RegId = ThisPage.PageProtect
                    DivContent.Controls.Add(PWprot.LoginSiteControl)
                    Return DivContent
                End If
            End If
            ' Menu top content is added first so it comes before the body for the page type.
            If _GlobalData.MenuContentTop.Length > 0 Then
                liter = New Literal
                liter.Text = _GlobalData.MenuContentTop
                DivContent.Controls.Add(liter)
            End If

            ' Each branch hands LanguageId, IsMobile and GlobalData to a dedicated handler,
            ' appends the handler's control to the classed div and returns the div.
            Select Case Type
                Case PageType.Standard
                    DivContent.Controls.Add(hTextHandler.Text(ThisText.Description, False))
                    Return DivContent
                Case PageType.WebshopCategory
                    Dim WS As New Webshop.CategoryHandler
                    WS.CategoryId = CategoryId
                    WS.LanguageId = LanguageId
                    WS.IsMobile = IsMobile
                    WS.GlobalData = _GlobalData
                    ' Filter and sort are passed on as raw query strings, and absent parameters
                    ' give Nothing.
                    WS.Filter = HttpContext.Current.Request.QueryString("filter")
                    WS.Sort = HttpContext.Current.Request.QueryString("sort")
                    DivContent.Controls.Add(WS.CategoryControl)
                    Return DivContent
                Case PageType.WebshopProduct
                    Dim WS As New Webshop.ProductHandler
                    WS.ProductId = ProductId
                    WS.LanguageId = LanguageId
                    WS.GlobalData = _GlobalData
                    WS.IsMobile = IsMobile
                    ' Extradiv(7) is resolved here, so on mobile the product handler receives
                    ' extra div 107.
                    WS.Extradiv7 = Extradiv(7)
                    DivContent.Controls.Add(WS.GetProductControl())
                    Return DivContent
                Case PageType.WebshopShoppingCart
                    Dim WS As New Webshop.ShoppingCartHandler
                    WS.LanguageId = LanguageId
                    WS.GlobalData = _GlobalData
                    WS.IsMobile = IsMobile
                    ' The content area uses the full cart view, unlike the smaller carts that the
                    ' menu places above or below.
                    DivContent.Controls.Add(WS.ShoppingCartControlSite(Webshop.ShoppingCartHandler.tCart.Full))
                    Return DivContent
                Case PageType.WebshopCheckOut
                    Dim WS As New Webshop.CheckOutHandler
                    WS.LanguageId = LanguageId
                    WS.GlobalData = _GlobalData
                    WS.IsMobile = IsMobile
                    DivContent.Controls.Add(WS.CheckOutControl)
                    Return DivContent
                Case PageType.WebshopProductSearch
                    Dim WS As New Webshop.ProductSearch
                    WS.LanguageId = LanguageId
                    WS.GlobalData = _GlobalData
                    WS.IsMobile = IsMobile
                    DivContent.Controls.Add(WS.SearchPageControl)
                    Return DivContent
                Case PageType.WebshopManufacturer
                    Dim WS As New Webshop.CategoryHandler.ManufacturerCategory
                    WS.LanguageId = LanguageId
                    WS.IsMobile = IsMobile
                    WS.GlobalData = _GlobalData
                    WS.ManufacturerInput = HttpContext.Current.Request.QueryString("m")
                    DivContent.Controls.Add(WS.CategoryControl)
                    Return DivContent
                Case PageType.PageSearch
                    Dim WS As New Controls.PageSearch
                    WS.LanguageId = LanguageId
                    WS.GlobalData = _GlobalData
                    WS.IsMobile = IsMobile
                    DivContent.Controls.Add(WS.SearchPageControl)
                    Return DivContent
                Case PageType.MyPages
                    Dim WS As New Controls.PasswordProtection
                    WS.LanguageId = LanguageId
                    WS.GlobalData = _GlobalData
                    WS.IsMobile = IsMobile
                    DivContent.Controls.Add(WS.MyPages)
                    Return DivContent
                Case PageType.NewsBlog
                    DivContent.Controls.Add(hTextHandler.Text(ThisText.Description, False))
                    Dim cControl As New Controls.NewsBlog
                    cControl.LanguageId = LanguageId
                    cControl.GlobalData = _GlobalData
                    cControl.IsMobile = IsMobile
                    ' The news page renders the page text first and then the news control, which
                    ' receives this handler itself.
                    DivContent.Controls.Add(cControl.PageControl(Me))
                    Return DivContent
                Case PageType.Activity
                    Dim cControl As New Controls.Activity
                    cControl.LanguageId = LanguageId
                    cControl.GlobalData = _GlobalData
                    cControl.IsMobile = IsMobile
                    DivContent.Controls.Add(cControl.ShowPage)
                    Return DivContent
                Case PageType.Forum
                    Dim cControl As New Controls.Forum
                    cControl.LanguageId = LanguageId
                    cControl.GlobalData = _GlobalData
                    cControl.IsMobile = IsMobile
                    DivContent.Controls.Add(cControl.GetPage)
                    Return DivContent
            End Select
            ' All twelve PageType members return above, so only values outside the enum reach this
            ' line. They get a fresh empty control, and the classed div and any menu top content
            ' are dropped.
            Return New Control
        End Get
    End Property

    Public ReadOnly Property ContentHeadExtra() As String
        Get
            Return _ContentHeadExtra
        End Get
    End Property

    Public ReadOnly Property ContainerFooter() As Control
        Get
            If IsMobile Then
                Return hTextHandler.Text(tMobileSettings.Contents_Footer, False)
            Else
                Return hTextHandler.Text(tSettings.Contents_Footer, False)
            End If
        End Get
    End Property

    ''' <summary>
    ''' The navigation getters return what the menu handler built during construction.
    ''' </summary>
    Public ReadOnly Property NavigateMain() As Control
        Get
            Return hMenuHandler.Mainnav
        End Get
    End Property
    Public ReadOnly Property NavigateSub() As Control
        Get
            Return hMenuHandler.Subnav
        End Get
    End Property
    Public ReadOnly Property NavigateExtra() As Control
        Get
            Return _NavigateExtra
        End Get
    End Property
    Public ReadOnly Property NavigateShop() As Control
        Get
            Return hMenuHandler.Shopnav
        End Get
    End Property
    Public ReadOnly Property NavigateShopCart1() As Control
        Get
            ' Up and Down select the cart placed above or below. ContainerContents checks these
            ' for its ShopcartTop and ShopcartBottom classes.
            Return hMenuHandler.ShopCart(MenuHandler.eShopCartPos.Up)
        End Get
    End Property
    Public ReadOnly Property NavigateShopCart2() As Control
        Get
            Return hMenuHandler.ShopCart(MenuHandler.eShopCartPos.Down)
        End Get
    End Property

    Public ReadOnly Property NavigateJavaScript() As String
        Get
            Return hMenuHandler.NavJavascript
        End Get
    End Property

    Public ReadOnly Property Extradiv(ByVal ExtradivId As Integer) As Control
        Get
            ' Mobile extra divs are stored 100 higher, so div 7 becomes 107. The check for id 4
            ' runs after this offset, so the extra script tag can only be added on desktop
            ' requests.
            If IsMobile Then ExtradivId += 100
            Dim ret As Control
            Dim cExtradiv As New DataTypes.Settings.Extradiv
            ' An id with no stored entry yields an empty control rather than Nothing.
            If cExtradiv.ExtradivList.Exists(Function(n) n.ExtradivId = ExtradivId) Then
                If ExtradivId = 4 AndAlso _GlobalData.KlarnaScript Then
                    ret = New Control
                    ret.Controls.Add(hTextHandler.Text(cExtradiv.ExtradivList.Find(Function(n) n.ExtradivId = ExtradivId).DivContent, False))
                    ret.Controls.Add(New Literal() With {.Text = vbNewLine & QuasaDex.Handlers.Webshop.Payment.KlarnaCheckout.ScriptTag})
                Else
                    ret = hTextHandler.Text(cExtradiv.ExtradivList.Find(Function(n) n.ExtradivId = ExtradivId).DivContent, False)
                End If
            Else
                ret = New Control
            End If
            Return ret
        End Get
    End Property

    Public ReadOnly Property JavascriptFunctions() As String
        Get
            ' Tags are written in a fixed order with jQuery first, because the plugin files and
            ' inline scripts below call $. Some flags pull in dependencies: FancyBox or the cart
            ' script also loads jQuery, FancyBox or Fluidbar loads the easing file, and PikaChoose
            ' loads the carousel file. The result reflects the GlobalData flags as they stand when
            ' this getter is read.
            Dim TotalScript As String = vbNewLine
            If _GlobalData.HeadScript.Length > 0 Then TotalScript &= _GlobalData.HeadScript & vbNewLine

            'Standard Javascripts
            If _GlobalData.jQuery Or _GlobalData.FancyBox Or _GlobalData.ShoppingCartJavascript Then
                TotalScript &= "<script type=""text/javascript"" src=""//ajax.googleapis.com/ajax/libs/jquery/1.8.3/jquery.min.js""></script>" & vbNewLine
            End If
            If _GlobalData.jQueryUI Then
                TotalScript &= "<link rel=""stylesheet"" href=""//code.jquery.com/ui/1.9.1/themes/smoothness/jquery-ui.css"" type=""text/css"" media=""screen"" />" & vbNewLine
                TotalScript &= "<script type=""text/javascript"" src=""//ajax.googleapis.com/ajax/libs/jqueryui/1.9.1/jquery-ui.min.js""></script>" & vbNewLine

            End If

            If _GlobalData.SuperFish Or _GlobalData.MegaFish Then
                ' The menu scripts load for either menu style, and each stylesheet is added only
                ' for its own flag. The inline call turns every ul.sf-menu into a menu once the
                ' document is ready.
                TotalScript &= (If(_GlobalData.SuperFish, "<link rel=""stylesheet"" href=""" & AppInfo.External & "jquery.superfish/superfish.css"" type=""text/css"" media=""screen"" />" & vbNewLine, "")) _
                    & (If(_GlobalData.MegaFish, "<link rel=""stylesheet"" href=""" & AppInfo.External & "jquery.superfish/megafish.css"" type=""text/css"" media=""screen"" />" & vbNewLine, "")) _
                    & "<script type=""text/javascript"" src=""" & AppInfo.External & "jquery.superfish/hoverIntent.js""></script>" & vbNewLine _
                    & "<script type=""text/javascript"" src=""" & AppInfo.External & "jquery.superfish/superfish.js""></script>" & vbNewLine _
                    & "<script type=""text/javascript"">" & vbNewLine & "$(document).ready(function() { $('ul.sf-menu').superfish(); });" & vbNewLine & "</script>" & vbNewLine
            End If

            If _GlobalData.meanMenu Then
                TotalScript &= "<link rel=""stylesheet"" href=""" & AppInfo.External & "jquery.meanmenu/meanmenu.css"" type=""text/css"" media=""screen"" />" & vbNewLine _
                    & "<script type=""text/javascript"" src=""" & AppInfo.External & "jquery.meanmenu/jquery.meanmenu.js""></script>" & vbNewLine _
                    & "<script type=""text/javascript"">" & vbNewLine & "$(document).ready(function() { $('" & _GlobalData.meanMenuObject & "').meanmenu((typeof meanmenuopts != 'undefined' ? meanmenuopts : {meanRemoveAttrs:true})); });" & vbNewLine & "</script>" & vbNewLine
            End If

            If _GlobalData.Datejs Then
                TotalScript &= "<script type=""text/javascript"" src=""" & AppInfo.External & "datejs/date-sv-SE.js""></script>" & vbNewLine
            End If
            If _GlobalData.jQueryHistory Then
                TotalScript &= "<script type=""text/javascript"" src=""" & AppInfo.External & "jquery.history/jquery.history.min.js""></script>" & vbNewLine
            End If

            If _GlobalData.FancyBox Or _GlobalData.Fluidbar Then
                TotalScript &= "<script type=""text/javascript"" src=""" & AppInfo.External & "jquery.easing-1.3/jquery.easing-1.3.pack.js""></script>" & vbNewLine
            End If

            If _GlobalData.Fluidbar Then
                TotalScript &= "<script type=""text/javascript"" src=""" & AppInfo.External & "jquery.fluidbar/fluid.thumbs.js""></script>" & vbNewLine & _
                    "<link rel=""stylesheet"" href=""" & AppInfo.External & "jquery.fluidbar/fluid.thumbs.css"" type=""text/css"" media=""screen"" />" & vbNewLine
            End If

            If _GlobalData.FluidbarVertical Then
                TotalScript &= "<script type=""text/javascript"" src=""" & AppInfo.External & "jquery.fluidbar-vertical/fluid.thumbs-vertical.js""></script>" & vbNewLine & _
                    "<link rel=""stylesheet"" href=""" & AppInfo.External & "jquery.fluidbar-vertical/fluid.thumbs-vertical.css"" type=""text/css"" media=""screen"" />" & vbNewLine
            End If

            ' Extra stylesheet URLs collected in GlobalData are written as given, without a
            ' version query.
            For Each CssFile As String In _GlobalData.CssFiles
                TotalScript &= "<link rel=""stylesheet"" href=""" & CssFile & """ type=""text/css"" />" & vbNewLine
            Next

            If _GlobalData.ElevateZoom Then
                TotalScript &= "<script type=""text/javascript"" src=""" & AppInfo.External & "jquery.elevatezoom/jquery.elevatezoom.js""></script>" & vbNewLine
            End If

            If _GlobalData.jCarousel Or _GlobalData.PikaChoose Then
                TotalScript &= "<script type=""text/javascript"" src=""" & AppInfo.External & "jquery.jcarousel/jquery.jcarousel.min.js""></script>" & vbNewLine
            End If
            If _GlobalData.PikaChoose Then
                TotalScript &= "<script type=""text/javascript"" src=""" & AppInfo.External & "jquery.pikachoose/jquery.pikachoose.js""></script>" & vbNewLine
            End If

            If _GlobalData.Touchwipe Then
                TotalScript &= "<script type=""text/javascript"" src=""" & AppInfo.External & "jquery.touchwipe/jquery.touchwipe.min.js""></script>" & vbNewLine
            End If

            'pImage
            If _GlobalData.jQuerypImage Then
                TotalScript &= "<link rel=""stylesheet"" href=""" & AppInfo.External & "jquery.pImage/pImage.css"" type=""text/css"" />" & vbNewLine _
                    & "<script type=""text/javascript"" src=""" & AppInfo.External & "jquery.pImage/jquery.pImage.js""></script>" & vbNewLine
                ' The pImage plugin is started only when a selector is configured. Otherwise its
                ' files are loaded and nothing calls them.
                If _GlobalData.jQuerypImageObject.Length > 0 Then
                    TotalScript &= "<script type=""text/javascript"">" & vbNewLine _
                    & "$(document).ready(function() {" _
                    & "$('" & _GlobalData.jQuerypImageObject & "').pImage();" _
                    & "});" & vbNewLine _
                    & "</script>"
                End If
            End If

            'Spin.js
            If _GlobalData.SpinJs Then
                ' Only defines the global spinjsopts options object. Nothing here starts a
                ' spinner.
                TotalScript &= " <script type=""text/javascript"" src=""" & AppInfo.External & "jquery.spin/spin.min.js""></script>" & vbNewLine _
                    & "<script type=""text/javascript"" src=""" & AppInfo.External & "jquery.spin/jquery.spin.js""></script>" & vbNewLine _
                    & "<script type=""text/javascript"">" & vbNewLine & vbTab
                TotalScript &= "var spinjsopts = {"
                TotalScript &= "lines: 13, " 'The number of lines to draw
                TotalScript &= "length: 20, " 'The length of each line
                TotalScript &= "width: 10, " 'The line thickness
                TotalScript &= "radius: 30, " 'The radius of the inner circle
                TotalScript &= "corners: 1, " 'Corner roundness (0..1)
                TotalScript &= "rotate: 0, " 'The rotation offset
                TotalScript &= "direction: 1, " 'clockwise or counterclockwise (1 / -1)
                TotalScript &= "color: '#000', " 'The color of the spinner. Can also be an Array of colors
                TotalScript &= "speed: 1, " 'Rounds per second
                TotalScript &= "trail: 60, " 'The percentage of opacity the spin trails have
                TotalScript &= "shadow: false, " 'Boolean whether to render a shadow
                TotalScript &= "hwaccel: false, " 'Whether to use hardware acceleration
                TotalScript &= "className: 'spinner', " 'The CSS class to assign to the spinner
                TotalScript &= "zIndex: 2e9, " 'The z-index (defaults to 2000000000)
                TotalScript &= "top: 'auto', " 'Top position or the 'auto' string for centering relative to the element it is appended to
                TotalScript &= "left: 'auto' " 'Left position or the 'auto' string for centering relative to the element it is appended to
                TotalScript &= "};" & vbNewLine
                TotalScript &= "</script>" & vbNewLine
            End If

            'FancyBox
            If _GlobalData.FancyBox Then
                TotalScript &= "<script type=""text/javascript"" src=""" & AppInfo.External & "fancybox_1.3.4/jquery.fancybox-1.3.4.pack.js""></script>" & vbNewLine & _
                    "<script type=""text/javascript"" src=""" & AppInfo.External & "fancybox_1.3.4/jquery.mousewheel-3.0.4.pack.js""></script>" & vbNewLine & _
                    "<link rel=""stylesheet"" href=""" & AppInfo.External & "fancybox_1.3.4/jquery.fancybox-1.3.4.css"" type=""text/css"" media=""screen"" />" & vbNewLine
                ' Names are split on ";" and each one becomes its own selector: gallery names as
                ' anchor classes, single items as anchor ids. For example, "gallery;photos" gives
                ' $("a.gallery") and $("a.photos"). Single items also keep the box open when its
                ' content is clicked. StartFancybox runs on document ready and stays defined
                ' globally.
                If _GlobalData.FancyBoxGalleryName.Length > 0 Or _GlobalData.FancyBoxSingleItemName.Length > 0 Then
                    TotalScript &= "<script type=""text/javascript"">" & vbNewLine & _
                         "$(document).ready(function() {StartFancybox();});" & vbNewLine & _
                         "function StartFancybox(){" & vbNewLine
                    If _GlobalData.FancyBoxGalleryName.Length > 0 Then
                        For I As Integer = 0 To (_GlobalData.FancyBoxGalleryName.Split(";"c).Length - 1)
                            TotalScript &= "$(""a." & _GlobalData.FancyBoxGalleryName.Split(";"c)(I) & """).fancybox({" & vbNewLine & _
                              "'transitionIn'" & vbTab & ":" & vbTab & "'elastic'," & vbNewLine & _
                              "'transitionOut'" & vbTab & ":" & vbTab & "'elastic'," & vbNewLine & _
                              "'speedIn'" & vbTab & vbTab & ":" & vbTab & "300," & vbNewLine & _
                              "'speedOut'" & vbTab & vbTab & ":" & vbTab & "200, " & vbNewLine & _
                              "'titlePosition'    :   'inside'" & vbNewLine & _
                              "});" & vbNewLine
                        Next
                    End If
                    If _GlobalData.FancyBoxSingleItemName.Length > 0 Then
                        For I As Integer = 0 To (_GlobalData.FancyBoxSingleItemName.Split(";"c).Length - 1)
                            TotalScript &= "$(""a#" & _GlobalData.FancyBoxSingleItemName.Split(";"c)(I) & """).fancybox({" & vbNewLine & _
                              "'transitionIn'" & vbTab & ":" & vbTab & "'elastic'," & vbNewLine & _
                              "'transitionOut'" & vbTab & ":" & vbTab & "'elastic'," & vbNewLine & _
                              "'speedIn'" & vbTab & vbTab & ":" & vbTab & "300," & vbNewLine & _
                              "'speedOut'" & vbTab & vbTab & ":" & vbTab & "200, " & vbNewLine & _
                              "'titlePosition'    :   'inside'," & vbNewLine & _
                              "'hideOnContentClick': false" & vbNewLine & _
                              "});" & vbNewLine
                        Next
                    End If
                    TotalScript &= "}</script>"
                End If
            End If

            If _GlobalData.jNotify Or _GlobalData.ShoppingCartJavascript And _IsMobile Then
                TotalScript &= "<link rel=""stylesheet"" href=""" & AppInfo.External & "jquery.jnotify/jquery.jnotify.css"" type=""text/css"" media=""screen"" />" & vbNewLine & _
                    "<script type=""text/javascript"" src=""" & AppInfo.External & "jquery.jnotify/jquery.jnotify.min.js""></script>" & vbNewLine
            End If

            ' The cart script type follows ShoppingCartJavascriptAdvanced: True maps to enum value
            ' 1 and False to 0. The handler's script is appended as returned.
            If _GlobalData.ShoppingCartJavascript Then
                Dim waHandler As New Webshop.ShoppingCartHandler
                waHandler.LanguageId = LanguageId
                waHandler.IsMobile = IsMobile
                waHandler.GlobalData = _GlobalData
                waHandler.cartType = CType(If(_GlobalData.ShoppingCartJavascriptAdvanced, 1, 0), Webshop.ShoppingCartHandler.eCartType)
                TotalScript &= waHandler.JavascriptAddToCart
            End If

            If _GlobalData.PopoutScript Then
                TotalScript &= "<script type=""text/javascript"">" & vbNewLine & vbTab _
                    & "function PopoutDiv(on, sender, popout) { " _
                    & "if (on) { " _
                    & "var pos = $(sender).offset(); " _
                    & "var h = $(sender).height(); " _
                    & "var w = $(sender).width(); " _
                    & "var posleft = pos.left + w; " _
                    & "var postop = (pos.top + (h/2)) - ($(popout).height() / 2); " _
                    & "$('body').append($('<div></div>').attr('class', 'popout' + $(sender).attr('id')).css({ left: posleft, top: postop, position: 'absolute', zIndex: '500' }).append($(popout).clone().fadeIn('slow'))); " _
                    & "} else { " _
                    & "$('.popout' + $(sender).attr('id')).hide(); " _
                    & "} " _
                    & "}" & vbNewLine _
                    & "</script>" 'ta emot inparamterar sender och popout för att visa en dold span i siten
            End If

            If _GlobalData.Jssor Then
                ' Debug mode loads the two unminified files. Otherwise a single minified file is
                ' loaded.
                If _GlobalData.JssorDebug Then
                    TotalScript &= "<script type=""text/javascript"" src=""" & AppInfo.External & "jssor.slider/jssor.js""></script>" & vbNewLine & _
                        "<script type=""text/javascript"" src=""" & AppInfo.External & "jssor.slider/jssor.slider.js""></script>" & vbNewLine
                Else
                    TotalScript &= "<script type=""text/javascript"" src=""" & AppInfo.External & "jssor.slider/jssor.slider.mini.js""></script>" & vbNewLine
                End If
            End If


            If _GlobalData.jQueryCookies Then
                TotalScript &= "<script type=""text/javascript"" src=""" & AppInfo.External & "jquery.cookie/jquery.cookie.js""></script>" & vbNewLine
            End If

            If _GlobalData.lightwidget Then
                TotalScript &= "<script src=""//lightwidget.com/widgets/lightwidget.js""></script>" & vbNewLine
            End If

            ' The checkout debug flag drops the ".min" suffix so the unminified script is loaded.
            If _GlobalData.checkoutPayson Then TotalScript &= "<script type=""text/javascript"" src=""" & AppInfo.External & "checkout/payson/payson-co2" & If(_GlobalData.checkoutPaysonDebug, "", ".min") & ".js""></script>" & vbNewLine
            If _GlobalData.checkoutKlarnaCo Then TotalScript &= "<script type=""text/javascript"" src=""" & AppInfo.External & "checkout/klarna/klarna-co.js""></script>" & vbNewLine
            If _GlobalData.checkoutKlarnaPyaments Then
                TotalScript &= "<script type=""text/javascript"" src=""https://x.klarnacdn.net/kp/lib/v1/api.js"" async></script>" & vbNewLine
            End If


            If _GlobalData.Modernizr Then
                TotalScript &= "<script type=""text/javascript"" src=""" & AppInfo.External & "vertical-timeline/modernizr.js""></script>" & vbNewLine
            End If
            If _GlobalData.verticalTimeline Then
                TotalScript &= "<link rel=""stylesheet"" href=""" & AppInfo.External & "vertical-timeline/style.css"">" & vbNewLine
                TotalScript &= "<script type=""text/javascript"" src=""" & AppInfo.External & "vertical-timeline/main.js""></script>" & vbNewLine
            End If

            If _GlobalData.FontAwesome Then
                TotalScript &= "<link rel=""stylesheet"" href=""" & AppInfo.External & "font-awesome/css/font-awesome.min.css"">" & vbNewLine
            End If

            If _GlobalData.instagram_zenvelio Then
                TotalScript &= "<script type=""text/javascript"" src=""" & AppInfo.External & "jquery.instagram/insta-3dg.js""></script>" & vbNewLine
            End If

            If _GlobalData.GalleryFilter Then
                ' A select value of 0 shows every gallery item in the same wrapper. Any other
                ' value shows only the items whose data-category matches. Afterwards visible links
                ' get rel "imagegallery", hidden ones get an empty rel, and visible items lose
                ' their inline style.
                TotalScript &= "<script type=""text/javascript"">" _
                & "$(document).ready(function(){" _
                & "$('.gallery-filter select').change(function(e){" _
                & "var __parent = $(this).closest('div.gallery-wrapper');" _
                & "if($(this).val() == 0){" _
                & "$(__parent).find('div.gallery-item').show();" _
                & "}else{" _
                & "var __gallery = $(__parent).find('div.gallery-item').filter('div.gallery-item[data-category=""' + $(this).val() + '""]');" _
                & "$(__parent).find('div.gallery-item').hide();" _
                & "$(__gallery).show();" _
                & "}" _
                & "$(__parent).find('div.gallery-item a:hidden').attr('rel','');" _
                & "$(__parent).find('div.gallery-item a:visible').attr('rel','imagegallery');" _
                & "$(__parent).find('div.gallery-item:visible').removeAttr( 'style' );" _
                & "});" _
                & "});" _
                & "</script>" & vbNewLine
            End If

            If _GlobalData.Tabs Then
                ' Clicking a tab link moves the "active" class within its wrapper. The clicked
                ' link and the content element whose id matches the link's href become active, and
                ' the previously active pair is cleared.
                TotalScript &= "<script type=""text/javascript"">" _
                    & "$(document).ready(function(){" _
                    & "$('a.tablinks').click(function (e) {" _
                    & "e.preventDefault();" _
                    & "var __parent = $(this).closest('div.tabs-wrapper');" _
                    & "$(__parent).find('.tablinks.active, .tabs-item-content.active').removeClass('active');" _
                    & "$(this).addClass('active');" _
                    & "$(__parent).find($(this).attr('href') + '.tabs-item-content').addClass('active');" _
                    & "});" _
                    & "});</script>" & vbNewLine
            End If
            If _GlobalData.Swipe Then
                TotalScript &= "<link rel=""stylesheet"" href=""" & AppInfo.External & "jquery.swipe/jquery.swipe.min.css"">" & vbNewLine
                TotalScript &= "<script type=""text/javascript"" src=""" & AppInfo.External & "jquery.swipe/jquery.swipe.min.js""></script>" & vbNewLine
            End If
            If _GlobalData.useCaptcha Then
                TotalScript &= "<script src=""https://www.google.com/recaptcha/api.js"" async defer></script>" & vbNewLine
            End If


            Return TotalScript
        End Get
    End Property

    ''' <summary>
    ''' The tracking markup comes entirely from the analytics control, which is given this handler's
    ''' GlobalData.
    ''' </summary>
    Public ReadOnly Property Tracker() As String
        Get
            Dim GoogleTracking As New Controls.GoogleAnalytics
            GoogleTracking.GlobalData = _GlobalData
            Return GoogleTracking.SiteScript
        End Get
    End Property

End Class
End Namespace
