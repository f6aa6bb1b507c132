' Loads the "in focus" flags for products (new, offer, fixed, bestseller, recommend) and caches
' them for the whole application. Each instance is one flag row tied to a product id. Products
' queries the focus table joined to the product table on a cache miss, maps each row, and stores
' the list under a fixed cache key. Later calls return that same list until the cache entry
' expires.
Imports System.ComponentModel
Imports System.Web
Imports QuasaDex.Provider
Imports QuasaDex.Functions
Imports QuasaDex.Handlers
Imports System.Web.Caching
Imports Functions3DG


Namespace DataTypes.Webshop

    <Serializable> _
    Public Class ProductInFocus
        Private tData As DataProvider = New DataProvider

        Private _Id As Integer = 0
        Private _ProductId As Integer = 0
        Private _NewProduct As Boolean = False
        Private _Offer As Boolean = False
        Private _Fixed As Boolean = False
        ''' <summary>
        ''' Bestseller defaults to True while the other flags default to False. This only affects
        ''' instances built in code, because loaded rows set every flag.
        ''' </summary>
        Private _Bestseller As Boolean = True
        Private _Recommend As Boolean = False

        Public Property Id() As Integer
            Get
                Return _Id
            End Get
            Set(ByVal value As Integer)
                _Id = value
            End Set
        End Property

        Public Property ProductId() As Integer
            Get
                Return _ProductId
            End Get
            Set(ByVal value As Integer)
                _ProductId = value
            End Set
        End Property

        Public Property NewProduct() As Boolean
            Get
                Return _NewProduct
            End Get
            Set(ByVal value As Boolean)
                _NewProduct = value
            End Set
        End Property

        Public Property Offer() As Boolean
            Get
                Return _Offer
            End Get
            Set(ByVal value As Boolean)
                _Offer = value
            End Set
        End Property

        Public Property Fixed() As Boolean
            Get
                Return _Fixed
            End Get
            Set(ByVal value As Boolean)
                _Fixed = value
            End Set
        End Property

        Public Property Bestseller() As Boolean
            Get
                Return _Bestseller
            End Get
            Set(ByVal value As Boolean)
                _Bestseller = value
            End Set
        End Property

        Public Property Recommend() As Boolean
            Get
                Return _Recommend
            End Get
            Set(ByVal value As Boolean)
                _Recommend = value
            End Set
        End Property

        ''' <summary>
        ''' Instance property that returns the application-wide list; the getter does not depend on
        ''' this instance's own flag values.
        ''' </summary>
        Public ReadOnly Property Products() As List(Of ProductInFocus)
            Get
                Dim iProcessStep As Integer = 0
                Try
                    Dim oCached As List(Of ProductInFocus) = CType(HttpContext.Current.Cache("DataTypes.Webshop.ProductInFocus"), List(Of ProductInFocus))
                    If oCached Is Nothing Then
                        iProcessStep = 10
                        tData.SetConnection(DataProvider.ConnectionType.Customer)
                        tData.objConn.Open()

                        iProcessStep = 20

                        ' Because the WHERE clause tests tbl_Webshop_Products.Active = 1, focus
                        ' rows whose product is missing or inactive are excluded despite the outer
                        ' join.
                        Dim sSQL As String = "SELECT tbl_Webshop_Products_InFocus.id, tbl_Webshop_Products_InFocus.Product, tbl_Webshop_Products_InFocus.Offer, " & _
                                  "tbl_Webshop_Products_InFocus.New, tbl_Webshop_Products_InFocus.Fixed, tbl_Webshop_Products_InFocus.Bestseller, tbl_Webshop_Products_InFocus.Recommend " & _
                                  "FROM tbl_Webshop_Products_InFocus LEFT OUTER JOIN tbl_Webshop_Products ON tbl_Webshop_Products_InFocus.Product = tbl_Webshop_Products.id WHERE (tbl_Webshop_Products.Active = 1) "
                        Dim tAdapter As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter(sSQL, tData.objConn)
                        Dim tDS As DataSet = New DataSet
                        tAdapter.Fill(tDS, "tblResult")
                        tAdapter.Dispose()
                        tData.objConn.Close()
                        iProcessStep = 30

                        Dim oList As New List(Of ProductInFocus)
                        For Each oRow As DataRow In tDS.Tables(0).Rows
                            Dim oData As New ProductInFocus
                            oData.Id = oRow("id")
                            ' The Product column fills ProductId, and the New column fills
                            ' NewProduct.
                            oData.ProductId = oRow("Product")
                            oData.Offer = oRow("Offer")
                            oData.NewProduct = oRow("New")
                            oData.Fixed = oRow("Fixed")
                            oData.Bestseller = oRow("Bestseller")
                            oData.Recommend = oRow("Recommend")

                            oList.Add(oData)
                        Next
                        iProcessStep = 40

                        ' Cached with no absolute expiry and Control.CacheExpire as the sliding
                        ' window; a later read that finds the entry gone reloads from the
                        ' database.
                        HttpContext.Current.Cache.Insert("DataTypes.Webshop.ProductInFocus", oList, Nothing, System.Web.Caching.Cache.NoAbsoluteExpiration, Control.CacheExpire)
                        oCached = oList
                    End If

                    Return oCached
                Catch ex As Exception
                    ' The step in brackets is 10, 20, 30 or 40 here, marking connect, query, row
                    ' mapping or caching.
                    Throw New Exception("Unable to fill list with data from database (DataTypes.Webshop.ProductInFocus.Products) [" & iProcessStep & "] " & ex.Message, ex)
                Finally
                    tData.objConn.Close()
                End Try
            End Get
        End Property
    End Class

End Namespace
