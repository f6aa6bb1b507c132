' Builds the webshop product search page, the compact search box and the XML autosuggest feed, all
' driven by query-string values. The caller sets the public properties first, above all
' GlobalData, which both control builders write to. SearchPageControl loads every product as a
' DataTable and then narrows it in order: manufacturer, free text, extrafields, attributes, the
' allowed check, then price. It fills a search form user control through reflection and, only when
' a criterion is present, appends a ProductLists result list. Errors are rethrown with the last
' intStep value, so a message shows which stage failed.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports Functions3DG
Imports QuasaDex.Handlers.Webshop.Webshop

Namespace Handlers.Webshop
Public Class ProductSearch
    Inherits System.Web.UI.Page

#Region "Declarations"
    ''' <summary>
    ''' Holds the free-text search term. SearchPageControl fills it from "q" and AutosuggestFeed
    ''' fills it from the same key, so it is reset on each build.
    ''' </summary>
    Private QuestionString As String = ""
    Private _LanguageId As Integer
    Private _GlobalData As QuasaDex.DataTypes.GlobalData
    ''' <summary>
    ''' Passed to the form, box and list controls and used by SearchPageURL to choose between the
    ''' mobile and desktop webshop page.
    ''' </summary>
    Private _IsMobile As Boolean = False
    ''' <summary>
    ''' These four settings are only forwarded to the search box control by SearchboxControl; the
    ''' search page never reads them.
    ''' </summary>
    Private _ButtonShow As Boolean = True
    Private _WatermarkShow As Boolean = True
    Private _WatermarkText As String = ""
    Private _Autosuggest As Boolean = False
    ''' <summary>
    ''' Extra query-string text for the search box. The setter below keeps it either empty or
    ''' starting with "&amp;".
    ''' </summary>
    Private _qString As String = ""

    Public Property LanguageId() As Integer
        Get
            Return _LanguageId
        End Get
        Set(ByVal value As Integer)
            _LanguageId = value
        End Set
    End Property
    Public Property GlobalData() As QuasaDex.DataTypes.GlobalData
        Get
            Return _GlobalData
        End Get
        Set(ByVal value As QuasaDex.DataTypes.GlobalData)
            _GlobalData = value
        End Set
    End Property
    Public Property IsMobile() As Boolean
        Get
            Return _IsMobile
        End Get
        Set(ByVal value As Boolean)
            _IsMobile = value
        End Set
    End Property
    Public Property ButtonShow() As Boolean
        Get
            Return _ButtonShow
        End Get
        Set(ByVal value As Boolean)
            _ButtonShow = value
        End Set
    End Property
    Public Property WatermarkShow() As Boolean
        Get
            Return _WatermarkShow
        End Get
        Set(ByVal value As Boolean)
            _WatermarkShow = value
        End Set
    End Property
    Public Property WatermarkText() As String
        Get
            Return _WatermarkText
        End Get
        Set(ByVal value As String)
            _WatermarkText = value
        End Set
    End Property
    Public Property Autosuggest() As Boolean
        Get
            Return _Autosuggest
        End Get
        Set(ByVal value As Boolean)
            _Autosuggest = value
        End Set
    End Property
    Protected Friend Property qString() As String
        Get
            Return _qString
        End Get
        Set(ByVal value As String)
            ' Adds a leading "&" only when one is missing. For example, "page=2" becomes
            ' "&page=2", "&page=2" is kept as is, and "" stays "", so the box can append it
            ' straight to a URL.
            _qString = IIf(value.StartsWith("&") OrElse value.Length = 0, "", "&") & value
        End Set
    End Property
#End Region

#Region "Search result page"
    ''' <summary>
    ''' Builds the full search page: the search form, followed by the result list when any criterion
    ''' is given. Each stage sets intStep before it runs, so the wrapped exception names the failing
    ''' stage.
    ''' </summary>
    Protected Friend ReadOnly Property SearchPageControl() As Control
        Get
            Dim intStep As Integer = 0
            Dim mySettings As New QuasaDex.DataTypes.Webshop.Settings(True)

            Try
                intStep = 10
                ' When the search function is switched off, a plain notice label is returned and
                ' no data is loaded.
                If mySettings.IsFunctionAllowed(QuasaDex.DataTypes.SiteFunctions.tFunction.ProductSearch) = False Then
                    Return New Label() With {.CssClass = "obs", .Text = "[Function not active!]"}
                End If

                intStep = 20
                ' The form needs jQuery and jQuery UI. The page title is set from the standard
                ' text for the current language.
                _GlobalData.jQuery = True
                _GlobalData.jQueryUI = True
                _GlobalData.Title = (New DataTypes.TextsStandard With {.LanguageId = _LanguageId}).Text(Functions3DG.TextsStandardEnum.Standard.Webshop, Functions3DG.TextsStandardEnum.Webshop.ProductSearchSearch)
                Dim SearchControl As New Control
                Dim myProduct As New DataTypes.Webshop.Product

                intStep = 100
                ' Manufacturer names for the form's manufacturer choice, read from the
                ' "Manufacturer" column of each row in ManufacturersList.
                Dim lisManufacturers As List(Of String) = (From man In myProduct.ManufacturersList Select CStr(man("Manufacturer"))).ToList

                intStep = 200

                ' Stays Nothing when no searchable extrafield exists, and the form property is
                ' then left unset further down.
                Dim formExtendedExtrafields As HtmlGenericControl = Nothing
                Dim lisExtfFiltered As New List(Of ExtrafieldsItems)
                ' Parses "extf" as pipe-separated key=value pairs, for example
                ' "extf-3-7=Red|extf-9=Large". Each pair is one extrafield filter.
                If System.Web.HttpContext.Current.Request.QueryString("extf") IsNot Nothing AndAlso System.Web.HttpContext.Current.Request.QueryString("extf").ToString.Length > 0 Then
                    intStep = 210
                    For Each tExtf As String In System.Web.HttpContext.Current.Request.QueryString("extf").ToString.Split("|")
                        Dim newItem As New ExtrafieldsItems
                        ' Extf is the text before the first "=", and Name is everything after it,
                        ' so a value that itself contains "=" is kept whole.
                        newItem.Extf = tExtf.Split("=")(0)
                        newItem.Name = tExtf.Substring(newItem.Extf.Length + 1)
                        Dim lisExtf As New List(Of Integer)
                        ' Pulls the numeric ids out of the key. "extf-3-7" splits into "extf", "3"
                        ' and "7", giving ids 3 and 7; the non-numeric "extf" part is dropped.
                        For Each strExtf As String In newItem.Extf.Split("-")
                            If IsNumeric(strExtf) Then lisExtf.Add(strExtf)
                        Next
                        newItem.ExtrafieldId = lisExtf
                        lisExtfFiltered.Add(newItem)
                    Next
                End If

                ' Searchable extrafield definitions: those whose search type is not None and that
                ' have a non-empty label in the current language.
                Dim lisESearch = (New DataTypes.Webshop.Category.Extrafields()).ExtrafieldsList.FindAll(Function(n) n.SearchType <> DataTypes.Webshop.Category.Extrafields.tSearchType.None _
                                                                                                      AndAlso n.ExtrafieldsTextList.Exists(Function(F) F.LanguageId = _LanguageId And F.Text.Length > 0))
                ' Product extrafield values in the current language that are non-empty and belong
                ' to one of the searchable definitions. These become the dropdown choices.
                Dim lisEProduct = (New DataTypes.Webshop.Product.Extrafields()).ExtrafieldsList.FindAll(Function(n) n.LanguageId = _LanguageId _
                                                                                                        AndAlso n.Text.Length > 0 _
                                                                                                        AndAlso lisESearch.Exists(Function(F) F.ExtrafieldsId = n.ExtrafieldsId))
                ' Groups definitions by their label in the current language, so several
                ' extrafields that share a label appear as one dropdown. Ordering by Sort first
                ' means groups come out in order of their lowest Sort value.
                Dim groupedExtf = From tExtrafields In lisESearch _
                                  Order By tExtrafields.Sort, tExtrafields.ExtrafieldsTextList.Find(Function(n) n.LanguageId = _LanguageId).Text _
                                  Group By tExtrafields.ExtrafieldsTextList.Find(Function(n) n.LanguageId = _LanguageId).Text Into Group
                If groupedExtf.Count > 0 Then
                    formExtendedExtrafields = New HtmlGenericControl("div")
                    formExtendedExtrafields.Attributes.Add("class", "ProductSearchformExtendedExtrafieldsWrapper")

                    For Each f In groupedExtf
                        ' The dropdown's CSS class doubles as the filter key. It gets one "-id"
                        ' per grouped extrafield, for example "extf-3-7", which is the same shape
                        ' that the "extf" parser above reads back.
                        Dim csi As String = "extf"

                        For Each fg In f.Group
                            csi &= "-" & fg.ExtrafieldsId
                        Next
                        formExtendedExtrafields.Controls.Add(New Literal With {.Text = "<div class=""ProductSearchformExtended ProductSearchformExtendedExtrafields"">"})
                        formExtendedExtrafields.Controls.Add(New Label() With {.CssClass = "ProductSearchformTitle", .Text = f.Text})
                        formExtendedExtrafields.Controls.Add(New Literal() With {.Text = " "})

                        ' One choice per distinct value text among the products' values for any
                        ' extrafield in this group, sorted alphabetically.
                        Dim groupedVal = From tExtrafields In lisEProduct Where f.Group.ToList.Exists(Function(g) g.ExtrafieldsId = tExtrafields.ExtrafieldsId) _
                                         Order By tExtrafields.Text _
                                         Group By tExtrafields.Text Into Group

                        Dim formDropDown As New DropDownList()
                        formDropDown.CssClass = csi
                        ' Pressing Enter in the dropdown calls the client-side CheckEnter and
                        ' PerformSearch functions, which must exist on the rendered page.
                        formDropDown.Attributes.Add("onkeypress", "if(CheckEnter(event)==true){PerformSearch();return false;}")
                        ' The empty first item is the "no filter" choice.
                        formDropDown.Items.Add(New ListItem(""))

                        For Each f2 In groupedVal
                            formDropDown.Items.Add(New ListItem(f2.Text))
                        Next
                        ' Restores the user's earlier selection by matching the "extf" key to this
                        ' dropdown's class.
                        If lisExtfFiltered.Exists(Function(n) n.Extf = csi) Then
                            formDropDown.SelectedValue = lisExtfFiltered.Find(Function(n) n.Extf = csi).Name
                        End If
                        formExtendedExtrafields.Controls.Add(formDropDown)
                        formExtendedExtrafields.Controls.Add(New Literal() With {.Text = "</div>"})
                    Next
                End If

                intStep = 300

                Dim formExtendedAttributes As HtmlGenericControl = Nothing
                Dim lisAttributesFiltered As New List(Of ExtrafieldsItems)
                ' Parses "attrib" the same way as "extf", but no numeric ids are extracted, so
                ' ExtrafieldId stays unset for attribute filters.
                If System.Web.HttpContext.Current.Request.QueryString("attrib") IsNot Nothing AndAlso System.Web.HttpContext.Current.Request.QueryString("attrib").ToString.Length > 0 Then
                    intStep = 210
                    For Each tAttr As String In System.Web.HttpContext.Current.Request.QueryString("attrib").ToString.Split("|")
                        Dim newItem As New ExtrafieldsItems
                        newItem.Extf = tAttr.Split("=")(0)
                        newItem.Name = tAttr.Substring(newItem.Extf.Length + 1)
                        lisAttributesFiltered.Add(newItem)
                    Next
                End If

                ' Attributes marked for grouped search with a non-empty name in the current
                ' language. This list is reused later for the attribute filtering.
                Dim lisAttributes = (New DataTypes.Webshop.ProductAttribute()).Attributes.FindAll(Function(n) n.Search = DataTypes.Webshop.ProductAttribute.tSearchType.Grouped _
                                                                                                AndAlso n.LanguageId = LanguageId _
                                                                                                AndAlso n.Name.Length > 0)
                If lisAttributes.Count > 0 Then
                    Dim groupedAttr = From tAttributes In lisAttributes _
                                      Order By tAttributes.Name _
                                      Group By tAttributes.Name Into Group

                    formExtendedAttributes = New HtmlGenericControl("div")
                    formExtendedAttributes.Attributes.Add("class", "ProductSearchformExtendedAttributesWrapper")

                    For Each f In groupedAttr
                        ' The key is "attr-" followed by the URL-encoded lowercase attribute name.
                        ' The filter step strips the five-character prefix and decodes it to get
                        ' the name back.
                        Dim csi As String = "attr-" & HttpContext.Current.Server.UrlEncode(f.Name.ToLower)

                        formExtendedAttributes.Controls.Add(New Literal With {.Text = "<div class=""ProductSearchformExtended ProductSearchformExtendedAttributes"">"})
                        formExtendedAttributes.Controls.Add(New Label() With {.CssClass = "ProductSearchformTitle", .Text = f.Name})
                        formExtendedAttributes.Controls.Add(New Literal() With {.Text = " "})

                        ' Groups by the raw attribute string, which can hold several
                        ' comma-separated values.
                        Dim groupedVal = From tAttributes In f.Group _
                                         Order By tAttributes.Attribute _
                                         Group By tAttributes.Attribute Into Group

                        Dim lisTest As New List(Of String)
                        For Each f2 In groupedVal
                            ' Removes each ";number" suffix and then splits on commas. For
                            ' example, "Red;1.5,Blue;2" becomes "Red,Blue", giving Red and Blue.
                            lisTest.AddRange((From myAttributes In System.Text.RegularExpressions.Regex.Replace(f2.Attribute, "(;[\d\.]+)", "", System.Text.RegularExpressions.RegexOptions.IgnoreCase).Split(",")).ToList)
                        Next
                        ' Sorting before Distinct keeps the dropdown alphabetical while dropping
                        ' repeats that come from different attribute strings.
                        lisTest.Sort()

                        Dim formDropDown As New DropDownList()
                        formDropDown.CssClass = csi
                        formDropDown.Attributes.Add("onkeypress", "if(CheckEnter(event)==true){PerformSearch();return false;}")
                        formDropDown.Items.Add(New ListItem(""))

                        For Each t As String In lisTest.Distinct
                            formDropDown.Items.Add(New ListItem(t))
                        Next
                        ' Preselects the value from the "attrib" query string whose key matches
                        ' this dropdown.
                        If lisAttributesFiltered.Exists(Function(n) n.Extf = csi) Then
                            formDropDown.SelectedValue = lisAttributesFiltered.Find(Function(n) n.Extf = csi).Name
                        End If

                        formExtendedAttributes.Controls.Add(formDropDown)
                        formExtendedAttributes.Controls.Add(New Literal() With {.Text = "</div>"})
                    Next
                End If

                ' Reads the basic criteria. A value of -1 for a price, 0 for the category and ""
                ' for text or manufacturer mean "not given"; numeric keys that do not pass
                ' IsNumeric are ignored.
                intStep = 1000

                '[q]
                QuestionString = ""
                '[c]
                Dim intCategory As Integer = 0
                '[m]
                Dim strManufacturer As String = ""
                '[p1]
                Dim dblPrice1 As Double = -1
                '[p2]
                Dim dblPrice2 As Double = -1

                Dim bolUseDesc As Boolean = False

                If System.Web.HttpContext.Current.Request.QueryString("q") IsNot Nothing Then
                    QuestionString = System.Web.HttpContext.Current.Request.QueryString("q")
                End If
                If System.Web.HttpContext.Current.Request.QueryString("c") IsNot Nothing AndAlso IsNumeric(System.Web.HttpContext.Current.Request.QueryString("c")) Then
                    intCategory = System.Web.HttpContext.Current.Request.QueryString("c")
                End If
                If System.Web.HttpContext.Current.Request.QueryString("m") IsNot Nothing Then
                    strManufacturer = System.Web.HttpContext.Current.Request.QueryString("m")
                End If
                If System.Web.HttpContext.Current.Request.QueryString("p1") IsNot Nothing AndAlso IsNumeric(System.Web.HttpContext.Current.Request.QueryString("p1")) Then
                    dblPrice1 = System.Web.HttpContext.Current.Request.QueryString("p1")
                End If
                If System.Web.HttpContext.Current.Request.QueryString("p2") IsNot Nothing AndAlso IsNumeric(System.Web.HttpContext.Current.Request.QueryString("p2")) Then
                    dblPrice2 = System.Web.HttpContext.Current.Request.QueryString("p2")
                End If
                ' "desc" widens the text search to descriptions and product tabs. It must be
                ' numeric and is turned into a Boolean by IntToBoolean.
                If System.Web.HttpContext.Current.Request.QueryString("desc") IsNot Nothing AndAlso IsNumeric(System.Web.HttpContext.Current.Request.QueryString("desc")) Then
                    bolUseDesc = Functions3DG.Conversion.IntToBoolean(System.Web.HttpContext.Current.Request.QueryString("desc"))
                End If

                ' Any single criterion switches on result rendering; without one, only the form is
                ' shown. A price of 0 counts as given, because only -1 and below mean absent.
                Dim bolSearchMode As Boolean = False
                If QuestionString.Length > 0 _
                OrElse intCategory > 0 _
                OrElse strManufacturer.Length > 0 _
                OrElse dblPrice1 > -1 _
                OrElse dblPrice2 > -1 _
                OrElse lisExtfFiltered.Count > 0 _
                OrElse lisAttributesFiltered.Count > 0 _
                Then bolSearchMode = True

                intStep = 1100

                Dim myData As DataTable = Nothing

                ' With a category, the list handed to SubCategoriesList is passed on as the
                ' category argument of ProductsDataTable; without one, Nothing is passed.
                If intCategory > 0 Then
                    Dim lisSubCat As New List(Of Integer)
                    Call (New Controls.ProductLists()).SubCategoriesList(intCategory, lisSubCat)
                    myData = myProduct.ProductsDataTable(QuasaDex.DataTypes.Webshop.Product.tListType.ProductsWithText, False, 0, lisSubCat, 0, Nothing, _LanguageId, "", 0)
                Else
                    myData = myProduct.ProductsDataTable(QuasaDex.DataTypes.Webshop.Product.tListType.ProductsWithText, False, 0, Nothing, 0, Nothing, _LanguageId, "", 0)
                End If

                intStep = 1200

                ' Keeps only rows whose manufacturer equals "m", ignoring case.
                If strManufacturer.Length > 0 Then
                    intStep = 1210
                    Dim myProducts As EnumerableRowCollection(Of DataRow) = (From prod In myData Where prod("Manufacturer").ToString.ToLower = strManufacturer.ToLower)
                    intStep = 1220
                    ' CopyToDataTable throws on an empty sequence, so when nothing matches the
                    ' rows are cleared instead, leaving an empty table with the same columns.
                    If myProducts.Count > 0 Then
                        intStep = 1230
                        myData = myProducts.CopyToDataTable
                    Else
                        intStep = 1240
                        myData.Rows.Clear()
                    End If
                End If

                intStep = 1300

                ' The free-text filter is a case-insensitive substring match.
                If QuestionString.Length > 0 Then
                    intStep = 1310
                    Dim lisProductIds As New List(Of Integer)

                    ' Tab descriptions are searched only when "desc" is set and the ProductTabs
                    ' function is allowed. The ids of products linked to matching tabs are
                    ' collected for the match below.
                    If bolUseDesc AndAlso mySettings.IsFunctionAllowed(QuasaDex.DataTypes.SiteFunctions.tFunction.ProductTabs) Then
                        intStep = 1320

                        ' A tab counts when it is in the current language, its description
                        ' contains the term, and it has at least one product connection.
                        Dim lisTabs As IEnumerable(Of DataTypes.Webshop.Product.ProductTabs) = From myTabs In (New DataTypes.Webshop.Product.ProductTabs()).TabsList _
                                                                                    Where myTabs.LanguageId = _LanguageId _
                                                                                    AndAlso (myTabs.Description.ToString.ToLower.IndexOf(QuestionString.ToLower)) >= 0 _
                                                                                    AndAlso myTabs.ConnectionList.Exists(Function(n) n.Type = DataTypes.Webshop.Product.ProductTabs.ConnectionType.Product)
                        For Each tTabs As DataTypes.Webshop.Product.ProductTabs In lisTabs
                            For Each tProducts As DataTypes.Webshop.Product.ProductTabs.ConnectionStruct In tTabs.ConnectionList.FindAll(Function(n) n.Type = DataTypes.Webshop.Product.ProductTabs.ConnectionType.Product)
                                lisProductIds.Add(tProducts.Id)
                            Next
                        Next
                    End If

                    intStep = 1350

                    ' A row matches on article number, supplier article number, name or search
                    ' words. With "desc" set, it also matches on a linked matching tab or on its
                    ' own Description column.
                    Dim myProducts As EnumerableRowCollection(Of DataRow) = (From prod In myData Where prod("ArtNo").ToString.ToLower.IndexOf(QuestionString.ToLower) >= 0 _
                                                                            OrElse prod("ArtNoSupplier").ToString.ToLower.IndexOf(QuestionString.ToLower) >= 0 _
                                                                            OrElse prod("Name").ToString.ToLower.IndexOf(QuestionString.ToLower) >= 0 _
                                                                            OrElse prod("Searchwords").ToString.ToLower.IndexOf(QuestionString.ToLower) >= 0 _
                                                                            OrElse (bolUseDesc AndAlso lisProductIds.Exists(Function(n) n = prod("ProductId"))) _
                                                                            OrElse (bolUseDesc AndAlso prod("Description").ToString.ToLower.IndexOf(QuestionString.ToLower) >= 0) _
                                                                            )

                    ' Same empty-result handling as the manufacturer filter, because
                    ' CopyToDataTable cannot take an empty sequence.
                    If myProducts IsNot Nothing AndAlso myProducts.Count > 0 Then
                        myData = myProducts.CopyToDataTable
                    Else
                        myData.Rows.Clear()
                    End If
                    myProducts = Nothing
                End If

                intStep = 1400
                ' From here on the filtering works on Product objects instead of DataRows.
                Dim lisResult As List(Of QuasaDex.DataTypes.Webshop.Product) = QuasaDex.DataTypes.Webshop.Product.setListFromDatatable(myData)

                intStep = 1500
                ' Within one filter, a product passes if any of its ids has the chosen value
                ' (compared trimmed and lowercased). Each filter then replaces lisResult, so
                ' separate filters must all match.
                If lisExtfFiltered.Count > 0 Then
                    For Each tExtfI As ExtrafieldsItems In lisExtfFiltered
                        Dim strText As String = tExtfI.Name.Trim.ToLower

                        Dim lisEFilter As New List(Of QuasaDex.DataTypes.Webshop.Product)
                        For Each intExtfId As Integer In tExtfI.ExtrafieldId
                            ' The Exists check on lisEFilter stops a product from being added
                            ' twice when it matches on more than one id of the group.
                            lisEFilter.AddRange(lisResult.FindAll(Function(n) Not lisEFilter.Exists(Function(x) x.ProductId = n.ProductId) _
                                                                      AndAlso n.ExtrafieldsList.Exists(Function(x) x.LanguageId = _LanguageId _
                                                                                          AndAlso x.ExtrafieldsId = intExtfId AndAlso x.Text.Trim.ToLower = strText)))
                        Next
                        lisResult = lisEFilter
                        lisEFilter = Nothing
                    Next
                End If

                intStep = 1600
                ' Each attribute filter narrows the result again, so several attribute filters
                ' must all match.
                If lisAttributesFiltered.Count > 0 Then
                    For Each tAttr As ExtrafieldsItems In lisAttributesFiltered
                        Dim strName As String = tAttr.Name.Trim.ToLower
                        ' Substring(5) removes the "attr-" prefix and UrlDecode reverses the
                        ' encoding done when the key was built. For example, "attr-color" gives
                        ' "color".
                        Dim strAttribute As String = HttpContext.Current.Server.UrlDecode(tAttr.Extf.Substring(5))
                        ' Finds the grouped-search attributes with this name whose stripped,
                        ' comma-split values include the selected value, all compared in
                        ' lowercase.
                        Dim lisAttr As List(Of QuasaDex.DataTypes.Webshop.ProductAttribute) = (From tAttributes In lisAttributes
                                                                                             Where tAttributes.Name.ToLower = strAttribute _
                                                                                             AndAlso (From myAttributes In System.Text.RegularExpressions.Regex.Replace(tAttributes.Attribute.ToLower, "(;[\d\.]+)", "", System.Text.RegularExpressions.RegexOptions.IgnoreCase).Split(",")).ToList.Exists(Function(n) n = strName)
                                                                                             Select tAttributes).ToList
                        ' A product passes when a matching attribute is tied to its id. A matching
                        ' attribute with ProductId 0 also lets through every product whose main
                        ' category equals that attribute's CategoryId.
                        lisResult = lisResult.FindAll(Function(n) lisAttr.Exists(Function(a) a.ProductId = n.ProductId) OrElse lisAttr.Exists(Function(a) a.ProductId = 0 AndAlso a.CategoryId = n.MainCategory.CategoryId))
                    Next
                End If

                intStep = 1900
                Dim listControl As New Controls.ProductLists()
                ' Products that CheckIfProductsAllowed rejects are dropped before prices are
                ' looked at.
                lisResult = listControl.CheckIfProductsAllowed(lisResult, True)

                intStep = 2000

                ' The typed price bounds are passed through ExchangeCalculation with the selected
                ' and the standard currency codes, unless the two are the same.
                If dblPrice1 > -1 Or dblPrice2 > -1 Then
                    Dim currencyRate As New Controls.CurrencySelector
                    Dim strCurrencySelected As String = currencyRate.GetSelected
                    Dim strCurrencyStandard As String = (New DataTypes.Webshop.Settings(True)).Currency_Standard
                    If strCurrencySelected <> strCurrencyStandard Then
                        Dim objExchangeRate As New QuasaDex.DataTypes.Webshop.CurrencyRate
                        If dblPrice1 > -1 Then
                            dblPrice1 = objExchangeRate.ExchangeCalculation(dblPrice1, strCurrencySelected, strCurrencyStandard)
                            ' Rounding the lower bound down and the upper bound up widens the
                            ' range to whole units. For example, 10.4 becomes 10 and 20.2 becomes
                            ' 21.
                            dblPrice1 = Math.Floor(dblPrice1)
                        End If
                        If dblPrice2 > -1 Then
                            dblPrice2 = objExchangeRate.ExchangeCalculation(dblPrice2, strCurrencySelected, strCurrencyStandard)
                            dblPrice2 = Math.Ceiling(dblPrice2)
                        End If
                        objExchangeRate = Nothing
                    End If
                End If

                intStep = 2100

                ' The minimum and maximum price across the results go to the form. They stay -1
                ' when no price pass runs.
                Dim dblPriceMin As Double = -1
                Dim dblPriceMax As Double = -1

                ' The price pass runs only for 1 to 250 results. Above that, neither the min/max
                ' nor the p1/p2 bounds are applied.
                If lisResult.Count > 0 AndAlso lisResult.Count <= 250 Then
                    Dim lisProducts As New List(Of Long)
                    For Each tProduct As QuasaDex.DataTypes.Webshop.Product In lisResult
                        Dim myProduct2 As New ProductHandler(tProduct) With {.ProductId = tProduct.ProductId}
                        If myProduct2.Price(False, ProductHandler.tVAT.Standard) > dblPriceMax Then dblPriceMax = myProduct2.Price(False, ProductHandler.tVAT.Standard)
                        If dblPriceMin = -1 OrElse myProduct2.Price(False, ProductHandler.tVAT.Standard) < dblPriceMin Then dblPriceMin = myProduct2.Price(False, ProductHandler.tVAT.Standard)

                        ' Min and max are taken before removal, so the form shows the full price
                        ' span of the other filters' result. Products outside the bounds are
                        ' collected first and removed together after the loop.
                        If (dblPrice1 > -1 AndAlso myProduct2.Price(False, ProductHandler.tVAT.Standard) < dblPrice1) _
                        OrElse (dblPrice2 > -1 AndAlso myProduct2.Price(False, ProductHandler.tVAT.Standard) > dblPrice2) _
                        Then
                            lisProducts.Add(tProduct.ProductId)
                        End If
                        myProduct2 = Nothing
                    Next
                    If lisProducts.Count > 0 Then
                        lisResult.RemoveAll(Function(n) lisProducts.Exists(Function(x) x = n.ProductId))
                    End If
                End If

                intStep = 3000

                Dim myControl As New UserControl
                ' The form .ascx must expose public properties with exactly these names, because
                ' they are set by reflection through GetProperty.
                myControl = LoadControl("~/UserControls/Webshop/ProductSearch/SearchForm01/SearchForm01.ascx")
                myControl.GetType.GetProperty("LanguageId").SetValue(myControl, _LanguageId, Nothing)
                myControl.GetType.GetProperty("IsMobile").SetValue(myControl, _IsMobile, Nothing)
                myControl.GetType.GetProperty("CategoryList").SetValue(myControl, CreateCategoryItemList(), Nothing)
                myControl.GetType.GetProperty("Manufacturer").SetValue(myControl, lisManufacturers, Nothing)
                myControl.GetType.GetProperty("PriceMin").SetValue(myControl, dblPriceMin, Nothing)
                myControl.GetType.GetProperty("PriceMax").SetValue(myControl, dblPriceMax, Nothing)
                ' The extended panels are set only when they were built, so a form without
                ' searchable extrafields or attributes keeps its own default.
                If formExtendedExtrafields IsNot Nothing Then
                    myControl.GetType.GetProperty("ProductSearchformExtendedExtrafields").SetValue(myControl, formExtendedExtrafields, Nothing)
                End If
                If formExtendedAttributes IsNot Nothing Then
                    myControl.GetType.GetProperty("ProductSearchformExtendedAttributes").SetValue(myControl, formExtendedAttributes, Nothing)
                End If
                SearchControl.Controls.Add(myControl)

                intStep = 3100

                ' The result list reads its paging, list type, button type and availability from
                ' the search settings. ProductPerPage and ItemsPerSite get the same value.
                If bolSearchMode Then
                    intStep = 3200
                    Dim proList As New Controls.ProductLists() With {.LanguageId = _LanguageId _
                                                                                        , .IsMobile = _IsMobile _
                                                                                        , .GlobalData = _GlobalData _
                                                                                        , .ProductPerPage = mySettings.getSearchSettings.ProductPerPage _
                                                                                        , .ItemsPerSite = mySettings.getSearchSettings.ProductPerPage _
                                                                                        , .ListType = mySettings.getSearchSettings.ListType _
                                                                                        , .ButtonType = mySettings.getSearchSettings.ButtonType _
                                                                                        , .ShowCategory = True _
                                                                                        , .Type = QuasaDex.Handlers.Webshop.Controls.ProductLists.tType.Specific}

                    ' Hands over the fully filtered and allowed product list. Specific type means
                    ' the list shows exactly these products.
                    proList.ProductsList = lisResult
                    proList.AvailabilityType = mySettings.getSearchSettings.AvailabilityType
                    SearchControl.Controls.Add(proList.GetControl)
                    proList = Nothing
                End If

                myProduct = Nothing
                lisResult = Nothing
                Return SearchControl
            Catch ex As Exception
                ' The message carries the last intStep, and the original exception is kept as the
                ' inner exception.
                Throw New Exception("Unable to create control (Handlers.Webshop.ProductSearch.SearchPageControl) [" & intStep & "] " & ex.Message, ex)
            Finally
                mySettings = Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Flattens the category tree depth-first into an ordered list for the form's category choice,
    ''' starting from the roots whose ParentId is 0.
    ''' </summary>
    Private Function CreateCategoryItemList() As List(Of CategoryItems)
        Dim CategoryList As New List(Of CategoryItems)
        Dim myData As New DataTypes.Webshop.Category

        For Each tCategories As DataTypes.Webshop.Category In myData.Categories.FindAll(Function(n) n.ParentId = 0)
            WriteToCategoryList(CategoryList, tCategories, myData.Categories)
        Next

        myData = Nothing
        Return CategoryList
    End Function
    ''' <summary>
    ''' Adds a category and then, recursively, its children, so each child follows its parent
    ''' directly. Because the children are visited inside the If, a hidden category or one without
    ''' text in the current language drops its whole subtree.
    ''' </summary>
    Private Sub WriteToCategoryList(ByRef _CategoryList As List(Of CategoryItems), ByVal objCategory As DataTypes.Webshop.Category, ByVal tCategories As List(Of DataTypes.Webshop.Category))
        Dim intStep As Integer = 0
        Try
            intStep = 10
            If objCategory.Hidden = False AndAlso objCategory.CategoryTexts.Exists(Function(n) n.Language = _LanguageId) Then
                intStep = 20
                ' Indent is NodeLevel - 1, so a category at NodeLevel 1 gets indent 0 and one at
                ' NodeLevel 3 gets indent 2.
                _CategoryList.Add(New CategoryItems() With {.CategoryId = objCategory.CategoryId _
                                                                     , .Name = objCategory.CategoryTexts.Find(Function(n) n.Language = _LanguageId).Name _
                                                                     , .Indent = objCategory.NodeLevel - 1
                                                          })
                intStep = 40
                For Each Category As DataTypes.Webshop.Category In tCategories.FindAll(Function(n) n.ParentId = objCategory.CategoryId)
                    intStep = 50
                    WriteToCategoryList(_CategoryList, Category, tCategories)
                Next
                intStep = 60
            End If
        Catch ex As Exception
            ' Each recursion level wraps again, so a deep failure produces a chain of these
            ' messages.
            Throw New Exception("Unable to add to list (Handlers.Webshop.ProductSearch.WriteToCategoryList) [" & intStep & "] " & ex.Message, ex)
        End Try
    End Sub

#End Region

#Region "Searchbox"
    ''' <summary>
    ''' Builds the compact search box that posts to the search page. The same function check as the
    ''' search page applies.
    ''' </summary>
    Protected Friend ReadOnly Property SearchboxControl() As Control
        Get
            Dim intStep As Integer = 0
            Dim mySettings As New QuasaDex.DataTypes.Webshop.Settings(True)
            Try
                intStep = 10
                If mySettings.IsFunctionAllowed(QuasaDex.DataTypes.SiteFunctions.tFunction.ProductSearch) = False Then
                    Return New Label() With {.CssClass = "obs", .Text = "[Function not active!]"}
                End If

                ' Only jQuery is requested here, while the search page also needs jQuery UI.
                _GlobalData.jQuery = True

                Dim MyControl As New UserControl()
                MyControl = LoadControl("~/UserControls/Webshop/ProductSearch/SearchBox01/SearchBox01.ascx")
                MyControl.GetType.GetProperty("LanguageId").SetValue(MyControl, _LanguageId, Nothing)
                MyControl.GetType.GetProperty("IsMobile").SetValue(MyControl, _IsMobile, Nothing)
                MyControl.GetType.GetProperty("ButtonShow").SetValue(MyControl, _ButtonShow, Nothing)
                MyControl.GetType.GetProperty("WatermarkShow").SetValue(MyControl, _WatermarkShow, Nothing)
                MyControl.GetType.GetProperty("WatermarkText").SetValue(MyControl, _WatermarkText, Nothing)
                MyControl.GetType.GetProperty("Autosuggest").SetValue(MyControl, _Autosuggest, Nothing)
                ' The target address comes from SearchPageURL. It may be empty when no matching
                ' webshop page exists.
                MyControl.GetType.GetProperty("URL").SetValue(MyControl, SearchPageURL, Nothing)
                ' The extra query text is passed only when it is non-empty, so the box otherwise
                ' keeps its own default.
                If _qString.Length > 0 Then
                    MyControl.GetType.GetProperty("qString").SetValue(MyControl, _qString, Nothing)
                End If
                Return MyControl
            Catch ex As Exception
                Throw New Exception("Unable to create control (Handlers.Webshop.ProductSearch.SearchboxControl) [" & intStep & "] " & ex.Message, ex)
            Finally
                mySettings = Nothing
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Finds the webshop page for the current mobile flag and returns an empty string when there is
    ''' none.
    ''' </summary>
    Protected Friend ReadOnly Property SearchPageURL() As String
        Get
            Dim myPage As New DataTypes.Page
            Dim intStep As Integer = 0
            Try
                intStep = 10
                If myPage.Pages.Exists(Function(x) x.TypeID = DataTypes.Page.tType.Webshop And x.IsMobile = _IsMobile) = False Then
                    Return ""
                End If
                intStep = 20
                Dim myUrl As New DataTypes.UrlStandard() With {.LanguageId = _LanguageId}
                intStep = 30
                ' Builds the address from that page's URL in the current language, with "~"
                ' removed, then "/", the SearchProduct text and the primary extension. For
                ' example, "~/shop" becomes "/shop/" followed by SearchProduct, a dot and the
                ' extension.
                Return (New DataTypes.PageText).PageTexts.Find(Function(n) n.PageId = myPage.Pages.Find(Function(x) x.TypeID = DataTypes.Page.tType.Webshop And x.IsMobile = _IsMobile).PageId And n.Language = _LanguageId).URL.Replace("~", "") & "/" & myUrl.SearchProduct & "." & AppInfo.TopLevelExtensionPrimary
            Catch ex As Exception
                Throw New Exception("Unable to build URL to page (Handlers.Webshop.ProductSearch.SearchPageURL) [" & intStep & "] " & ex.Message, ex)
            Finally
                myPage = Nothing
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Writes the autosuggest XML straight to the response: a "products" root holding a "Count"
    ''' element and up to ten "product" elements, each with a "name" child.
    ''' </summary>
    Protected Friend Sub AutosuggestFeed(ByRef context As System.Web.HttpContext)
        Dim intStep As Integer = 0
        Try
            intStep = 10
            ' Both "q" and "lang" are required, and "lang" must convert with CInt. Missing values
            ' throw and are reported with step 10.
            If context.Request.QueryString("q") IsNot Nothing AndAlso context.Request.QueryString("lang") IsNot Nothing Then
                intStep = 20
                QuestionString = context.Request.QueryString("q")
                _LanguageId = CInt(context.Request.QueryString("lang"))
            Else
                Throw New Exception("Input data missing or corrupt.")
            End If

            intStep = 50

            ' do the headers
            context.Response.Clear()
            ' The headers, the zero expiry and SetNoStore together keep browsers and proxies from
            ' caching the suggestions.
            context.Response.AddHeader("Cache-Control", "no-cache")
            context.Response.Expires = 0  ' prevent caching at the proxy server
            context.Response.Cache.SetNoStore()
            context.Response.AddHeader("Pragma", "no-cache")
            context.Response.ContentType = "application/xml"

            ' The writer goes straight to the output stream in UTF-8, so nothing else may be
            ' written to the response after Clear.
            Dim xtw As New System.Xml.XmlTextWriter(context.Response.OutputStream, System.Text.Encoding.UTF8)
            xtw.WriteStartDocument()
            xtw.WriteStartElement("products")

            intStep = 60
            ' Only terms of three or more characters are searched. Shorter terms still get a
            ' valid, empty "products" document.
            If QuestionString.Length > 2 Then
                intStep = 100

                ' The product text table is cached once per language under its own key, with the
                ' sliding expiration from CacheExpire, so later keystrokes do not reload it.
                If System.Web.HttpContext.Current.Cache("DataTypes.Webshop.Searchtext." & _LanguageId) Is Nothing Then
                    System.Web.HttpContext.Current.Cache.Insert("DataTypes.Webshop.Searchtext." & _LanguageId, New DataTypes.Webshop.ProductText().ProductTextsDatatable(_LanguageId, True), Nothing, System.Web.Caching.Cache.NoAbsoluteExpiration, QuasaDex.Functions.Control.CacheExpire)
                End If
                ' Matches are a case-insensitive substring search on name or search words only,
                ' not on article numbers or descriptions.
                Dim myProducts As EnumerableRowCollection(Of DataRow) = (From ptext In CType(System.Web.HttpContext.Current.Cache("DataTypes.Webshop.Searchtext." & _LanguageId), DataTable) Where ptext("Name").ToString.ToLower.IndexOf(QuestionString.ToLower) >= 0 OrElse ptext("Searchwords").ToString.ToLower.IndexOf(QuestionString.ToLower) >= 0 Select ptext)
                Dim i As Integer = 0
                ' Count is the number of text matches before the allowed check, so it can exceed
                ' the number of product elements. For example, with 25 matches it is 25, while at
                ' most 10 names follow.
                xtw.WriteElementString("Count", myProducts.Count)
                For Each row As DataRow In myProducts
                    Dim myProduct2 As New ProductHandler() With {.ProductId = row("Product")}
                    ' Only products that pass IsAllowed are written, and only they count toward
                    ' the limit of ten.
                    If myProduct2.IsAllowed Then
                        xtw.WriteStartElement("product")
                        xtw.WriteElementString("name", row("Name"))
                        xtw.WriteEndElement()
                        i += 1
                    End If
                    myProduct2 = Nothing
                    If i >= 10 Then
                        Exit For
                    End If
                Next

                intStep = 130
            End If

            intStep = 150


            ' Closes the root element and the document. Close flushes the writer into the response
            ' stream.
            xtw.WriteEndElement()
            xtw.WriteEndDocument()
            xtw.Close()

        Catch ex As Exception
            Throw New Exception("Unable to create XML (Handlers.Webshop.ProductSearch.AutosuggestFeed) [" & intStep & "] " & ex.Message, ex)
        End Try
    End Sub

#End Region

#Region "Views"

    ''' <summary>
    ''' One parsed filter from "extf" or "attrib". Extf is the key before "=", Name is the chosen
    ''' value, and ExtrafieldId holds the numeric ids, filled only for extrafield filters.
    ''' </summary>
    Private Structure ExtrafieldsItems
        Private _ExtrafieldId As List(Of Integer)
        Private _Extf As String
        Private _Name As String

        Public Property ExtrafieldId() As List(Of Integer)
            Get
                Return _ExtrafieldId
            End Get
            Set(ByVal value As List(Of Integer))
                _ExtrafieldId = value
            End Set
        End Property
        Public Property Extf() As String
            Get
                Return _Extf
            End Get
            Set(ByVal value As String)
                _Extf = value
            End Set
        End Property
        Public Property Name() As String
            Get
                Return _Name
            End Get
            Set(ByVal value As String)
                _Name = value
            End Set
        End Property
    End Structure
    ''' <summary>
    ''' One row of the flattened category list. It is public because it is passed to the search
    ''' form's CategoryList property, and Indent carries the depth for display.
    ''' </summary>
    Public Structure CategoryItems
        Private _CategoryId As Integer
        Private _Name As String
        Private _Indent As Integer

        Public Property CategoryId() As Integer
            Get
                Return _CategoryId
            End Get
            Set(ByVal value As Integer)
                _CategoryId = value
            End Set
        End Property
        Public Property Name() As String
            Get
                Return _Name
            End Get
            Set(ByVal value As String)
                _Name = value
            End Set
        End Property
        Public Property Indent() As Integer
            Get
                Return _Indent
            End Get
            Set(ByVal value As Integer)
                _Indent = value
            End Set
        End Property
    End Structure

#End Region

End Class
End Namespace
