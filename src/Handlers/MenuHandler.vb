' Builds the site's navigation menus and the shopping-cart control for one page. A caller first
' sets GlobalData, LanguageId, IsMobile, PageId, PageType, CategoryId and ShopCartHide, then calls
' MakeMenu once, then reads Mainnav, Subnav, Shopnav and ShopCart. MakeMenu picks builders from
' the settings. Page menus take their items from GetPages and webshop menus from GetWebshop, and
' each renders as an HTML literal, a SlideMenu or a Tree. The recursive item builders mark the
' current page or category and its ancestors through IsActive and IsActiveWebshop. They also write
' side data, such as script flags and content-area category lists, into the shared GlobalData
' object.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports AjaxControlToolkit
Imports Obout.Ajax.UI.TreeView
Imports OboutInc.SlideMenu

Namespace Handlers
Public Class MenuHandler

    ''' <summary>
    ''' Site settings, loaded when the handler is created and read by the builders. Layout,
    ''' MenuType, MenuTypeWebshop and the webshop layout flags decide what MakeMenu builds.
    ''' </summary>
    Private tSettings As New DataTypes.Settings(True)
    ''' <summary>
    ''' tPage.Pages is the full page list. GetPages filters it, but IsActive and GetActiveTopParent
    ''' search it unfiltered, so hidden or protected pages still count as ancestors.
    ''' </summary>
    Private tPage As New DataTypes.Page

#Region "Globals data"

    ''' <summary>
    ''' Shared output object. Builders set script flags (jQuery, SuperFish, MegaFish, meanMenu) and
    ''' meanMenuObject on it and append to MenuContentTop, and the cart handler receives it too. It
    ''' must be set before MakeMenu whenever a chosen builder touches it.
    ''' </summary>
    Public Property GlobalData() As DataTypes.GlobalData
    Public Property LanguageId As Integer
    ''' <summary>
    ''' Selects the mobile settings and the mobile branch in MakeMenu and filters pages by their
    ''' IsMobile flag in GetPages. It is also passed to category URL lookups and to the cart
    ''' handler.
    ''' </summary>
    Public Property IsMobile As Boolean = False
    ''' <summary>
    ''' Current page. A value of 0 skips the webshop-page test in MakeMenu. GetActiveTopParent
    ''' caches its first successful result, so a later change of PageId does not move the active
    ''' branch.
    ''' </summary>
    Public Property PageId As Integer
    ''' <summary>
    ''' Picks the ul class in wmenuNormal and adds content-menu-product in wmenuContent. With
    ''' MyPages it also enables the LayoutWebshopMenuMyPages setting in MakeMenu.
    ''' </summary>
    Protected Friend Property PageType As MainHandler.PageType = MainHandler.PageType.Standard
    ''' <summary>
    ''' Current webshop category. When it is 0, IsActiveWebshop returns False for every category.
    ''' </summary>
    Public Property CategoryId As Integer
    ''' <summary>
    ''' When True, MakeMenu builds no cart, so both ShopCart slots stay empty Controls.
    ''' </summary>
    Public Property ShopCartHide As Boolean = False

#End Region

#Region "Output menus and shopingcart"

    ''' <summary>
    ''' Output containers read after MakeMenu. Mainnav usually gets controls added, while Subnav and
    ''' Shopnav are often replaced through their backing fields. Each starts as an empty Control, so
    ''' an unused slot renders nothing.
    ''' </summary>
    Protected Friend ReadOnly Property Mainnav As New Control
    Protected Friend ReadOnly Property Subnav As New Control
    Protected Friend ReadOnly Property Shopnav As New Control
    ''' <summary>
    ''' Which cart slot to read. Down returns the control filled for the MenuBottom position; Up, or
    ''' any other value, returns the one filled for every other position.
    ''' </summary>
    Protected Friend Enum eShopCartPos
        Up = 1
        Down = 2
    End Enum
    Protected Friend ReadOnly Property ShopCart(Optional Position As eShopCartPos = eShopCartPos.Up) As Control
        Get
            If Position = eShopCartPos.Down Then
                Return _ShopCart2
            Else
                Return _ShopCart1
            End If
        End Get
    End Property
    ''' <summary>
    ''' Cart holders. MakeMenu replaces at most one of them, depending on the configured position,
    ''' and the other stays an empty Control.
    ''' </summary>
    Private _ShopCart1 As New Control
    Private _ShopCart2 As New Control
    Protected Friend ReadOnly Property NavJavascript As String = ""

#End Region

#Region "Get First menu Orientation"

    ''' <summary>
    ''' Layout 2 gives a vertical main menu and any other value gives horizontal. MakeMenu's normal
    ''' case compares CInt of the result with 0, which is Orientation.Horizontal.
    ''' </summary>
    Private Function MainOriantation() As System.Web.UI.WebControls.Orientation
        Select Case tSettings.Layout
            Case 2
                Return System.Web.UI.WebControls.Orientation.Vertical
            Case Else
                Return System.Web.UI.WebControls.Orientation.Horizontal
        End Select
    End Function

#End Region

    ''' <summary>
    ''' Which part of a tree a builder wants: OnlyMain keeps items with ParentId 0, OnlySub keeps
    ''' items that have a parent, and MainAndSub keeps both.
    ''' </summary>
    Protected Friend Enum menuType
        OnlyMain = 1
        OnlySub = 2
        MainAndSub = 3
    End Enum

#Region "Output the menus"

    ''' <summary>
    ''' Chooses and builds every menu and the cart from the settings. In most cases it adds to
    ''' Mainnav rather than replacing it, so a second call on the same instance duplicates controls.
    ''' </summary>
    Protected Friend Sub MakeMenu()

        ' Mobile and webshop settings are loaded on each call. When IsMobile is set, the mobile
        ' values replace MenuType and MenuTypeWebshop.
        Dim tMobile As New DataTypes.Settings.MobileSettings(True)
        Dim tSettingsWS As New DataTypes.Webshop.Settings(True)

        Dim tMenuType As Integer = tSettings.MenuType
        If IsMobile Then
            tMenuType = tMobile.MenuType
        End If
        ' The stored webshop menu type is shifted by one so the Select further down works on
        ' 1-based cases. A stored 0 becomes case 1, and a stored 7 becomes case 8, the value the
        ' responsive desktop case tests for.
        Dim MenuTypeWebshop As Integer = tSettings.MenuTypeWebshop + 1
        If IsMobile Then
            MenuTypeWebshop = tMobile.MenuTypeWebshop + 1
        End If

        If IsMobile = False Then

            ' Desktop menus
            Select Case tMenuType
                Case 0 ' None
                    ' No menu
                Case 1 ' Normal

                    ' A horizontal layout (0) splits the menu: top-level pages go to Mainnav and
                    ' the active branch's sub pages to Subnav. A vertical layout puts the whole
                    ' tree in Mainnav and leaves Subnav empty.
                    If CInt(MainOriantation) = 0 Then
                        _Mainnav.Controls.Add(menuNormal(menuType.OnlyMain))
                        _Subnav = menuNormal(menuType.OnlySub)
                    Else
                        _Mainnav.Controls.Add(menuNormal(menuType.MainAndSub))
                        _Subnav = New Control
                    End If

                Case 2 ' Dropdown
                    _Mainnav.Controls.Add(menuDropdown)
                    _Subnav = New Control
                Case 3 ' Slide
                    _Mainnav.Controls.Add(menuSlide)
                    _Subnav = New Control
                Case 4 ' Treeview
                    _Mainnav.Controls.Add(menuTreeview(menuType.MainAndSub))
                    _Subnav = New Control
                ' Normal top-level menu in Mainnav, with the active branch's sub pages shown as a
                ' tree in Subnav.
                Case 5
                    _Mainnav.Controls.Add(menuNormal(menuType.OnlyMain))
                    _Subnav = menuTreeview(menuType.OnlySub)
                Case 6 ' Responsive normal
                    ' When the shop menu type is 8 and the shop is visible, the categories are
                    ' merged under the Webshop page inside the responsive main menu. Visible means
                    ' shop type Normal or MixShop, a menu shown without logon, or a logged-in
                    ' member or reseller. Otherwise only pages are shown.
                    If MenuTypeWebshop = 8 Then
                        If (tSettingsWS.Type = DataTypes.Webshop.Settings.tType.Normal Or tSettingsWS.Type = DataTypes.Webshop.Settings.tType.MixShop Or tSettingsWS.MenuWithoutLogon) OrElse (New LoginHandler())(DataTypes.SiteFunctions.PasswordProtection.tFromFunction.WebshopMember, 0) OrElse (New LoginHandler())(DataTypes.SiteFunctions.PasswordProtection.tFromFunction.WebshopReseller, 0) Then
                            _Mainnav.Controls.Add(menuResponsiveNormalWithWebshop)
                        Else
                            _Mainnav.Controls.Add(menuResponsiveNormal)
                        End If
                    Else
                        _Mainnav.Controls.Add(menuResponsiveNormal)
                    End If
                    ' The active branch's sub pages are built for Subnav whichever responsive
                    ' variant was chosen above.
                    _Subnav = menuNormal(menuType.OnlySub)
                Case 7 ' Dropodwn mobile (meanMenu)
                    ' Sets the meanMenu flag and stores the main navigation's selector in
                    ' meanMenuObject before building the ordinary dropdown. Shop case 8 further
                    ' down can overwrite this selector.
                    _GlobalData.meanMenu = True
                    _GlobalData.meanMenuObject = "#mainnav"
                    _Mainnav.Controls.Add(menuDropdown)
                    _Subnav = New Control
                ' Unknown desktop menu types leave both slots empty.
                Case Else
                    _Mainnav = New Control
                    _Subnav = New Control
            End Select

        Else
            ' Mobile menus
            Select Case tMenuType
                ' Mobile value 0 splits main and sub pages like the horizontal desktop normal
                ' menu. Value 1 builds one normal menu holding both. Any other value adds nothing,
                ' so Mainnav and Subnav stay empty.
                Case 0 ' Normal
                    _Mainnav.Controls.Add(menuNormal(menuType.OnlyMain))
                    _Subnav = menuNormal(menuType.OnlySub)
                Case 1 ' Slide
                    _Mainnav.Controls.Add(menuNormal(menuType.MainAndSub))
                    _Subnav = New Control
            End Select

        End If

        ' Shop menus and the cart are built only when two conditions hold. First, a shop menu must
        ' be wanted: the desktop shop-menu layout, the desktop MyPages layout on a MyPages page,
        ' or a current page of type Webshop. Second, the shop must be visible: type Normal or
        ' MixShop, a menu without logon, or a logged-in member or reseller. Plain Or evaluates
        ' every operand, so both login checks run on each call; the PageId lookup sits behind
        ' AndAlso, so PageId 0 skips it.
        If ((tSettings.LayoutWebshopMenu And Not _IsMobile) Or (tSettings.LayoutWebshopMenuMyPages And Not _IsMobile And _PageType = MainHandler.PageType.MyPages) Or (_PageId > 0 AndAlso tPage.Pages.Find(Function(n) n.PageId = _PageId).TypeID = DataTypes.Page.tType.Webshop)) AndAlso (tSettingsWS.Type = DataTypes.Webshop.Settings.tType.Normal Or tSettingsWS.Type = DataTypes.Webshop.Settings.tType.MixShop Or tSettingsWS.MenuWithoutLogon Or (New LoginHandler())(DataTypes.SiteFunctions.PasswordProtection.tFromFunction.WebshopMember, 0) Or (New LoginHandler())(DataTypes.SiteFunctions.PasswordProtection.tFromFunction.WebshopReseller, 0)) Then
            Select Case MenuTypeWebshop
                ' Types 1, 3, 4 and 5 replace Shopnav, and types 2, 6 and 7 append to Mainnav. Any
                ' other value builds no shop menu, but the cart below is still considered.
                Case 1 ' MenuTypeWebshop
                    _Shopnav = wmenuNormal(menuType.MainAndSub)
                Case 3 ' MenuTypeWebshop
                    _Shopnav = wmenuSlide()
                Case 4 ' MenuTypeWebshop
                    _Shopnav = wmenuTreeview()
                Case 2 ' MenuTypeWebshop
                    ' These literals end the current div inside Mainnav's output and open one with
                    ' id MainNavShopNav, so the shop dropdown renders as a sibling block. This
                    ' depends on Mainnav being rendered inside an open div.
                    _Mainnav.Controls.Add(New Literal With {.Text = "</div>"})
                    _Mainnav.Controls.Add(New Literal With {.Text = "<div id=""MainNavShopNav"">"})
                    _Mainnav.Controls.Add(wmenuDropdown(wmenuDropdownType.Basic))
                Case 5 ' MenuTypeWebshop
                    _Shopnav = wmenuDropdown(wmenuDropdownType.Vertical)
                Case 6 ' MenuTypeWebshop
                    _Mainnav.Controls.Add(New Literal With {.Text = "</div>"})
                    _Mainnav.Controls.Add(New Literal With {.Text = "<div id=""MainNavShopNav"">"})
                    _Mainnav.Controls.Add(wmenuDropdown(wmenuDropdownType.Megamenu))
                Case 7 ' MenuTypeWebshop
                    _Mainnav.Controls.Add(New Literal With {.Text = "</div>"})
                    _Mainnav.Controls.Add(New Literal With {.Text = "<div id=""MainNavShopNav"">"})
                    ' Type 7 splits categories the way the normal page menu splits pages:
                    ' top-level categories join Mainnav and the active top category's subtree goes
                    ' to Shopnav.
                    _Mainnav.Controls.Add(wmenuNormal(menuType.OnlyMain))
                    _Shopnav = wmenuNormal(menuType.OnlySub)
                Case 8 ' MenuTypeWebshop
                    ' With the responsive desktop menu (6) the categories are built plain.
                    ' Otherwise they are wrapped in a nav-collapse element inside Shopnav, and
                    ' meanMenuObject is pointed at that element, replacing any selector set
                    ' earlier.
                    If tMenuType = 6 Then
                        _Shopnav = wmenuNormal(menuType.MainAndSub)
                    Else
                        _Shopnav.Controls.Add(New Literal With {.Text = "<nav class=""nav-collapse"">"})
                        _Shopnav.Controls.Add(wmenuNormal(menuType.MainAndSub))
                        _Shopnav.Controls.Add(New Literal With {.Text = "</nav>"})
                        _GlobalData.meanMenuObject = "#shopnav nav"
                    End If
            End Select
            ' Shopping cart
            If Not _ShopCartHide And (tSettingsWS.OnlyShowProducts = DataTypes.Webshop.Settings.tOnlyShowProducts.No Or tSettingsWS.OnlyShowProducts = DataTypes.Webshop.Settings.tOnlyShowProducts.YesIfNotLoggedin And ((New LoginHandler())(DataTypes.SiteFunctions.PasswordProtection.tFromFunction.WebshopMember, 0) Or (New LoginHandler())(DataTypes.SiteFunctions.PasswordProtection.tFromFunction.WebshopReseller, 0)) Or tSettingsWS.OnlyShowProducts = DataTypes.Webshop.Settings.tOnlyShowProducts.YesIfNotReseller And (New LoginHandler())(DataTypes.SiteFunctions.PasswordProtection.tFromFunction.WebshopReseller, 0)) Then
                ' The surrounding If builds a cart only when ShopCartHide is off and the
                ' OnlyShowProducts setting allows it. No always allows it, YesIfNotLoggedin needs
                ' a logged-in member or reseller, and YesIfNotReseller needs a logged-in reseller.
                ' The cart test sits inside the shop-menu condition, so no cart is built when that
                ' condition fails. The mobile or desktop position then picks the slot.
                Select Case If(_IsMobile, tSettingsWS.ShopingcartPositionMobile, tSettingsWS.ShopingcartPosition)
                    ' Tagg builds no cart control here.
                    Case DataTypes.Webshop.Settings.tShopingcartPosition.Tagg
                    Case DataTypes.Webshop.Settings.tShopingcartPosition.MenuTop
                        _ShopCart1 = wCartEnclosed()
                    ' Only MenuBottom uses the second slot, read through ShopCart(Down); every
                    ' floating position fills the first slot.
                    Case DataTypes.Webshop.Settings.tShopingcartPosition.MenuBottom
                        _ShopCart2 = wCartEnclosed()
                    Case DataTypes.Webshop.Settings.tShopingcartPosition.FloatingTopLeft
                        _ShopCart1 = wCartFloating(HorizontalSide.Left, VerticalSide.Top)
                    Case DataTypes.Webshop.Settings.tShopingcartPosition.FloatingTopRight
                        _ShopCart1 = wCartFloating(HorizontalSide.Right, VerticalSide.Top)
                    Case DataTypes.Webshop.Settings.tShopingcartPosition.FloatingBottomLeft
                        _ShopCart1 = wCartFloating(HorizontalSide.Left, VerticalSide.Bottom)
                    Case DataTypes.Webshop.Settings.tShopingcartPosition.FloatingBottomRight
                        _ShopCart1 = wCartFloating(HorizontalSide.Right, VerticalSide.Bottom)
                    Case DataTypes.Webshop.Settings.tShopingcartPosition.FloatingTopMiddle
                        _ShopCart1 = wCartFloating(HorizontalSide.Center, VerticalSide.Top)
                    Case DataTypes.Webshop.Settings.tShopingcartPosition.FloatingBottomMiddle
                        _ShopCart1 = wCartFloating(HorizontalSide.Center, VerticalSide.Bottom)
                End Select
            End If
        End If

    End Sub

#End Region

#Region "Lists with pages/categories"

    ''' <summary>
    ''' Returns the visible pages for the current device and user, sorted by NodePosition. A page
    ''' passes if it is unprotected, protected but marked to appear in menus, or protected for the
    ''' user's login group. Items whose parent was filtered out are never rendered, because the
    ''' builders only descend from items in the list.
    ''' </summary>
    Protected Friend Function GetPages(Optional mType As menuType = menuType.MainAndSub) As List(Of DataTypes.Page)

        ' Get login group for page protection
        Dim tLogin As New LoginHandler
        Dim tProtect As New DataTypes.SiteFunctions.PasswordProtection
        Dim tUserGroup As Integer = 0
        ' The group comes from the first active protection user whose LoginGUID matches the
        ' current user. With no match it stays 0, which only matches pages whose PageProtect is 0.
        If tProtect.Users.Exists(Function(n) n.LoginGUID = tLogin.GetUserGUID And n.Active = True) Then
            tUserGroup = tProtect.Users.Find(Function(n) n.LoginGUID = tLogin.GetUserGUID And n.Active = True).LoginGroup
        End If

        Dim tList As New List(Of DataTypes.Page)
        Select Case mType
            Case menuType.MainAndSub
                tList = tPage.Pages.FindAll(Function(n) n.Hidden = False And n.IsMobile = _IsMobile And (n.PageProtect = 0 Or n.PageProtectInMenu Or n.PageProtect = tUserGroup))
            Case menuType.OnlyMain
                tList = tPage.Pages.FindAll(Function(n) n.ParentId = 0 And n.Hidden = False And n.IsMobile = _IsMobile And (n.PageProtect = 0 Or n.PageProtectInMenu Or n.PageProtect = tUserGroup))
            Case menuType.OnlySub
                tList = tPage.Pages.FindAll(Function(n) n.ParentId > 0 And n.Hidden = False And n.IsMobile = _IsMobile And (n.PageProtect = 0 Or n.PageProtectInMenu Or n.PageProtect = tUserGroup))
        End Select
        ' List.Sort is not stable, so pages with equal NodePosition may come out in either order.
        tList.Sort(Function(a, b) a.NodePosition.CompareTo(b.NodePosition))
        Return tList
    End Function

    ''' <summary>
    ''' Returns webshop categories that are not hidden, have a positive id and have a non-empty name
    ''' in the current language. The list is then filtered by reseller access and mType and sorted
    ''' by NodePosition. Because a named text in LanguageId is guaranteed, the category builders can
    ''' call CategoryTexts.Find without checking.
    ''' </summary>
    Protected Friend Function GetWebshop(Optional mType As menuType = menuType.MainAndSub) As List(Of DataTypes.Webshop.Category)

        Dim TmpCategories As List(Of DataTypes.Webshop.Category) = New DataTypes.Webshop.Category().Categories.FindAll(Function(n) n.CategoryId > 0 And Not n.Hidden And n.CategoryTexts.Exists(Function(f) f.Language = _LanguageId And f.Name.Length > 0))
        TmpCategories.Sort(Function(a, b) a.NodePosition.CompareTo(b.NodePosition))

        ' If we are logged in as reseller add info about what categories we have access to.
        If (New LoginHandler())(DataTypes.SiteFunctions.PasswordProtection.tFromFunction.WebshopReseller, 0) Then
            ' The current user's reseller record. A blocked category stays only if its
            ' CategoryList grants access to it. The loop runs over a FindAll copy, so removing
            ' from TmpCategories inside it is allowed.
            Dim tReseller As DataTypes.Webshop.Reseller = New DataTypes.Webshop.Reseller().Resellers.Find(Function(n) n.LoginGUID = New LoginHandler().GetUserGUID)
            For Each Item As DataTypes.Webshop.Category In TmpCategories.FindAll(Function(n) n.Blocked)
                Dim tmpItem As Integer = Item.CategoryId
                If Not tReseller.CategoryList.Exists(Function(n) n.CategoryId = tmpItem And n.Access = True) Then
                    TmpCategories.Remove(Item)
                End If
            Next
        Else
            ' Without the reseller login, every reseller-only or blocked category is dropped.
            TmpCategories.RemoveAll(Function(n) n.OnlyResellers Or n.Blocked)
        End If
        ' Main or sub filtering runs after the access checks. A category removed above also cuts
        ' off its subtree, since the builders walk down from parents.
        Select Case mType
            Case menuType.OnlyMain
                TmpCategories.RemoveAll(Function(n) n.ParentId > 0)
            Case menuType.OnlySub
                TmpCategories.RemoveAll(Function(n) n.ParentId = 0)
        End Select

        Return TmpCategories

    End Function

#End Region

#Region "Get response url"

    ''' <summary>
    ''' Turns a stored page or category URL into the link used in menus. Page types 4 and 5 and
    ''' category types 10 and 11 come back unchanged, so only these can yield a literal "#".
    ''' Otherwise a trailing slash gets Default, the primary extension from AppInfo is appended, the
    ''' first character is dropped and doubled slashes are collapsed. Example: "/shop/" becomes
    ''' "/shop/Default", then "/shop/Default.ext", then "shop/Default.ext".
    ''' </summary>
    Protected Friend Shared Function UrlFix(URL As String, Optional TypeId As Integer = 0, Optional WebshopCategoryTypeId As Integer = 0) As String
        If TypeId = 4 Or TypeId = 5 Then
            Return URL
        ElseIf WebshopCategoryTypeId = 10 Or WebshopCategoryTypeId = 11 Then
            Return URL
        End If

        ' URL must not be empty, because Substring(Length - 1) throws on an empty string.
        If URL.Substring(URL.Length - 1) = "/" Then
            URL &= "Default"
        End If
        URL &= "." & AppInfo.TopLevelExtensionPrimary

        ' Dropping the first character assumes a leading slash. Replace collapses pairs in a
        ' single pass, so three slashes in a row become two.
        URL = URL.Remove(0, 1)
        URL = URL.Replace("//", "/")

        Return URL

    End Function

#End Region

#Region "Active menu item"

    ''' <summary>
    ''' True when CheckPageId is the current page or one of its ancestors. The walk starts at the
    ''' current page's parent and climbs at most NodeLevel - 1 steps. Example: current page 30 at
    ''' NodeLevel 3, with parent 20 and grandparent 10. Checking 10 compares 20 on the first pass,
    ''' moves to 10, then matches on the second pass. Any exception, such as the current page
    ''' missing from the list, gives False.
    ''' </summary>
    Private Function IsActive(CheckPageId As Integer) As Boolean
        Try
            If CheckPageId = _PageId Then
                Return True
            End If

            Dim ParentId As Integer = tPage.Pages.Find(Function(n) n.PageId = _PageId).ParentId
            If ParentId = 0 Then
                Return False
            End If
            For counter = tPage.Pages.Find(Function(n) n.PageId = _PageId).NodeLevel - 1 To 1 Step -1
                If ParentId = 0 Then
                    Return False
                ElseIf ParentId = CheckPageId Then
                    Return True
                End If
                ParentId = tPage.Pages.Find(Function(n) n.PageId = ParentId).ParentId
            Next

            Return False

        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Cache for GetActiveTopParent; -1 means not computed yet.
    ''' </summary>
    Dim _ActiveTopParent As Integer = -1
    ''' <summary>
    ''' Climbs from the current page to its top-level ancestor (ParentId 0) and caches it; a
    ''' top-level current page is its own result. Example: 30 → 20 → 10, with 10's parent 0, gives
    ''' 10. On an exception it returns Nothing, which for Integer is 0, and nothing is cached.
    ''' </summary>
    Private Function GetActiveTopParent() As Integer
        Try
            If _ActiveTopParent = -1 Then

                Dim CurrentPageId As Integer = _PageId

' The label and GoTo form the upward loop, which ends only when it reaches a page with ParentId 0.
XYZ:            Dim TmpParentId = tPage.Pages.Find(Function(n) n.PageId = CurrentPageId).ParentId
                If TmpParentId = 0 Then
                    _ActiveTopParent = CurrentPageId
                Else
                    CurrentPageId = TmpParentId
                    GoTo XYZ
                End If

            End If
            Return _ActiveTopParent
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Category counterpart of IsActive, where CategoryId 0 means nothing is active. It reloads the
    ''' category list on each call. Unlike IsActive, it rethrows errors wrapped with the step number
    ''' held in _h.
    ''' </summary>
    Private Function IsActiveWebshop(CheckCategoryId As Integer) As Boolean
        Dim _h As Integer = 0
        Try
            _h = 1

            If _CategoryId = 0 Then
                Return False
            End If

            If CheckCategoryId = _CategoryId Then
                Return True
            End If

            Dim tCategory As New DataTypes.Webshop.Category()
            _h = 2
            Dim ParentId As Integer = tCategory.Categories.Find(Function(n) n.CategoryId = _CategoryId).ParentId
            _h = 3
            If ParentId = 0 Then
                Return False
            End If

            For count As Integer = tCategory.Categories.Find(Function(n) n.CategoryId = _CategoryId).NodeLevel - 1 To 1 Step -1
                If ParentId = 0 Then
                    Return False
                ElseIf ParentId = CheckCategoryId Then
                    Return True
                End If
                ParentId = tCategory.Categories.Find(Function(n) n.CategoryId = ParentId).ParentId
            Next

            Return False

        Catch ex As Exception
            Throw New Exception("Unable to validate active menuitem (QuasaDex.Handlers.MenuHandler.IsActiveWebshop) [" & _h & "] " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' -1 marks the top category as not yet computed.
    ''' </summary>
    Dim _ActiveTopParentWebshop As Integer = -1
    ''' <summary>
    ''' Climbs from CategoryId to its top-level category and caches it, as GetActiveTopParent does
    ''' for pages. A failed lookup returns 0 without caching, and wmenuNormal treats 0 as no active
    ''' branch.
    ''' </summary>
    Private Function GetActiveTopParentWebshop() As Integer
        Try
            If _ActiveTopParentWebshop = -1 Then

                Dim CurrentCategoryId As Integer = _CategoryId
                Dim tCategory As New DataTypes.Webshop.Category()

XYZ:            Dim TmpParentId = tCategory.Categories.Find(Function(n) n.CategoryId = CurrentCategoryId).ParentId
                If TmpParentId = 0 Then
                    tCategory = Nothing
                    _ActiveTopParentWebshop = CurrentCategoryId
                Else
                    CurrentCategoryId = TmpParentId
                    GoTo XYZ
                End If

            End If
            Return _ActiveTopParentWebshop
        Catch
            Return Nothing
        End Try
    End Function

#End Region

#Region "Normal menus"

    ''' <summary>
    ''' Builds a normal page menu as one literal. For OnlySub it starts from the active top-level
    ''' page, so only that page's sub pages appear; otherwise it starts at the root. An empty result
    ''' leaves the literal's Text empty instead of emitting an empty list. The _h values mark
    ''' progress and appear in the wrapped exception message.
    ''' </summary>
    Private Function menuNormal(mType As menuType) As Control
        Dim _h As Integer = 0
        Try
            _h = 1
            Dim tLiteral As New Literal

            ' Get pages
            Dim tList As List(Of DataTypes.Page) = GetPages(mType)

            _h = 2
            Dim _ActiveParent As Integer = 0
            If mType = menuType.OnlySub Then
                _ActiveParent = GetActiveTopParent()
            End If
            Dim tText As String = menuNormalItems(tList, _ActiveParent)
            If tText.Length > 0 Then
                tLiteral.Text = "<nav class=""nav-collapse""><ul>" & tText & "</ul></nav>"
            End If

            _h = 3

            Return tLiteral

        Catch ex As Exception
            Throw New Exception("Unable to create menu (QuasaDex.Handlers.MenuHandler.menuNormal) [" & _h & "] " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Recursively renders li items for the children of ParentId. Only active items are expanded,
    ''' so the output shows the path to the current page plus the siblings along it. Pages without a
    ''' non-empty name in the current language are skipped together with their subtrees.
    ''' </summary>
    Private Function menuNormalItems(PageItems As List(Of DataTypes.Page), ParentId As Integer) As String
        Dim _e As Integer = 0
        Try
            Dim _res As String = ""

            _e = 10
            For Each Item As DataTypes.Page In PageItems.FindAll(Function(n) n.ParentId = ParentId)
                _e = 20
                If Item.PageTexts.Exists(Function(n) n.Language = _LanguageId And n.Name.Length > 0) Then
                    _e = 30
                    Dim tIsActive As Boolean = IsActive(Item.PageId)

                    _e = 40
                    ' The class joins active and have-submenu with a space only when both apply.
                    ' An active page with children gets "active have-submenu" and an inactive one
                    ' gets "have-submenu". have-submenu reflects children in the filtered list
                    ' even when they are not rendered.
                    _res &= "<li id=""navtopage" & Item.PageId & """ class=""" & If(tIsActive, "active", "") & If(PageItems.Exists(Function(n) n.ParentId = Item.PageId), If(tIsActive, " ", "") & "have-submenu", "") & """>"

                    _res &= "<a "
                    If tIsActive Then
                        _res &= "class=""active"" "
                    End If

                    _e = 50
                    ' Find relies on the Exists check above, which guaranteed a text in the
                    ' current language.
                    _res &= "href=""" & UrlFix(Item.PageTexts.Find(Function(n) n.Language = _LanguageId).URL, Item.TypeID) & """"

                    _e = 60
                    If Item.OpenInNewWindow Then
                        _res &= " target=""_blank"""
                    End If
                    _e = 70
                    _res &= ">" & Item.PageTexts.Find(Function(n) n.Language = _LanguageId).Name & "</a>"

                    _e = 80
                    If tIsActive Then
                        _e = 90
                        Dim ItemSub As String = menuNormalItems(PageItems, Item.PageId)
                        If ItemSub.Length > 0 Then
                            _res &= "<ul class=""menusub"">" & ItemSub & "</ul>"
                        End If
                        _e = 100
                    End If

                    _res &= "</li>"
                End If
            Next

            _e = 200
            Return _res
        Catch ex As Exception
            Throw New Exception("Unable to create menuitems (QuasaDex.Handlers.MenuHandler.menuNormalItems) [" & _e & "] " & ex.Message, ex)
        End Try
    End Function

#End Region

#Region "Dropdown menu"

    ''' <summary>
    ''' Builds the whole page tree as a nested list for the dropdown menu and sets the jQuery and
    ''' SuperFish flags on GlobalData.
    ''' </summary>
    Private Function menuDropdown() As Control
        Dim _h As Integer = 0
        Try
            GlobalData.jQuery = True
            GlobalData.SuperFish = True

            _h = 1
            Dim tLiteral = New Literal

            ' Get pages
            Dim tList As List(Of DataTypes.Page) = GetPages()

            _h = 2
            Dim _ActiveParent As Integer = 0
            Dim tText As String = menuDropdownItems(tList, _ActiveParent)

            If tText.Length > 0 Then
                tLiteral.Text = "<ul class=""sf-menu"">" & tText & "</ul>"
            End If

            _h = 3

            Return tLiteral

        Catch ex As Exception
            Throw New Exception("Unable to create menu (QuasaDex.Handlers.MenuHandler.menuDropdown) [" & _h & "] " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Like menuNormalItems, but it always recurses, so every level is rendered, and items get
    ''' menuitem or submenuitem classes by depth. When CategoryItems is given, each page of type
    ''' Webshop gets the top-level categories and their subtrees appended under it.
    ''' </summary>
    Private Function menuDropdownItems(PageItems As List(Of DataTypes.Page), ParentId As Integer, Optional CategoryItems As List(Of DataTypes.Webshop.Category) = Nothing) As String
        Dim _e As Integer = 0
        Try
            Dim _res As String = ""
            _e = 10
            For Each Item As DataTypes.Page In PageItems.FindAll(Function(n) n.ParentId = ParentId)
                _e = 20
                If Item.PageTexts.Exists(Function(n) n.Language = _LanguageId And n.Name.Length > 0) Then
                    _e = 30
                    Dim tIsActive As Boolean = IsActive(Item.PageId)

                    _e = 40
                    _res &= "<li id=""navtopage" & Item.PageId & """ class=""" & If(ParentId = 0, "menuitem", "submenuitem") & If(tIsActive, " active", "") & If(PageItems.Exists(Function(n) n.ParentId = Item.PageId), " have-submenu", "") & """"
                    _res &= "><a class=""" & If(ParentId = 0, "menuitemlink", "submenuitemlink") & If(tIsActive, " active", "") & """ "
                    _e = 50
                    _res &= "href=""" & UrlFix(Item.PageTexts.Find(Function(n) n.Language = _LanguageId).URL, Item.TypeID) & """"
                    _e = 60
                    If Item.OpenInNewWindow Then
                        _res &= " target=""_blank"""
                    End If
                    _e = 70
                    _res &= ">" & Item.PageTexts.Find(Function(n) n.Language = _LanguageId).Name & "</a>"

                    _e = 80

                    _e = 90
                    Dim ItemSub As String = menuDropdownItems(PageItems, Item.PageId, CategoryItems)
                    ' Category items come after any sub pages, in the same sub list.
                    If Item.TypeID = DataTypes.Page.tType.Webshop And Not CategoryItems Is Nothing Then
                        _e = 95
                        ItemSub &= wmenuDropdownItems(CategoryItems, 0)
                    End If
                    If ItemSub.Length > 0 Then
                        _res &= "<ul class=""menusub"">" & ItemSub & "</ul>"
                    End If

                    _e = 100
                    _res &= "</li>"

                End If
            Next

            _e = 200
            Return _res
        Catch ex As Exception
            Throw New Exception("Unable to create menu (QuasaDex.Handlers.MenuHandler.menuDropdownItems) [" & _e & "] " & ex.Message, ex)
        End Try
    End Function

#End Region

#Region "Responsive menu (meanMenu)"

    ''' <summary>
    ''' Same items as the dropdown, wrapped in a nav-collapse element, with the meanMenu flag set
    ''' instead of SuperFish.
    ''' </summary>
    Private Function menuResponsiveNormal() As Control
        Dim _h As Integer = 0
        Try
            GlobalData.jQuery = True
            GlobalData.meanMenu = True

            _h = 1
            Dim tLiteral = New Literal

            ' Get pages
            Dim tList As List(Of DataTypes.Page) = GetPages()

            _h = 2
            Dim _ActiveParent As Integer = 0
            Dim tText As String = menuDropdownItems(tList, _ActiveParent)

            If tText.Length > 0 Then
                tLiteral.Text = "<nav class=""nav-collapse""><ul>" & tText & "</ul></nav>"
            End If

            _h = 3

            Return tLiteral

        Catch ex As Exception
            Throw New Exception("Unable to create menu (QuasaDex.Handlers.MenuHandler.menuResponsiveNormal) [" & _h & "] " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Responsive page menu in which every Webshop page also carries the visible category tree from
    ''' GetWebshop.
    ''' </summary>
    Private Function menuResponsiveNormalWithWebshop() As Control
        Dim _h As Integer = 0
        Try
            GlobalData.jQuery = True
            GlobalData.meanMenu = True

            _h = 1
            Dim tLiteral = New Literal

            ' Get pages
            Dim tList As List(Of DataTypes.Page) = GetPages()
            _h = 2
            Dim tWebshopList As List(Of DataTypes.Webshop.Category) = GetWebshop()

            _h = 3
            Dim _ActiveParent As Integer = 0
            Dim tText As String = menuDropdownItems(tList, _ActiveParent, tWebshopList)

            If tText.Length > 0 Then
                tLiteral.Text = "<nav class=""nav-collapse""><ul>" & tText & "</ul></nav>"
            End If

            _h = 4

            Return tLiteral

        Catch ex As Exception
            Throw New Exception("Unable to create menu (QuasaDex.Handlers.MenuHandler.menuResponsiveNormal) [" & _h & "] " & ex.Message, ex)
        End Try
    End Function

#End Region

#Region "Slide menu"

    ''' <summary>
    ''' Builds the page menu as a SlideMenu, with top-level pages as parents and all deeper pages
    ''' added as children beneath them. The current page id becomes the selected id.
    ''' </summary>
    Private Function menuSlide() As Control
        Dim _h As Integer = 0
        Try
            Dim menu1 As New SlideMenu
            menu1.ID = "menu_slide"
            _h = 1
            menu1.CSSMenu = "menu_slide"
            menu1.CSSParent = "menu_slide_parent"
            menu1.CSSParentOver = "menu_slide_parent_over"
            menu1.CSSParentSelected = "menu_slide_parent_selected"
            menu1.CSSChild = "menu_slide_child"
            menu1.CSSChildOver = "menu_slide_child_over"
            menu1.CSSChildSelected = "menu_slide_child_selected"

            _h = 2
            Dim PageItems As List(Of DataTypes.Page) = GetPages()

            _h = 3
            ' A top-level page without a name in the current language is skipped together with its
            ' whole subtree.
            For Each Item As DataTypes.Page In PageItems.FindAll(Function(n) n.ParentId = 0)
                If Item.PageTexts.Exists(Function(n) n.Language = _LanguageId And n.Name.Length > 0) Then
                    menu1.AddParent(Item.PageId, Item.PageTexts.Find(Function(n) n.Language = _LanguageId).Name, UrlFix(Item.PageTexts.Find(Function(n) n.Language = _LanguageId).URL, Item.TypeID))
                    menuSlideItems(PageItems, Item.PageId, menu1)
                End If
            Next

            _h = 4
            menu1.SelectedId = _PageId

            _h = 5
            Return menu1

        Catch ex As Exception
            Throw New Exception("Unable to create menu (QuasaDex.Handlers.MenuHandler.menuSlide) [" & _h & "] " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Adds every descendant of ParentId depth first through AddChild, so third-level pages follow
    ''' their parent in the same flat child sequence. The new-window flag becomes the target
    ''' argument.
    ''' </summary>
    Private Sub menuSlideItems(PageItems As List(Of DataTypes.Page), ParentId As Integer, ByRef menu1 As SlideMenu)
        Dim _h As Integer = 0
        Try
            _h = 1
            For Each Item As DataTypes.Page In PageItems.FindAll(Function(n) n.ParentId = ParentId)
                If Item.PageTexts.Exists(Function(n) n.Language = _LanguageId And n.Name.Length > 0) Then
                    Dim tTarget As String = ""
                    If Item.OpenInNewWindow Then
                        tTarget = "_blank"
                    End If
                    menu1.AddChild(Item.PageId, Item.PageTexts.Find(Function(n) n.Language = _LanguageId).Name, UrlFix(Item.PageTexts.Find(Function(n) n.Language = _LanguageId).URL, Item.TypeID), , , tTarget)
                    menuSlideItems(PageItems, Item.PageId, menu1)
                End If
            Next

            _h = 2
        Catch ex As Exception
            Throw New Exception("Unable to create menu (QuasaDex.Handlers.MenuHandler.menuSlideItems) [" & _h & "] " & ex.Message, ex)
        End Try
    End Sub

#End Region

#Region "Treeview menu"

    ''' <summary>
    ''' Builds the page menu as a Tree. OnlySub starts from the active top-level page, as menuNormal
    ''' does. When no node is produced, it returns an empty Control instead of an empty tree.
    ''' </summary>
    Private Function menuTreeview(Optional mType As menuType = menuType.MainAndSub) As Control
        Dim _h As Integer = 0
        Try

            Dim TreeView1 As New Tree
            TreeView1.ID = "menuTreeview"
            _h = 1
            TreeView1.CssClass = "menu_treeview"
            TreeView1.RootNodeStyle.NodeCSS = "menu_treeview_rootnode"
            TreeView1.NodeStyle.NodeCSS = "menu_treeview_node"
            TreeView1.NodeStyle.HoveredNodeCSS = "menu_treeview_node_over"
            TreeView1.NodeStyle.SelectedNodeCSS = "menu_treeview_node_selected"
            TreeView1.NodeStyle.SubNodeContainerCSS = "menu_treeview_subnode"

            _h = 2
            ' Get pages
            Dim tList As List(Of DataTypes.Page) = GetPages(mType)

            Dim _ActiveParent As Integer = 0
            If mType = menuType.OnlySub Then
                _ActiveParent = GetActiveTopParent()
            End If
            Dim tText As List(Of Node) = menuTreeviewItems(tList, _ActiveParent)
            _h = 3
            If tText Is Nothing OrElse tText.Count = 0 Then
                Return New Control
            End If
            _h = 4
            If Not tText Is Nothing AndAlso tText.Count > 0 Then
                For Each Item In tText
                    TreeView1.Nodes.Add(Item)
                Next
            End If

            _h = 5

            Return TreeView1

        Catch ex As Exception
            Throw New Exception("Unable to create menu (QuasaDex.Handlers.MenuHandler.menuTreeview) [" & _h & "] " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns tree nodes for the children of ParentId, or Nothing when there are none, which the
    ''' callers test for. Active pages are expanded and get the active class, and only the current
    ''' page is marked Selected. Unlike menuNormalItems, every level is built.
    ''' </summary>
    Private Function menuTreeviewItems(PageItems As List(Of DataTypes.Page), ParentId As Integer) As List(Of Node)
        Dim _h As Integer = 0
        Try

            Dim Result As Boolean = False
            Dim ResultNodes As New List(Of Node)
            _h = 1
            For Each Item As DataTypes.Page In PageItems.FindAll(Function(n) n.ParentId = ParentId)
                If Item.PageTexts.Exists(Function(n) n.Language = _LanguageId And n.Name.Length > 0) Then
                    Result = True
                    Dim tIsActive As Boolean = IsActive(Item.PageId)

                    Dim tNode As New Node
                    tNode.Text = Item.PageTexts.Find(Function(n) n.Language = _LanguageId).Name
                    tNode.NavigateUrl = UrlFix(Item.PageTexts.Find(Function(n) n.Language = _LanguageId).URL, Item.TypeID)
                    If Item.OpenInNewWindow Then
                        tNode.Target = "_blank"
                    End If
                    If tIsActive Then
                        tNode.Expanded = True
                    End If
                    If tIsActive Then
                        tNode.CssClass = "active"
                    End If
                    If Item.PageId = _PageId Then
                        tNode.Selected = True
                    End If

                    Dim TmpSubNodes As List(Of Node) = menuTreeviewItems(PageItems, Item.PageId)
                    If Not TmpSubNodes Is Nothing AndAlso TmpSubNodes.Count > 0 Then
                        For Each subItem In TmpSubNodes
                            tNode.ChildNodes.Add(subItem)
                        Next
                    End If
                    ResultNodes.Add(tNode)
                End If
            Next

            _h = 2
            If Result Then
                Return ResultNodes
            End If

            Return Nothing

        Catch ex As Exception
            Throw New Exception("Unable to create menu (QuasaDex.Handlers.MenuHandler.menuTreeviewItems) [" & _h & "] " & ex.Message, ex)
        End Try
    End Function

#End Region

#Region "Webshop menus"

#Region "Normal webshop menu"

    ''' <summary>
    ''' Builds the normal webshop menu as one ul literal. For OnlySub it starts at the active
    ''' top-level category and returns an empty literal when there is none. The ul class states
    ''' whether a category is selected and which shop page is shown; product pages always count as
    ''' selected. An empty item list clears the whole text.
    ''' </summary>
    Private Function wmenuNormal(mType As menuType) As Control
        Dim _h As Integer = 0
        Try
            _h = 1
            Dim tLiteral As New Literal

            ' Get categories
            Dim tList As List(Of DataTypes.Webshop.Category) = GetWebshop(mType)

            _h = 2
            Dim _ActiveParent As Integer = 0
            If mType = menuType.OnlySub Then
                _ActiveParent = GetActiveTopParentWebshop()
                If _ActiveParent = 0 Then
                    Return tLiteral
                End If
            End If
            tLiteral.Text = "<ul class="""
            Select Case _PageType
                Case MainHandler.PageType.WebshopCheckOut
                    tLiteral.Text &= "NoCategorySelected MenuCheckout"
                Case MainHandler.PageType.WebshopShoppingCart
                    tLiteral.Text &= "NoCategorySelected MenuShoppingcart"
                Case MainHandler.PageType.WebshopProduct
                    tLiteral.Text &= "CategorySelected MenuProduct"
                Case MainHandler.PageType.WebshopProductSearch
                    tLiteral.Text &= If(_CategoryId > 0, "CategorySelected", "NoCategorySelected") + " MenuProductSearch"
                Case Else
                    tLiteral.Text &= If(_CategoryId > 0, "CategorySelected", "NoCategorySelected") + " MenuCategory"
            End Select

            Dim tText As String = wmenuNormalItems(tList, _ActiveParent)
            tLiteral.Text &= """>" & tText & "</ul>"

            _h = 3
            If tText.Length = 0 Then
                tLiteral.Text = ""
            End If

            Return tLiteral

        Catch ex As Exception
            Throw New Exception("Unable to create menu (QuasaDex.Handlers.MenuHandler.wmenuNormal) [" & _h & "] " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Renders li items for the categories under ParentId. The li class carries the lower-cased
    ''' text of the category's TypeID.
    ''' </summary>
    Private Function wmenuNormalItems(CategoryItems As List(Of DataTypes.Webshop.Category), ParentId As Integer) As String
        Dim _e As Integer = 0
        Try
            Dim _res As String = ""

            _e = 1
            For Each Item As DataTypes.Webshop.Category In CategoryItems.FindAll(Function(n) n.ParentId = ParentId)
                _e = 100
                Dim tIsActive As Boolean = IsActiveWebshop(Item.CategoryId)

                _e = 101
                _res &= "<li id=""navtocategory" & Item.CategoryId & """ class=""shop-category-type-" & Item.TypeID.ToString.ToLower & If(tIsActive, " active", "") & """"
                _res &= ">"

                _res &= "<a "
                If tIsActive Then
                    _res &= "class=""active"" "
                End If


                _e = 102
                ' The URL comes from the text's default indexed property, called with the mobile
                ' flag and False. A "#" result gets an onclick that toggles this item's hidden sub
                ' list, and it also sets the jQuery flag.
                Dim tUrl As String = UrlFix(Item.CategoryTexts.Find(Function(n) n.Language = _LanguageId)(_IsMobile, False), 0, Item.TypeID)
                If tUrl = "#" Then : _GlobalData.jQuery = True : End If
                _res &= "href=""" & tUrl & """" & If(Item.OpenInNewWindow, " target=""_blank""", "") & If(tUrl = "#", " onclick=""$('.shopnavsubof" & Item.CategoryId & "').toggle('blind');""", "") & ">" & Item.CategoryTexts.Find(Function(n) n.Language = _LanguageId).Name & "</a>"

                _e = 103
                ' Children open under active categories and under "#" toggles, where the list
                ' starts hidden. With SubcategoriesInContent the children go to the content area
                ' instead of a nested list, and only when the category is active.
                If tIsActive OrElse tUrl = "#" Then
                    If Item.SubcategoriesInContent Then
                        If tIsActive Then wmenuContent(CategoryItems, Item.CategoryId)
                    Else
                        Dim ItemSub As String = wmenuNormalItems(CategoryItems, Item.CategoryId)
                        If ItemSub.Length > 0 Then
                            _res &= "<ul class=""shopnavsub shopnavsubof" & Item.CategoryId & """" & If(tUrl = "#", " style=""display:none;""", "") & ">" & ItemSub & "</ul>"
                        End If
                    End If
                End If

                _res &= "</li>"
            Next

            _e = 2

            Return _res
        Catch ex As Exception
            Throw New Exception("Unable to create menu (QuasaDex.Handlers.MenuHandler.wmenuNormalItems) [" & _e & "] " & ex.Message, ex)
        End Try
    End Function

#End Region

#Region "Dropdown webshop menu"

    ''' <summary>
    ''' Basic and Vertical share one item builder and differ only in the ul class; Megamenu uses the
    ''' three-level builder.
    ''' </summary>
    Private Enum wmenuDropdownType
        Basic
        Vertical
        Megamenu
    End Enum
    ''' <summary>
    ''' Builds the chosen dropdown from all visible categories and sets the script flags it needs.
    ''' It returns an empty Control when no item is produced.
    ''' </summary>
    Private Function wmenuDropdown(Type As wmenuDropdownType) As Control
        Dim _h As Integer = 0
        Try
            _h = 10
            ' Get categories
            Dim tList As List(Of DataTypes.Webshop.Category) = GetWebshop()
            GlobalData.jQuery = True
            Dim _ActiveParent As Integer = 0
            Select Case Type
                Case wmenuDropdownType.Basic
                    GlobalData.SuperFish = True
                    Dim tText As String = wmenuDropdownItems(tList, _ActiveParent)
                    If tText.Length > 0 Then
                        Return New Literal With {.Text = ("<ul class=""sf-menu"">" + tText) + "</ul>"}
                    End If
                Case wmenuDropdownType.Vertical
                    GlobalData.SuperFish = True
                    Dim tText As String = wmenuDropdownItems(tList, _ActiveParent)
                    If tText.Length > 0 Then
                        Return New Literal With {.Text = "<ul class=""sf-menu sf-vertical"">" + tText + "</ul>"}
                    End If
                Case wmenuDropdownType.Megamenu
                    GlobalData.MegaFish = True
                    Dim tText As String = wmenuDropdownMegamenuItems1(tList)
                    If tText.Length > 0 Then
                        Return New Literal With {.Text = "<ul class=""sf-menu"">" + tText + "</ul>"}
                    End If
            End Select

            Return New Control

        Catch ex As Exception
            Throw New Exception("Unable to create menu (QuasaDex.Handlers.MenuHandler.wmenuDropdown) [" & _h & "] " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Recursive category list for the dropdowns, rendering every level. A category with
    ''' SubcategoriesInContent shows no sub list here; when it is active, wmenuContent sends its
    ''' children to the content area.
    ''' </summary>
    Private Function wmenuDropdownItems(CategoryItems As List(Of DataTypes.Webshop.Category), ParentId As Integer) As String
        Dim _e As Integer = 0
        Try
            Dim _res As String = ""
            _e = 10
            For Each Item As DataTypes.Webshop.Category In CategoryItems.FindAll(Function(n) n.ParentId = ParentId)
                If Item.CategoryTexts.Exists(Function(n) n.Language = _LanguageId And n.Name.Length > 0) Then
                    _e = 20
                    Dim tIsActive As Boolean = IsActiveWebshop(Item.CategoryId)

                    _e = 30
                    _res &= "<li id=""navtocategory" & Item.CategoryId & """ class=""" & If(ParentId = 0, "menuitem", "submenuitem") & If(tIsActive, " active", "") & """"
                    _res &= ">"

                    _e = 40
                    _res &= "<a class=""" & If(ParentId = 0, "menuitemlink", "submenuitemlink") & If(tIsActive, " active", "") & """ "
                    _e = 50
                    _res &= "href=""" & UrlFix(Item.CategoryTexts.Find(Function(n) n.Language = _LanguageId)(_IsMobile, False), 0, Item.TypeID) & """"
                    _e = 60
                    If Item.OpenInNewWindow Then
                        _res &= " target=""_blank"""
                    End If
                    _e = 70
                    _res &= ">" & Item.CategoryTexts.Find(Function(n) n.Language = _LanguageId).Name & "</a>"

                    _e = 80
                    _e = 90
                    If Item.SubcategoriesInContent Then
                        If tIsActive Then
                            wmenuContent(CategoryItems, Item.CategoryId)
                        End If
                    Else
                        Dim ItemSub As String = wmenuDropdownItems(CategoryItems, Item.CategoryId)
                        If ItemSub.Length > 0 Then
                            _res &= "<ul class=""menusub"">" & ItemSub & "</ul>"
                        End If
                    End If

                    _e = 100
                    _res &= "</li>"

                End If
            Next


            _e = 200
            Return _res
        Catch ex As Exception
            Throw New Exception("Unable to create menu (QuasaDex.Handlers.MenuHandler.wmenuDropdownItems) [" & _e & "] " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' First megamenu level: each top-level category becomes a menuitem, with its sections from the
    ''' second level inside an sf-mega div.
    ''' </summary>
    Private Function wmenuDropdownMegamenuItems1(CategoryItems As List(Of DataTypes.Webshop.Category)) As String
        Dim _h As Integer = 0
        Try

            Dim _res As String = ""
            _h = 10
            For Each Item As DataTypes.Webshop.Category In CategoryItems.FindAll(Function(n) n.ParentId = 0)
                If Item.CategoryTexts.Exists(Function(n) n.Language = _LanguageId And n.Name.Length > 0) Then
                    _h = 20

                    _h = 30
                    _h = 40
                    _res &= "<li id=""navtocategory" & Item.CategoryId & """ class=""" & "menuitem" & """"
                    _res &= ">"

                    _res &= "<a class=""" & "menuitemlink" & """ "
                    _h = 50
                    _res &= "href=""" & UrlFix(Item.CategoryTexts.Find(Function(n) n.Language = _LanguageId)(_IsMobile, False), 0, Item.TypeID) & """"
                    _h = 60
                    If Item.OpenInNewWindow Then
                        _res &= " target=""_blank"""
                    End If
                    _h = 70
                    _res &= ">" & Item.CategoryTexts.Find(Function(n) n.Language = _LanguageId).Name & "</a>"

                    _h = 80
                    _h = 90
                    ' Top megamenu items carry no active class. Activity is checked only to decide
                    ' whether the children go to the content area.
                    If Item.SubcategoriesInContent Then
                        If IsActiveWebshop(Item.CategoryId) Then
                            wmenuContent(CategoryItems, Item.CategoryId)
                        End If
                    Else
                        Dim ItemSub As String = wmenuDropdownMegamenuItems2(CategoryItems, Item.CategoryId)
                        If ItemSub.Length > 0 Then
                            _res &= "<div class=""sf-mega"">" & ItemSub & "</div>"
                        End If
                    End If

                    _h = 100
                    _res &= "</li>"

                End If
            Next

            _h = 200
            Return _res
        Catch ex As Exception
            Throw New Exception("Unable to create menu (QuasaDex.Handlers.MenuHandler.wmenuDropdownMegamenuItems1) [" & _h & "] " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Second megamenu level: each child becomes a div section with an h2 title. The title is a
    ''' link only when the URL is longer than two characters, so a "#" category renders as plain
    ''' text.
    ''' </summary>
    Private Function wmenuDropdownMegamenuItems2(CategoryItems As List(Of DataTypes.Webshop.Category), ParentId As Integer) As String
        Dim _e As Integer = 0
        Try
            Dim _res As String = ""
            _e = 10
            For Each Item As DataTypes.Webshop.Category In CategoryItems.FindAll(Function(n) n.ParentId = ParentId)
                If Item.CategoryTexts.Exists(Function(n) n.Language = _LanguageId And n.Name.Length > 0) Then
                    _e = 20
                    Dim tIsActive As Boolean = IsActiveWebshop(Item.CategoryId)

                    _e = 30
                    _e = 40
                    _res &= "<div id=""navtocategory" & Item.CategoryId & """ class=""" & "sf-mega-section" & """"
                    _res &= ">"
                    _res &= "<h2>"
                    Dim tUrl As String = UrlFix(Item.CategoryTexts.Find(Function(n) n.Language = _LanguageId)(_IsMobile, False), 0, Item.TypeID)
                    _e = 50
                    If tUrl.Length > 2 Then
                        _res &= "<a href=""" & tUrl & """"
                        _e = 60
                        If Item.OpenInNewWindow Then
                            _res &= " target=""_blank"""
                        End If
                        _res &= ">"
                    End If
                    _e = 70
                    _res &= Item.CategoryTexts.Find(Function(n) n.Language = _LanguageId).Name & If(tUrl.Length > 2, "</a>", "") & "</h2>"

                    _e = 80
                    _e = 90
                    If Item.SubcategoriesInContent Then
                        If IsActiveWebshop(Item.CategoryId) Then
                            wmenuContent(CategoryItems, Item.CategoryId)
                        End If
                    Else
                        ' The third and deeper levels go to wmenuDropdownMegamenuItems3 in a
                        ' megasub list.
                        Dim ItemSub As String = wmenuDropdownMegamenuItems3(CategoryItems, Item.CategoryId)
                        If ItemSub.Length > 0 Then
                            _res &= "<ul class=""megasub"">" & ItemSub & "</ul>"
                        End If
                    End If

                    _e = 100
                    _res &= "</div>"

                End If
            Next

            _e = 200
            Return _res
        Catch ex As Exception
            Throw New Exception("Unable to create menu (QuasaDex.Handlers.MenuHandler.wmenuDropdownMegamenuItems2) [" & _e & "] " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Third megamenu level, as li items. ParentId here is always a category id, which GetWebshop
    ''' keeps above 0, so the classes are always the submenu ones. Items below this level come from
    ''' wmenuDropdownItems.
    ''' </summary>
    Private Function wmenuDropdownMegamenuItems3(CategoryItems As List(Of DataTypes.Webshop.Category), ParentId As Integer) As String
        Dim _e As Integer = 0
        Try
            Dim _res As String = ""
            _e = 10
            For Each Item As DataTypes.Webshop.Category In CategoryItems.FindAll(Function(n) n.ParentId = ParentId)
                If Item.CategoryTexts.Exists(Function(n) n.Language = _LanguageId And n.Name.Length > 0) Then
                    _e = 20
                    Dim tIsActive As Boolean = False

                    _e = 30
                    _e = 40

                    _res &= "<li id=""navtocategory" & Item.CategoryId & """ class=""" & If(ParentId = 0, "menuitem", "submenuitem") & """"
                    _res &= ">"

                    _res &= "<a class=""" & If(ParentId = 0, "menuitemlink", "submenuitemlink") & """ "
                    _e = 50
                    _res &= "href=""" & UrlFix(Item.CategoryTexts.Find(Function(n) n.Language = _LanguageId)(_IsMobile, False), 0, Item.TypeID) & """"
                    _e = 60
                    If Item.OpenInNewWindow Then
                        _res &= " target=""_blank"""
                    End If
                    _e = 70
                    _res &= ">" & Item.CategoryTexts.Find(Function(n) n.Language = _LanguageId).Name & "</a>"

                    _e = 80
                    _e = 90
                    If Item.SubcategoriesInContent Then
                        If IsActiveWebshop(Item.CategoryId) Then
                            wmenuContent(CategoryItems, Item.CategoryId)
                        End If
                    Else
                        Dim ItemSub As String = wmenuDropdownItems(CategoryItems, Item.CategoryId)
                        If ItemSub.Length > 0 Then
                            _res &= "<ul class=""megasub"">" & ItemSub & "</ul>"
                        End If
                    End If

                    _e = 100
                    _res &= "</li>"

                End If
            Next

            _e = 200
            Return _res
        Catch ex As Exception
            Throw New Exception("Unable to create menu (QuasaDex.Handlers.MenuHandler.wmenuDropdownMegamenuItems3) [" & _e & "] " & ex.Message, ex)
        End Try
    End Function

#End Region

#Region "Slide webshop menu"

    ''' <summary>
    ''' SlideMenu over all visible categories, mirroring menuSlide, with the current category id as
    ''' the selected id. Names are read without an Exists check because GetWebshop guarantees a
    ''' named text in the current language.
    ''' </summary>
    Private Function wmenuSlide() As Control
        Dim _h As Integer = 0
        Try
            Dim menu1 As New SlideMenu
            menu1.ID = "wmenu_slide"
            _h = 1
            menu1.CSSMenu = "wmenu_slide"
            menu1.CSSParent = "wmenu_slide_parent"
            menu1.CSSParentOver = "wmenu_slide_parent_over"
            menu1.CSSParentSelected = "wmenu_slide_parent_selected"
            menu1.CSSChild = "wmenu_slide_child"
            menu1.CSSChildOver = "wmenu_slide_child_over"
            menu1.CSSChildSelected = "wmenu_slide_child_selected"

            _h = 2
            Dim CategoryItems As List(Of DataTypes.Webshop.Category) = GetWebshop()

            _h = 3
            ' Every top-level category is passed to AddParent, and the new-window flag becomes the
            ' target.
            For Each Item As DataTypes.Webshop.Category In CategoryItems.FindAll(Function(n) n.ParentId = 0)
                menu1.AddParent(Item.CategoryId, Item.CategoryTexts.Find(Function(n) n.Language = _LanguageId).Name, UrlFix(Item.CategoryTexts.Find(Function(n) n.Language = _LanguageId)(_IsMobile, False), 0, Item.TypeID), , , If(Item.OpenInNewWindow, "_blank", ""))
                wmenuSlideItems(CategoryItems, Item.CategoryId, menu1)
            Next

            _h = 4
            menu1.SelectedId = _CategoryId

            _h = 5
            Return menu1

        Catch ex As Exception
            Throw New Exception("Unable to create menu (QuasaDex.Handlers.MenuHandler.wmenuSlide) [" & _h & "] " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Adds descendants depth first as children. A category with SubcategoriesInContent keeps its
    ''' children out of the slide menu and, when active, routes them to the content area.
    ''' </summary>
    Private Sub wmenuSlideItems(CategoryItems As List(Of DataTypes.Webshop.Category), ParentId As Integer, ByRef menu1 As SlideMenu)
        Dim _h As Integer = 0
        Try
            _h = 1
            For Each Item As DataTypes.Webshop.Category In CategoryItems.FindAll(Function(n) n.ParentId = ParentId)
                menu1.AddChild(Item.CategoryId, Item.CategoryTexts.Find(Function(n) n.Language = _LanguageId).Name, UrlFix(Item.CategoryTexts.Find(Function(n) n.Language = _LanguageId)(_IsMobile, False), 0, Item.TypeID), , , If(Item.OpenInNewWindow, "_blank", ""))
                If Item.SubcategoriesInContent Then
                    If IsActiveWebshop(Item.CategoryId) Then
                        wmenuContent(CategoryItems, Item.CategoryId)
                    End If
                Else
                    wmenuSlideItems(CategoryItems, Item.CategoryId, menu1)
                End If
            Next

            _h = 2
        Catch ex As Exception
            Throw New Exception("Unable to create menu (QuasaDex.Handlers.MenuHandler.wmenuSlideItems) [" & _h & "] " & ex.Message, ex)
        End Try
    End Sub

#End Region

#Region "Treeview webshop menu"

    ''' <summary>
    ''' Tree over all visible categories. Unlike menuTreeview, it returns the tree even when no node
    ''' was produced.
    ''' </summary>
    Private Function wmenuTreeview() As Control
        Dim _h As Integer = 0
        Try

            Dim TreeView1 As New Tree
            TreeView1.ID = "wmenuTreeview"
            _h = 1
            TreeView1.CssClass = "wmenu_treeview"
            TreeView1.RootNodeStyle.NodeCSS = "wmenu_treeview_rootnode"
            TreeView1.NodeStyle.NodeCSS = "wmenu_treeview_node"
            TreeView1.NodeStyle.HoveredNodeCSS = "wmenu_treeview_node_over"
            TreeView1.NodeStyle.SelectedNodeCSS = "wmenu_treeview_node_selected"
            TreeView1.NodeStyle.SubNodeContainerCSS = "wmenu_treeview_subnode"

            _h = 2
            ' Get categories
            Dim tList As List(Of DataTypes.Webshop.Category) = GetWebshop()

            ' Starting at ParentId 0 builds the whole category tree.
            Dim tText As List(Of Node) = wmenuTreeviewItems(tList, 0)
            _h = 3
            If Not tText Is Nothing AndAlso tText.Count > 0 Then
                For Each Item In tText
                    TreeView1.Nodes.Add(Item)
                Next
            End If

            _h = 4

            Return TreeView1

        Catch ex As Exception
            Throw New Exception("Unable to create menu (QuasaDex.Handlers.MenuHandler.wmenuTreeview) [" & _h & "] " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns nodes for the categories under ParentId, or Nothing when there are none. Every
    ''' category on the active path is expanded, and only CategoryId itself is Selected. Categories
    ''' with SubcategoriesInContent get no child nodes.
    ''' </summary>
    Private Function wmenuTreeviewItems(CategoryItems As List(Of DataTypes.Webshop.Category), ParentId As Integer) As List(Of Node)
        Dim _h As Integer = 0
        Try

            Dim Result As Boolean = False
            Dim ResultNodes As New List(Of Node)
            _h = 1
            For Each Item As DataTypes.Webshop.Category In CategoryItems.FindAll(Function(n) n.ParentId = ParentId)
                Result = True
                Dim tIsActive As Boolean = IsActiveWebshop(Item.CategoryId)

                Dim tNode As New Node
                tNode.Text = Item.CategoryTexts.Find(Function(n) n.Language = _LanguageId).Name
                tNode.NavigateUrl = UrlFix(Item.CategoryTexts.Find(Function(n) n.Language = _LanguageId)(_IsMobile, False), 0, Item.TypeID)
                If Item.OpenInNewWindow Then
                    tNode.Target = "_blank"
                End If
                If tIsActive Then
                    tNode.Expanded = True
                End If
                If Item.CategoryId = _CategoryId Then
                    tNode.Selected = True
                End If

                If Item.SubcategoriesInContent Then
                    If IsActiveWebshop(Item.CategoryId) Then
                        wmenuContent(CategoryItems, Item.CategoryId)
                    End If
                Else
                    Dim TmpSubNodes As List(Of Node) = wmenuTreeviewItems(CategoryItems, Item.CategoryId)
                    If Not TmpSubNodes Is Nothing AndAlso TmpSubNodes.Count > 0 Then
                        For Each subItem In TmpSubNodes
                            tNode.ChildNodes.Add(subItem)
                        Next
                    End If
                End If

                ResultNodes.Add(tNode)
            Next

            _h = 2
            If Result Then
                Return ResultNodes
            End If

            Return Nothing

        Catch ex As Exception
            Throw New Exception("Unable to create menu (QuasaDex.Handlers.MenuHandler.wmenuTreeviewItems) [" & _h & "] " & ex.Message, ex)
        End Try
    End Function

#End Region

#Region "Route webshop to content"

    ''' <summary>
    ''' Writes the children of ParentId as a content-menu block into GlobalData.MenuContentTop, then
    ''' repeats for the active child, so each level on the active path gets its own block in
    ''' top-down order. Example: with active path 5 → 12 → 40 and 5 routed here, it writes a block
    ''' of 5's children, then one of 12's children. Nothing is written when ParentId has no children
    ''' in the list. It always returns True, and errors are rethrown with the step held in _h.
    ''' </summary>
    Private Function wmenuContent(CategoryItems As List(Of DataTypes.Webshop.Category), ParentId As Integer) As Boolean
        Dim _h As Integer = 0
        Try

            _h = 10
            If CategoryItems.Exists(Function(n) n.ParentId = ParentId) Then
                _h = 50
                Dim GetSubCategoryId As Integer = 0
                Dim MenuItemHtml As String = "<div id=""content-menu-cat" & ParentId & """ class=""content-menu" & If(PageType = MainHandler.PageType.WebshopProduct, " content-menu-product", "") & """><ul>"
                For Each Item As DataTypes.Webshop.Category In CategoryItems.FindAll(Function(n) n.ParentId = ParentId)
                    _h = 100
                    ' The active path is a single parent chain, so at most one child of a given
                    ' parent lies on it, and GetSubCategoryId names at most one child.
                    Dim IsActive = IsActiveWebshop(Item.CategoryId)
                    If IsActive Then : GetSubCategoryId = Item.CategoryId : End If
                    _h = 110
                    MenuItemHtml &= "<li id=""navtocategory" & Item.CategoryId & """"
                    If IsActive Then : MenuItemHtml &= " class=""active""" : End If
                    MenuItemHtml &= ">"

                    MenuItemHtml &= "<a "
                    If IsActive Then
                        MenuItemHtml &= "class=""active"" "
                    End If
                    _h = 120
                    Dim tUrl As String = UrlFix(Item.CategoryTexts.Find(Function(n) n.Language = _LanguageId)(_IsMobile, False), 0, Item.TypeID)
                    If tUrl = "#" Then : _GlobalData.jQuery = True : End If
                    MenuItemHtml &= "href=""" & tUrl & """" & If(Item.OpenInNewWindow, " target=""_blank""", "") & ">" & Item.CategoryTexts.Find(Function(n) n.Language = _LanguageId).Name & "</a>"

                    _h = 130
                    MenuItemHtml &= "</li>"
                Next

                _h = 200
                MenuItemHtml &= "</ul></div>"
                With _GlobalData
                    ' MenuContentTop is appended to and never cleared here, so each call adds its
                    ' block after any earlier one.
                    .MenuContentTop &= MenuItemHtml
                    _h = 210
                    If GetSubCategoryId > 0 Then
                        wmenuContent(CategoryItems, GetSubCategoryId)
                    End If
                End With
            End If

            Return True
        Catch ex As Exception
            Throw New Exception("Unable to create menu (Handlers.MenuHandler.wmenuContent) [" & _h & "] " & ex.Message, ex)
        End Try
    End Function

#End Region

#End Region

#Region "Shopingcart menu"

    ''' <summary>
    ''' Cart HTML placed in the menu area as a plain literal.
    ''' </summary>
    Private Function wCartEnclosed() As Control
        Return New Literal With {.Text = wCartHTML()}
    End Function

    ''' <summary>
    ''' Floating cart: a label holding the cart HTML, plus an AlwaysVisibleControlExtender that
    ''' keeps it at the given side and edge. It is offset 10 pixels both ways and uses a 0.1-second
    ''' scroll effect.
    ''' </summary>
    Private Function wCartFloating(Horizontal As AjaxControlToolkit.HorizontalSide, Vertical As AjaxControlToolkit.VerticalSide) As Control
        ' The extender finds the label by the fixed ID LabelF, so both must stay in the same
        ' container, and only one floating cart fits per naming container.
        Dim tLabel As New Label With {.ID = "LabelF", .Text = wCartHTML()}
        Dim eLabel As New AlwaysVisibleControlExtender With {.TargetControlID = "LabelF", .VerticalOffset = 10, .HorizontalOffset = 10, .VerticalSide = Vertical, .HorizontalSide = Horizontal, .ScrollEffectDuration = 0.1F}
        Dim tControl As New Control
        tControl.Controls.Add(tLabel)
        tControl.Controls.Add(eLabel)
        Return tControl
    End Function

    ''' <summary>
    ''' The cart markup comes from ShoppingCartHandler.ShoppingcartEmbedded, given this handler's
    ''' language, device flag and GlobalData.
    ''' </summary>
    Private Function wCartHTML() As String
        Return New Handlers.Webshop.ShoppingCartHandler() With {.LanguageId = _LanguageId, .IsMobile = _IsMobile, .GlobalData = _GlobalData}.ShoppingcartEmbedded(True)
    End Function

#End Region

End Class
End Namespace
