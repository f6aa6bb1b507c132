' Loads quantity-based price tiers for active products and caches them for the whole application.
' Each instance is one tier, pairing a product id with a quantity (ProductsNo) and a price.
' ProductPricesStafflade runs one joined query on a cache miss, turns each row into an instance,
' and keeps the list in the ASP.NET cache under a fixed key. Later calls return that same list
' until the entry expires.
Imports System.ComponentModel
Imports System.Web
Imports QuasaDex.Provider
Imports QuasaDex.Functions
Imports QuasaDex.Handlers
Imports System.Web.Caching
Imports Functions3DG


Namespace DataTypes.Webshop

    <Serializable> _
    Public Class ProductPriceStafflade
        Private tData As DataProvider = New DataProvider

        Private _Id As Integer
        Private _ProductId As Integer
        ''' <summary>
        ''' Filled from the ProductsNo column of the tier table.
        ''' </summary>
        Private _ProductsNo As Integer
        Private _Price As Double
        Private _Temp As String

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

        Public Property ProductsNo() As Integer
            Get
                Return _ProductsNo
            End Get
            Set(ByVal value As Integer)
                _ProductsNo = value
            End Set
        End Property

        Public Property Price() As Double
            Get
                Return _Price
            End Get
            Set(ByVal value As Double)
                _Price = value
            End Set
        End Property

        Public Property Temp() As String
            Get
                Return _Temp
            End Get
            Set(ByVal value As String)
                _Temp = value
            End Set
        End Property

        ''' <summary>
        ''' A product can have several tiers, so callers filter this list by ProductId. The query
        ''' does not order the rows.
        ''' </summary>
        Public ReadOnly Property ProductPricesStafflade() As List(Of ProductPriceStafflade)
            Get
                Dim iProcessStep As Integer = 0
                Try
                    Dim oCached As List(Of ProductPriceStafflade) = CType(HttpContext.Current.Cache("DataTypes.Webshop.ProductPriceStafflade"), List(Of ProductPriceStafflade))
                    If oCached Is Nothing Then
                        iProcessStep = 1
                        tData.SetConnection(DataProvider.ConnectionType.Customer)
                        tData.objConn.Open()

                        iProcessStep = 2
                        ' The inner join keeps only tiers whose product exists and has Active = 1;
                        ' tiers of inactive products never reach the cache.
                        Dim sSQL As String = "SELECT tbl_Webshop_Products_Price_Stafflade.id, tbl_Webshop_Products_Price_Stafflade.ProductId, tbl_Webshop_Products_Price_Stafflade.ProductsNo, tbl_Webshop_Products_Price_Stafflade.Price " &
                                             "FROM tbl_Webshop_Products_Price_Stafflade INNER JOIN tbl_Webshop_Products ON tbl_Webshop_Products_Price_Stafflade.ProductId = tbl_Webshop_Products.id WHERE (tbl_Webshop_Products.Active = 1)"
                        Dim tAdapter As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter(sSQL, tData.objConn)
                        Dim tDS As DataSet = New DataSet
                        tAdapter.Fill(tDS, "tblResult")
                        tAdapter.Dispose()
                        tData.objConn.Close()
                        iProcessStep = 3

                        Dim oList As New List(Of ProductPriceStafflade)
                        For Each oRow As DataRow In tDS.Tables(0).Rows
                            Dim oData As New ProductPriceStafflade
                            oData.Id = oRow("id")
                            oData.ProductId = oRow("ProductId")
                            oData.ProductsNo = oRow("ProductsNo")
                            ' The database value is converted implicitly to Double; a DBNull price
                            ' raises a cast error reported as step 3.
                            oData.Price = oRow("Price")

                            oList.Add(oData)
                        Next
                        iProcessStep = 4

                        ' Cached with no absolute expiry and Control.CacheExpire as the sliding
                        ' window.
                        HttpContext.Current.Cache.Insert("DataTypes.Webshop.ProductPriceStafflade", oList, Nothing, System.Web.Caching.Cache.NoAbsoluteExpiration, Control.CacheExpire)
                        oCached = oList
                    End If

                    Return oCached
                Catch ex As Exception
                    ' Wraps any failure with the step reached (1 to 4) and keeps the original
                    ' exception as InnerException.
                    Throw New Exception("Unable to fill list with data from database (DataTypes.Webshop.ProductPriceStafflade.ProductPricesStafflade) [" & iProcessStep & "] " & ex.Message, ex)
                Finally
                    tData.objConn.Close()
                End Try

            End Get
        End Property

    End Class
End Namespace
