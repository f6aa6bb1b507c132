' Builds the web controls for one webshop category page: a breadcrumb trail of parent categories,
' an alphabet picker, a filter and sort panel, the category description and the product list, or a
' login control when access is denied. Callers set CategoryId, LanguageId, IsMobile, Filter, Sort
' and GlobalData before reading any control property, because the category and its text are loaded
' lazily from those fields and cached, and several builders write title, meta and jQuery flags
' into the shared GlobalData object. The filter travels as a pipe-separated string of "a=", "m="
' and "e<ids>=" entries. ParseFilter turns it into FilterSpecific records that mark the current
' selections, and the client script wfiltr emitted by FilterControl rebuilds it and reloads the
' page with it in the query string. The nested ManufacturerCategory class separately renders a
' page for one manufacturer and a list of manufacturer links.
Imports System.Web.UI

Namespace Handlers.Webshop
Public Class CategoryHandler
    Inherits Page

#Region "Variables"
    ''' <summary>
    ''' Shop-wide settings, loaded when the handler is created; CategoryControl, FilterControl and
    ''' IsAllowed read them to decide which features, sort options and login rules apply.
    ''' </summary>
    Private tShopSettings As New DataTypes.Webshop.Settings(True)
    ''' <summary>
    ''' Starts as an empty Category; ThisCategory treats Nothing or a CategoryId of 0 as not yet
    ''' loaded and fetches the real one on first use.
    ''' </summary>
    Private _ThisCategory As New DataTypes.Webshop.Category
    ''' <summary>
    ''' Cached text for _LanguageId; once found it is kept, so changing LanguageId or CategoryId
    ''' afterwards does not refresh it.
    ''' </summary>
    Private _ThisCategoryText As DataTypes.Webshop.Category.CategoryText = Nothing

    Private _LanguageId As Integer
    Private _GlobalData As DataTypes.GlobalData = Nothing
    Private _IsMobile As Boolean = False

    Private _CategoryId As Integer
    Private _Filter As String = ""
    Private _Sort As String
    ''' <summary>
    ''' Set to True by IsAllowed only when the whole shop, not just this category, requires a login.
    ''' </summary>
    Private _LoginFull As Boolean = False
#End Region


#Region " Private Properties "
    ''' <summary>
    ''' Lazily resolves the category for _CategoryId by searching the full category list of a fresh
    ''' Category instance. If no category has that id the field becomes Nothing, and the next call
    ''' searches again.
    ''' </summary>
    Private Function ThisCategory() As DataTypes.Webshop.Category
        If _ThisCategory Is Nothing OrElse _ThisCategory.CategoryId = 0 Then
            ' get category
            Dim tCategory = New DataTypes.Webshop.Category
            _ThisCategory = tCategory.Categories.Find(Function(n) n.CategoryId = _CategoryId)
        End If

        Return _ThisCategory
    End Function

    ''' <summary>
    ''' Finds the category's text entry whose Language equals _LanguageId. A Nothing result is not
    ''' cached, so a missing translation is looked up again on each read.
    ''' </summary>
    Private ReadOnly Property ThisCategoryText() As DataTypes.Webshop.Category.CategoryText
        Get
            If _ThisCategoryText Is Nothing Then
                ' get category text
                _ThisCategoryText = ThisCategory.CategoryTexts.Find(Function(n) n.Language = _LanguageId)
            End If

            Return _ThisCategoryText
        End Get
    End Property

#End Region


#Region " Public Property "
    ''' <summary>
    ''' Get and Set LanguageId
    ''' </summary>
    Public Property LanguageId() As Integer
        Get
            Return _LanguageId
        End Get
        Set(value As Integer)
            _LanguageId = value
        End Set
    End Property

    ''' <summary>
    ''' Write-only reference to the page-wide data object that this handler fills with title, meta
    ''' data and the jQuery flag.
    ''' </summary>
    Public WriteOnly Property GlobalData() As DataTypes.GlobalData
        Set(value As DataTypes.GlobalData)
            _GlobalData = value
        End Set
    End Property

    ''' <summary>
    ''' Get and Set IsMobile
    ''' </summary>
    Public Property IsMobile() As Boolean
        Get
            Return _IsMobile
        End Get
        Set(value As Boolean)
            _IsMobile = value
        End Set
    End Property

    ''' <summary>
    ''' Get and Set Category Id
    ''' </summary>
    Public Property CategoryId() As Integer
        Get
            Return _CategoryId
        End Get
        Set(value As Integer)
            _CategoryId = value
        End Set
    End Property

    ''' <summary>
    ''' Get and Set Filter applied on Product List
    ''' </summary>
    Public Property Filter() As String
        Get
            Return _Filter
        End Get
        Set(value As String)
            _Filter = value
        End Set
    End Property

    ''' <summary>
    ''' Get and Set default Product sort chosen
    ''' </summary>
    Public Property Sort() As String
        Get
            Return _Sort
        End Get
        Set(value As String)
            _Sort = value
        End Set
    End Property

#End Region


#Region " Controls "
    ''' <summary>
    ''' Returns the link tree for the Category
    ''' </summary>
    Public ReadOnly Property CategoryLinksControl() As System.Web.UI.Control
        Get
            ' currentStep records how far the build got; on failure it is put in the error label
            ' so the failing stage can be identified.
            Dim currentStep As Integer = 0
            Try
                currentStep = 10
                Dim myControl As New System.Web.UI.Control

                currentStep = 20

                ' cat.list
                Dim tCategory As New DataTypes.Webshop.Category
                ' Walks up from the current category to the root through ParentId, stopping at an
                ' id of 0, so a CategoryId of 0 gives an empty control.
                Dim currentCategoryId As Integer = _CategoryId
                currentStep = 30
                While currentCategoryId <> 0
                    ' Each new link is inserted at index 0, so the root ends up first. For
                    ' category 7 whose parent is 3, and 3 has parent 0: the first pass adds link
                    ' 7; the second inserts " / " and then link 3 before it, giving "3 / 7".
                    If myControl.Controls.Count > 0 Then
                        myControl.Controls.AddAt(0, New WebControls.Label With {.CssClass = "CategoryDelimiter", .Text = " / "})
                    End If
                    currentStep = 40
                    Dim tCat = tCategory.Categories.Find(Function(n) n.CategoryId = currentCategoryId)
                    ' An id with no matching category stops the walk and is reported through the
                    ' catch with step 40.
                    If tCat Is Nothing Then Throw New Exception("Category missing: " & currentCategoryId)
                    currentStep = 50
                    currentCategoryId = tCat.ParentId
                    currentStep = 60
                    With myControl.Controls
                        ' link
                        Dim tLink As New WebControls.HyperLink
                        tLink.Text = tCat.CategoryTexts.Find(Function(n) n.Language = _LanguageId).Name
                        ' The URL is the language text's Url with "~" stripped, plus "." and the
                        ' first entry of the comma-separated TopLevelExtensions; for "aspx,html"
                        ' the suffix would be ".aspx". A category without text in _LanguageId
                        ' fails here with step 60.
                        tLink.NavigateUrl = tCat.CategoryTexts.Find(Function(n) n.Language = _LanguageId).Url(_IsMobile, False).Replace("~", "") &
                            "." & AppInfo.TopLevelExtensions.Split(",")(0)
                        .AddAt(0, tLink)
                        currentStep = 70
                        tCat = Nothing
                    End With
                End While
                tCategory = Nothing

                Return myControl
            Catch ex As Exception
                ' Failures are rendered as a visible label instead of being thrown, unlike
                ' FilterControl, which rethrows.
                Return New WebControls.Label With {.CssClass = "obs", .Text = "Unable to create categorylinks (Handlers.Webshop.CategoryHandler.CategoryLinksControl) [" & currentStep & "] " & ex.Message}
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Returns the Control for the Category
    ''' </summary>
    Protected Friend ReadOnly Property CategoryControl() As System.Web.UI.Control
        Get
            ' When access is denied the whole page content is replaced by the login form from
            ' LoginControl.
            If IsAllowed Then
                ' set global data
                _GlobalData.Title = ThisCategoryText.Name
                ' The title starts as the category name and is replaced by the dedicated Title
                ' only when that is non-empty; keywords and description likewise override only
                ' when filled.
                If ThisCategoryText.Title.Length > 0 Then _GlobalData.Title = ThisCategoryText.Title
                If ThisCategoryText.MetaKeywords.Length > 0 Then _GlobalData.Meta_Keywords = ThisCategoryText.MetaKeywords
                If ThisCategoryText.MetaDescription.Length > 0 Then _GlobalData.Meta_Description = ThisCategoryText.MetaDescription

                Dim myControl As New System.Web.UI.Control

                ' The alphabet picker is always added; it renders an empty literal when the
                ' category has alphabet choice switched off.
                myControl.Controls.Add(AlfabetChoice)

                ' The filter panel, which also defines the wfiltr script used by the alphabet
                ' links, is included only when the product search function is enabled for the
                ' shop.
                If tShopSettings.IsFunctionAllowed(DataTypes.SiteFunctions.tFunction.ProductSearch) Then
                    myControl.Controls.Add(FilterControl)
                End If

                myControl.Controls.Add(New WebControls.Literal With {.Text = "<div class=""category-ingress"">"})
                ' The description for the current language is rendered through TextHandler, which
                ' gets the same GlobalData and mobile flag.
                myControl.Controls.Add((New TextHandler With {.GlobalData = _GlobalData, .IsMobile = _IsMobile}).Text(ThisCategory.CategoryTexts.Find(Function(n) n.Language = _LanguageId).Description, False))
                myControl.Controls.Add(New WebControls.Literal With {.Text = "</div>"})

                myControl.Controls.Add(New WebControls.Literal With {.Text = "<div id=""product_list"">"})
                ' The product list is wrapped in a div with id product_list.
                myControl.Controls.Add(ProductList)
                myControl.Controls.Add(New WebControls.Literal With {.Text = "</div>"})

                ' return control
                Return myControl
            Else
                ' return
                Return LoginControl
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns the alphabet choice for the Category
    ''' </summary>
    Protected Friend ReadOnly Property AlfabetChoice() As System.Web.UI.Control
        Get
            ' jQuery is requested on GlobalData even when no picker is produced.
            Dim myControl As New WebControls.Literal
            ' Set jQuery
            _GlobalData.jQuery = True
            ' When AlfabetChoice is off for the category, an empty Literal is returned.
            If ThisCategory.AlfabetChoice Then
                myControl.Text = "<div id=""alfabet_choice"">"
                myControl.Text += "<ul>"

                ' Nine letter groups; the ninth exists only for language id 1, and for other
                ' languages it stays empty and is skipped by the length check below.
                For i As Integer = 1 To 9
                    Dim abc As String = ""
                    Dim isActive As Boolean = False

                    Select Case i
                        Case 1
                            abc = "abc"
                        Case 2
                            abc = "def"
                        Case 3
                            abc = "ghi"
                        Case 4
                            abc = "jkl"
                        Case 5
                            abc = "mno"
                        Case 6
                            abc = "pqrs"
                        Case 7
                            abc = "tuvw"
                        Case 8
                            abc = "xyz"
                        Case 9
                            If _LanguageId = 1 Then
                                abc = "åäö"
                            End If
                    End Select

                    If abc.Length > 0 Then
                        ' A group is marked active when the current filter equals the group either
                        ' raw or URL-encoded. A filter of "pqrs" marks the sixth item.
                        If _Filter = Server.UrlEncode(abc) OrElse _Filter = abc Then
                            isActive = True
                        End If

                        myControl.Text += "<li"
                        If isActive Then
                            myControl.Text += " class=""active"""
                        End If
                        myControl.Text += ">"
                        ' Without script the link reloads the page with the group as filter and
                        ' keeps the current sort; data-filter-value carries the raw group for the
                        ' script below.
                        myControl.Text += "<a data-filter-value=""" & abc & """ href=""?filter=" & Server.UrlEncode(abc) & "&sort=" & Server.UrlEncode(_Sort) & """"
                        If isActive Then
                            myControl.Text += " class=""active"""
                        End If
                        myControl.Text += ">" & UCase(abc) & "</a>"
                        myControl.Text += "</li>"
                    End If
                Next

                myControl.Text += "</ul>"
                ' When wfiltr exists (defined by FilterControl), every link's href becomes "#" and
                ' a click calls wfiltr with the group, so the choice is combined with the
                ' manufacturer, extrafield and sort selections. Without it the plain href links
                ' stay in effect.
                myControl.Text += "<script>$(document).ready(function(){"
                myControl.Text += "if (typeof wfiltr == 'function'){"
                myControl.Text += "$('#alfabet_choice a').each(function(){$(this).attr('href','#');"
                myControl.Text += "$(this).click(function(e){e.preventDefault();wfiltr($(this).attr('data-filter-value'));});"
                myControl.Text += "});}"
                myControl.Text += "});</script>"

                myControl.Text += "</div>"
            End If

            Return myControl
        End Get
    End Property

    ''' <summary>
    ''' Returns the Product List for the Current Category
    ''' </summary>
    Protected Friend ReadOnly Property ProductList() As System.Web.UI.Control
        Get
            ' Creating Controlobject
            Dim tProductLists As New Controls.ProductLists With {.LanguageId = _LanguageId, .IsMobile = _IsMobile, .GlobalData = _GlobalData}

            ' The list gets the category type, id, filter and sort, and takes list layout, button
            ' type, page size and availability from the category itself.
            tProductLists.Type = ThisCategory.TypeID
            tProductLists.CategoryId = _CategoryId
            tProductLists.Filter = _Filter
            tProductLists.Sort = _Sort

            tProductLists.ListType = ThisCategory.ListType
            tProductLists.ButtonType = ThisCategory.ButtonType
            tProductLists.ProductPerPage = ThisCategory.ProductPerPage
            tProductLists.AvailabilityType = ThisCategory.AvailabilityType

            ' Extra fields are passed only when at least one is both GlobalValue and OkToShow;
            ' otherwise ShowExtrafields is left unset.
            If ThisCategory.ExtrafieldsList.Exists(Function(n) n.GlobalValue And n.OkToShow) Then
                tProductLists.ShowExtrafields = ThisCategory.ExtrafieldsList.FindAll(Function(n) n.GlobalValue And n.OkToShow)
            End If

            ' Returns Control
            Return tProductLists.GetControl
        End Get
    End Property

    ''' <summary>
    ''' Returns the filter control with settings data specific for the webshop
    ''' </summary>
    Protected Friend ReadOnly Property FilterControl() As System.Web.UI.Control
        Get
            Dim currentStep As Integer = 0
            Try
                currentStep = 10
                ' Only ordinary, show-only, show-only-for-non-resellers and
                ' all-products-in-subcategories categories get a filter panel; every other type
                ' gets an HTML comment placeholder.
                If ThisCategory.TypeID <> DataTypes.Webshop.Category.tTypeID.Ordinary AndAlso
                   ThisCategory.TypeID <> DataTypes.Webshop.Category.tTypeID.OnlyShow AndAlso
                   ThisCategory.TypeID <> DataTypes.Webshop.Category.tTypeID.OnlyShowForNonResellers AndAlso
                   ThisCategory.TypeID <> DataTypes.Webshop.Category.tTypeID.AllProductsInSubcategories Then
                    currentStep = 20
                    Return New WebControls.Literal With {.Text = "<!-- [No filter] -->"}
                End If

                currentStep = 50
                Dim myControl As New System.Web.UI.Control()
                ' Set jQuery
                _GlobalData.jQuery = True

                ' get text
                Dim tTexts As New DataTypes.TextsStandard With {.LanguageId = LanguageId}
                currentStep = 60

                ' get filter
                Dim tFilter = ParseFilter(If(Filter IsNot Nothing, Filter, ""))
                currentStep = 70
                ' filter-wrapper opens here and is closed after the With block; filter-content
                ' opens inside it and closes at the end of the With block.
                myControl.Controls.Add(New WebControls.Literal() With {.Text = "<div id=""filter-wrapper"">"})

                With myControl.Controls
                    ' The script toggles the panel and its sections, keeping only one section
                    ' open, and calls wfiltr whenever a checkbox or radio changes or an active
                    ' filter is removed. wfiltr starts with "a=" plus the given letter group or
                    ' else the current alphabet filter, then appends "|m=<value>" per checked
                    ' manufacturer and "|e<data-extid>=<value>" per checked extrafield value. A
                    ' string shorter than five characters gets "|f=f", which ParseFilter has no
                    ' case for and so ignores. It then reloads the page with the encoded string as
                    ' filter and the checked sort radio's value as sort.
                    .Add(New WebControls.Literal With {.Text = "<script>" &
                                                     "$(document).ready(function(){" &
                                                     "$('#filter-header').click(function(e){" &
                                                     "$('.filter-content-items').slideUp();" &
                                                     "$('#filter-content').slideToggle();" &
                                                     "});" &
                                                     "$('.filter-content-head').click(function(e){" &
                                                     "$('.filter-content-items').not($(this).siblings('.filter-content-items')).slideUp();" &
                                                     "$(this).siblings('.filter-content-items').slideToggle();" &
                                                     "});" &
                                                     "$('#filter-content input[type=""checkbox""]').click(function(){" &
                                                     "wfiltr();" &
                                                     "});" &
                                                     "$('#filter-content input[type=""radio""]').click(function(){" &
                                                     "wfiltr();" &
                                                     "});" &
                                                     "$('.filter-content-active-items li i').click(function(){" &
                                                     "var _this = $(this).parent();" &
                                                     "var s = $('.' + $(_this).attr('data-target') + ($(_this).attr('data-target-extid') != undefined ? '[data-extid=""' + $(_this).attr('data-target-extid') + '""]' : ''));" &
                                                     "$(s).find('input[value=""' + $(_this).attr('data-target-value') + '""]').prop('checked',false);" &
                                                     "$(_this).remove();" &
                                                     "wfiltr();" &
                                                     "});" &
                                                     "});" &
                                                     "function wfiltr(a){" &
                                                     "var s = 'a=' + (a != undefined && a != null ? a : '" & System.Web.HttpUtility.JavaScriptStringEncode(If(tFilter.Exists(Function(n) n.Type = FilterType.alfa), tFilter.Find(Function(n) n.Type = FilterType.alfa).value, "")) & "');" &
                                                     "$('.filter-content-manufacturer-items input[type=""checkbox""]:checked').each(function(){s=s+(s.length!=0 ? '|': '') + 'm=' + $(this).attr('value');});" &
                                                     "$('.filter-content-extrafield-items input[type=""checkbox""]:checked').each(function(){s=s+(s.length!=0 ? '|': '') + 'e' + $(this).closest('.filter-content-extrafield').attr('data-extid') + '=' + $(this).attr('value');});" &
                                                     "if(s.length != 0 && s.length < 5){s=s+'|f=f'}" &
                                                     "window.location.href = window.location.href.split('?')[0] + '?filter=' + encodeURIComponent(s) + '&sort=' + " &
                                                     "($('.filter-content-sort-items input[type=""radio""]:checked').length != 0 ? $('.filter-content-sort-items input[type=""radio""]:checked').attr('value') : '');" &
                                                     "}" &
                                                     "</script>"})

                    currentStep = 100
                    ' Clicking this header opens or closes filter-content.
                    .Add(New WebControls.Literal() With {.Text = String.Format("<div id=""filter-header"">{0}</div>", tTexts.Text(353, 0))})

                    currentStep = 150
                    .Add(New WebControls.Literal() With {.Text = String.Format("<div id=""filter-content"">")})

                    ' Starting to create filtersDescription

                    Dim tCatList As New List(Of Integer)

                    ' For an all-products-in-subcategories category, the filter data covers the
                    ' ids that SubCategoriesList writes into the list it is given; for every other
                    ' type it covers only this category.
                    If ThisCategory.TypeID = DataTypes.Webshop.Category.tTypeID.AllProductsInSubcategories Then
                        currentStep = 160
                        Dim tSubCatList As New List(Of Integer)
                        Dim tProductLists = New Controls.ProductLists()
                        tProductLists.SubCategoriesList(CategoryId, tSubCatList)
                        tCatList.AddRange(tSubCatList)
                    Else
                        currentStep = 170
                        tCatList.Add(CategoryId)
                    End If


                    ' FilterData supplies the manufacturers, extrafields and extrafield values for
                    ' those category ids in the current language; each part may be Nothing and is
                    ' then skipped.
                    currentStep = 200
                    ' Get Category Data
                    Dim tCategoryData As New DataTypes.Webshop.Category.FilterData(tCatList, LanguageId)

                    currentStep = 210
                    ' Manufacturer
                    If tCategoryData.Manufacturer IsNot Nothing Then
                        currentStep = 220
                        Dim manufacturers As String = "<ul>"

                        ' The checkbox id is the name lowercased without spaces, and the value has
                        ' quotes escaped as "&quot;". Checked only on an exact, case-sensitive
                        ' match with a parsed manufacturer.
                        For Each it In tCategoryData.Manufacturer
                            manufacturers += String.Format("<li><input type=""checkbox"" id=""{0}"" value=""{2}""{3}> <label for=""{0}"">{1}</label></li>",
                                                       "filter-content-manufacturer-items-" & it.ToLower().Replace(" ", ""),
                                                       it,
                                                       it.Replace("""", "&quot;"),
                                                       If(tFilter.Exists(Function(n) n.Type = FilterType.manufacturer AndAlso n.value = it), " checked=""checked""", ""))
                        Next

                        manufacturers += "</ul>"
                        ' Each section's items start hidden and absolutely positioned; the
                        ' filter-content-head click handler in the script toggles them.
                        .Add(New WebControls.Literal() With {.Text = String.Format("<div class=""filter-content-wrapper filter-content-manufacturer""><div class=""filter-content-head filter-content-manufacturer-head"">{0}</div><div class=""filter-content-items filter-content-manufacturer-items"" style=""display:none;position:absolute;z-index: 1000;"">{1}</div></div>", tTexts.Text(284, 0), manufacturers)})
                    End If

                    currentStep = 300
                    ' Extrafields
                    If tCategoryData.Extrafields IsNot Nothing Then
                        currentStep = 310
                        ' Extrafields are ordered by Sort and Text, then grouped by display Text,
                        ' so fields with the same name in different categories form one section.
                        ' Ids 4 and 9 both named "Color" give one "Color" section.
                        Dim extrafields = From ext In tCategoryData.Extrafields Order By ext.Sort, ext.Text Group By Text = ext.Text Into Group

                        currentStep = 320
                        For Each extrafield In extrafields
                            currentStep = 330
                            Dim tExtIds As New List(Of Integer)
                            Dim tExtIdsString As String = ""

                            ' The group's ids are joined with commas, in group order, into
                            ' tExtIdsString, such as "4,9". It becomes the section's data-extid,
                            ' which wfiltr puts after "e" and which ParseFilter returns as
                            ' extstring for the checked-state match.
                            For Each extid In extrafield.Group
                                tExtIds.Add(extid.ExtrafieldsId)
                                tExtIdsString &= If(tExtIdsString.Length > 0, ",", "") & extid.ExtrafieldsId
                            Next

                            currentStep = 340
                            Dim extfield As String = "<ul>"

                            If tCategoryData.ExtrafieldsValues IsNot Nothing Then
                                ' Only values whose ExtrafieldsId belongs to this section are
                                ' shown, and grouping by Text merges equal values, so "Red" under
                                ' both 4 and 9 appears once.
                                Dim tExtValues = From ext In tCategoryData.ExtrafieldsValues Where tExtIds.Exists(Function(n) n = ext.ExtrafieldsId) Order By ext.Text Group By Text = ext.Text Into Group

                                currentStep = 350
                                For Each item In tExtValues
                                    ' The id joins the section's ids with underscores and the
                                    ' value in lower case without spaces. A box is checked only
                                    ' when a parsed extrafield entry has exactly the same id
                                    ' string and the same case-sensitive value.
                                    extfield += String.Format("<li><input type=""checkbox"" id=""{0}"" value=""{2}""{3}> <label for=""{0}"">{1}</label></li>",
                                                                   "filter-content-extrafield-items-" & tExtIdsString.ToLower.Replace(",", "_") & "-" & item.Text.ToLower.Replace(" ", ""),
                                                                   item.Text,
                                                                   item.Text.Replace("""", "&quot;"),
                                                                   If(tFilter.Exists(Function(n) n.Type = FilterType.extrafields AndAlso n.extstring = tExtIdsString AndAlso n.value = item.Text), " checked=""checked""", ""))
                                Next
                            End If

                            extfield += "</ul>"
                            .Add(New WebControls.Literal() With {.Text = String.Format("<div class=""filter-content-wrapper filter-content-extrafield"" data-extid=""{2}""><div class=""filter-content-head filter-content-extrafield-head"">{0}</div><div class=""filter-content-items filter-content-extrafield-items"" style=""display:none;position:absolute;z-index: 1000;"">{1}</div></div>", extrafield.Text, extfield, tExtIdsString)})
                        Next
                    End If

                    ' The sort section appears when at least one of the four sort types is enabled
                    ' in the shop settings.
                    currentStep = 400
                    ' Sort
                    If tShopSettings(DataTypes.Webshop.Settings.tSortingType.ArtNo) OrElse
                       tShopSettings(DataTypes.Webshop.Settings.tSortingType.Name) OrElse
                       tShopSettings(DataTypes.Webshop.Settings.tSortingType.Price) OrElse
                       tShopSettings(DataTypes.Webshop.Settings.tSortingType.Rating) Then
                        currentStep = 410
                        Dim sortItems As String = "<ul>"
                        ' The first radio has an empty value and is checked when no sort is set;
                        ' all radios share one name, so only one can be chosen.
                        sortItems += String.Format("<li><input type=""radio"" id=""{0}"" name=""{3}"" value=""{2}""{4}> <label for=""{0}"">{1}</label></li>",
                                                       "filter-content-sort-items-val-none-" & 1,
                                                       tTexts.Text(12, 0),
                                                       "",
                                                       "filter-content-sort-items-val",
                                                       If(Sort Is Nothing OrElse Sort.Length = 0, " checked=""checked""", ""))
                        ' Each enabled sort type adds a radio whose value is the sort code that
                        ' wfiltr sends back as sort ("8", "10", "9", "11"); it is checked when
                        ' Sort equals that code.
                        If tShopSettings(DataTypes.Webshop.Settings.tSortingType.ArtNo) Then
                            sortItems += String.Format("<li><input type=""radio"" id=""{0}"" name=""{3}"" value=""{2}""{4}> <label for=""{0}"">{1}</label></li>",
                                                       "filter-content-sort-items-val-artno-" & 1,
                                                       tTexts.Text(8, 0),
                                                       "8",
                                                       "filter-content-sort-items-val",
                                                       If(Sort IsNot Nothing AndAlso Sort = "8", " checked=""checked""", ""))
                        End If

                        If tShopSettings(DataTypes.Webshop.Settings.tSortingType.Price) Then
                            sortItems += String.Format("<li><input type=""radio"" id=""{0}"" name=""{3}"" value=""{2}""{4}> <label for=""{0}"">{1}</label></li>",
                                                       "filter-content-sort-items-val-price-" & 1,
                                                       tTexts.Text(10, 0),
                                                       "10",
                                                       "filter-content-sort-items-val",
                                                       If(Sort IsNot Nothing AndAlso Sort = "10", " checked=""checked""", ""))
                        End If

                        If tShopSettings(DataTypes.Webshop.Settings.tSortingType.Name) Then
                            sortItems += String.Format("<li><input type=""radio"" id=""{0}"" name=""{3}"" value=""{2}""{4}> <label for=""{0}"">{1}</label></li>",
                                                       "filter-content-sort-items-val-product-" & 1,
                                                       tTexts.Text(9, 0),
                                                       "9",
                                                       "filter-content-sort-items-val",
                                                       If(Sort IsNot Nothing AndAlso Sort = "9", " checked=""checked""", ""))
                        End If

                        If tShopSettings(DataTypes.Webshop.Settings.tSortingType.Rating) Then
                            sortItems += String.Format("<li><input type=""radio"" id=""{0}"" name=""{3}"" value=""{2}""{4}> <label for=""{0}"">{1}</label></li>",
                                                       "filter-content-sort-items-val-rating-" & 1,
                                                       tTexts.Text(11, 0),
                                                       "11",
                                                       "filter-content-sort-items-val",
                                                       If(Sort IsNot Nothing AndAlso Sort = "11", " checked=""checked""", ""))
                        End If
                        sortItems += "</ul>"

                        currentStep = 420
                        ' The sort section uses the same wrapper, head and hidden-items layout as
                        ' the manufacturer and extrafield sections, so the same toggle script
                        ' applies.
                        .Add(New WebControls.Literal() With {.Text = String.Format("<div class=""filter-content-wrapper filter-content-sort""><div class=""filter-content-head filter-content-sort-head"">{0}</div><div class=""filter-content-items filter-content-sort-items"" style=""display:none;position:absolute;z-index: 1000;"">{1}</div></div>", tTexts.Text(329, 0), sortItems)})
                    End If

                    ' The active-filter list is shown only if some parsed entry is not an alphabet
                    ' entry.
                    currentStep = 500
                    ' Active filters
                    If tFilter.Exists(Function(n) n.Type <> FilterType.alfa) Then
                        currentStep = 510
                        Dim filterActive As String = "<ul>"

                        For Each it In tFilter
                            Dim tStringType As String = ""
                            Dim tStringExt As String = ""

                            ' Alphabet entries leave tStringType empty and produce no list item.
                            Select Case it.Type
                                Case FilterType.manufacturer
                                    tStringType = "filter-content-manufacturer"
                                Case FilterType.extrafields
                                    tStringType = "filter-content-extrafield"
                                    tStringExt = it.extstring
                            End Select

                            If tStringType.Length > 0 Then
                                ' data-target names the section class and, for extrafields,
                                ' data-target-extid narrows it to the section with that
                                ' data-extid. The removal script uses these to uncheck the input
                                ' with the matching value before calling wfiltr. Text and
                                ' attributes are HTML-encoded.
                                filterActive += String.Format("<li data-target=""{1}""{2} data-target-value=""{3}"">{0} <i class=""fa fa-times""></i></li>",
                                                              System.Web.HttpUtility.HtmlEncode(it.value),
                                                              tStringType,
                                                              If(tStringExt.Length > 0, " data-target-extid=""" & System.Web.HttpUtility.HtmlEncode(tStringExt) & """", ""),
                                                              System.Web.HttpUtility.HtmlEncode(it.value))
                            End If
                        Next

                        filterActive += "</ul>"
                        .Add(New WebControls.Literal() With {.Text = String.Format("<div class=""filter-content-active""><div class=""filter-content-active-head"">{0}</div><div class=""filter-content-active-items"">{1}</div></div>", tTexts.Text(360, 0), filterActive)})
                    End If

                    ' Closes filter-content; the next statement closes filter-wrapper.
                    .Add(New WebControls.Literal() With {.Text = String.Format("</div>")})
                End With

                myControl.Controls.Add(New WebControls.Literal With {.Text = "</div>"})

                tTexts = Nothing

                Return myControl
            Catch ex As Exception
                ' The error is rethrown with the step reached and the original exception kept as
                ' inner exception.
                Throw New Exception(String.Format("Unable to create control (Handlers.Webshop.CategoryHandler.FilterControl) [{0}] {1}", currentStep, ex.Message), ex)
            End Try
        End Get
    End Property
#End Region


#Region " Functions "
    ''' <summary>
    ''' One parsed filter entry: Type says which kind, value holds the chosen text, and for
    ''' extrafields extid holds the numeric ids while extstring keeps the id list as written.
    ''' </summary>
    Protected Friend Structure FilterSpecific
        Public Property Type As FilterType
        Public Property extid As List(Of Integer)
        Public Property extstring As String
        Public Property value As String
    End Structure

    ''' <summary>
    ''' Kinds of entry matched by the first character of each filter part: "a", "m" or "e".
    ''' </summary>
    Protected Friend Enum FilterType
        alfa
        manufacturer
        extrafields
    End Enum

    ''' <summary>
    ''' Splits the filter on "|" and reads each part by its first character. "a=abc|m=Acme|e4,9=Red"
    ''' gives alfa "abc", manufacturer "Acme", and an extrafield entry with ids [4, 9], extstring
    ''' "4,9" and value "Red". Parts with other first letters are ignored.
    ''' </summary>
    Protected Friend Shared Function ParseFilter(value As String) As List(Of FilterSpecific)
        Dim currentStep As Integer = 0
        Try
            currentStep = 10
            Dim fSpecifics As New List(Of FilterSpecific)

            ' An empty string returns an empty list; a Nothing value fails with step 10, which is
            ' why FilterControl substitutes "".
            If value.Length = 0 Then Return fSpecifics

            currentStep = 20
            ' The string is URL-decoded before splitting, so encoded "|" and "=" characters act as
            ' separators.
            value = System.Web.HttpContext.Current.Server.UrlDecode(value)
            currentStep = 30
            For Each item As String In value.Split("|")
                currentStep = 40
                ' An empty part, such as from "||", throws at Substring and the whole parse fails
                ' with step 40.
                Select Case item.Substring(0, 1)
                    Case "a"
                        ' Alphabet
                        currentStep = 100
                        ' "a=" with nothing after it adds no entry, while a bare "a" throws.
                        If item.Substring(2).Length > 0 Then
                            fSpecifics.Add(New FilterSpecific With {.Type = FilterType.alfa, .extid = Nothing, .value = item.Substring(2)})
                        End If
                    Case "m"
                        ' Manufacturer
                        currentStep = 200
                        ' "&quot;" is turned back into a quote because the checkbox values were
                        ' written with quotes escaped that way.
                        fSpecifics.Add(New FilterSpecific With {.Type = FilterType.manufacturer, .extid = Nothing, .value = item.Substring(2).Replace("&quot;", """")})
                    Case "e"
                        ' Extrafields
                        currentStep = 300
                        ' The part before the first "=" gives the id list; an "e" part without "="
                        ' fails when the value is taken below.
                        Dim extField As String = item.Split("=")(0)
                        currentStep = 310
                        Dim extIdsList As New List(Of Integer)
                        ' Every "e" is removed before splitting on commas, and pieces that are not
                        ' numeric are dropped; if no id remains, the part adds nothing.
                        For Each i In extField.Replace("e", "").Split(",")
                            If i.Length > 0 AndAlso IsNumeric(i) Then extIdsList.Add(CInt(i))
                        Next
                        currentStep = 320
                        If extIdsList.Count > 0 Then
                            ' The value is everything after the first "=", with "&quot;" turned
                            ' back into a quote as for manufacturers.
                            fSpecifics.Add(New FilterSpecific With {.Type = FilterType.extrafields, .extid = extIdsList, .extstring = extField.Replace("e", ""), .value = item.Substring(extField.Length + 1).Replace("&quot;", """")})
                        End If
                End Select
            Next

            currentStep = 400
            Return fSpecifics
        Catch ex As Exception
            ' Failures are wrapped with the step reached, as in the control builders.
            Throw New Exception(String.Format("Unable to parse filter (Handlers.Webshop.CategoryHandler.ParseFilter) [{0}] {1}", currentStep, ex.Message), ex)
        End Try
    End Function

    ''' <summary>
    ''' Decides whether the current visitor may see the category; CategoryControl shows LoginControl
    ''' when this is False.
    ''' </summary>
    Protected Friend ReadOnly Property IsAllowed As Boolean
        Get
            Dim login As New LoginHandler()

            ' Access is denied first when the shop type is neither Normal nor MixShop, menus
            ' without logon are off, and the visitor is logged in as neither member nor reseller.
            ' Otherwise a blocked category needs a reseller login whose reseller, found by login
            ' GUID, lists this category with Access; and an OnlyResellers category needs a
            ' reseller login. The operators are non-short-circuit And and Or, so every login check
            ' in the first condition runs.
            If Not (tShopSettings.Type = DataTypes.Webshop.Settings.tType.Normal Or tShopSettings.Type = DataTypes.Webshop.Settings.tType.MixShop) And
             Not tShopSettings.MenuWithoutLogon And
             Not login(DataTypes.SiteFunctions.PasswordProtection.tFromFunction.WebshopMember, 0) And
             Not login(DataTypes.SiteFunctions.PasswordProtection.tFromFunction.WebshopReseller, 0) Then
                _LoginFull = True
                Return False
            ElseIf ThisCategory.Blocked Then
                ' category protected
                If Not login(DataTypes.SiteFunctions.PasswordProtection.tFromFunction.WebshopReseller, 0) Then
                    ' not reseller
                    Return False
                ElseIf Not New DataTypes.Webshop.Reseller().Resellers.Find(Function(n) n.LoginGUID = login.GetUserGUID).CategoryList.Exists(Function(c) c.CategoryId = ThisCategory.CategoryId And c.Access) Then
                    ' not access to category/use
                    Return False
                End If
            ElseIf ThisCategory.OnlyResellers And Not login(DataTypes.SiteFunctions.PasswordProtection.tFromFunction.WebshopReseller, 0) Then
                ' only for resellers, not reseller
                Return False
            End If

            ' Anything not denied by the branches above is allowed.
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Returns the Login Control
    ''' </summary>
    Protected Friend ReadOnly Property LoginControl As System.Web.UI.Control
        Get
            ' create ControlObject
            Dim tLogin As New SiteFunctions.Controls.PasswordProtection() With {.LanguageId = _LanguageId, .GlobalData = _GlobalData, .IsMobile = _IsMobile}

            ' set reseller only
            If ThisCategory.Blocked Or ThisCategory.OnlyResellers Then
                ' Blocked and reseller-only categories ask for a reseller login; every other case
                ' asks for a member login.
                tLogin.FromFunction = DataTypes.SiteFunctions.PasswordProtection.tFromFunction.WebshopReseller
            Else
                tLogin.FromFunction = DataTypes.SiteFunctions.PasswordProtection.tFromFunction.WebshopMember
            End If

            ' return ControlObject
            Return tLogin.LoginSiteControl
        End Get
    End Property
#End Region


#Region " Sub-classes "

    ''' <summary>
    ''' Renders the page for one manufacturer, chosen by the URL form of its name, and a list of
    ''' links to such pages. The link list can be sorted, narrowed by include or exclude lists, and
    ''' cut to a count.
    ''' </summary>
    Public Class ManufacturerCategory
#Region "Variables"
        Private _LanguageId As Integer = 0
        Private _GlobalData As DataTypes.GlobalData = Nothing
        Private _IsMobile As Boolean = False
        Private _ManufacturerInput As String = ""
        ''' <summary>
        ''' With name, the links keep the order in which ManufacturersList returns them; no sorting
        ''' is applied.
        ''' </summary>
        Private _linksSort As sortType = sortType.name
        ''' <summary>
        ''' When non-empty, only these names are kept, compared case-insensitively, and
        ''' linkFilterRemove is then ignored.
        ''' </summary>
        Private _linkFilterAdd As List(Of String) = Nothing
        Private _linkFilterRemove As List(Of String) = Nothing

        ''' <summary>
        ''' 0 or less means no limit on the number of links.
        ''' </summary>
        Private _linkCount As Integer = 0
#End Region


#Region " Public Property "
        Public Property LanguageId() As Integer
            Get
                Return _LanguageId
            End Get
            Set(value As Integer)
                _LanguageId = value
            End Set
        End Property

        Public WriteOnly Property GlobalData() As DataTypes.GlobalData
            Set(value As DataTypes.GlobalData)
                _GlobalData = value
            End Set
        End Property

        Public Property IsMobile() As Boolean
            Get
                Return _IsMobile
            End Get
            Set(value As Boolean)
                _IsMobile = value
            End Set
        End Property

        Public Property ManufacturerInput() As String
            Get
                Return _ManufacturerInput
            End Get
            Set(value As String)
                _ManufacturerInput = value
            End Set
        End Property

        Public Property linksSort() As sortType
            Get
                Return _linksSort
            End Get
            Set(value As sortType)
                _linksSort = value
            End Set
        End Property

        Public Property linkFilterAdd() As List(Of String)
            Get
                Return _linkFilterAdd
            End Get
            Set(value As List(Of String))
                _linkFilterAdd = value
            End Set
        End Property

        Public Property linkFilterRemove() As List(Of String)
            Get
                Return _linkFilterRemove
            End Get
            Set(value As List(Of String))
                _linkFilterRemove = value
            End Set
        End Property

        Public Property linkCount() As Integer
            Get
                Return _linkCount
            End Get
            Set(value As Integer)
                _linkCount = value
            End Set
        End Property
#End Region


#Region " Controls "
        ''' <summary>
        ''' Returns the Control for the Category
        ''' </summary>
        Protected Friend ReadOnly Property CategoryControl() As System.Web.UI.Control
            Get
                ' As in the outer class, currentStep is reported in the rethrown error.
                Dim currentStep As Integer = 0
                Try
                    currentStep = 10
                    ' A missing or empty manufacturer gives an error label rather than an
                    ' exception.
                    If ManufacturerInput Is Nothing OrElse ManufacturerInput.Length = 0 Then Return New WebControls.Label With {.CssClass = "obs", .Text = "ERROR: Manufacturer missing!"}

                    currentStep = 20
                    Dim tProduct As New DataTypes.Webshop.Product
                    ' Manufacturer names are read from the Manufacturer column of the rows in
                    ' ManufacturersList.
                    Dim tManufacturers = (From man In tProduct.ManufacturersList Select CStr(man("Manufacturer"))).ToList

                    currentStep = 30
                    ' A match compares UrlFix of the lowercased name with the lowercased input, so
                    ' the input's case does not matter; no match returns an error label.
                    If Not tManufacturers.Exists(Function(n) Functions3DG.URL.UrlFix(n.ToLower) = ManufacturerInput.ToLower) Then
                        tProduct = Nothing
                        Return New WebControls.Label With {.CssClass = "obs", .Text = "ERROR: Manufacturer not found!"}
                    End If

                    currentStep = 50
                    ' The first matching name is used for the heading and the product filter.
                    Dim tManufacturer = tManufacturers.Find(Function(n) Functions3DG.URL.UrlFix(n.ToLower) = ManufacturerInput.ToLower)

                    currentStep = 100
                    Dim myControl As New System.Web.UI.Control
                    myControl.Controls.Add(New WebControls.Literal() With {.Text = String.Format("<h1 class=""manufacturer-category-head"">{0}</h1>", tManufacturer)})

                    currentStep = 110
                    ' products
                    Dim tProd As DataTable = Nothing

                    ' All products with text in the current language are loaded, then narrowed in
                    ' memory to this manufacturer by a case-insensitive comparison of the
                    ' Manufacturer column.
                    tProd = tProduct.ProductsDataTable(DataTypes.Webshop.Product.tListType.ProductsWithText, False, 0, Nothing, 0, Nothing, _LanguageId, "", 0)

                    currentStep = 120
                    ' filter products
                    Dim rowQuery = From prod In tProd Where prod("Manufacturer").ToString.ToLower = tManufacturer.ToLower
                    currentStep = 130
                    ' CopyToDataTable throws on an empty sequence, so when nothing matches the
                    ' loaded table's rows are cleared instead, giving an empty list.
                    If rowQuery.Count > 0 Then
                        currentStep = 1230
                        tProd = rowQuery.CopyToDataTable
                    Else
                        currentStep = 1240
                        tProd.Rows.Clear()
                    End If

                    currentStep = 200
                    ' The rows become Product objects, which the list control shows as a specific
                    ' list.
                    Dim tProductsList As List(Of DataTypes.Webshop.Product) = DataTypes.Webshop.Product.setListFromDatatable(tProd)

                    currentStep = 210
                    ' get settings
                    Dim tShopSettings As New DataTypes.Webshop.Settings(True)

                    currentStep = 220
                    ' Paging, layout, button and availability come from the shop's search
                    ' settings, not from a category, and each product shows its category.
                    Dim tProductLists As New Controls.ProductLists With {.LanguageId = _LanguageId, .IsMobile = _IsMobile, .GlobalData = _GlobalData, .ProductPerPage = tShopSettings.getSearchSettings.ProductPerPage, .ItemsPerSite = tShopSettings.getSearchSettings.ProductPerPage, .ListType = tShopSettings.getSearchSettings.ListType, .ButtonType = tShopSettings.getSearchSettings.ButtonType,
                        .ShowCategory = True, .Type = Webshop.Controls.ProductLists.tType.Specific, .ProductsList = tProductsList, .AvailabilityType = tShopSettings.getSearchSettings.AvailabilityType}

                    currentStep = 230
                    ' The list is wrapped in a product_list div like the category page's list.
                    myControl.Controls.Add(New WebControls.Literal() With {.Text = "<div id=""product_list"">"})
                    myControl.Controls.Add(tProductLists.GetControl)
                    myControl.Controls.Add(New WebControls.Literal() With {.Text = "</div>"})

                    currentStep = 240
                    tProductLists = Nothing
                    tProduct = Nothing

                    ' Return Control
                    Return myControl
                Catch ex As Exception
                    Throw New Exception(String.Format("Unable to create control (Handlers.Webshop.CategoryHandler.ManufacturerCategory.CategoryControl) [{0}] {1}", currentStep, ex.Message), ex)
                End Try
            End Get
        End Property

        Public ReadOnly Property ManufacturerLinksControl() As System.Web.UI.Control
            Get
                Dim currentStep As Integer = 0
                Try
                    currentStep = 10
                    ' Link base is the webshop page's URL for the current language and mobile
                    ' flag, with "~" removed, followed by "/", the manufacturer URL segment and
                    ' "/".
                    Dim manufacturerUrl = String.Format("{0}/{1}/", New DataTypes.PageText().PageTexts.Find(Function(n) n.PageType = DataTypes.Page.tType.Webshop And n.IsMobile = IsMobile And n.Language = LanguageId).URL.Replace("~", ""),
                                                        (New DataTypes.UrlStandard() With {.LanguageId = LanguageId}).ShopManufacturer)

                    currentStep = 20
                    Dim tProduct As New DataTypes.Webshop.Product
                    ' Each entry keeps the name and its product count from the products column,
                    ' which the count sort uses.
                    Dim tManufacturers = (From man In tProduct.ManufacturersList Select New structManufacturer With {.Manufacturer = CStr(man("Manufacturer")),
                                                                                                                      .products = CInt(man("products"))}).ToList

                    currentStep = 30
                    ' count sorts by product count descending and then by name; sales returns an
                    ' error label; name keeps the loaded order.
                    Select Case linksSort
                        Case sortType.count
                            tManufacturers = tManufacturers.OrderByDescending(Function(man) man.products).ThenBy(Function(man) man.Manufacturer).ToList
                        Case sortType.sales
                            Return New WebControls.Label With {.CssClass = "obs", .Text = "ERROR: Sortvalue sales is not in use!"}
                    End Select

                    ' Filter add
                    currentStep = 100
                    ' Include and exclude lists are applied after sorting, so order is kept.
                    If linkFilterAdd IsNot Nothing AndAlso linkFilterAdd.Count > 0 Then
                        tManufacturers.RemoveAll(Function(n) Not linkFilterAdd.Exists(Function(x) x.ToLower = n.Manufacturer.ToLower))
                    ElseIf linkFilterRemove IsNot Nothing AndAlso linkFilterRemove.Count > 0 Then
                        tManufacturers.RemoveAll(Function(n) linkFilterRemove.Exists(Function(x) x.ToLower = n.Manufacturer.ToLower))
                    End If

                    ' Count
                    currentStep = 200
                    ' Take runs last, so with count sorting and linkCount 5 the links are the five
                    ' remaining manufacturers with the most products.
                    If linkCount > 0 Then
                        tManufacturers = tManufacturers.Take(linkCount).ToList
                    End If

                    currentStep = 300
                    Dim manufacturers = New System.Web.UI.Control()
                    manufacturers.Controls.Add(New WebControls.Literal() With {.Text = "<div class=""manufacturer-list"">"})

                    For Each it In tManufacturers
                        ' Each link is base URL plus UrlFix of the name, "." and the primary
                        ' extension, which is the form CategoryControl compares against
                        ' ManufacturerInput.
                        manufacturers.Controls.Add(New WebControls.Literal() With {.Text = String.Format("<div class=""manufacturer-item""><a href=""{0}{1}.{2}"">{3}</a></div>", manufacturerUrl, Functions3DG.URL.UrlFix(it.Manufacturer), AppInfo.TopLevelExtensionPrimary, it.Manufacturer)})
                    Next

                    manufacturers.Controls.Add(New WebControls.Literal() With {.Text = "</div>"})

                    Return manufacturers
                Catch ex As Exception
                    ' Rethrown with the step reached and the original exception as inner
                    ' exception.
                    Throw New Exception(String.Format("Unable to create control (Handlers.Webshop.CategoryHandler.ManufacturerCategory.ManufacturerLinksControl) [{0}] {1}", currentStep, ex.Message), ex)
                End Try
            End Get
        End Property

        ''' <summary>
        ''' Name and product count of one manufacturer, used only inside ManufacturerLinksControl.
        ''' </summary>
        Private Structure structManufacturer
            Property Manufacturer As String
            Property products As Integer
        End Structure

        ''' <summary>
        ''' Orders accepted by linksSort; sales is rejected with an error label by
        ''' ManufacturerLinksControl.
        ''' </summary>
        Public Enum sortType
            name
            count
            sales
        End Enum
#End Region
    End Class
#End Region
End Class
End Namespace
