' Renders the site's pages and webshop categories as nested HTML unordered lists, each wrapped in
' a Literal control. SiteControl renders the whole page tree, starting from pages whose ParentId
' is 0. LinksList renders only the children of PageId, or of CategoryId, down to a depth set by
' Levels. Both fetch flat lists from one MenuHandler and build the nesting by recursing on
' ParentId. Set GlobalData, LanguageId and IsMobile before the first render, because the handler
' copies them when it is created. Every method records a Step number and puts it into the message
' of the exception it rethrows.
Namespace Handlers.SiteFunctions.Controls
Public Class Sitemap
  Private _hMenuHandler As MenuHandler = Nothing
  ''' <summary>
  ''' The handler is created once, on first access, and copies GlobalData, LanguageId and IsMobile
  ''' at that moment. If those properties change afterwards, the existing handler does not see the
  ''' new values.
  ''' </summary>
  Private ReadOnly Property hMenuHandler As MenuHandler
    Get
      If _hMenuHandler Is Nothing Then
        _hMenuHandler = New MenuHandler() With {
          .GlobalData = _GlobalData,
          .LanguageId = _LanguageId,
          .IsMobile = _IsMobile
        }
      End If
      Return _hMenuHandler
    End Get
  End Property


#Region "Properties"
  Private _GlobalData As DataTypes.GlobalData = Nothing
  Public WriteOnly Property GlobalData As DataTypes.GlobalData
    Set(ByVal value As DataTypes.GlobalData)
      _GlobalData = value
    End Set
  End Property
  Private _LanguageId As Integer
  Public Property LanguageId As Integer
    Get
      Return _LanguageId
    End Get
    Set(ByVal value As Integer)
      _LanguageId = value
    End Set
  End Property
  Private _IsMobile As Boolean = False
  Public Property IsMobile As Boolean
    Get
      Return _IsMobile
    End Get
    Set(ByVal value As Boolean)
      _IsMobile = value
    End Set
  End Property

  ''' <summary>
  ''' -1 means unset. LinksList checks PageId before CategoryId, so when both are set, PageId wins.
  ''' </summary>
  Private _PageId As Integer = -1
  Public Property PageId As Integer
    Get
      Return _PageId
    End Get
    Set(ByVal value As Integer)
      _PageId = value
    End Set
  End Property
  ''' <summary>
  ''' Besides choosing the LinksList branch, CategoryId decides whether ListPageItemsSpecial adds
  ''' categories under a webshop page. It adds them only when CategoryId &gt;= 0, and it uses
  ''' CategoryId as their root.
  ''' </summary>
  Private _CategoryId As Integer = -1
  Public Property CategoryId As Integer
    Get
      Return _CategoryId
    End Get
    Set(ByVal value As Integer)
      _CategoryId = value
    End Set
  End Property
  ''' <summary>
  ''' A negative value means unlimited depth. Values 0 and 1 both render one level, because
  ''' recursion needs LevelsToGo &lt; 0 or &gt; 1. Value 2 renders children and grandchildren.
  ''' </summary>
  Private _Levels As Integer = -1
  Public Property Levels As Integer
    Get
      Return _Levels
    End Get
    Set(ByVal value As Integer)
      _Levels = value
    End Set
  End Property
#End Region

#Region "Controls"
  Protected Friend ReadOnly Property SiteControl As Web.UI.Control
    Get
      Dim [Step] As Integer = 0
      Try
        [Step] = 10
        ' The flat list is fetched once, and the recursion only filters it. Root pages are those
        ' with ParentId 0.
        Dim pageList As List(Of DataTypes.Page) = hMenuHandler.GetPages(MenuHandler.menuType.MainAndSub)
        [Step] = 20
        Dim listHtml As String = ListPageItems(pageList, 0)

        [Step] = 30
        Return New Web.UI.WebControls.Literal() With {
          .Text = "<ul class=""sitemaplist"">" & listHtml & "</ul>"
        }
      Catch ex As Exception
        ' The Step value shows how far the getter got before it failed. The original exception is
        ' kept as the inner exception.
        Throw New Exception("Unable to create control (Handlers.SiteFunctions.Controls.Sitemap.SiteControl) [" & [Step] & "] " & ex.Message, ex)
      End Try
    End Get
  End Property
  ''' <summary>
  ''' Returns the &lt;li&gt; elements of the pages whose ParentId equals ParentId, each with its
  ''' descendants nested inside. It returns an empty string when there are none, so the caller can
  ''' leave out an empty &lt;ul&gt;.
  ''' </summary>
  Private Function ListPageItems(ByVal PageItems As List(Of DataTypes.Page), ByVal ParentId As Integer) As String
    Dim [Step] As Integer = 0
    Dim html As String
    Try
      html = ""
      [Step] = 10
      For Each rowPage As DataTypes.Page In PageItems.FindAll(Function(n) n.ParentId = ParentId)
        [Step] = 20
        ' A page with no non-empty name in the current language is skipped. Its whole subtree is
        ' skipped too, because the recursive call happens inside this branch.
        If rowPage.PageTexts.Exists(Function(n) n.Language = _LanguageId And n.Name.Length > 0) Then
          [Step] = 30
          [Step] = 40
          html = html & "<li><a "
          [Step] = 50
          ' The href and the link text both come from the first PageText in the current language.
          ' The page's TypeID is passed as UrlFix's second argument; categories pass 0 there.
          html = html & "href=""" & MenuHandler.UrlFix(rowPage.PageTexts.Find(Function(n) n.Language = _LanguageId).URL, rowPage.TypeID, 0) & """"
          [Step] = 60
          If rowPage.OpenInNewWindow = True Then
            html = html & " target=""_blank"""
          End If
          [Step] = 70
          html = html & ">" & rowPage.PageTexts.Find(Function(n) n.Language = _LanguageId).Name & "</a>"
          [Step] = 80
          'Send in submenu items?
          [Step] = 90
          ' The child list is built with this page's id as the new ParentId. An empty result means
          ' no visible children, so no nested <ul> is written.
          Dim subItems As String = ListPageItems(PageItems, rowPage.PageId)
          If subItems.Length > 0 Then
            html = html & "<ul class=""sitemaplistsub sitemaplistsubpages"">" & subItems & "</ul>"
          End If
          [Step] = 100
          ' Every webshop page gets the complete category tree nested under it, starting at root
          ' category 0. The category list is fetched again for each webshop page found.
          If rowPage.TypeID = DataTypes.Page.tType.Webshop Then
            [Step] = 110
            Dim categoryItems As List(Of DataTypes.Webshop.Category) = hMenuHandler.GetWebshop(MenuHandler.menuType.MainAndSub)
            Dim shopItems As String = ListShopItems(categoryItems, 0)
            If shopItems.Length > 0 Then
              html = html & "<ul class=""sitemaplistsub sitemaplistsubshop"">" & shopItems & "</ul>"
            End If
          End If
          'End submenu items
          html = html & "</li>"
        End If
      Next
      [Step] = 200
      Return html
    Catch ex As Exception
      Throw New Exception("Unable to create menuitems (Handlers.SiteFunctions.Controls.Sitemap.ListPageItems / Handlers.MenuHandler.menuNormalItems) [" & [Step] & "] " & ex.Message, ex)
    End Try
  End Function
  ''' <summary>
  ''' Category counterpart of ListPageItems. It builds the same recursive nesting but does not check
  ''' whether a name exists in the current language. The category text is called with IsMobile and
  ''' False, and the result goes into UrlFix's first argument. The category's TypeID goes in the
  ''' third argument.
  ''' </summary>
  Private Function ListShopItems(ByVal CategoryItems As List(Of DataTypes.Webshop.Category), ByVal ParentId As Integer) As String
    Dim [Step] As Integer = 0
    Dim html As String
    Try
      html = ""
      [Step] = 1
      For Each rowCategory As DataTypes.Webshop.Category In CategoryItems.FindAll(Function(n) n.ParentId = ParentId)
        [Step] = 100
        html = html & "<li><a "
        [Step] = 102
        ' The URL text is read from the first CategoryText whose Language matches LanguageId.
        Dim url As String = MenuHandler.UrlFix(rowCategory.CategoryTexts.Find(Function(n) n.Language = _LanguageId)(_IsMobile, False), 0, rowCategory.TypeID)
        html &= "href=""" & url & """" & If(rowCategory.OpenInNewWindow, " target=""_blank""", "") & ">" & rowCategory.CategoryTexts.Find(
          Function(n) n.Language = _LanguageId
        ).Name & "</a>"
        ' Send in subcategorys
        [Step] = 103
        Dim subItems As String = ListShopItems(CategoryItems, rowCategory.CategoryId)
        If subItems.Length > 0 Then
          html = html & "<ul class=""sitemaplistsub sitemaplistsubshop"">" & subItems & "</ul>"
        End If

        ' End of submenus
        html = html & "</li>"
      Next
      [Step] = 2
      Return html
    Catch ex As Exception
      Throw New Exception("Unable to create menu (Handlers.SiteFunctions.Controls.Sitemap.ListShopItems / Handlers.MenuHandler.wmenuNormalItems) [" & [Step] & "] " & ex.Message, ex)
    End Try
  End Function


  ''' <summary>
  ''' The PageId branch lists the children of PageId; otherwise the CategoryId branch lists the
  ''' children of CategoryId. If neither is set, the result is an empty &lt;ul class="linklist"&gt;.
  ''' </summary>
  Protected Friend ReadOnly Property LinksList As Web.UI.Control
    Get
      Dim [Step] As Integer = 0
      Try
        [Step] = 10
        Dim listHtml As String = ""

        If PageId >= 0 Then
          [Step] = 100
          Dim pageList As List(Of DataTypes.Page) = hMenuHandler.GetPages(MenuHandler.menuType.MainAndSub)
          [Step] = 110
          listHtml = ListPageItemsSpecial(pageList, PageId, Levels)
        ElseIf CategoryId >= 0 Then
          [Step] = 200
          Dim categoryList As List(Of DataTypes.Webshop.Category) = hMenuHandler.GetWebshop(MenuHandler.menuType.MainAndSub)
          [Step] = 210
          listHtml = ListShopItemsSpecial(categoryList, CategoryId, Levels)
        End If

        [Step] = 300
        Return New Web.UI.WebControls.Literal() With {
          .Text = "<ul class=""linklist"">" & listHtml & "</ul>"
        }
      Catch ex As Exception
        Throw New Exception("Unable to create control (Handlers.SiteFunctions.Controls.Sitemap.LinksList) [" & [Step] & "] " & ex.Message, ex)
      End Try
    End Get
  End Property
  ''' <summary>
  ''' Depth-limited version of ListPageItems that also marks the current page. With Levels 2, the
  ''' first call renders the children of PageId and recurses with 1. That call renders the
  ''' grandchildren and stops. With -1, the value stays -1 at every level, so depth is unlimited.
  ''' </summary>
  Private Function ListPageItemsSpecial(ByVal PageItems As List(Of DataTypes.Page), ByVal ParentId As Integer, ByVal LevelsToGo As Integer) As String
    Dim [Step] As Integer = 0
    Dim html As String
    Try
      html = ""
      [Step] = 10
      For Each rowPage As DataTypes.Page In PageItems.FindAll(Function(n) n.ParentId = ParentId)
        [Step] = 20
        If rowPage.PageTexts.Exists(Function(n) n.Language = _LanguageId And n.Name.Length > 0) Then
          [Step] = 40
          Dim activeId As Integer
          ' Placeholder {3} appears twice, so the active class goes on both the <li> and the <a>.
          ' A page is active when the request's "id" value parses as an integer equal to its
          ' PageId. A missing or non-numeric id marks nothing. HttpContext.Current must exist.
          html &= String.Format("<li{3}><a href=""{0}""{1}{3}>{2}</a>",
                                MenuHandler.UrlFix(rowPage.PageTexts.Find(Function(n) n.Language = _LanguageId).URL, rowPage.TypeID, 0),
                                If(rowPage.OpenInNewWindow = True, " target=""_blank""", ""),
                                rowPage.PageTexts.Find(Function(n) n.Language = _LanguageId).Name,
                                If(Integer.TryParse(Web.HttpContext.Current.Request("id"), activeId) AndAlso activeId = rowPage.PageId, " class=""active""", "")
          )
          'Send in submenu items?
          [Step] = 50
          ' LevelsToGo is decreased only when it is positive, so negative values keep their
          ' "unlimited" meaning. Example: 3 becomes 2, then 1, and 1 stops.
          If LevelsToGo < 0 OrElse LevelsToGo > 1 Then
            [Step] = 60
            Dim subItems As String = ListPageItemsSpecial(PageItems, rowPage.PageId, If(LevelsToGo > 0, LevelsToGo - 1, LevelsToGo))
            [Step] = 70
            If subItems.Length > 0 Then
              html &= String.Format("<ul class=""linklist-sub linklist-sub-pages"">{0}</ul>", subItems)
            End If
          End If

          [Step] = 100
          ' The webshop list starts at CategoryId, not at root 0. It uses the same depth rule and
          ' decrement as the page children.
          If rowPage.TypeID = DataTypes.Page.tType.Webshop AndAlso CategoryId >= 0 Then
            If LevelsToGo < 0 OrElse LevelsToGo > 1 Then
              [Step] = 110
              Dim categoryItems As List(Of DataTypes.Webshop.Category) = hMenuHandler.GetWebshop(MenuHandler.menuType.MainAndSub)
              Dim shopItems As String = ListShopItemsSpecial(categoryItems, CategoryId, If(LevelsToGo > 0, LevelsToGo - 1, LevelsToGo))
              If shopItems.Length > 0 Then
                html &= String.Format("<ul class=""linklist-sub linklist-sub-shop"">{0}</ul>", shopItems)
              End If
            End If
          End If
          'End submenu items
          html = html & "</li>"
        End If
      Next
      [Step] = 200
      Return html
    Catch ex As Exception
      Throw New Exception("Unable to create menuitems (Handlers.SiteFunctions.Controls.Sitemap.ListPageItemsSpecial) [" & [Step] & "] " & ex.Message, ex)
    End Try
  End Function
  ''' <summary>
  ''' Applies the same depth rule as ListPageItemsSpecial to categories. Unlike the page version, it
  ''' marks no active item and does not check for a name before rendering.
  ''' </summary>
  Private Function ListShopItemsSpecial(ByVal CategoryItems As List(Of DataTypes.Webshop.Category), ByVal ParentId As Integer, ByVal LevelsToGo As Integer) As String
    Dim [Step] As Integer = 0
    Dim html As String
    Try
      html = ""
      [Step] = 10
      For Each rowCategory As DataTypes.Webshop.Category In CategoryItems.FindAll(Function(n) n.ParentId = ParentId)
        [Step] = 30
        html &= String.Format("<li><a href=""{0}""{1}>{2}</a>",
                              MenuHandler.UrlFix(
                                rowCategory.CategoryTexts.Find(Function(n) n.Language = _LanguageId)(_IsMobile, False),
                                0, rowCategory.TypeID),
                              If(rowCategory.OpenInNewWindow, " target=""_blank""", ""),
                              rowCategory.CategoryTexts.Find(Function(n) n.Language = _LanguageId).Name
        )
        [Step] = 50
        ' Example: with LevelsToGo 2, the children of the next level are rendered with 1 and do
        ' not recurse further.
        If LevelsToGo < 0 OrElse LevelsToGo > 1 Then
          [Step] = 60
          Dim subItems As String = ListShopItemsSpecial(CategoryItems, rowCategory.CategoryId, If(LevelsToGo > 0, LevelsToGo - 1, LevelsToGo))
          [Step] = 70
          If subItems.Length > 0 Then
            html &= String.Format("<ul class=""linklist-sub linklist-sub-shop"">{0}</ul>", subItems)
          End If
        End If
        html = html & "</li>"
      Next
      [Step] = 200
      Return html
    Catch ex As Exception
      Throw New Exception("Unable to create menu (Handlers.SiteFunctions.Controls.Sitemap.ListShopItemsSpecial) [" & [Step] & "] " & ex.Message, ex)
    End Try
  End Function

#End Region

End Class
End Namespace
