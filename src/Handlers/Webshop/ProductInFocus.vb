' Builds the webshop control that shows products "in focus", either as a filtered and partly
' random product selection or as a bestseller list. Callers set the public properties first, then
' read ListControl, which configures a ProductLists instance and returns the result of its
' GetControl. In the filtered path, products flagged FocusFixed come first and the rest are drawn
' at random until the requested count is reached. The number in vErrorCode records the last step
' reached and is put into the message of any exception.
Imports System.Web.UI
Imports QuasaDex.Handlers.Webshop.Controls
Imports QuasaDex.DataTypes
Imports QuasaDex.DataTypes.Webshop
Namespace Handlers.Webshop
    Public Class ProductInFocus
        Property GlobalData As QuasaDex.DataTypes.GlobalData
        Property LanguageId As Integer
        Property IsMobile As Boolean = False
        ''' <summary>
        ''' Zero means no limit; it is turned into 10000 both for ItemsPerSite and for the random
        ''' fill loop.
        ''' </summary>
        Property ShowCount As Integer = 0
        Property ListType As ProductLists.tListType = ProductLists.tListType.Box1
        Property ButtonType As Integer = Category.tButtonType.MoreInfo
        Property ShowNews As Boolean = True
        Property ShowOffer As Boolean = True
        Property ShowRecommend As Boolean = True
        ''' <summary>
        ''' When true, no filter is built, so the product query runs with an empty condition.
        ''' </summary>
        Property ShowAll As Boolean = False
        ''' <summary>
        ''' When true, the offer, new, recommend and discount flags and ShowExtraFields are ignored.
        ''' </summary>
        Property ShowBestsellers As Boolean = False
        ''' <summary>
        ''' Zero means no category restriction; IncludeSub is only read when this is above zero.
        ''' </summary>
        Property CategoryId As Integer = 0
        Property IncludeSub As Boolean = True
        Property ShowDiscount As Boolean = False
        Property ShowExtraFields As Boolean = False

#Region " Properties Code "
#Region " CMS "

#End Region
#Region " Webshop "
        ''' <summary>
        ''' Builds a new control on every read; nothing is cached between reads.
        ''' </summary>
        Protected Friend ReadOnly Property ListControl As Control
            Get
                Dim vControl As Control
                Dim vErrorCode As Integer = 0
                Try
                    vErrorCode = 10
                    Dim vProductLists = New ProductLists With
                        {
                            .LanguageId = LanguageId,
                            .GlobalData = GlobalData,
                            .IsMobile = IsMobile,
                            .Type = ProductLists.tType.Specific,
                            .ListType = ListType,
                            .ButtonType = ButtonType,
                            .ItemsPerSite = If(ShowCount = 0, 10000, ShowCount),
                            .AllowNavigation = False,
                            .ShowCategory = False
                        }
                    If Not ShowBestsellers Then
                        '*******************************************************
                        'Get specific filtered products (Offer, New and/or Recommend)
                        '*******************************************************
                        vErrorCode = 100
                        Dim vWhere As String = ""
                        If Not ShowAll Then
                            ' Each enabled flag is joined with OR, e.g. ShowOffer and
                            ' ShowRecommend give "(p.Offer = 1) OR (f.Offer = 1) OR (f.Recommend =
                            ' 1)", which is then wrapped in parentheses.
                            If ShowOffer Then vWhere &= If(vWhere.Length > 0, " OR ", "") & "(p.Offer = 1) OR (f.Offer = 1)"
                            If ShowNews Then vWhere &= If(vWhere.Length > 0, " OR ", "") & "(p.New = 1) OR (f.New = 1)"
                            If ShowRecommend Then vWhere &= If(vWhere.Length > 0, " OR ", "") & "(f.Recommend = 1)"
                            If ShowDiscount Then vWhere &= If(vWhere.Length > 0, " OR ", "") & "(p.Discount > 0)"
                            If vWhere.Length > 0 Then
                                vWhere = "(" & vWhere & ")"
                            End If
                        End If

                        vErrorCode = 110
                        Dim vProductsTable As New DataTable

                        vErrorCode = 120
                        If CategoryId > 0 Then
                            vErrorCode = 130
                            If IncludeSub Then
                                vErrorCode = 140
                                Dim vCats As New List(Of Integer)
                                ' The list is filled with the category ids to search, and that
                                ' list is passed in place of the single CategoryId.
                                vProductLists.SubCategoriesList(CategoryId, vCats)
                                vProductsTable = (New Product).ProductsDataTable(Product.tListType.ProductsWithFocus, False, 0, vCats, 0, Nothing, 0, vWhere, 0)
                            Else
                                vErrorCode = 150
                                vProductsTable = (New Product).ProductsDataTable(Product.tListType.ProductsWithFocus, False, CategoryId, Nothing, 0, Nothing, 0, vWhere, 0)
                            End If
                        Else
                            vErrorCode = 160
                            vProductsTable = (New Product).ProductsDataTable(Product.tListType.ProductsWithFocus, False, 0, Nothing, 0, Nothing, 0, vWhere, 0)
                        End If

                        vErrorCode = 200
                        ' A NULL FocusFixed counts as not fixed; rows with any other value fall
                        ' into neither set.
                        Dim vFixedFocusRows() As DataRow = vProductsTable.Select("FocusFixed = 1")
                        Dim vRestRows() As DataRow = vProductsTable.Select("FocusFixed IS NULL OR FocusFixed = 0")

                        Dim vFixedList As New List(Of Product)
                        Dim vRestList As New List(Of Product)

                        vErrorCode = 210
                        ' CopyToDataTable throws on an empty row array, hence the length checks.
                        If vFixedFocusRows.Length > 0 Then
                            vFixedList = Product.setListFromDatatable(vFixedFocusRows.CopyToDataTable)
                        End If

                        vErrorCode = 220
                        If vRestRows.Length > 0 Then
                            vRestList = Product.setListFromDatatable(vRestRows.CopyToDataTable)
                        End If

                        vErrorCode = 300
                        ' Seeds Rnd from the system timer, so the selection differs between
                        ' requests.
                        Randomize()
                        Dim vTryError As Integer = 0

                        vErrorCode = 310
                        If vFixedList.Count > 0 Then
                            ' Filtering happens before the fill, so every drawn product has
                            ' already passed the check.
                            vFixedList = vProductLists.CheckIfProductsAllowed(vFixedList, False)
                        End If

                        If vRestList.Count > 0 Then
                            vRestList = vProductLists.CheckIfProductsAllowed(vRestList, False)
                        End If

                        vErrorCode = 320
                        ' Stops when the fixed list reaches the limit, the pool is empty or 10000
                        ' passes are done. Fixed products are never trimmed. For example, with
                        ' ShowCount 5, 2 fixed and 10 others, three random products are added.
                        While (Not (vFixedList.Count >= If(ShowCount = 0, 10000, ShowCount) Or vRestList.Count = 0 Or vTryError > 10000))
                            vErrorCode = 330
                            vTryError = vTryError + 1

                            ' Rnd returns a value in [0, 1), so vNo runs from 1 to Count; with
                            ' Count 4 and Rnd 0.9, Int(3.6 + 1) gives 4, which is index 3.
                            Dim vNo As Integer = Int((vRestList.Count * Rnd()) + 1)
                            vErrorCode = 340
                            vFixedList.Add(vRestList(vNo - 1))
                            vErrorCode = 350
                            ' Removing the drawn item keeps any product from being picked twice.
                            vRestList.RemoveAt(vNo - 1)
                            vErrorCode = 360
                        End While
                        vErrorCode = 370
                        vProductLists.ProductsList = vFixedList


                        vErrorCode = 400
                        If ShowExtraFields Then
                            vErrorCode = 410
                            Dim vExtraFields As New Category.Extrafields

                            vProductLists.ShowExtrafields = New List(Of Category.Extrafields)

                            ' Only global fields are used, limited to the focus category unless
                            ' CategoryId is zero.
                            For Each vExtraField In vExtraFields.ExtrafieldsList.FindAll(Function(n) n.GlobalValue AndAlso (Me.CategoryId = 0 OrElse n.CategoryId = Me.CategoryId))
                                ' A field is added if it has no text in the current language, or
                                ' if no field added so far has the same text in that language.
                                ' This drops fields whose labels duplicate each other.
                                If Not vExtraField.ExtrafieldsTextList.Exists(Function(z) z.LanguageId = Me.LanguageId) OrElse Not vProductLists.ShowExtrafields.Exists(Function(n) n.ExtrafieldsTextList.Exists(Function(y) y.LanguageId = Me.LanguageId AndAlso y.Text = (vExtraField.ExtrafieldsTextList.Find(Function(z) z.LanguageId = Me.LanguageId).Text))) Then vProductLists.ShowExtrafields.Add(vExtraField)
                            Next
                        End If

                        vErrorCode = 490
                        ' Drops the local references once the list has been handed to
                        ' ProductLists.
                        vFixedFocusRows = Nothing
                        vRestRows = Nothing
                        vProductsTable = Nothing
                        vFixedList = Nothing
                        vRestList = Nothing
                    Else
                        vErrorCode = 500
                        ' Starts as the shop-wide bestseller type and is narrowed when a category
                        ' is set.
                        vProductLists.Type = ProductLists.tType.BestSellers
                        If CategoryId > 0 Then
                            vProductLists.CategoryId = CategoryId
                            If IncludeSub Then
                                vProductLists.Type = ProductLists.tType.BestSellersCategoryIncludeSub
                            Else
                                vProductLists.Type = ProductLists.tType.BestSellersCategory
                            End If
                        End If

                        vErrorCode = 600
                    End If

                    ' Both branches end here, so the configured ProductLists builds the control in
                    ' either case.
                    vControl = vProductLists.GetControl()
                Catch ex As Exception
                    ' Wraps the error with the step number and keeps the original as the inner
                    ' exception.
                    Throw New Exception("Unable to create control (Handlers.Webshop.ProductInFocus.ListControl) [" & vErrorCode & "] " & ex.Message, ex)
                End Try
                ' Assigning to the property name inside Get sets the value it returns.
                ListControl = vControl
            End Get
        End Property

#End Region
#End Region

    End Class
End Namespace
