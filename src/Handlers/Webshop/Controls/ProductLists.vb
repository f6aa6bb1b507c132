' Builds a webshop product listing control. The caller sets the properties, then GetControl fills
' the product list when none was supplied, applies the visibility rules, applies the letter or
' field filter and the numeric sort code, and loads one of several user controls to render the
' result. Settings reach the loaded control through reflection by property name, together with the
' handler itself. SortChoice renders a drop-down whose options are links carrying the same filter
' and sort codes that ListFilter and ListSort read on the next request. The class derives from
' Page to reach LoadControl and Server.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports QuasaDex.DataTypes
Imports Functions3DG


Namespace Handlers.Webshop.Controls
    ''' <summary>
    ''' Set the properties before calling GetControl: it reads them once, and it changes
    ''' _ItemsPerSite, _ButtonType and _ProductsList as it goes.
    ''' </summary>
    Public Class ProductLists
        Inherits System.Web.UI.Page
        ''' <summary>
        ''' Loaded once per instance and read throughout: the responsive flag, price and article
        ''' number visibility, the enabled sort types, and the function check used by SortChoice.
        ''' </summary>
        Private _WebshopSettings As New DataTypes.Webshop.Settings(True)
        Private _LanguageId As Integer
        Private _GlobalData As GlobalData = Nothing
        Private _IsMobile As Boolean = False
        ''' <summary>
        ''' Selects which query FillProductsList runs. Specific, and any value without a case there,
        ''' fetches nothing and leaves the list as the caller supplied it.
        ''' </summary>
        Private _Type As tType
        Private _CategoryId As Integer = 0
        ''' <summary>
        ''' Its length decides its meaning in ListFilter. Under 3 characters it is ignored, 3 or 4
        ''' characters form a set of first letters, and 5 or more are parsed by
        ''' CategoryHandler.ParseFilter.
        ''' </summary>
        Private _Filter As String
        ''' <summary>
        ''' A numeric code string: 8 sorts by article number, 9 by name, 10 by price and 11 by
        ''' rating. Empty or Nothing keeps the query order.
        ''' </summary>
        Private _Sort As String
        Private _ListType As tListType
        Private _ButtonType As DataTypes.Webshop.Category.tButtonType = DataTypes.Webshop.Category.tButtonType.None
        ''' <summary>
        ''' Used as _ItemsPerSite whenever that value is below 1 when GetControl runs.
        ''' </summary>
        Private _ProductPerPage As Integer = 6
        Private _ItemsPerSite As Integer = 0
        ''' <summary>
        ''' Starts empty. If a caller fills it before GetControl, no query runs and neither does the
        ''' visibility check; only filtering and sorting are applied.
        ''' </summary>
        Private _ProductsList As New List(Of DataTypes.Webshop.Product)
        Private _AllowNavigation As Boolean = True
        Private _ShowCategory As Boolean = False
        ''' <summary>
        ''' Nothing means the ShowExtrafields property is not set on the loaded control at all.
        ''' </summary>
        Private _ShowExtrafields As List(Of DataTypes.Webshop.Category.Extrafields) = Nothing
        Private _AvailabilityType As Integer = 0

        Public Property LanguageId As Integer
            Get
                Return _LanguageId
            End Get
            Set(value As Integer)
                _LanguageId = value
            End Set
        End Property

        ''' <summary>
        ''' Write-only. Whether it is set decides the script flags, the image modal and whether
        ''' buttons are shown in GetControl.
        ''' </summary>
        Public WriteOnly Property GlobalData As GlobalData
            Set(value As GlobalData)
                _GlobalData = value
            End Set
        End Property

        Public Property IsMobile As Boolean
            Get
                Return _IsMobile
            End Get
            Set(value As Boolean)
                _IsMobile = value
            End Set
        End Property

        Public Property Type As tType
            Get
                Return _Type
            End Get
            Set(value As tType)
                _Type = value
            End Set
        End Property

        Public Property CategoryId As Integer
            Get
                Return _CategoryId
            End Get
            Set(value As Integer)
                _CategoryId = value
            End Set
        End Property

        Public Property Filter As String
            Get
                Return _Filter
            End Get
            Set(value As String)
                _Filter = value
            End Set
        End Property

        Public Property Sort As String
            Get
                Return _Sort
            End Get
            Set(value As String)
                _Sort = value
            End Set
        End Property


        Public Property ListType As tListType
            Get
                Return _ListType
            End Get
            Set(value As tListType)
                _ListType = value
            End Set
        End Property

        Public Property ButtonType As DataTypes.Webshop.Category.tButtonType
            Get
                Return _ButtonType
            End Get
            Set(value As DataTypes.Webshop.Category.tButtonType)
                _ButtonType = value
            End Set
        End Property

        Public Property ProductPerPage As Integer
            Get
                Return _ProductPerPage
            End Get
            Set(value As Integer)
                _ProductPerPage = value
            End Set
        End Property

        Public Property ItemsPerSite As Integer
            Get
                Return _ItemsPerSite
            End Get
            Set(value As Integer)
                _ItemsPerSite = value
            End Set
        End Property

        Public Property ProductsList As List(Of DataTypes.Webshop.Product)
            Get
                Return _ProductsList
            End Get
            Set(value As List(Of DataTypes.Webshop.Product))
                _ProductsList = value
            End Set
        End Property

        Public Property AllowNavigation As Boolean
            Get
                Return _AllowNavigation
            End Get
            Set(value As Boolean)
                _AllowNavigation = value
            End Set
        End Property

        Public Property ShowCategory As Boolean
            Get
                Return _ShowCategory
            End Get
            Set(value As Boolean)
                _ShowCategory = value
            End Set
        End Property

        Protected Friend Property ShowExtrafields As List(Of DataTypes.Webshop.Category.Extrafields)
            Get
                Return _ShowExtrafields
            End Get
            Set(value As List(Of DataTypes.Webshop.Category.Extrafields))
                _ShowExtrafields = value
            End Set
        End Property

        Public Property AvailabilityType As Integer
            Get
                Return _AvailabilityType
            End Get
            Set(value As Integer)
                _AvailabilityType = value
            End Set
        End Property

        Public Function GetControl() As Control
            ' The page size is fixed up first because FillProductsList passes _ItemsPerSite to the
            ' bestseller queries, so that value must already be, for example, 6 rather than 0.
            If _ItemsPerSite < 1 Then
                _ItemsPerSite = _ProductPerPage
            End If
            ' A list supplied by the caller skips both the query and the visibility check done
            ' inside FillProductsList.
            If _ProductsList.Count < 1 Then
                FillProductsList()
            End If
            ' Filtering runs before sorting, so only the products that survive are ordered. Both
            ' results are written back to the field, so the control receives the final list.
            _ProductsList = ListFilter(_ProductsList)
            _ProductsList = ListSort(_ProductsList)

            ' This is only a placeholder; every branch of the Select below replaces it with a
            ' loaded control.
            Dim productListControl = New UserControl
            ' When page-level data is present, the page is told to include the jQuery, popout and
            ' FancyBox scripts under one gallery name. Without it, buttons are turned off whatever
            ' ButtonType the caller set.
            If _GlobalData IsNot Nothing Then
                _GlobalData.jQuery = True
                _GlobalData.PopoutScript = True
                _GlobalData.FancyBox = True
                _GlobalData.FancyBoxGalleryName = "product_detailedlisting"
            Else
                _ButtonType = DataTypes.Webshop.Category.tButtonType.None
            End If
            ' Each branch loads a different .ascx and sets the properties only that control type
            ' takes. GetProperty returns Nothing for an unknown name, so SetValue then throws
            ' NullReferenceException if a loaded control lacks that property.
            Select Case _ListType
                Case tListType.List
                    If _WebshopSettings.Responsive Then
                        productListControl = LoadControl("~/UserControls/Webshop/Products/ListResponsive/ListResponsive.ascx")
                    Else
                        productListControl = LoadControl("~/UserControls/Webshop/Products/List/List.ascx")
                    End If

                    ' In the List case, the price shows only when ProductHandler allows it and the
                    ' shop settings do not hide prices. The Detailed and fallback branches use
                    ' ProductHandler.ShowPrice alone.
                    productListControl.[GetType].GetProperty("ShowPrice").SetValue(productListControl, If(New ProductHandler().ShowPrice AndAlso Not _WebshopSettings.PriceHidden, True, False), Nothing)
                    productListControl.[GetType].GetProperty("ShowArtno").SetValue(productListControl, _WebshopSettings.ShowArtNo, Nothing)
                    productListControl.[GetType].GetProperty("AvailabilityType").SetValue(productListControl, _AvailabilityType, Nothing)
                    If _ShowExtrafields IsNot Nothing Then
                        productListControl.[GetType].GetProperty("ShowExtrafields").SetValue(productListControl, _ShowExtrafields, Nothing)
                    End If
                ' The four box layouts share one control and differ only by the BoxType number, 1
                ' to 4.
                Case tListType.Box1
                    productListControl = LoadControl("~/UserControls/Webshop/Products/Box/Box.ascx")
                    productListControl.[GetType].GetProperty("BoxType").SetValue(productListControl, 1, Nothing)
                Case tListType.Box2
                    productListControl = LoadControl("~/UserControls/Webshop/Products/Box/Box.ascx")
                    productListControl.[GetType].GetProperty("BoxType").SetValue(productListControl, 2, Nothing)
                Case tListType.Box3
                    productListControl = LoadControl("~/UserControls/Webshop/Products/Box/Box.ascx")
                    productListControl.[GetType].GetProperty("BoxType").SetValue(productListControl, 3, Nothing)
                Case tListType.Box4
                    productListControl = LoadControl("~/UserControls/Webshop/Products/Box/Box.ascx")
                    productListControl.[GetType].GetProperty("BoxType").SetValue(productListControl, 4, Nothing)
                Case tListType.Detailed
                    productListControl = LoadControl("~/UserControls/Webshop/Products/DetailedListing/DetailedListing.ascx")
                    productListControl.[GetType].GetProperty("ShowPrice").SetValue(productListControl, New ProductHandler().ShowPrice, Nothing)
                    productListControl.[GetType].GetProperty("ShowArtno").SetValue(productListControl, _WebshopSettings.ShowArtNo, Nothing)
                    ' Modal images rely on the FancyBox script, which is requested only when
                    ' _GlobalData is set.
                    productListControl.[GetType].GetProperty("ImageModal").SetValue(productListControl, If(_GlobalData Is Nothing, False, True), Nothing)
                    productListControl.[GetType].GetProperty("AvailabilityType").SetValue(productListControl, _AvailabilityType, Nothing)
                    If _ShowExtrafields IsNot Nothing Then
                        productListControl.[GetType].GetProperty("ShowExtrafields").SetValue(productListControl, _ShowExtrafields, Nothing)
                    End If
                ' Reached only for values outside the named tListType members.
                Case Else
                    productListControl = LoadControl("~/UserControls/Webshop/Products/List/List.ascx")
                    productListControl.[GetType].GetProperty("ShowPrice").SetValue(productListControl, New ProductHandler().ShowPrice, Nothing)
                    productListControl.[GetType].GetProperty("ShowArtno").SetValue(productListControl, _WebshopSettings.ShowArtNo, Nothing)
                    productListControl.[GetType].GetProperty("AvailabilityType").SetValue(productListControl, _AvailabilityType, Nothing)
                    If _ShowExtrafields IsNot Nothing Then
                        productListControl.[GetType].GetProperty("ShowExtrafields").SetValue(productListControl, _ShowExtrafields, Nothing)
                    End If
            End Select
            ' These properties are common to every layout, so every loaded control must expose all
            ' seven names.
            productListControl.[GetType].GetProperty("LanguageId").SetValue(productListControl, _LanguageId, Nothing)
            productListControl.[GetType].GetProperty("IsMobile").SetValue(productListControl, _IsMobile, Nothing)
            productListControl.[GetType].GetProperty("ItemsPerSite").SetValue(productListControl, _ItemsPerSite, Nothing)
            productListControl.[GetType].GetProperty("ButtonType").SetValue(productListControl, _ButtonType, Nothing)
            productListControl.[GetType].GetProperty("ProductsList").SetValue(productListControl, _ProductsList, Nothing)
            productListControl.[GetType].GetProperty("AllowNavigation").SetValue(productListControl, _AllowNavigation, Nothing)
            ' Passes this handler instance itself, so the control works with the same object whose
            ' fields were set above.
            productListControl.[GetType].GetProperty("hProductList").SetValue(productListControl, Me, Nothing)
            Return productListControl
        End Function

        Public ReadOnly Property SortChoice As Control
            Get
                ' The selector appears only when function 28 is not allowed and at least one of
                ' the four sort types is enabled. Otherwise an empty Control is returned, so
                ' callers can always add the result to the page.
                If Not _WebshopSettings.IsFunctionAllowed(28) AndAlso (_WebshopSettings(DataTypes.Webshop.Settings.tSortingType.ArtNo) Or _WebshopSettings(DataTypes.Webshop.Settings.tSortingType.Price) Or _WebshopSettings(DataTypes.Webshop.Settings.tSortingType.Name) Or _WebshopSettings(DataTypes.Webshop.Settings.tSortingType.Rating)) Then
                    Dim lText = New TextsStandard With {
                        .LanguageId = _LanguageId
                    }
                    Dim SortString As String
                    Dim SortChoices As DropDownList
                    ' The output is a span that wraps a translated label and the drop-down.
                    Dim SortControl As New Control
                    SortControl.Controls.Add(New Literal With {
                        .Text = "<span class=""ProductSort"">"
                    })
                    SortControl.Controls.Add(New Label With {
                        .Text = lText.Text(CType(329, TextsStandardEnum.Standard), CType(0, TextsStandardEnum.Webshop))
                    })
                    SortControl.Controls.Add(New Literal With {
                        .Text = " "
                    })
                    SortChoices = New DropDownList
                    With SortChoices
                        ' Every option value is a relative query string that keeps the current
                        ' filter. For example, filter abc with price sorting gives
                        ' ?filter=abc&sort=10.
                        SortString = "?filter=" & Server.UrlEncode(_Filter) & "&sort="
                        .ID = "SortDrop"
                        ' Choosing an option sends the browser to that option's value, so the new
                        ' sort is applied by a fresh request rather than a postback.
                        .Attributes.Add("OnChange", "location.href=this.options[selectedIndex].value")
                        ' The first option has an empty sort code, which ListSort treats as no
                        ' sorting.
                        .Items.Add(New ListItem(lText.Text(CType(12, TextsStandardEnum.Standard), CType(0, TextsStandardEnum.Webshop)), SortString))
                        ' Each code appended here matches a case in ListSort: 8, 10, 9 and 11.
                        If _WebshopSettings(DataTypes.Webshop.Settings.tSortingType.ArtNo) Then
                            .Items.Add(New ListItem(lText.Text(CType(0, TextsStandardEnum.Standard), CType(8, TextsStandardEnum.Webshop)), SortString & "8"))
                        End If
                        If _WebshopSettings(DataTypes.Webshop.Settings.tSortingType.Price) Then
                            .Items.Add(New ListItem(lText.Text(CType(0, TextsStandardEnum.Standard), CType(10, TextsStandardEnum.Webshop)), SortString & "10"))
                        End If
                        If _WebshopSettings(DataTypes.Webshop.Settings.tSortingType.Name) Then
                            .Items.Add(New ListItem(lText.Text(CType(0, TextsStandardEnum.Standard), CType(9, TextsStandardEnum.Webshop)), SortString & "9"))
                        End If
                        If _WebshopSettings(DataTypes.Webshop.Settings.tSortingType.Rating) Then
                            .Items.Add(New ListItem(lText.Text(CType(0, TextsStandardEnum.Standard), CType(11, TextsStandardEnum.Webshop)), SortString & "11"))
                        End If
                        ' Preselects the current sort. _Sort must equal one of the codes added
                        ' above for the value to match an item.
                        If _Sort <> "" Then .SelectedValue = SortString & _Sort
                    End With
                    SortControl.Controls.Add(SortChoices)
                    SortControl.Controls.Add(New Literal With {
                            .Text = "</span>"
                        })
                    lText = Nothing
                    Return SortControl
                Else
                    Return New Control
                End If
            End Get
        End Property

        ''' <summary>
        ''' Queries products for _Type and appends them to _ProductsList; the bestseller cases
        ''' replace the list instead. The result then goes through CheckIfProductsAllowed, and
        ''' IncludeHiddenCategory is passed on so that products from hidden categories can be kept.
        ''' </summary>
        Protected Friend Sub FillProductsList(Optional IncludeHiddenCategory As Boolean = False)
            Dim lProduct As New DataTypes.Webshop.Product
            Select Case _Type
                ' Category_Full, OnlyShow and OnlyShowForNonResellers all run the same category
                ' query, with texts in the current language.
                Case tType.Category_Full, tType.OnlyShow, tType.OnlyShowForNonResellers
                    _ProductsList.AddRange(DataTypes.Webshop.Product.setListFromDatatable(lProduct.ProductsDataTable(DataTypes.Webshop.Product.tListType.ProductsWithText, False, _CategoryId, Nothing, Nothing, Nothing, _LanguageId, "", 0)))
                Case tType.News_LastThreeWeeks
                    ' The SQL condition keeps products whose DateIn falls within the three weeks
                    ' before the database's current time.
                    _ProductsList.AddRange(DataTypes.Webshop.Product.setListFromDatatable(lProduct.ProductsDataTable(DataTypes.Webshop.Product.tListType.ProductsWithText, False, Nothing, Nothing, Nothing, Nothing, _LanguageId, "(p.DateIn >= DATEADD(WW,-3,GETDATE()))", 0)))
                Case tType.News_NewProductsLabledAsNew
                    ' Focus queries pass no language. This one combines the three-week window with
                    ' the New flag on either the product or its focus row, which are aliased p and
                    ' f.
                    _ProductsList.AddRange(DataTypes.Webshop.Product.setListFromDatatable(lProduct.ProductsDataTable(DataTypes.Webshop.Product.tListType.ProductsWithFocus, False, Nothing, Nothing, Nothing, Nothing, Nothing, "(p.DateIn >= DATEADD(WW,-3,GETDATE())) AND ((p.New = 1) OR (f.New = 1))", 0)))
                Case tType.News_AllLabledAsNew
                    _ProductsList.AddRange(DataTypes.Webshop.Product.setListFromDatatable(lProduct.ProductsDataTable(DataTypes.Webshop.Product.tListType.ProductsWithFocus, False, Nothing, Nothing, Nothing, Nothing, Nothing, "((p.New = 1) OR (f.New = 1))", 0)))
                Case tType.Offers
                    _ProductsList.AddRange(DataTypes.Webshop.Product.setListFromDatatable(lProduct.ProductsDataTable(DataTypes.Webshop.Product.tListType.ProductsWithFocus, False, Nothing, Nothing, Nothing, Nothing, Nothing, "((p.Offer = 1) OR (f.Offer = 1))", 0)))
                ' Bestseller queries pass True as the second argument and _ItemsPerSite as the
                ' last, where the other cases pass False and 0. They also overwrite the list
                ' instead of appending to it.
                Case tType.BestSellers, tType.BestSellersCategory, tType.BestSellersCategoryIncludeSub
                    Select Case _Type
                        Case tType.BestSellersCategory
                            _ProductsList = DataTypes.Webshop.Product.setListFromDatatable(lProduct.ProductsDataTable(DataTypes.Webshop.Product.tListType.Bestsellers, True, _CategoryId, Nothing, Nothing, Nothing, Nothing, "", _ItemsPerSite))
                        Case tType.BestSellersCategoryIncludeSub
                            ' Collects the category and all its descendants, so that bestsellers
                            ' from subcategories are included.
                            Dim CategoriesId As New List(Of Integer)
                            SubCategoriesList(_CategoryId, CategoriesId)
                            _ProductsList = DataTypes.Webshop.Product.setListFromDatatable(lProduct.ProductsDataTable(DataTypes.Webshop.Product.tListType.Bestsellers, True, Nothing, CategoriesId, Nothing, Nothing, Nothing, "", _ItemsPerSite))
                        Case Else
                            _ProductsList = DataTypes.Webshop.Product.setListFromDatatable(lProduct.ProductsDataTable(DataTypes.Webshop.Product.tListType.Bestsellers, True, Nothing, Nothing, Nothing, Nothing, Nothing, "", _ItemsPerSite))
                    End Select
                Case tType.AllProducts
                    _ProductsList.AddRange(DataTypes.Webshop.Product.setListFromDatatable(lProduct.ProductsDataTable(DataTypes.Webshop.Product.tListType.ProductsWithText, False, Nothing, Nothing, Nothing, Nothing, _LanguageId, "", 0)))
                ' Uses the same subtree collection as the bestseller case, but runs the full
                ' product query with texts.
                Case tType.AllProductsInSubcategories
                    Dim CategoriesId As New List(Of Integer)
                    SubCategoriesList(_CategoryId, CategoriesId)
                    _ProductsList.AddRange(DataTypes.Webshop.Product.setListFromDatatable(lProduct.ProductsDataTable(DataTypes.Webshop.Product.tListType.ProductsWithText, False, Nothing, CategoriesId, Nothing, Nothing, _LanguageId, "", 0)))
            End Select
            ' An empty result skips the visibility check; Specific and unhandled types reach this
            ' point unchanged.
            If _ProductsList.Count > 0 Then
                _ProductsList = CheckIfProductsAllowed(_ProductsList, IncludeHiddenCategory)
            End If
        End Sub

        ''' <summary>
        ''' Removes products the current visitor may not see. A reseller login is checked against
        ''' that reseller's own category and product grants. Everyone else keeps products whose main
        ''' category is not blocked, not reseller-only and visible (or is the current category, or
        ''' hidden categories are included), minus products flagged hidden.
        ''' </summary>
        Protected Friend Function CheckIfProductsAllowed(lProduct As List(Of DataTypes.Webshop.Product), Optional IncludeHiddenCategory As Boolean = False) As List(Of DataTypes.Webshop.Product)
            ' Records the last step reached, so the wrapped exception message shows where a
            ' failure happened; for example, [510] marks building the general result list.
            Dim errLoc As Integer = 0
            Try
                errLoc = 10
                If (New LoginHandler())(DataTypes.SiteFunctions.PasswordProtection.tFromFunction.WebshopReseller, 0) Then
                    'Check by reseller settings
                    errLoc = 100
                    ' The reseller record is found by matching the GUID of the logged-in user.
                    Dim current = New DataTypes.Webshop.Reseller().Resellers.Find(Function(n) n.LoginGUID = New LoginHandler().GetUserGUID)
                    'Remove all products that does not have a main category as an allowed category for reseller
                    errLoc = 110
                    ' The lambda below reads this field, so the parameter is copied into it just
                    ' before the query.
                    FixNullThisBool = IncludeHiddenCategory
                    ' FindAll returns a separate list, so removing items from lProduct inside the
                    ' loop does not disturb the loop. It selects products whose main category is
                    ' blocked, or is hidden and not the current category while hidden categories
                    ' are excluded.
                    For Each lProd In lProduct.FindAll(Function(n) n.ProductCategories.Exists(Function(c) c.MainCategory And (c.CategoryData.Blocked Or (Not FixNullThisBool AndAlso c.CategoryData.Hidden AndAlso c.CategoryId <> _CategoryId))))
                        errLoc = 120
                        Dim lCategoryId = lProd.ProductCategories.Find(Function(n) n.MainCategory).CategoryId
                        errLoc = 130
                        ' Such a product stays only if the reseller has access to its main
                        ' category.
                        If Not current.CategoryList.Exists(Function(n) n.CategoryId = lCategoryId And n.Access) Then
                            lProduct.Remove(lProd)
                        End If
                        errLoc = 140
                    Next

                    'Check products reseller may view
                    errLoc = 200
                    ' For resellers, hidden products stay only when they are granted explicitly by
                    ' product id.
                    For Each lProd In lProduct.FindAll(Function(n) n.Hidden)
                        errLoc = 210
                        Dim lProductId = lProd.ProductId
                        errLoc = 220
                        If Not current.ProductsList.Exists(Function(n) n.ProductId = lProductId And n.Access) Then
                            lProduct.Remove(lProd)
                        End If
                        errLoc = 230
                    Next
                    errLoc = 300
                Else
                    'Check by general settings
                    errLoc = 500
                    ' Pairs each product with its main-category rows. A product with no
                    ' main-category row drops out, and a product with several such rows yields one
                    ' pair per row.
                    Dim listItems = From prod In lProduct
                            Join pcat In New DataTypes.Webshop.ProductCategory().ProductCategories.FindAll(Function(n) n.MainCategory) On prod.ProductId Equals pcat.ProductId
                            Select prod, pcat
                    ' Keeps the pairs whose category passes the visibility rule. For example, a
                    ' hidden category 12 survives when _CategoryId is 12 or IncludeHiddenCategory
                    ' is True.
                    Dim result = From a In listItems
                        Join cat In New DataTypes.Webshop.Category().Categories.FindAll(Function(n) Not n.Blocked AndAlso Not n.OnlyResellers AndAlso (Not n.Hidden OrElse n.CategoryId = _CategoryId OrElse IncludeHiddenCategory AndAlso n.Hidden)) On a.pcat.CategoryId Equals cat.CategoryId
                        Select a.prod
                    errLoc = 510
                    ' From here on the function works on a new list, not the one the caller passed
                    ' in.
                    lProduct = result.ToList
                    errLoc = 520
                    ' Non-resellers never see products flagged hidden, whatever their category.
                    lProduct.RemoveAll(Function(n) n.Hidden)
                End If
            Catch ex As Exception
                ' Wraps the error with the step number and keeps the original exception as the
                ' inner exception.
                Throw New Exception("Unable to check list (Handlers.Webshop.Controls.ProductLists.CheckIfProductsAllowed) [" & errLoc & "] " & ex.Message, ex)
            End Try
            ' The reseller branch returns the same list it pruned in place; the general branch
            ' returns the newly built list.
            Return lProduct  'Return new list
        End Function

        ''' <summary>
        ''' Collects a category and all its descendants into CategoriesId, depth-first. The return
        ''' value is always False, and callers use only the list. Example: root 5 with children 7
        ''' and 9, and 12 under 7, gives 5, 7, 12, 9.
        ''' </summary>
        Protected Friend Function SubCategoriesList(GetCategory As Integer, ByRef CategoriesId As List(Of Integer)) As Boolean
            ' Only the starting id is checked for duplicates. Children are appended in the loop
            ' before the recursive call, which then finds them already present.
            If Not CategoriesId.Exists(Function(i) i = GetCategory) Then
                CategoriesId.Add(GetCategory)
            End If
            SubCategoriesList = False
            ' Category data is read again at every level of the recursion.
            For Each lCat As DataTypes.Webshop.Category In New DataTypes.Webshop.Category().Categories.FindAll(Function(n) n.ParentId = GetCategory)
                CategoriesId.Add(lCat.CategoryId)
                SubCategoriesList(lCat.CategoryId, CategoriesId)
            Next
        End Function

        ''' <summary>
        ''' Returns the product list narrowed by _Filter. A filter that is Nothing or only 1 or 2
        ''' characters long returns the list unchanged.
        ''' </summary>
        Private Function ListFilter(lProduct As List(Of DataTypes.Webshop.Product)) As List(Of DataTypes.Webshop.Product)
            'Filter the list of products
            If _Filter IsNot Nothing AndAlso (_Filter.Length > 2 And _Filter.Length < 5) Then
                ' Each character is a letter to match against the lowercased first letter of a
                ' name. For example, filter abc keeps products whose name in the current language
                ' starts with a, b or c.
                Dim ids = Filter.ToLower.ToCharArray.ToList
                ' Filter based on First character or characters in name
                lProduct = lProduct.Where(Function(prod) prod.ProductTexts.Exists(Function(n) n.Language = LanguageId AndAlso n.Name.Length > 0 AndAlso ids.Exists(Function(x) x = n.Name.ToLower.Substring(0, 1)))).ToList
            ElseIf Filter IsNot Nothing AndAlso Filter.Length >= 5 Then
                ' Filter based on specific field
                Dim lFilter = CategoryHandler.ParseFilter(Filter)
                Dim lList As New List(Of DataTypes.Webshop.Product)
                ' Without an alfa entry, all products go on to the remaining filters.
                If lFilter.Exists(Function(n) n.Type = CategoryHandler.FilterType.alfa) Then
                    Dim ids = lFilter.Find(Function(n) n.Type = CategoryHandler.FilterType.alfa).value.ToCharArray.ToList
                    Dim tmpList = lProduct.Where(Function(prod) prod.ProductTexts.Exists(Function(n) n.Language = LanguageId AndAlso n.Name.Length > 0 AndAlso ids.Exists(Function(x) x = n.Name.ToLower.Substring(0, 1)))).ToList
                    lList.AddRange(tmpList)
                Else
                    lList.AddRange(lProduct)
                End If
                If lFilter.Exists(Function(n) n.Type = CategoryHandler.FilterType.manufacturer) Then
                    ' A product is kept when its manufacturer equals any manufacturer entry.
                    lList = lList.Where(Function(prod) lFilter.Exists(Function(n) n.Type = CategoryHandler.FilterType.manufacturer AndAlso n.value = prod.Manufacturer)).ToList
                End If
                If lFilter.Exists(Function(n) n.Type = CategoryHandler.FilterType.extrafields) Then
                    Dim extf = lFilter.FindAll(Function(n) n.Type = CategoryHandler.FilterType.extrafields)
                    ' Entries are grouped by their extstring, so each extrafield becomes a
                    ' separate condition.
                    Dim groups = extf.GroupBy(Function(e) e.extstring, Function(extstring, a) New With {extstring, .Group = a})
                    For Each group In groups
                        ' Field ids come from the first entry in the group. A product passes when,
                        ' for one of those ids, it has a non-empty text in the current language
                        ' that equals any value in the group.
                        Dim extid = group.Group.First.extid
                        lList = lList.Where(Function(prod) prod.ExtrafieldsList.Exists(Function(n)
                                                                                           Return extid.Exists(Function(e) e = n.ExtrafieldsId) AndAlso n.LanguageId = LanguageId AndAlso n.Text.Length > 0 AndAlso group.Group.ToList.Exists(Function(e) e.value = n.Text)
                                                                                       End Function)).ToList
                    Next
                End If
                lProduct = lList
            End If
            Return lProduct
        End Function

        ''' <summary>
        ''' Sorts the list in place by the numeric code in _Sort and returns the same list. Codes
        ''' other than 8 to 11 keep the current order; 8 and 10 sort ascending by article number and
        ''' price.
        ''' </summary>
        Private Function ListSort(lProduct As List(Of DataTypes.Webshop.Product)) As List(Of DataTypes.Webshop.Product)
            ' VB treats Nothing as equal to an empty string here, so a missing sort code skips
            ' sorting. A non-numeric code makes CInt throw.
            If _Sort <> "" AndAlso _Sort.Length > 0 Then
                ' Sort the list of products
                Select Case CInt(_Sort)
                    Case 8
                        lProduct.Sort(Function(a As DataTypes.Webshop.Product, b As DataTypes.Webshop.Product) a.ArtNo.CompareTo(b.ArtNo))
                    Case 9
                        ' Compares names in the current language, so every product needs a text in
                        ' that language.
                        lProduct.Sort(Function(a As DataTypes.Webshop.Product, b As DataTypes.Webshop.Product) a.ProductTexts.Find(Function(al As DataTypes.Webshop.ProductText) al.Language = LanguageId).Name.CompareTo(b.ProductTexts.Find(Function(bl As DataTypes.Webshop.ProductText) bl.Language = LanguageId).Name))
                    Case 10
                        lProduct.Sort(Function(a As DataTypes.Webshop.Product, b As DataTypes.Webshop.Product) a.PriceOut.CompareTo(b.PriceOut))
                    Case 11
                        ' The arguments are reversed so that the highest review grade comes first.
                        lProduct.Sort(Function(a As DataTypes.Webshop.Product, b As DataTypes.Webshop.Product) b.ProductReviewGrade.CompareTo(a.ProductReviewGrade))
                End Select
            End If
            Return lProduct
        End Function
        ''' <summary>
        ''' Carries IncludeHiddenCategory into the reseller-branch lambda in CheckIfProductsAllowed.
        ''' </summary>
        Private FixNullThisBool As Boolean = False

        ''' <summary>
        ''' The numeric values are set explicitly. Specific has no case in FillProductsList.
        ''' </summary>
        Enum tType
            Category_Full = 1
            News_LastThreeWeeks = 2
            News_NewProductsLabledAsNew = 3
            News_AllLabledAsNew = 4
            Offers = 5
            BestSellers = 6
            AllProducts = 7
            OnlyShow = 8
            AllProductsInSubcategories = 9
            BestSellersCategory = 10
            BestSellersCategoryIncludeSub = 11
            OnlyShowForNonResellers = 12
            Specific = 100
        End Enum

        ''' <summary>
        ''' Values follow declaration order, so Detailed is 4 and Box4 is 5. The default value 0 is
        ''' List.
        ''' </summary>
        Enum tListType
            List
            Box1
            Box2
            Box3
            Detailed
            Box4
        End Enum

    End Class
End Namespace
