' Represents one webshop product and loads product data from SQL Server tables through a
' per-instance Provider.DataProvider connection, which each query opens and then closes in a
' Finally block. Full-table lists (products, extra fields, alternatives and tabs) are read once
' into the ASP.NET cache under fixed keys and then filtered in memory with FindAll.
' ProductsDataTable instead builds SQL for each call, covering filtered, joined, random or
' bestseller lists, and returns a raw DataTable. Rows from either path become Product objects
' through setFromDatarow. Related data such as texts, categories, images, alternatives and reviews
' is fetched on demand from other list types, and subproducts (ParentProduct > 0) borrow several
' of these from their parent.
Imports QuasaDex.DataTypes.Webshop
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.Caching

Namespace DataTypes.Webshop

    ''' <summary>
    ''' Instance properties such as Products, ProductsDataTable and ManufacturersList do not depend
    ''' on the instance's own values, so any instance can run them, as the id constructor does.
    ''' </summary>
    <Serializable()> Public Class Product

#Region "Variables"

        ''' <summary>
        ''' Each instance owns its own data provider. Every query method calls SetConnection, opens
        ''' objConn, closes it after Fill and closes it again in Finally, so a failure between Open
        ''' and Close still releases the connection.
        ''' </summary>
        Private tData As New Provider.DataProvider

#End Region

#Region "Properties"

        ''' <summary>
        ''' Filled from the ProductId column when the row has one, otherwise from id. It stays 0
        ''' when the id constructor finds no matching active row.
        ''' </summary>
        Public Property ProductId As Integer
        Public Property DateIn As Date
        Public Property DateOut As Date
        Public Property ArtNo As String = ""
        Public Property ArtNoSupplier As String = ""
        Public Property Manufacturer As String = ""
        Public Property PriceOut As Double = 0
        Public Property PriceGroup1 As Double = 0
        Public Property PriceGroup2 As Double = 0
        Public Property PriceGroup3 As Double = 0
        Public Property PriceGroup4 As Double = 0
        Public Property PriceGroup5 As Double = 0
        ''' <summary>
        ''' Its meaning depends on DiscountType, which setFromDatarow maps straight from the numeric
        ''' DiscountType column onto eDiscountType.
        ''' </summary>
        Public Property Discount As Integer = 0
        Public Property DiscountType As eDiscountType = eDiscountType.Percent
        ''' <summary>
        ''' Mapped from the database column named New by setFromDatarow.
        ''' </summary>
        Public Property NewProduct As Boolean = False
        Public Property Offer As Boolean = False
        Public Property Stock As Integer = 0
        ''' <summary>
        ''' Assigned from the integer StockStatus column, so the numbers in eStockStatus must match
        ''' what the table stores.
        ''' </summary>
        Public Property StockStatus As eStockStatus = eStockStatus.None
        '=============================================================
        'BackInStock
        '============================================================
        Public Property BackInStock As Date = CDate("2012-01-01")
        '=============================================================
        Public Property ParentProduct As Integer = 0
        Public Property VAT As Integer = 0
        Public Property Weight As Integer = 0
        Public Property Unit As String = ""
        Public Property BonusPoints As Integer = 0
        Public Property SizeRetailPackage As Integer = 0
        Public Property Freight As Double = 0
        Public Property Volume As Double = 0
        Public Property Bulky As Boolean = False
        Public Property MinOrder As Integer = 0
        Public Property MinOrderReseller As Integer = 0
        Public Property MailExtra As String = ""
        ''' <summary>
        ''' Sort is the first ORDER BY key in every non-random, non-bestseller query built by
        ''' ProductsDataTable.
        ''' </summary>
        Public Property Sort As Integer = 0
        ''' <summary>
        ''' Loaded with the rest of the row, but no query in this class filters on it; only Active =
        ''' 1 limits the rows.
        ''' </summary>
        Public Property Hidden As Boolean = False
        ''' <summary>
        ''' Lazily loaded from ProductCategory.ProductMainCategory for this product id and kept on
        ''' the instance, and ProductAttributes depends on it. If the lookup yields Nothing, the
        ''' next access queries again.
        ''' </summary>
        Protected Friend ReadOnly Property MainCategory As ProductCategory
            Get
                If _MainCategory Is Nothing Then
                    _MainCategory = New ProductCategory With {.ProductId = _ProductId}.ProductMainCategory
                End If
                Return _MainCategory
            End Get
        End Property
        Private _MainCategory As ProductCategory = Nothing

#End Region

#Region "Constructors"

        ''' <summary>
        ''' Parameterless construction runs Functions.Control.CheckCache first. The DataRow and id
        ''' constructors skip that call, so building a list from rows does not repeat it for each
        ''' product.
        ''' </summary>
        Sub New()
            'Clears cache due to list creation (adding some missing data)
            Call New Functions.Control().CheckCache()
        End Sub

        ''' <summary>
        ''' Used for each row of a query result. It fills the backing fields only and does no
        ''' database access of its own.
        ''' </summary>
        Sub New(objRow As DataRow)
            setFromDatarow(objRow)
        End Sub

        ''' <summary>
        ''' Loads a single product by id through ProductsDataTable with IncludeSubproducts = True,
        ''' so subproducts can be loaded this way too. An inactive or unknown id leaves every
        ''' property at its default.
        ''' </summary>
        Sub New(MyProduct As Integer)
            Dim tblResult As DataTable = ProductsDataTable(tListType.Products, True, 0, Nothing, MyProduct)
            If tblResult.Rows.Count > 0 Then
                setFromDatarow(tblResult.Rows(0))
            End If
            tblResult = Nothing
        End Sub

#End Region

#Region "Functions"

        ''' <summary>
        ''' Returns all active products, read once into the cache under "DataTypes.Webshop.Product".
        ''' The list is reused until the entry is removed or its sliding expiration
        ''' (Functions.Control.CacheExpire) passes. With ShowSubproducts False the result is a new
        ''' list of top-level products (ParentProduct = 0). With True it is the cached list itself,
        ''' so changes made to it are seen by every later caller.
        ''' </summary>
        Public ReadOnly Property Products(Optional ShowSubproducts As Boolean = False) As List(Of Product)
            Get
                ' tStep records the last stage reached and is embedded in the exception text; for
                ' example [2] means the failure happened while running the query.
                Dim tStep As Integer = 0
                Try
                    ' HttpContext.Current must exist, so this only works inside an ASP.NET
                    ' request; outside one, the access fails and is wrapped by the Catch below.
                    If HttpContext.Current.Cache("DataTypes.Webshop.Product") Is Nothing Then
                        tStep = 1
                        '===============================================================
                        'Connection
                        '===============================================================
                        tData.SetConnection(Provider.DataProvider.ConnectionType.Customer)
                        tData.objConn.Open()
                        '===============================================================

                        tStep = 2
                        '===============================================================
                        'SQL query
                        '===============================================================
                        Dim strSQL As String = "SELECT id, DateIn, DateOut, ArtNo, ArtNoSupplier, Manufacturer, PriceOut, PriceGroup1, PriceGroup2, PriceGroup3, PriceGroup4, PriceGroup5, Discount, DiscountType, New, Offer, Stock, StockStatus, BackInStock, ParentProduct, VAT, Weight, Unit, BonusPoints, SizeRetailPackage, Freight, Volume, Bulky, MinOrder, MailExtra, Sort, Hidden, MinOrderReseller " &
                            "FROM tbl_Webshop_Products " &
                            "WHERE (Active = 1)"
                        ' This query selects id rather than ProductId, which setFromDatarow
                        ' accepts through its fallback. It does not select PriceIn, which no
                        ' Product property reads.
                        Dim dph As New SqlDataAdapter(strSQL, tData.objConn)
                        Dim ds As New DataSet()
                        dph.Fill(ds, "tblResult")
                        dph.Dispose()
                        ' Closing right after Fill keeps the connection open only for the query.
                        ' The Finally block closes it again, which has no effect on an already
                        ' closed SqlConnection.
                        tData.objConn.Close()
                        '===============================================================

                        tStep = 3
                        '===============================================================
                        'Result
                        '===============================================================
                        Dim _tmpList = New List(Of Product)
                        For Each tRow As DataRow In ds.Tables(0).Rows
                            ' Uses the DataRow constructor, so no per-row CheckCache call or extra
                            ' query happens.
                            _tmpList.Add(New Product(tRow))
                        Next
                        '===============================================================

                        tStep = 4
                        '===============================================================
                        'Return result
                        '===============================================================
                        'Sets cache (It does not expire automatically)
                        HttpContext.Current.Cache.Insert("DataTypes.Webshop.Product", _tmpList, Nothing, Cache.NoAbsoluteExpiration, Functions.Control.CacheExpire)
                        '===============================================================
                    End If
                    ' The cached list always contains subproducts and the parent filter is applied
                    ' on the way out, so both views share one cache entry.
                    Return If(ShowSubproducts = False, (CType(HttpContext.Current.Cache("DataTypes.Webshop.Product"), List(Of Product)).FindAll(Function(n) n.ParentProduct = 0)), CType(HttpContext.Current.Cache("DataTypes.Webshop.Product"), List(Of Product)))
                Catch ex As Exception
                    ' Wraps any failure with the stage number and keeps the original exception as
                    ' InnerException.
                    Throw New Exception("Unable to fill list with data from database (DataTypes.Webshop.Product.Products) [" & tStep & "] " & ex.Message, ex)
                Finally
                    tData.objConn.Close()
                End Try
            End Get
        End Property
        ''' <summary>
        ''' Default property, so calling it on an instance with True is the same as calling
        ''' Products(True).
        ''' </summary>
        Default Public ReadOnly Property Item(ShowSubproducts As Boolean) As List(Of Product)
            Get
                Return Products(ShowSubproducts)
            End Get
        End Property


        ''' <summary>
        ''' Selects which of the four query shapes ProductsDataTable builds.
        ''' </summary>
        Protected Friend Enum tListType
            Products
            ProductsWithText
            ProductsWithFocus
            Bestsellers
        End Enum
        ''' <summary>
        ''' Builds one SQL statement from the list type and filters, runs it and returns the raw
        ''' table. Nothing is cached, so each call hits the database. All filters are ANDed after
        ''' WHERE (p.Active = 1), and a single id argument wins over the matching list argument.
        ''' </summary>
        Protected Friend ReadOnly Property ProductsDataTable(ListType As tListType, Optional IncludeSubproducts As Boolean = False, Optional filterCategoryId As Integer = 0, Optional filterCategoriesId As List(Of Integer) = Nothing, Optional filterProductId As Integer = 0, Optional filterProductsId As List(Of Integer) = Nothing, Optional filterLanguageId As Integer = 0, Optional filterSQL As String = "", Optional RandomCount As Integer = 0) As DataTable
            Get
                Dim tStep As Integer = 0
                Dim strSQL As String = ""
                Try
                    ' tStep rises by stage, and each list type has its own range (100, 200, 300,
                    ' 400), so the exception text shows which SQL branch was being built.
                    tStep = 10
                    '===============================================================
                    'Generate filter parts
                    '===============================================================
                    Dim filterQuery As String = If(IncludeSubproducts = False, "AND (p.ParentProduct = 0) ", "")

                    '===============================================================

                    If ListType = tListType.ProductsWithText AndAlso filterLanguageId < 1 Then ListType = tListType.Products

                    ' ProductsWithText with a language id below 1 has just been downgraded to
                    ' Products, because the text join needs a language. filterQuery grows by
                    ' appended AND clauses, each ending in a space so the next piece can follow.
                    ' For example, IncludeSubproducts False with filterCategoriesId {3, 7} gives
                    ' "AND (p.ParentProduct = 0) AND ((c.CategoryId = 3) OR (c.CategoryId = 7) )
                    ' ".
                    tStep = 20
                    '===============================================================
                    'Setup categorie(s) filter part
                    '===============================================================
                    If filterCategoryId > 0 Then
                        ' The c alias exists only in the category-joined query variants below.
                        ' Those variants are chosen by this same condition, so a category clause
                        ' never reaches a query without c.
                        filterQuery += "AND (c.CategoryId = " & filterCategoryId & ") "
                    ElseIf filterCategoriesId IsNot Nothing AndAlso filterCategoriesId.Count > 0 Then
                        Dim strCategoryList As String = ""
                        For Each CatId As Integer In filterCategoriesId
                            ' Ids are joined with OR inside one parenthesised group, so the group
                            ' combines with the other filters by AND.
                            strCategoryList += If(strCategoryList.Length > 0, "OR ", "") & "(c.CategoryId = " & CatId & ") "
                        Next
                        filterQuery += "AND (" & strCategoryList & ") "
                    End If
                    '===============================================================

                    tStep = 30
                    '===============================================================
                    'Setup product(s) filter part
                    '===============================================================
                    If filterProductId > 0 Then
                        ' A single filterProductId takes precedence; filterProductsId is used only
                        ' when no single id is given.
                        filterQuery += "AND (p.id = " & filterProductId & ") "
                    ElseIf filterProductsId IsNot Nothing AndAlso filterProductsId.Count > 0 Then
                        Dim strProductsList As String = ""
                        For Each PrId As Integer In filterProductsId
                            ' For {5, 9} this builds "(p.id = 5) OR (p.id = 9) ". An empty list
                            ' adds nothing, so no product filter applies.
                            strProductsList += If(strProductsList.Length > 0, "OR ", "") & "(p.id = " & PrId & ") "
                        Next
                        filterQuery += "AND (" & strProductsList & ") "
                    End If
                    '===============================================================

                    tStep = 40
                    '===============================================================
                    'Additional filter part
                    '===============================================================
                    If filterSQL.Length > 0 Then
                        ' filterSQL is inserted verbatim after AND. It must be a complete
                        ' condition written against the aliases the chosen query provides (p, and
                        ' c, t or f where joined).
                        filterQuery += "AND " & filterSQL & " "
                    End If
                    '===============================================================

                    tStep = 50
                    '===============================================================
                    'SQL query
                    '===============================================================
                    Select Case ListType
                        Case tListType.Products
                            tStep = 100
                            ' When RandomCount is set, TOP (n) together with ORDER BY NEWID()
                            ' picks n random rows. Without it, the whole filtered set comes back
                            ' ordered by Sort, ArtNo and id.
                            strSQL = "SELECT " & If(RandomCount > 0, "TOP (" & RandomCount & ") ", "") &
                            "p.id AS ProductId, p.DateIn, p.DateOut, p.ArtNo, p.ArtNoSupplier, p.Manufacturer, p.PriceIn, p.PriceOut, p.PriceGroup1, p.PriceGroup2, p.PriceGroup3, p.PriceGroup4, p.PriceGroup5, p.Discount, p.DiscountType, p.New, p.Offer, p.Stock, p.StockStatus, p.BackInStock, p.ParentProduct, p.VAT, p.Weight, p.Unit, p.BonusPoints, p.SizeRetailPackage, p.Freight, p.Volume, p.Bulky, p.MinOrder, p.MailExtra, p.Sort, p.Hidden, p.Active, p.MinOrderReseller " &
                            "FROM " &
                            "tbl_Webshop_Products AS p " &
                            "WHERE (p.Active = 1) " & filterQuery &
                                    "ORDER BY " & If(RandomCount > 0, "NEWID()", "p.Sort, p.ArtNo, ProductId")
                            ' With a category filter the query is rebuilt with an inner join on
                            ' the product-category table, so only products linked to a matching
                            ' category remain.
                            If filterCategoryId > 0 Or (filterCategoriesId IsNot Nothing AndAlso filterCategoriesId.Count > 0) Then
                                strSQL = "SELECT " & If(RandomCount > 0, "TOP (" & RandomCount & ") ", "") &
                                "p.id AS ProductId, p.DateIn, p.DateOut, p.ArtNo, p.ArtNoSupplier, p.Manufacturer, p.PriceIn, p.PriceOut, p.PriceGroup1, p.PriceGroup2, p.PriceGroup3, p.PriceGroup4, p.PriceGroup5, p.Discount, p.DiscountType, p.New, p.Offer, p.Stock, p.StockStatus, p.BackInStock, p.ParentProduct, p.VAT, p.Weight, p.Unit, p.BonusPoints, p.SizeRetailPackage, p.Freight, p.Volume, p.Bulky, p.MinOrder, p.MailExtra, p.Sort, p.Hidden, p.Active, p.MinOrderReseller " &
                                    "FROM " &
                                    "tbl_Webshop_Products AS p " &
                                        "INNER JOIN (SELECT ProductId, CategoryId, MainCategory FROM tbl_Webshop_Products_Category) AS c ON p.id = c.ProductId " &
                                    "WHERE (p.Active = 1) " & filterQuery &
                                        "ORDER BY " & If(RandomCount > 0, "NEWID()", "p.Sort, p.ArtNo, ProductId")
                            End If
                        ' Joins only the text rows for filterLanguageId, so products lacking a
                        ' text in that language drop out. The Language column in the result makes
                        ' setFromDatarow pre-fill ProductTexts.
                        Case tListType.ProductsWithText
                            tStep = 200
                            strSQL = "SELECT " & If(RandomCount > 0, "TOP (" & RandomCount & ") ", "") &
                            "p.id AS ProductId, p.DateIn, p.DateOut, p.ArtNo, p.ArtNoSupplier, p.Manufacturer, p.PriceIn, p.PriceOut, p.PriceGroup1, p.PriceGroup2, p.PriceGroup3, p.PriceGroup4, p.PriceGroup5, p.Discount, p.DiscountType, p.New, p.Offer, p.Stock, p.StockStatus, p.BackInStock, p.ParentProduct, p.VAT, p.Weight, p.Unit, p.BonusPoints, p.SizeRetailPackage, p.Freight, p.Volume, p.Bulky, p.MinOrder, p.MailExtra, p.Sort, p.Hidden, p.Active, p.MinOrderReseller, t.Name, t.Description, t.Searchwords, t.Title, t.MetaKeywords, t.MetaDescription, t.Language " &
                            "FROM " &
                            "tbl_Webshop_Products AS p " &
                                "INNER JOIN (SELECT Product, Name, Description, Searchwords, Title, MetaKeywords, MetaDescription, Language FROM tbl_Webshop_Products_Text WHERE (Language = " & filterLanguageId & ")) AS t ON p.id = t.Product " &
                            "WHERE (p.Active = 1) " & filterQuery &
                                "ORDER BY " & If(RandomCount > 0, "NEWID()", "p.Sort, t.Name, p.ArtNo")
                            ' The same text query with the category join added for category
                            ' filters.
                            If filterCategoryId > 0 Or (filterCategoriesId IsNot Nothing AndAlso filterCategoriesId.Count > 0) Then
                                strSQL = "SELECT " & If(RandomCount > 0, "TOP (" & RandomCount & ") ", "") &
                                "p.id AS ProductId, p.DateIn, p.DateOut, p.ArtNo, p.ArtNoSupplier, p.Manufacturer, p.PriceIn, p.PriceOut, p.PriceGroup1, p.PriceGroup2, p.PriceGroup3, p.PriceGroup4, p.PriceGroup5, p.Discount, p.DiscountType, p.New, p.Offer, p.Stock, p.StockStatus, p.BackInStock, p.ParentProduct, p.VAT, p.Weight, p.Unit, p.BonusPoints, p.SizeRetailPackage, p.Freight, p.Volume, p.Bulky, p.MinOrder, p.MailExtra, p.Sort, p.Hidden, p.Active, p.MinOrderReseller, t.Name, t.Description, t.Searchwords, t.Title, t.MetaKeywords, t.MetaDescription, t.Language " &
                                    "FROM " &
                                    "tbl_Webshop_Products AS p " &
                                        "INNER JOIN (SELECT Product, Name, Description, Searchwords, Title, MetaKeywords, MetaDescription, Language FROM tbl_Webshop_Products_Text WHERE (Language = " & filterLanguageId & ")) AS t ON p.id = t.Product " &
                                        "INNER JOIN (SELECT ProductId, CategoryId, MainCategory FROM tbl_Webshop_Products_Category) AS c ON p.id = c.ProductId " &
                                    "WHERE (p.Active = 1) " & filterQuery &
                                        "ORDER BY " & If(RandomCount > 0, "NEWID()", "p.Sort, t.Name, p.ArtNo")
                            End If
                        ' The left join keeps products that have no focus row; their Focus columns
                        ' come back as DBNull. These columns exist only in the returned DataTable,
                        ' because setFromDatarow does not read them.
                        Case tListType.ProductsWithFocus
                            tStep = 300
                            strSQL = "SELECT " & If(RandomCount > 0, "TOP (" & RandomCount & ") ", "") &
                            "p.id AS ProductId, p.DateIn, p.DateOut, p.ArtNo, p.ArtNoSupplier, p.Manufacturer, p.PriceIn, p.PriceOut, p.PriceGroup1, p.PriceGroup2, p.PriceGroup3, p.PriceGroup4, p.PriceGroup5, p.Discount, p.DiscountType, p.New, p.Offer, p.Stock, p.StockStatus, p.BackInStock, p.ParentProduct, p.VAT, p.Weight, p.Unit, p.BonusPoints, p.SizeRetailPackage, p.Freight, p.Volume, p.Bulky, p.MinOrder, p.MailExtra, p.Sort, p.Hidden, p.Active, p.MinOrderReseller, f.Offer AS FocusOffer, f.New AS FocusNew, f.Fixed AS FocusFixed, f.Bestseller AS FocusBestseller, f.Recommend AS FocusRecommend " &
                            "FROM " &
                            "tbl_Webshop_Products AS p " &
                                "LEFT OUTER JOIN tbl_Webshop_Products_InFocus AS f ON p.id = f.Product " &
                            "WHERE (p.Active = 1) " & filterQuery &
                                "ORDER BY " & If(RandomCount > 0, "NEWID()", "p.Sort, p.ArtNo, ProductId")
                            ' Category-filtered variant of the focus query, with the category join
                            ' placed before the focus join.
                            If filterCategoryId > 0 Or (filterCategoriesId IsNot Nothing AndAlso filterCategoriesId.Count > 0) Then
                                strSQL = "SELECT " & If(RandomCount > 0, "TOP (" & RandomCount & ") ", "") &
                                "p.id AS ProductId, p.DateIn, p.DateOut, p.ArtNo, p.ArtNoSupplier, p.Manufacturer, p.PriceIn, p.PriceOut, p.PriceGroup1, p.PriceGroup2, p.PriceGroup3, p.PriceGroup4, p.PriceGroup5, p.Discount, p.DiscountType, p.New, p.Offer, p.Stock, p.StockStatus, p.BackInStock, p.ParentProduct, p.VAT, p.Weight, p.Unit, p.BonusPoints, p.SizeRetailPackage, p.Freight, p.Volume, p.Bulky, p.MinOrder, p.MailExtra, p.Sort, p.Hidden, p.Active, p.MinOrderReseller, f.Offer AS FocusOffer, f.New AS FocusNew, f.Fixed AS FocusFixed, f.Bestseller AS FocusBestseller, f.Recommend AS FocusRecommend " &
                                    "FROM " &
                                    "tbl_Webshop_Products AS p " &
                                        "INNER JOIN (SELECT ProductId, CategoryId, MainCategory FROM tbl_Webshop_Products_Category) AS c ON p.id = c.ProductId " &
                                        "LEFT OUTER JOIN tbl_Webshop_Products_InFocus AS f ON p.id = f.Product " &
                                    "WHERE (p.Active = 1) " & filterQuery &
                                        "ORDER BY " & If(RandomCount > 0, "NEWID()", "p.Sort, p.ArtNo, ProductId")
                            End If
                        ' Totals ordered quantities per product across all order details. Products
                        ' whose focus row has a non-null Bestseller other than 1 are excluded,
                        ' while products without a focus row count. The GROUP BY repeats every
                        ' selected product column so they can sit next to SUM. Here RandomCount
                        ' only caps the result with TOP (n), and the order stays AmountSum
                        ' descending.
                        Case tListType.Bestsellers
                            tStep = 400
                            strSQL = "SELECT " & If(RandomCount > 0, "TOP (" & RandomCount & ") ", "") &
                            "o.ProductId, SUM(o.Amount) AS AmountSum, p.DateIn, p.DateOut, p.ArtNo, p.ArtNoSupplier, p.Manufacturer, p.PriceIn, p.PriceOut, p.PriceGroup1, p.PriceGroup2, p.PriceGroup3, p.PriceGroup4, p.PriceGroup5, p.Discount, p.DiscountType, p.New, p.Offer, p.Stock, p.StockStatus, p.BackInStock, p.ParentProduct, p.VAT, p.Weight, p.Unit, p.BonusPoints, p.SizeRetailPackage, p.Freight, p.Volume, p.Bulky, p.MinOrder, p.MailExtra, p.Sort, p.Hidden, p.Active, p.MinOrderReseller " &
                            "FROM " &
                            "tbl_Webshop_Order_Detail AS o " &
                                "INNER JOIN tbl_Webshop_Products AS p ON o.ProductId = p.id " &
                                "LEFT OUTER JOIN tbl_Webshop_Products_InFocus AS f ON p.id = f.Product " &
                            "WHERE ((f.Bestseller IS NULL) OR (f.Bestseller = 1)) AND (p.Active = 1) " & filterQuery &
                                "GROUP BY o.ProductId, p.DateIn, p.DateOut, p.ArtNo, p.ArtNoSupplier, p.Manufacturer, p.PriceIn, p.PriceOut, p.PriceGroup1, p.PriceGroup2, p.PriceGroup3, p.PriceGroup4, p.PriceGroup5, p.Discount, p.DiscountType, p.Stock, p.StockStatus, p.BackInStock, p.ParentProduct, p.VAT, p.Weight, p.Unit, p.BonusPoints, p.SizeRetailPackage, p.Freight, p.Volume, p.MinOrder, p.MailExtra, p.Sort, p.MinOrderReseller, p.New, p.Offer, p.Bulky, p.Hidden, p.Active " &
                                "ORDER BY AmountSum DESC"
                            ' filterQuery goes inside the EXISTS subquery, where p still refers to
                            ' the outer product row, so the p clauses and the c clauses both apply
                            ' there.
                            If filterCategoryId > 0 Or (filterCategoriesId IsNot Nothing AndAlso filterCategoriesId.Count > 0) Then
                                ' The category table is tested with EXISTS here, so each order row
                                ' is counted once even when the product is linked to several of the
                                ' given categories. Only products in the given categories remain.
                                strSQL = "SELECT " & If(RandomCount > 0, "TOP (" & RandomCount & ") ", "") &
                                "o.ProductId, SUM(o.Amount) AS AmountSum, p.DateIn, p.DateOut, p.ArtNo, p.ArtNoSupplier, p.Manufacturer, p.PriceIn, p.PriceOut, p.PriceGroup1, p.PriceGroup2, p.PriceGroup3, p.PriceGroup4, p.PriceGroup5, p.Discount, p.DiscountType, p.New, p.Offer, p.Stock, p.StockStatus, p.BackInStock, p.ParentProduct, p.VAT, p.Weight, p.Unit, p.BonusPoints, p.SizeRetailPackage, p.Freight, p.Volume, p.Bulky, p.MinOrder, p.MailExtra, p.Sort, p.Hidden, p.Active, p.MinOrderReseller " &
                                    "FROM " &
                                    "tbl_Webshop_Order_Detail AS o " &
                                        "INNER JOIN tbl_Webshop_Products AS p ON o.ProductId = p.id " &
                                        "LEFT OUTER JOIN tbl_Webshop_Products_InFocus AS f ON p.id = f.Product " &
                                    "WHERE ((f.Bestseller IS NULL OR f.Bestseller = 1)) AND (p.Active = 1) AND EXISTS (SELECT c.ProductId FROM tbl_Webshop_Products_Category AS c WHERE (c.ProductId = p.id) " & filterQuery & ") " &
                                        "GROUP BY o.ProductId, p.DateIn, p.DateOut, p.ArtNo, p.ArtNoSupplier, p.Manufacturer, p.PriceIn, p.PriceOut, p.PriceGroup1, p.PriceGroup2, p.PriceGroup3, p.PriceGroup4, p.PriceGroup5, p.Discount, p.DiscountType, p.Stock, p.StockStatus, p.BackInStock, p.ParentProduct, p.VAT, p.Weight, p.Unit, p.BonusPoints, p.SizeRetailPackage, p.Freight, p.Volume, p.MinOrder, p.MailExtra, p.Sort, p.MinOrderReseller, p.New, p.Offer, p.Bulky, p.Hidden, p.Active " &
                                        "ORDER BY AmountSum DESC"
                            End If
                    End Select

                    ' Shared execution path for all list types once strSQL is built.
                    tStep = 1000
                    '===============================================================
                    'Connection
                    '===============================================================
                    tData.SetConnection(Provider.DataProvider.ConnectionType.Customer)
                    tData.objConn.Open()
                    '===============================================================

                    '===============================================================
                    'SQL execute
                    '===============================================================
                    Dim dph As New SqlDataAdapter(strSQL, tData.objConn)
                    Dim ds As New DataSet()
                    ' Fill creates the table under the name tblResult, and the method returns it
                    ' as Tables(0).
                    dph.Fill(ds, "tblResult")
                    dph.Dispose()
                    tData.objConn.Close()
                    '===============================================================

                    tStep = 1100
                    '===============================================================
                    'Result
                    '===============================================================
                    Return ds.Tables(0)
                    '===============================================================


                Catch ex As Exception
                    ' The stage number in brackets identifies where it failed: for example, [400]
                    ' means the Bestsellers SQL was being built and [1000] means the connection or
                    ' Fill step failed.
                    Throw New Exception("Unable to fill table with data from database (DataTypes.Webshop.Product.ProductsDataTable) [" & tStep & "] " & ex.Message, ex)
                Finally
                    tData.objConn.Close()
                End Try

            End Get
        End Property
        ''' <summary>
        ''' Shared helper that turns any product-shaped DataTable, such as a ProductsDataTable
        ''' result, into Product objects in row order. An empty table gives an empty list.
        ''' </summary>
        Protected Friend Shared Function setListFromDatatable(tblProducts As DataTable) As List(Of Product)
            Dim tStep As Integer = 0
            Try
                tStep = 10
                '===============================================================
                'Result
                '===============================================================
                Dim _tmpList As New List(Of Product)
                For Each objRow As DataRow In tblProducts.Rows
                    _tmpList.Add(New Product(objRow))
                Next

                tStep = 100
                '===============================================================

                tStep = 150
                '===============================================================
                'Return result
                '===============================================================
                Return _tmpList
                '===============================================================
            Catch ex As Exception
                Throw New Exception("Unable to create list (DataTypes.Webshop.Product.setListFromDatatable) [" & tStep & "] " & ex.Message, ex)
            End Try
        End Function

        ''' <summary>
        ''' Copies one row into the backing fields, so the row must contain every column read below.
        ''' A missing column, or a DBNull in a typed field, fails the conversion and is rethrown
        ''' wrapped with stage 10.
        ''' </summary>
        Protected Friend Function setFromDatarow(objRow As DataRow) As Boolean
            Dim tStep As Integer = 0
            Try
                tStep = 10
                '===============================================================
                'Result
                '===============================================================
                _ProductId = If(objRow.Table.Columns.Contains("ProductId"), objRow("ProductId"), objRow("id"))
                _DateIn = objRow("DateIn")
                _DateOut = objRow("DateOut")
                _ArtNo = objRow("ArtNo")
                _ArtNoSupplier = objRow("ArtNoSupplier")
                _Manufacturer = objRow("Manufacturer")
                _PriceOut = objRow("PriceOut")
                _PriceGroup1 = objRow("PriceGroup1")
                _PriceGroup2 = objRow("PriceGroup2")
                _PriceGroup3 = objRow("PriceGroup3")
                _PriceGroup4 = objRow("PriceGroup4")
                _PriceGroup5 = objRow("PriceGroup5")
                _Discount = objRow("Discount")
                ' The integer column is converted straight to the enum with no range check, so an
                ' unknown number becomes an unnamed enum value.
                _DiscountType = objRow("DiscountType")
                ' The database column for this flag is named New.
                _NewProduct = objRow("New")
                _Offer = objRow("Offer")
                _Stock = objRow("Stock")
                _StockStatus = objRow("StockStatus")
                _BackInStock = objRow("BackInStock")
                _ParentProduct = objRow("ParentProduct")
                _VAT = objRow("VAT")
                _Weight = objRow("Weight")
                _Unit = objRow("Unit")
                _BonusPoints = objRow("BonusPoints")
                _SizeRetailPackage = objRow("SizeRetailPackage")
                _Freight = objRow("Freight")
                _Volume = objRow("Volume")
                _Bulky = objRow("Bulky")
                _MinOrder = objRow("MinOrder")
                _MinOrderReseller = objRow("MinOrderReseller")
                _MailExtra = objRow("MailExtra")
                _Sort = objRow("Sort")
                _Hidden = objRow("Hidden")

                ' Only ProductsWithText results carry a Language column. In that case the single
                ' joined text becomes the product's text list, and ProductTexts returns it without
                ' another query.
                If objRow.Table.Columns.Contains("Language") Then
                    Dim _tmpSub As New ProductText With {
                       .Product = _ProductId,
                       .Language = objRow("Language"),
                       .Name = objRow("Name"),
                       .Description = objRow("Description"),
                       .Searchwords = objRow("Searchwords"),
                       .Title = objRow("Title"),
                       .MetaKeywords = objRow("MetaKeywords"),
                       .MetaDescription = objRow("MetaDescription")
                   }

                    _ProductTexts = New List(Of ProductText)
                    _ProductTexts.Add(_tmpSub)
                    _tmpSub = Nothing
                End If
                '===============================================================
            Catch ex As Exception
                Throw New Exception("Unable to set data (DataTypes.Webshop.Product.setFromDatarow) [" & tStep & "] " & ex.Message, ex)
            End Try
        End Function

#End Region

#Region "Subs & Functions"

        ''' <summary>
        ''' Lists each manufacturer name with its number of active products, sorted alphabetically,
        ''' leaving out blank names. It is not cached, so every access queries the database.
        ''' </summary>
        Protected Friend ReadOnly Property ManufacturersList As DataTable
            Get
                Dim tStep As Integer = 0
                Try
                    tStep = 10
                    '===============================================================
                    'Connection
                    '===============================================================
                    tData.SetConnection(Provider.DataProvider.ConnectionType.Customer)
                    tData.objConn.Open()
                    '===============================================================

                    tStep = 30
                    '===============================================================
                    'SQL query
                    '===============================================================
                    Dim strSQL As String = "SELECT Manufacturer, count(id) as products " &
                        "FROM tbl_Webshop_Products " &
                        "WHERE (Active = 1) AND (Manufacturer <> '') " &
                        "GROUP BY Manufacturer " &
                        "ORDER BY Manufacturer"
                    tStep = 40
                    Dim dph As New SqlDataAdapter(strSQL, tData.objConn)
                    Dim ds As New DataSet()
                    dph.Fill(ds, "tblResult")
                    dph.Dispose()
                    tData.objConn.Close()
                    '===============================================================

                    '===============================================================
                    'Return result
                    '===============================================================
                    Return ds.Tables(0)
                    '===============================================================
                Catch ex As Exception
                    Throw New Exception("Unable to fill list with data from database (DataTypes.Webshop.Product.ManufacturersList) [" & tStep & "] " & ex.Message, ex)
                Finally
                    tData.objConn.Close()
                End Try
            End Get
        End Property

        ''' <summary>
        ''' One extra-field value per product, field and language. Unlike the other nested classes
        ''' here, its constructor does not run CheckCache.
        ''' </summary>
        <Serializable()> Public Class Extrafields

#Region "Variables"

            Private tData As New Provider.DataProvider

#End Region

#Region "Properties"

            Public Property ProductId As Integer
            Public Property ExtrafieldsId As Integer
            ''' <summary>
            ''' The default of 1 applies only to instances built in code; loaded rows take the
            ''' stored LanguageId.
            ''' </summary>
            Public Property LanguageId As Integer = 1
            Public Property Text As String = ""

#End Region

#Region "Constructors"

            Sub New()
            End Sub

#End Region

#Region "Subs & Functions"

            ''' <summary>
            ''' Loads every row of the extra-field table, with no active filter, into the cache
            ''' under its own key, and returns the cached list itself.
            ''' </summary>
            Public ReadOnly Property ExtrafieldsList As List(Of Product.Extrafields)
                Get
                    Dim tStep As Integer = 0
                    Try
                        If HttpContext.Current.Cache("DataTypes.Webshop.Product.Extrafields") Is Nothing Then
                            tStep = 1
                            '===============================================================
                            'Connection
                            '===============================================================
                            tData.SetConnection(Provider.DataProvider.ConnectionType.Customer)
                            tData.objConn.Open()
                            '===============================================================

                            tStep = 2
                            '===============================================================
                            'SQL query
                            '===============================================================
                            Dim strSQL As String = "SELECT id, ProductId, ExtrafieldsId, LanguageId, Text " &
                                "FROM tbl_Webshop_Products_Extrafields"
                            Dim dph As New SqlDataAdapter(strSQL, tData.objConn)
                            Dim ds As New DataSet()
                            dph.Fill(ds, "tblResult")
                            dph.Dispose()
                            tData.objConn.Close()
                            '===============================================================

                            tStep = 3
                            '===============================================================
                            'Result
                            '===============================================================
                            Dim _tmpList = New List(Of Product.Extrafields)
                            For Each tRow As DataRow In ds.Tables(0).Rows
                                Dim _tmpSub As New Product.Extrafields
                                With _tmpSub
                                    .ProductId = tRow("ProductId")
                                    .ExtrafieldsId = tRow("ExtrafieldsId")
                                    .LanguageId = tRow("LanguageId")
                                    .Text = tRow("Text")
                                End With
                                _tmpList.Add(_tmpSub)
                            Next
                            '===============================================================

                            tStep = 4
                            '===============================================================
                            'Return result
                            '===============================================================
                            'Sets cache (It does not expire automatically)
                            HttpContext.Current.Cache.Insert("DataTypes.Webshop.Product.Extrafields", _tmpList, Nothing, Cache.NoAbsoluteExpiration, Functions.Control.CacheExpire)
                            '===============================================================
                        End If
                        Return CType(HttpContext.Current.Cache("DataTypes.Webshop.Product.Extrafields"), List(Of Product.Extrafields))
                    Catch ex As Exception
                        Throw New Exception("Unable to fill list with data from database (DataTypes.Webshop.Product.Extrafields.ExtrafieldsList) [" & tStep & "] " & ex.Message, ex)
                    Finally
                        tData.objConn.Close()
                    End Try
                End Get
            End Property

#End Region

        End Class

        ''' <summary>
        ''' Filters the cached extra fields to this product and keeps the result. Because the
        ''' backing field starts as an empty list, a product with no extra fields repeats the filter
        ''' on each access.
        ''' </summary>
        Public ReadOnly Property ExtrafieldsList As List(Of Extrafields)
            Get
                If _ExtrafieldsList Is Nothing OrElse _ExtrafieldsList.Count = 0 Then _ExtrafieldsList = New Extrafields().ExtrafieldsList.FindAll(Function(n) n.ProductId = _ProductId)
                Return _ExtrafieldsList
            End Get
        End Property
        Private _ExtrafieldsList As New List(Of Extrafields)

        ''' <summary>
        ''' Subproducts take their parent's categories, because the filter uses ParentProduct when
        ''' it is above 0. A new filtered list is built on every access.
        ''' </summary>
        Public ReadOnly Property ProductCategories As List(Of ProductCategory)
            Get
                Return New ProductCategory().ProductCategories.FindAll(Function(n) n.ProductId = If(_ParentProduct > 0, _ParentProduct, _ProductId))
            End Get
        End Property

        ''' <summary>
        ''' Loaded once per instance, unless setFromDatarow already filled it from a text query.
        ''' </summary>
        Public ReadOnly Property ProductTexts As List(Of ProductText)
            Get
                If _ProductTexts Is Nothing Then
                    ' For a subproduct this starts from the parent's texts; otherwise it uses the
                    ' product's own texts.
                    _ProductTexts = New ProductText With {.Product = If(_ParentProduct > 0, _ParentProduct, _ProductId)}.ProductTexts

                    'If we are a subproduct, use main-data if subproduct name is missing
                    If ParentProduct > 0 Then
                        ' For each language in which the subproduct has its own text, that text's
                        ' Name replaces the name in the parent-based list, while the other fields
                        ' keep the parent's values. For example, a parent name 'Shirt' and a
                        ' subproduct name 'Shirt, red' in the same language give 'Shirt, red'.
                        For Each tmpSub As ProductText In New ProductText With {.Product = _ProductId}.ProductTexts
                            _ProductTexts.Find(Function(n) n.Language = tmpSub.Language).Name = tmpSub.Name
                        Next
                    End If
                End If
                Return _ProductTexts
            End Get
        End Property
        Private _ProductTexts As List(Of ProductText) = Nothing

        ''' <summary>
        ''' Unlike categories and texts, images are matched on the product's own id, so a subproduct
        ''' shows only its own images.
        ''' </summary>
        Public ReadOnly Property ProductImages As List(Of ProductImage)
            Get
                Dim tmpSub As New ProductImage
                Return tmpSub.ProductImages.FindAll(Function(n) n.Product = _ProductId)
            End Get
        End Property

        ''' <summary>
        ''' Links a main product to an alternative product. It stores attribute pairs, a per-field
        ''' DataFromMain flag string and an image list, each as semicolon-separated text.
        ''' </summary>
        <Serializable()> Public Class AlternativeProducts

#Region "Variables"

            Private tData As New Provider.DataProvider

#End Region

#Region "Properties"

            Public Property AlternativeId As Integer = 0
            Public Property MainProductId As Integer = 0
            Public Property AlternativeProductId As Integer = 0
            Public ReadOnly Property AlternativeProductData As Product
                Get
                    ' Builds a full Product by id on every access, which runs a database query
                    ' each time; 0 means no alternative and gives Nothing.
                    Return If(_AlternativeProductId = 0, Nothing, New Product(_AlternativeProductId))
                End Get
            End Property
            Public Property AttributeId As String = ""
            Public Property AttributeText As String = ""
            ''' <summary>
            ''' Pairs the n-th entry of AttributeId with the n-th entry of AttributeText, both split
            ''' on ';'. For example, "4; 9" with "Red;Large" gives (4, "Red") and (9, "Large").
            ''' AttributeText needs at least as many parts as AttributeId, and each id part must
            ''' convert to an integer.
            ''' </summary>
            Public ReadOnly Property AttributeList As List(Of AttributeListing)
                Get
                    Dim _tmpList As New List(Of AttributeListing)
                    If _AttributeId.Length > 0 Then
                        For Each strId As String In _AttributeId.Split(";")
                            Dim tmpItem As New AttributeListing With {
                                .AttributeId = strId.Trim,
                                .AttributeText = _AttributeText.Split(";")(_tmpList.Count)
                            }
                            Try
                                ' Takes the language of the matching ProductAttribute. When none
                                ' matches, Find returns Nothing, the member access throws, and the
                                ' Catch falls back to language 1.
                                tmpItem.LanguageId = New ProductAttribute().Attributes.Find(Function(n) n.Id = tmpItem.AttributeId).LanguageId
                            Catch ex As Exception
                                tmpItem.LanguageId = 1
                            End Try
                            _tmpList.Add(tmpItem)
                        Next
                    End If
                    Return _tmpList
                End Get
            End Property
            ''' <summary>
            ''' Plain value holder returned by AttributeList.
            ''' </summary>
            Public Structure AttributeListing

#Region "Properties"

                Public Property AttributeId As Integer
                Public Property AttributeText As String
                Public Property LanguageId As Integer

#End Region


            End Structure
            Public Property AllowPurchaseMain As Boolean = True
            ''' <summary>
            ''' Semicolon-separated flags, one per tDataFromMainType position, for example
            ''' "1;0;1;1". An empty string means every flag reads True.
            ''' </summary>
            Private _DataFromMain As String = ""
            ''' <summary>
            ''' The getter reads the flag at the enum's position, and a position beyond the stored
            ''' list also reads True. With "1;0;1", Price (1) gives CBool("0") = False, and Weight
            ''' (3) gives True because only three parts exist.
            ''' </summary>
            Default Public Property DataFromMain(Type As tDataFromMainType) As Boolean
                Get
                    If _DataFromMain.Length = 0 Then Return True
                    Return If(_DataFromMain.Split(";").Length >= CInt(Type) + 1, CBool(_DataFromMain.Split(";")(Type)), True)
                End Get
                Set(value As Boolean)
                    ' The setter rewrites all four positions: the new value goes at the given
                    ' position and the current getter result at each other one, so a short or
                    ' empty string is padded out to four entries.
                    Dim strDataFromMain As String = ""
                    ' The bound 3 matches the last member of tDataFromMainType; if a member is
                    ' added, this bound must be raised or the new position is never written.
                    For i As Integer = 0 To 3 'tDataFromMainType
                        strDataFromMain += If(strDataFromMain.Length > 0, ";", "") & If(CInt(Type) = i, Functions3DG.Conversion.BooleanToInt(value), Functions3DG.Conversion.BooleanToInt(DataFromMain(i)))
                    Next
                    _DataFromMain = strDataFromMain
                End Set
            End Property
            ''' <summary>
            ''' Member values 0 to 3 are the positions in the DataFromMain string, so their order
            ''' must not change.
            ''' </summary>
            Enum tDataFromMainType
                Artno
                Price
                Name
                Weight
            End Enum
            Public Property Images As String = ""
            ''' <summary>
            ''' Splits Images on ';'. An empty string gives an empty list rather than a list with
            ''' one empty entry.
            ''' </summary>
            Public ReadOnly Property ImagesList As List(Of String)
                Get
                    Return If(_Images.Length = 0, New List(Of String), _Images.Split(";").ToList)
                End Get
            End Property

#End Region

#Region "Constructors"

            ''' <summary>
            ''' Each instance runs CheckCache, including each one created per row in
            ''' AlternativeList.
            ''' </summary>
            Sub New()
                'Clears cache due to list creation (adding some missing data)
                Call New Functions.Control().CheckCache()
            End Sub

#End Region

#Region "Functions"

            ''' <summary>
            ''' Reads all alternative rows, ordered by main product and id, into the cache and
            ''' returns the cached list. Because of that order, FindAll results for one main product
            ''' come out in id order.
            ''' </summary>
            Public ReadOnly Property AlternativeList As List(Of AlternativeProducts)
                Get
                    Dim tStep As Integer = 0
                    Try
                        tStep = 10
                        If HttpContext.Current.Cache("DataTypes.Webshop.Product.AlternativeProducts") Is Nothing Then

                            tStep = 20
                            '===============================================================
                            'Connection
                            '===============================================================
                            tData.SetConnection(Provider.DataProvider.ConnectionType.Customer)
                            tData.objConn.Open()
                            '===============================================================

                            '===============================================================
                            'SQL query
                            '===============================================================
                            Dim strSQL As String = "SELECT id, MainProductId, AlternativeProductId, AttributeId, AttributeText, AllowPurchaseMain, DataFromMain, Images " &
                                "FROM tbl_Webshop_Products_Alternative " &
                                "ORDER BY MainProductId, id"

                            tStep = 50
                            Dim dph As New SqlDataAdapter(strSQL, tData.objConn)
                            Dim ds As New DataSet()
                            dph.Fill(ds, "tblResult")
                            dph.Dispose()
                            tData.objConn.Close()
                            '===============================================================

                            tStep = 100
                            '===============================================================
                            'Result
                            '===============================================================
                            Dim _tmpList = New List(Of AlternativeProducts)
                            For Each tRow As DataRow In ds.Tables(0).Rows
                                Dim tmpSub As New AlternativeProducts
                                With tmpSub
                                    .AlternativeId = tRow("id")
                                    .MainProductId = tRow("MainProductId")
                                    .AlternativeProductId = tRow("AlternativeProductId")
                                    .AttributeId = tRow("AttributeId")
                                    .AttributeText = tRow("AttributeText")
                                    .AllowPurchaseMain = tRow("AllowPurchaseMain")
                                    ' Writes the private field directly, so the stored flag string
                                    ' is kept exactly as read instead of being rebuilt by the
                                    ' setter.
                                    ._DataFromMain = tRow("DataFromMain")
                                    .Images = tRow("Images")
                                End With
                                _tmpList.Add(tmpSub)
                                tmpSub = Nothing
                            Next
                            '===============================================================

                            '===============================================================
                            'Return result
                            '===============================================================
                            'Sets cache (It does not expire automatically)
                            HttpContext.Current.Cache.Insert("DataTypes.Webshop.Product.AlternativeProducts", _tmpList, Nothing, Cache.NoAbsoluteExpiration, Functions.Control.CacheExpire)
                            '===============================================================
                        End If

                        tStep = 200
                        '===============================================================
                        'Return result
                        '===============================================================
                        Return CType(HttpContext.Current.Cache("DataTypes.Webshop.Product.AlternativeProducts"), List(Of AlternativeProducts))
                        '===============================================================
                    Catch ex As Exception
                        Throw New Exception("Unable to fill list with data from database (DataTypes.Webshop.Product.AlternativeProducts.AlternativeList) [" & tStep & "] " & ex.Message, ex)
                    Finally
                        tData.objConn.Close()
                    End Try
                End Get
            End Property

#End Region

        End Class
        ''' <summary>
        ''' Alternatives are stored against the main product, so a subproduct looks them up through
        ''' its ParentProduct.
        ''' </summary>
        Public ReadOnly Property AlternativeProductsList As List(Of AlternativeProducts)
            Get
                Return New AlternativeProducts().AlternativeList.FindAll(Function(n) n.MainProductId = If(_ParentProduct = 0, _ProductId, _ParentProduct))
            End Get
        End Property

        ''' <summary>
        ''' Like the price, review and focus lists below, this builds a helper instance, takes its
        ''' full list and filters it by this product's own id on every access.
        ''' </summary>
        Public ReadOnly Property ProductRecommendation As List(Of ProductRecommend)
            Get
                Dim tmpSub As New ProductRecommend
                Return tmpSub.ProductRecommendation.FindAll(Function(n) n.ProductId = _ProductId)
            End Get
        End Property

        Public ReadOnly Property ProductPricesStafflade As List(Of ProductPriceStafflade)
            Get
                Return New ProductPriceStafflade().ProductPricesStafflade.FindAll(Function(n) n.ProductId = _ProductId)
            End Get
        End Property

        ''' <summary>
        ''' Averages the review grades and rounds to two decimals; for example, grades 4, 5 and 5
        ''' give 14 / 3 = 4.666… and then 4.67. No reviews gives 0. ProductReviews is computed, so
        ''' each use here filters the review list again.
        ''' </summary>
        Public ReadOnly Property ProductReviewGrade As Double
            Get
                Dim tmpTot As Double = 0
                If ProductReviews.Count > 0 Then
                    For Each tmpSub As ProductReview In ProductReviews
                        tmpTot += tmpSub.Grade
                    Next
                    Return Math.Round(tmpTot / ProductReviews.Count, 2)
                Else
                    Return 0
                End If
            End Get
        End Property

        Public ReadOnly Property ProductReviews As List(Of ProductReview)
            Get
                Dim tmpSub As New ProductReview
                Return tmpSub.ProductReviews.FindAll(Function(n) n.ProductId = _ProductId)
            End Get
        End Property

        Public ReadOnly Property ProductsInFocus As List(Of ProductInFocus)
            Get
                Return New ProductInFocus().Products.FindAll(Function(n) n.ProductId = _ProductId)
            End Get
        End Property

        ''' <summary>
        ''' Returns the attributes of the product's main category that are either general (ProductId
        ''' 0) or set for this product. Accessing it forces MainCategory to load.
        ''' </summary>
        Public ReadOnly Property ProductAttributes As List(Of ProductAttribute)
            Get
                Return New ProductAttribute().Attributes.FindAll(Function(n) n.CategoryId = MainCategory.CategoryId And (n.ProductId = 0 Or n.ProductId = _ProductId))
            End Get
        End Property

        ''' <summary>
        ''' A content tab whose Connection text lists the categories, products or all products it
        ''' applies to.
        ''' </summary>
        <Serializable()> Public Class ProductTabs

#Region "Enums"

            Enum tType
                Tab
            End Enum

#End Region

#Region "Variables"

            Private tData As New Provider.DataProvider

#End Region

#Region "Properties"

            Public Property TabId As Integer = 0
            Public Property Name As String = ""
            Public Property Subject As String = ""
            Public Property LanguageId As Integer = 0
            Public Property TypeId As tType = tType.Tab
            Public Property Description As String = ""
            Public Property Connection As String = ""
            ''' <summary>
            ''' Parses Connection once per instance into entries separated by ';', each written as
            ''' type,id. For example, "2,15;3,42;" gives (Category, 15) and (Product, 42), and the
            ''' empty trailing entry is skipped. Changes to Connection after the first parse are not
            ''' reflected.
            ''' </summary>
            Public ReadOnly Property ConnectionList As List(Of ConnectionStruct)
                Get
                    If _ConnectionList Is Nothing Then
                        _ConnectionList = New List(Of ConnectionStruct)
                        If _Connection.Length > 0 Then
                            For Each conStr As String In _Connection.Split(";")
                                If conStr.Length > 0 Then _ConnectionList.Add(New ConnectionStruct With {.Type = conStr.Split(",")(0), .Id = conStr.Split(",")(1)})
                            Next
                        End If
                    End If
                    Return _ConnectionList
                End Get
            End Property
            Private _ConnectionList As List(Of ConnectionStruct) = Nothing
            Public Structure ConnectionStruct
                Public Property Type As ConnectionType
                Public Property Id As Integer
            End Structure
            ''' <summary>
            ''' The numeric values are the type codes used in the Connection text.
            ''' </summary>
            Public Enum ConnectionType
                All = 1
                Category = 2
                Product = 3
            End Enum
            Public Property Sort As Integer = 1
            Public Property Active As Boolean = True

#End Region

#Region "Constructors"

            Sub New()
                'Clears cache due to list creation (adding some missing data)
                Call New Functions.Control().CheckCache()
            End Sub

#End Region

#Region "Functions"

            ''' <summary>
            ''' Loads active tabs only, ordered by Sort, Subject and id, caches them under their own
            ''' key and returns the cached list.
            ''' </summary>
            Public ReadOnly Property TabsList As List(Of ProductTabs)
                Get
                    Dim tStep As Integer = 0
                    Try
                        tStep = 10
                        If HttpContext.Current.Cache("DataTypes.Webshop.Product.ProductTabs") Is Nothing Then

                            tStep = 20
                            '===============================================================
                            'Connection
                            '===============================================================
                            tData.SetConnection(Provider.DataProvider.ConnectionType.Customer)
                            tData.objConn.Open()
                            '===============================================================

                            '===============================================================
                            'SQL query
                            '===============================================================
                            Dim strSQL As String = "SELECT id, DateCreate, DateUpdate, Name, Subject, LanguageId, Type, Description, Connection, Sort, Active " &
                                "FROM tbl_Webshop_Products_Tabs " &
                                "WHERE (Active = 1) " &
                                "ORDER BY Sort, Subject, id "
                            tStep = 50

                            Dim dph As New SqlDataAdapter(strSQL, tData.objConn)
                            Dim ds As New DataSet()
                            dph.Fill(ds, "tblResult")
                            dph.Dispose()
                            tData.objConn.Close()
                            '===============================================================

                            tStep = 100
                            '===============================================================
                            'Result
                            '===============================================================
                            Dim _tmpList = New List(Of ProductTabs)
                            For Each tRow As DataRow In ds.Tables(0).Rows
                                Dim tmpSub As New ProductTabs
                                With tmpSub
                                    .TabId = tRow("id")
                                    .Name = tRow("Name")
                                    .Subject = tRow("Subject")
                                    .LanguageId = tRow("LanguageId")
                                    ' The integer Type column is converted to tType, which names
                                    ' only Tab.
                                    .TypeId = tRow("Type")
                                    .Description = tRow("Description")
                                    .Connection = tRow("Connection")
                                    .Sort = tRow("Sort")
                                    .Active = tRow("Active")
                                End With
                                _tmpList.Add(tmpSub)
                                tmpSub = Nothing
                            Next
                            '===============================================================

                            '===============================================================
                            'Return result
                            '===============================================================
                            'Sets cache (It does not expire automatically)
                            HttpContext.Current.Cache.Insert("DataTypes.Webshop.Product.ProductTabs", _tmpList, Nothing, Cache.NoAbsoluteExpiration, Functions.Control.CacheExpire)
                            '===============================================================
                        End If

                        tStep = 200
                        '===============================================================
                        'Return result
                        '===============================================================
                        Return CType(HttpContext.Current.Cache("DataTypes.Webshop.Product.ProductTabs"), List(Of ProductTabs))
                        '===============================================================
                    Catch ex As Exception
                        Throw New Exception("Unable to fill list with data from database (DataTypes.Webshop.Product.ProductTabs.TabsList) [" & tStep & "] " & ex.Message, ex)
                    Finally
                        tData.objConn.Close()
                    End Try
                End Get
            End Property

#End Region

        End Class

#End Region

#Region "Enums"

        ''' <summary>
        ''' Values match the numbers stored in the DiscountType column.
        ''' </summary>
        Public Enum eDiscountType
            Percent = 0
            Sum = 1
        End Enum

        ''' <summary>
        ''' Values match the numbers stored in the StockStatus column, so renumbering them would
        ''' misread stored rows.
        ''' </summary>
        Public Enum eStockStatus
            None = 0
            OutOfStock = 1
            OrderProduct = 2
            DeliveryOneToThreeDays = 3
            DeliveryTwoToFourDays = 4
            DeliverySevenDays = 5
            AdvanceBooking = 6
            Expired = 7
            OutOfStockUntilFurtherNotice = 8
        End Enum

#End Region

    End Class

End Namespace
