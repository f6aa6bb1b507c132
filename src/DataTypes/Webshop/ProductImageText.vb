' Loads the captions of product images, each tied to one image and one language, into a cached
' list that ProductImage.ProductImageTexts filters by image. The query runs against the customer
' database only when the cache entry is missing. The list is then kept under a sliding expiry and
' shared by all instances.
Imports System.Web
Imports System.Web.HttpContext
Imports System.Web.Caching
Imports System.Data.SqlClient

Namespace DataTypes.Webshop
    <Serializable()> _
    Public Class ProductImageText
        ''' <summary>
        ''' Connection source used only on a cache miss in ProductImageTexts.
        ''' </summary>
        Private tData As New QuasaDex.Provider.DataProvider
        Private _id As Integer
        Private _ImageId As Integer
        ''' <summary>
        ''' Language id as stored; this class does not filter by it, so callers choose the language.
        ''' </summary>
        Private _Language As Integer
        Private _Text As String

        ''' <summary>
        ''' The ID of the ProductImageText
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
        ''' The image ID
        ''' </summary>
        Public Property ImageId() As Integer
            Get
                Return _ImageId
            End Get
            Set(ByVal value As Integer)
                _ImageId = value
            End Set
        End Property

        ''' <summary>
        ''' The language ID
        ''' </summary>
        Public Property Language() As Integer
            Get
                Return _Language
            End Get
            Set(ByVal value As Integer)
                _Language = value
            End Set
        End Property

        ''' <summary>
        ''' Description
        ''' </summary>
        Public Property Text() As String
            Get
                Return _Text
            End Get
            Set(ByVal value As String)
                _Text = value
            End Set
        End Property

        ''' <summary>
        ''' List with product image texts
        ''' </summary>
        ''' <returns>List(Of ProductImageText)</returns>
        Public ReadOnly Property ProductImageTexts() As List(Of ProductImageText)
            Get
                Dim iStep As Integer = 0
                Try
                    ' Single cache read into a local, so the reference returned is the one that
                    ' was checked or built.
                    Dim oCached As List(Of ProductImageText) = CType(Current.Cache("DataTypes.Webshop.ProductImageText"), List(Of ProductImageText))
                    If oCached Is Nothing Then
                        iStep = 1
                        tData.SetConnection(Provider.DataProvider.ConnectionType.Customer)
                        tData.objConn.Open()

                        iStep = 2
                        ' The joins run from text to image to product; because the WHERE needs
                        ' Active = 1, texts whose image or product is missing or inactive are
                        ' dropped, so only texts of active products reach the list.
                        Dim strSQL As String = "SELECT tbl_Webshop_Products_Image_Text.id, tbl_Webshop_Products_Image_Text.ImageId, tbl_Webshop_Products_Image_Text.Language, tbl_Webshop_Products_Image_Text.Description " & _
                            "FROM tbl_Webshop_Products RIGHT OUTER JOIN tbl_Webshop_Products_Image ON tbl_Webshop_Products.id = tbl_Webshop_Products_Image.Product RIGHT OUTER JOIN tbl_Webshop_Products_Image_Text ON tbl_Webshop_Products_Image.id = tbl_Webshop_Products_Image_Text.ImageId " & _
                            "WHERE (tbl_Webshop_Products.Active = 1)"
                        Dim tAdapter As New SqlDataAdapter(strSQL, tData.objConn)
                        Dim tDataset As New DataSet()
                        ' The whole result is buffered before the connection is closed.
                        tAdapter.Fill(tDataset, "tblResult")
                        tAdapter.Dispose()
                        tData.objConn.Close()

                        iStep = 3
                        Dim oCollection As New List(Of ProductImageText)
                        For Each objRow As DataRow In tDataset.Tables(0).Rows
                            Dim oProductimageText As New ProductImageText
                            oProductimageText.Id = CType(objRow("id"), Integer)
                            oProductimageText.ImageId = CType(objRow("ImageId"), Integer)
                            oProductimageText.Language = CType(objRow("Language"), Integer)
                            ' The Description column fills Text; a NULL in it, or in any other
                            ' column, fails the cast and is reported as step 3.
                            oProductimageText.Text = CType(objRow("Description"), String)
                            oCollection.Add(oProductimageText)
                        Next objRow

                        iStep = 4
                        ' No absolute expiry: the list stays until it is unused for the
                        ' CacheExpire interval.
                        Current.Cache.Insert("DataTypes.Webshop.ProductImageText", oCollection, Nothing, _
                            Caching.Cache.NoAbsoluteExpiration, Functions.Control.CacheExpire)
                        oCached = oCollection
                    End If

                    Return oCached
                Catch ex As Exception
                    ' The message carries the step: 0 cache read, 1 open, 2 query, 3 mapping, 4
                    ' caching.
                    Throw New Exception("Unable to fill list with data from database (DataTypes.Webshop.ProductImageText.ProductImageTexts) [" & iStep & "] " & ex.Message, ex)
                Finally
                    tData.objConn.Close()
                End Try
            End Get
        End Property

    End Class
End Namespace
