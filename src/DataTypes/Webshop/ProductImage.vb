' Loads the images of active webshop products into a cached list and links each image to its
' texts. ProductImages queries the customer database only when its cache entry is missing and
' keeps the list under a sliding expiry shared by all instances. ProductImageTexts takes the
' cached ProductImageText list and filters it by this image's Id, so Id must be set first.
Imports System.Web
Imports System.Web.HttpContext
Imports System.Web.Caching
Imports System.Data.SqlClient

Namespace DataTypes.Webshop
    <Serializable()> _
    Public Class ProductImage
        ''' <summary>
        ''' Opened and closed only inside ProductImages on a cache miss.
        ''' </summary>
        Private tData As New QuasaDex.Provider.DataProvider
        Private _id As Integer
        Private _Product As Integer
        Private _Image As String
        Private _Sort As Integer

        ''' <summary>
        ''' The ID of the ProductImage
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
        ''' The Product ID
        ''' </summary>
        Public Property Product() As Integer
            Get
                Return _Product
            End Get
            Set(ByVal value As Integer)
                _Product = value
            End Set
        End Property

        ''' <summary>
        ''' The Image filename
        ''' </summary>
        Public Property Image() As String
            Get
                Return _Image
            End Get
            Set(ByVal value As String)
                _Image = value
            End Set
        End Property

        ''' <summary>
        ''' Sortering
        ''' </summary>
        Public Property Sort() As Integer
            Get
                Return _Sort
            End Get
            Set(ByVal value As Integer)
                _Sort = value
            End Set
        End Property

        ''' <summary>
        ''' List with product images
        ''' </summary>
        ''' <returns>List(Of ProductImage)</returns>
        Public ReadOnly Property ProductImages() As List(Of ProductImage)
            Get
                Dim iStep As Integer = 0
                Try
                    ' Reads the cache entry once into a local, so the returned list is the one
                    ' just checked or just built, even if the entry is removed meanwhile.
                    Dim oCached As List(Of ProductImage) = CType(Current.Cache("DataTypes.Webshop.ProductImage"), List(Of ProductImage))
                    If oCached Is Nothing Then
                        iStep = 1
                        tData.SetConnection(Provider.DataProvider.ConnectionType.Customer)
                        tData.objConn.Open()

                        iStep = 2
                        ' Ordering by Product, Sort, then id keeps each product's images together
                        ' in display order, with id breaking ties of equal Sort; callers that
                        ' filter by product keep that order. The Active test drops images of
                        ' inactive or missing products.
                        Dim strSQL As String = "SELECT tbl_Webshop_Products_Image.id, tbl_Webshop_Products_Image.Product, tbl_Webshop_Products_Image.Image, tbl_Webshop_Products_Image.Sort FROM tbl_Webshop_Products_Image LEFT OUTER JOIN tbl_Webshop_Products ON tbl_Webshop_Products_Image.Product = tbl_Webshop_Products.id " & _
                        "WHERE (tbl_Webshop_Products.Active = 1) " & _
                        "ORDER BY tbl_Webshop_Products_Image.Product, tbl_Webshop_Products_Image.Sort, tbl_Webshop_Products_Image.id"
                        Dim tAdapter As New SqlDataAdapter(strSQL, tData.objConn)
                        Dim tDataset As New DataSet()
                        tAdapter.Fill(tDataset, "tblResult")
                        tAdapter.Dispose()
                        ' Closed here, before mapping; the Close in Finally handles failures after
                        ' Open.
                        tData.objConn.Close()

                        iStep = 3
                        Dim oCollection As New List(Of ProductImage)
                        For Each objRow As DataRow In tDataset.Tables(0).Rows
                            Dim oProductimage As New ProductImage
                            oProductimage.Id = CType(objRow("id"), Integer)
                            oProductimage.Product = CType(objRow("Product"), Integer)
                            ' Image and the other columns are cast directly, so a NULL value fails
                            ' at step 3 and is rethrown wrapped.
                            oProductimage.Image = CType(objRow("Image"), String)
                            oProductimage.Sort = CType(objRow("Sort"), Integer)
                            oCollection.Add(oProductimage)
                        Next objRow

                        iStep = 4
                        ' Stored with no absolute expiry and the sliding CacheExpire interval,
                        ' shared by every instance and request.
                        Current.Cache.Insert("DataTypes.Webshop.ProductImage", oCollection, Nothing, _
                            Caching.Cache.NoAbsoluteExpiration, Functions.Control.CacheExpire)
                        oCached = oCollection
                    End If

                    Return oCached
                Catch ex As Exception
                    ' Wraps the error with the step reached: 0 cache read, 1 open, 2 query, 3
                    ' mapping, 4 caching.
                    Throw New Exception("Unable to fill list with data from database (DataTypes.Webshop.ProductImage.ProductImages) [" & iStep & "] " & ex.Message, ex)
                Finally
                    tData.objConn.Close()
                End Try
            End Get
        End Property

        ''' <summary>
        ''' List with the texts of this image
        ''' </summary>
        ''' <returns>List(Of ProductImageText)</returns>
        Public ReadOnly Property ProductImageTexts() As List(Of ProductImageText)
            Get
                Dim objData As New ProductImageText()
                ' FindAll returns a new list, empty when the image has no texts; the texts come
                ' from the cached list built by ProductImageText.ProductImageTexts.
                Return (objData.ProductImageTexts.FindAll(Function(n As QuasaDex.DataTypes.Webshop.ProductImageText) n.ImageId = _id))
            End Get
        End Property

    End Class
End Namespace
