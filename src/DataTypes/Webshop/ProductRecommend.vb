' Loads product recommendation pairs, each a product and a product recommended with it, into a
' cached list. The customer database is queried only when the cache entry is missing. The list is
' then shared by every instance until its sliding expiry passes.
Imports System.Web
Imports System.Web.HttpContext
Imports System.Web.Caching
Imports System.Data.SqlClient

Namespace DataTypes.Webshop
    <Serializable()> _
    Public Class ProductRecommend
        Private tData As New QuasaDex.Provider.DataProvider
        Private _Id As Integer
        Private _ProductId As Integer
        ''' <summary>
        ''' Id of the product recommended alongside ProductId.
        ''' </summary>
        Private _RecommendId As Integer

        ''' <summary>
        ''' The ID of the ProductRecommend
        ''' </summary>
        Public Property Id() As Integer
            Get
                Return _Id
            End Get
            Set(ByVal value As Integer)
                _Id = value
            End Set
        End Property

        ''' <summary>
        ''' The product ID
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
        ''' The related (recommend) product Id
        ''' </summary>
        Public Property RecommendId() As Integer
            Get
                Return _RecommendId
            End Get
            Set(ByVal value As Integer)
                _RecommendId = value
            End Set
        End Property

        ''' <summary>
        ''' List with product recommendations
        ''' </summary>
        ''' <returns>List(Of ProductRecommend)</returns>
        Public ReadOnly Property ProductRecommendation() As List(Of ProductRecommend)
            Get
                Dim iStep As Integer = 0
                Try
                    ' Cache read once into a local, so the value checked is the value returned.
                    Dim oCached As List(Of ProductRecommend) = CType(Current.Cache("DataTypes.Webshop.ProductRecommend"), List(Of ProductRecommend))
                    If oCached Is Nothing Then
                        iStep = 1
                        tData.SetConnection(Provider.DataProvider.ConnectionType.Customer)
                        tData.objConn.Open()

                        iStep = 2
                        ' tbl_Webshop_Products is joined twice, as tbl_Webshop_Products_1 for the
                        ' recommended product and plainly for the source product. The WHERE needs
                        ' both to be active, so a pair is dropped when either side is inactive or
                        ' missing. Example: product 7 recommending inactive product 9 is not
                        ' listed.
                        Dim strSQL As String = "SELECT tbl_Webshop_Products_Recommend.id, tbl_Webshop_Products_Recommend.ProductId, tbl_Webshop_Products_Recommend.RecommendId " & _
                        "FROM tbl_Webshop_Products_Recommend LEFT OUTER JOIN tbl_Webshop_Products AS tbl_Webshop_Products_1 ON tbl_Webshop_Products_Recommend.RecommendId = tbl_Webshop_Products_1.id LEFT OUTER JOIN tbl_Webshop_Products ON tbl_Webshop_Products_Recommend.ProductId = tbl_Webshop_Products.id " & _
                        "WHERE (tbl_Webshop_Products.Active = 1) AND (tbl_Webshop_Products_1.Active = 1)"
                        Dim tAdapter As New SqlDataAdapter(strSQL, tData.objConn)
                        Dim tDataset As New DataSet()
                        ' Fill buffers every row so the connection can be closed before mapping.
                        tAdapter.Fill(tDataset, "tblResult")
                        tAdapter.Dispose()
                        tData.objConn.Close()

                        iStep = 3
                        Dim oCollection As New List(Of ProductRecommend)
                        For Each objRow As DataRow In tDataset.Tables(0).Rows
                            Dim oProductrecommendText As New ProductRecommend
                            oProductrecommendText.Id = CType(objRow("id"), Integer)
                            oProductrecommendText.ProductId = CType(objRow("ProductId"), Integer)
                            ' Direct casts; a NULL id fails here and is reported as step 3.
                            oProductrecommendText.RecommendId = CType(objRow("RecommendId"), Integer)
                            oCollection.Add(oProductrecommendText)
                        Next objRow

                        iStep = 4
                        ' Kept with no absolute expiry and the sliding CacheExpire interval.
                        Current.Cache.Insert("DataTypes.Webshop.ProductRecommend", oCollection, Nothing, _
                            Caching.Cache.NoAbsoluteExpiration, Functions.Control.CacheExpire)
                        oCached = oCollection
                    End If

                    Return oCached
                Catch ex As Exception
                    ' The step in the message tells where it failed: 1 open, 2 query, 3 mapping, 4
                    ' caching.
                    Throw New Exception("Unable to fill list with data from database (DataTypes.Webshop.ProductRecommend.ProductRecommendation) [" & iStep & "] " & ex.Message, ex)
                Finally
                    ' Covers failures between Open and the explicit Close above.
                    tData.objConn.Close()
                End Try
            End Get
        End Property

    End Class
End Namespace
