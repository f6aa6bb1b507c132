' Represents product media files (images, documents and .mp4 videos) and loads every one that
' belongs to an active product into the ASP.NET application cache. ProductImages fills the list
' from a join of the image and product tables on a cache miss and stores it under a fixed key.
' Each item then chooses what to show through Thumbnail and Contents. Both check whether ImageFile
' ends in ".mp4" (ignoring case) and treat video files differently from others, so ImageFile must
' be set before either is read.
Imports System.ComponentModel
Imports System.Web
Imports QuasaDex.Provider
Imports QuasaDex.Functions
Imports QuasaDex.Handlers
Imports System.Web.Caching
Imports Functions3DG


Namespace DataTypes.Webshop

    <Serializable> _
    Public Class ProductImage
        Private tData As DataProvider = New DataProvider

        ''' <summary>
        ''' The value comes from the Document column of each image row.
        ''' </summary>
        Public Enum tImageType
            Image = 0
            Document = 1
        End Enum

        Private _Id As Integer
        Private _ProductId As Integer
        Private _ImageFile As String
        Private _ImageName As String
        Private _ImageType As tImageType
        Private _Sort As Integer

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

        Public Property ImageFile() As String
            Get
                Return _ImageFile
            End Get
            Set(ByVal value As String)
                _ImageFile = value
            End Set
        End Property

        Public Property ImageName() As String
            Get
                Return _ImageName
            End Get
            Set(ByVal value As String)
                _ImageName = value
            End Set
        End Property

        Public Property ImageType() As tImageType
            Get
                Return _ImageType
            End Get
            Set(ByVal value As tImageType)
                _ImageType = value
            End Set
        End Property

        Public Property Sort() As Integer
            Get
                Return _Sort
            End Get
            Set(ByVal value As Integer)
                _Sort = value
            End Set
        End Property

        Public ReadOnly Property ProductImages() As List(Of ProductImage)
            Get
                Dim iProcessStep As Integer = 0
                Try
                    ' The cache is tested here and read again at the return, so a hit skips the
                    ' database entirely.
                    If HttpContext.Current.Cache("DataTypes.Webshop.ProductImage") Is Nothing Then
                        iProcessStep = 10
                        tData.SetConnection(DataProvider.ConnectionType.Customer)
                        tData.objConn.Open()

                        iProcessStep = 20

                        ' The inner join keeps only images whose product exists and has Active =
                        ' 1. The image table's own columns supply the id, file paths, type and
                        ' sort order.
                        Dim sSQL As String = "SELECT tbl_Webshop_Products_Images.id, tbl_Webshop_Products_Images.Product, tbl_Webshop_Products_Images.Image, tbl_Webshop_Products_Images.FileName, tbl_Webshop_Products.Active, tbl_Webshop_Products_Images.Document, " & _
                                             "tbl_Webshop_Products_Images.Sort FROM tbl_Webshop_Products_Images INNER JOIN tbl_Webshop_Products ON tbl_Webshop_Products_Images.Product = tbl_Webshop_Products.id WHERE tbl_Webshop_Products.Active = 1"
                        Dim tAdapter As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter(sSQL, tData.objConn)
                        Dim tDS As DataSet = New DataSet
                        tAdapter.Fill(tDS, "tblResult")
                        tAdapter.Dispose()
                        tData.objConn.Close()
                        iProcessStep = 30

                        Dim oList As New List(Of ProductImage)
                        For Each oRow As DataRow In tDS.Tables(0).Rows
                            Dim oData As New ProductImage
                            oData.Id = oRow("id")
                            ' Column names differ from property names: Product fills ProductId,
                            ' Image fills ImageFile, and FileName fills ImageName.
                            oData.ProductId = oRow("Product")
                            oData.ImageFile = oRow("Image")
                            oData.ImageName = oRow("FileName")

                            ' The Document column is converted to tImageType by value, so 0 gives
                            ' Image and 1 gives Document.
                            oData.ImageType = oRow("Document")
                            oData.Sort = oRow("Sort")

                            oList.Add(oData)
                        Next
                        iProcessStep = 40

                        ' Same caching scheme as the other webshop lists: no absolute expiry, and
                        ' Control.CacheExpire as the sliding window.
                        HttpContext.Current.Cache.Insert("DataTypes.Webshop.ProductImage", oList, Nothing, System.Web.Caching.Cache.NoAbsoluteExpiration, Control.CacheExpire)
                    End If

                    ' Returns the cached object itself, so all callers share one list instance.
                    Return CType(HttpContext.Current.Cache("DataTypes.Webshop.ProductImage"), List(Of ProductImage))
                Catch ex As Exception
                    Throw New Exception("Unable to fill list with data from database (DataTypes.Webshop.ProductImage.ProductImages) [" & iProcessStep & "] " & ex.Message, ex)
                Finally
                    tData.objConn.Close()
                End Try
            End Get
        End Property

        ''' <summary>
        ''' For a video, this looks for a sibling PNG named after the file with "_thumb" added. For
        ''' example, "media/clip.mp4" is checked as "&lt;app root&gt;media\clip_thumb.png" on disk,
        ''' and "media/clip_thumb.png" is returned if that file exists. Non-video files are returned
        ''' unchanged as their own thumbnail.
        ''' </summary>
        Public ReadOnly Property Thumbnail As String
            Get
                If _ImageFile.ToLower.EndsWith(".mp4") Then
                    ' Substring drops the last four characters (".mp4"). Slashes become
                    ' backslashes only for the disk check; the returned URL keeps forward slashes.
                    If My.Computer.FileSystem.FileExists(HttpContext.Current.Request.PhysicalApplicationPath & (_ImageFile.Substring(0, _ImageFile.Length - 4) & "_thumb.png").Replace("/", "\")) Then
                        Return _ImageFile.Substring(0, _ImageFile.Length - 4) & "_thumb.png"
                    Else
                        ' A generic film icon is used when a video has no generated thumbnail.
                        Return "images/webshop/film.png"
                    End If
                Else
                    Return _ImageFile
                End If
            End Get
        End Property

        ''' <summary>
        ''' For videos, this returns the markup built by Tikthok.CreatePlayVideo in the requested
        ''' language; for any other file it returns the file path as is.
        ''' </summary>
        Public ReadOnly Property Contents(TikthokLanguage As tLanguages) As String
            Get
                If _ImageFile.ToLower.EndsWith(".mp4") Then
                    Dim tFunction As Functions.Tikthok = New Functions.Tikthok
                    ' For "media/clip.mp4", the first argument is "media/clip.png" (extension
                    ' replaced, with no "_thumb" suffix) and the second is the video path itself.
                    Dim sVideoResult As String = tFunction.CreatePlayVideo(_ImageFile.Substring(0, _ImageFile.Length - 4) & ".png", _ImageFile, TikthokLanguage)

                    Return sVideoResult
                Else
                    Return _ImageFile
                End If
            End Get
        End Property
    End Class
End Namespace
