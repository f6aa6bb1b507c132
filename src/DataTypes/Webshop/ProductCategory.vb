' Loads and caches the links between webshop products and categories, and resolves the main
' category of one product. ProductCategories and ProductMainCategory each query the customer
' database through this instance's tData connection only when their ASP.NET cache entry is
' missing. They then store the result with a sliding expiry taken from
' Functions.Control.CacheExpire, so later calls on any instance read the shared cached data.
' ProductMainCategory needs ProductId set first, and ProductText.MainCategoryId relies on it to
' choose a product's category for URLs.
Imports System.Web
Imports System.Web.HttpContext
Imports System.Web.Caching
Imports System.Data.SqlClient

Namespace DataTypes.Webshop
    <Serializable()> _
    Public Class ProductCategory
        ''' <summary>
        ''' Data provider whose connection both list properties open for their query and close
        ''' again, both straight after the fill and in their Finally blocks.
        ''' </summary>
        Private tData As New QuasaDex.Provider.DataProvider
        Private _id As Integer
        Private _ProductId As Integer
        Private _CategoryId As Integer
        Private _MainCategory As Boolean

        ''' <summary>
        ''' Runs CheckCache on every new instance, including each row object that ProductCategories
        ''' creates while filling its list.
        ''' </summary>
        Sub New()
            Dim tFunc As New QuasaDex.Functions.Control
            tFunc.CheckCache()
        End Sub

        ''' <summary>
        ''' The ID of the ProductCategory
        ''' </summary>
        Public Property Id() As Integer
            Get
                Return _id
            End Get
            Set(ByVal value As Integer)
                _id = value
            End Set
        End Property

        ''' <summary>
        ''' The product that is linked
        ''' </summary>
        Public Property ProductId() As Integer
            Get
                Return _ProductId
            End Get
            Set(ByVal value As Integer)
                _ProductId = value
            End Set
        End Property

        ''' <summary>
        ''' The category that is linked
        ''' </summary>
        Public Property CategoryId() As Integer
            Get
                Return _CategoryId
            End Get
            Set(ByVal value As Integer)
                _CategoryId = value
            End Set
        End Property

        ''' <summary>
        ''' Indicates if this category should be seen as the main category for the product
        ''' </summary>
        Public Property MainCategory() As Boolean
            Get
                Return _MainCategory
            End Get
            Set(ByVal value As Boolean)
                _MainCategory = value
            End Set
        End Property

        ''' <summary>
        ''' List of all ProductCategories
        ''' </summary>
        ''' <returns>List of ProductCategory</returns>
        Public ReadOnly Property ProductCategories() As List(Of ProductCategory)
            Get
                ' iStep records the phase reached (1 open, 2 query, 3 mapping, 4 caching) and goes
                ' into the error message so a failure can be placed.
                Dim iStep As Integer = 0
                Try
                    ' The database is queried only when the shared cache entry is missing;
                    ' otherwise the cached list is returned, and because it is the same list
                    ' object, changes made to its items are seen by later callers.
                    If Current.Cache("DataTypes.Webshop.ProductCategory") Is Nothing Then
                        iStep = 1
                        tData.SetConnection(Provider.DataProvider.ConnectionType.Customer)
                        tData.objConn.Open()

                        iStep = 2
                        ' The WHERE on Active rejects rows whose joined product is missing, since
                        ' its Active is NULL there, so despite the outer join only links to
                        ' existing active products are listed.
                        Dim strSQL As String = "SELECT " & _
                        "tbl_Webshop_Products_Category.id, " & _
                        "tbl_Webshop_Products_Category.ProductId, " & _
                        "tbl_Webshop_Products_Category.CategoryId, " & _
                        "tbl_Webshop_Products_Category.MainCategory " & _
                        "FROM tbl_Webshop_Products_Category " & _
                        "LEFT OUTER JOIN tbl_Webshop_Products ON tbl_Webshop_Products_Category.ProductId = tbl_Webshop_Products.id " & _
                        "WHERE (tbl_Webshop_Products.Active = 1)"
                        Dim tAdapter As New SqlDataAdapter(strSQL, tData.objConn)
                        Dim tDataset As New DataSet()
                        ' Fill buffers all rows in memory so the connection can be closed before
                        ' the rows are mapped.
                        tAdapter.Fill(tDataset, "tblResult")
                        tAdapter.Dispose()
                        tData.objConn.Close()

                        iStep = 3
                        Dim oCollection As New List(Of ProductCategory)
                        For Each objRow As DataRow In tDataset.Tables(0).Rows
                            Dim oReturn As New ProductCategory
                            ' Each column is cast directly; a NULL value fails the cast and
                            ' surfaces as the wrapped exception with step 3.
                            oReturn.Id = CType(objRow("id"), Integer)
                            oReturn.ProductId = CType(objRow("ProductId"), Integer)
                            oReturn.CategoryId = CType(objRow("CategoryId"), Integer)
                            oReturn.MainCategory = CType(objRow("MainCategory"), Boolean)
                            oCollection.Add(oReturn)
                        Next objRow

                        iStep = 4
                        ' No absolute expiry: the entry lives until it goes unused for the
                        ' CacheExpire interval or the cache drops it.
                        Current.Cache.Insert("DataTypes.Webshop.ProductCategory", oCollection, Nothing, _
                            Caching.Cache.NoAbsoluteExpiration, Functions.Control.CacheExpire)
                    End If

                    ' The result is read back from the cache rather than from oCollection, so the
                    ' miss path and the hit path return the same way.
                    Return CType(Current.Cache("DataTypes.Webshop.ProductCategory"), List(Of ProductCategory))
                Catch ex As Exception
                    ' Rethrows with the step number and the original message, keeping the original
                    ' exception as InnerException.
                    Throw New Exception("Unable to fill list with data from database (DataTypes.Webshop.ProductCategory.ProductCategories) [" & iStep & "] " & ex.Message, ex)
                Finally
                    ' Closes the connection when a step after Open throws; the explicit Close
                    ' above covers the normal path.
                    tData.objConn.Close()
                End Try
            End Get
        End Property

        ''' <summary>
        ''' The main category for the product
        ''' </summary>
        Protected Friend ReadOnly Property ProductMainCategory() As ProductCategory
            Get
                Dim iStep As Integer = 0
                Try
                    iStep = 10
                    ' Caches one DataTable for all active products rather than a single row, so
                    ' later lookups for any product only run Select against it.
                    If Current.Cache("DataTypes.Webshop.ProductCategory.ProductMainCategory") Is Nothing Then
                        iStep = 20
                        tData.SetConnection(Provider.DataProvider.ConnectionType.Customer)
                        tData.objConn.Open()

                        iStep = 30
                        ' c1 is the product's own main-category link and c2 that of its
                        ' ParentProduct; both are outer joins, so products lacking either still
                        ' appear with NULLs. A product with more than one main-category link
                        ' yields several rows.
                        Dim strSQL As String = "SELECT p1.id, c1.CategoryId, c2.CategoryId AS ParentCategoryId FROM " & _
                            "tbl_Webshop_Products AS p1 LEFT OUTER JOIN " & _
                            "(SELECT ProductId, CategoryId, MainCategory FROM tbl_Webshop_Products_Category AS tbl_Webshop_Products_Category_1 WHERE (MainCategory = 1)) AS c2 ON p1.ParentProduct = c2.ProductId LEFT OUTER JOIN " & _
                            "(SELECT ProductId, CategoryId, MainCategory FROM tbl_Webshop_Products_Category WHERE (MainCategory = 1)) AS c1 ON p1.id = c1.ProductId WHERE (p1.Active = 1) "
                        Dim tAdapter As New SqlDataAdapter(strSQL, tData.objConn)
                        Dim tDataset As New DataSet()
                        tAdapter.Fill(tDataset, "tblResult")
                        tAdapter.Dispose()
                        tData.objConn.Close()

                        iStep = 40
                        Current.Cache.Insert("DataTypes.Webshop.ProductCategory.ProductMainCategory", tDataset.Tables(0), Nothing, _
                            Caching.Cache.NoAbsoluteExpiration, Functions.Control.CacheExpire)
                    End If

                    iStep = 50
                    ' Requires ProductId to be set first. First throws when no active row has this
                    ' id, which lands in the Catch with step 50 and the product id.
                    Dim objRow As DataRow = CType(Current.Cache("DataTypes.Webshop.ProductCategory.ProductMainCategory"), DataTable).Select("id=" & _ProductId).First

                    iStep = 60
                    ' The parent's main category wins over the product's own, then 0. Example:
                    ' product 12 with ParentProduct 5, where 5 has main category 3 and 12 has 8,
                    ' gives 3; without a parent it gives 8; with neither link it gives 0. Id stays
                    ' 0.
                    Return New ProductCategory With {.ProductId = CType(objRow("id"), Integer), .MainCategory = True, .CategoryId = CType(If(Not IsDBNull(objRow("ParentCategoryId")), objRow("ParentCategoryId"), If(Not IsDBNull(objRow("CategoryId")), objRow("CategoryId"), 0)), Integer)}
                Catch ex As Exception
                    Throw New Exception("Unable to retrive maincategory (DataTypes.Webshop.ProductCategory.ProductMainCategory) [P: " & _ProductId & "] [" & iStep & "] " & ex.Message, ex)
                Finally
                    tData.objConn.Close()
                End Try
            End Get
        End Property

        ''' <summary>
        ''' The category
        ''' </summary>
        Public ReadOnly Property CategoryData() As QuasaDex.DataTypes.Webshop.Category
            Get
                ' Builds a new Category only to reach its Categories list and picks the entry
                ' whose CategoryId equals this link's CategoryId.
                Return New QuasaDex.DataTypes.Webshop.Category().Categories.Find(Function(n As QuasaDex.DataTypes.Webshop.Category) n.CategoryId = _CategoryId)
            End Get
        End Property

    End Class
End Namespace
