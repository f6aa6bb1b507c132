' Loads gallery images, gallery categories, gallery settings, image viewers, viewer images and
' per-language image texts from database tables into object lists. Each type doubles as a row
' object and as the way to fetch its whole table. On the first request, or after expiry, a list is
' read over a Customer connection, mapped row by row, stored in the ASP.NET application cache
' under a fixed key with Functions.Control.CacheExpire as sliding expiration, and returned. Later
' reads return that same cached object. Per-item lookups such as CategoryName,
' Images.ImageTextList and ImageViewer.ImagesList build a throwaway instance and filter its full
' cached list, so they share the cached entries. Every constructor calls CheckCache on a Control
' object before anything else runs.
Imports System.Data.SqlClient
Imports System.Web
Imports Functions3DG

Namespace DataTypes.SiteFunctions
    ''' <summary>
    ''' One row of tbl_Gallery. GalleryList on any instance, even an empty one, returns every
    ''' gallery row from the cache or the database.
    ''' </summary>
    <Serializable()>
    Public Class Gallery
        ''' <summary>
        ''' Each Gallery has its own provider, but only GalleryList uses it. It opens, closes and
        ''' reuses the connection of this one instance.
        ''' </summary>
        Private tData As New Provider.DataProvider

        ''' <summary>
        ''' Also runs for every row object built while mapping GalleryList, so loading N rows calls
        ''' CheckCache N more times after the caller's own instance.
        ''' </summary>
        Sub New()
            ' Make sure cache is checked
            Dim tControl As New QuasaDex.Functions.Control
            tControl.CheckCache()
        End Sub

        ''' <summary>
        ''' Holds the single gallery settings row. Unlike the list types, it does not return a
        ''' cached object: Fill copies the cached values into the instance it is called on.
        ''' </summary>
        Public Class Settings
            Private tData As New Provider.DataProvider

            ''' <summary>
            ''' Runs CheckCache like the other constructors, including for the temporary Settings
            ''' that Fill creates on a cache miss.
            ''' </summary>
            Sub New()
                ' Make sure cache is checked
                Dim tControl As New QuasaDex.Functions.Control
                tControl.CheckCache()
            End Sub

            ''' <summary>
            ''' Stays 0 after Fill when tbl_Gallery_Settings has no rows.
            ''' </summary>
            Private _SettingsId As Integer = 0

            Public Property SettingsId() As Integer
                Get
                    Return _SettingsId
                End Get
                Set(ByVal Value As Integer)
                    _SettingsId = Value
                End Set
            End Property


            ''' <summary>
            ''' FancyBox is the only member and has the value 0, so a new Settings, or one filled
            ''' from an empty table, reports FancyBox.
            ''' </summary>
            Public Enum tTypeId
                FancyBox
            End Enum
            ''' <summary>
            ''' Stored as an Integer and converted in both directions by TypeId. CType to an enum
            ''' does not check the range, so a stored 3 reads back as an undefined tTypeId with
            ''' value 3.
            ''' </summary>
            Private _TypeId As Integer = 0
            ''' <summary>
            ''' Backed by _TypeId. Fill also writes _TypeId directly.
            ''' </summary>
            Public Property TypeId() As tTypeId
                Get
                    Return CType(_TypeId, tTypeId)
                End Get
                Set(ByVal value As tTypeId)
                    _TypeId = CInt(value)
                End Set
            End Property

            ''' <summary>
            ''' Call this on a new Settings before reading SettingsId or TypeId. The query is TOP
            ''' (1) with no ORDER BY, so if the table has several rows, the database decides which
            ''' one is used.
            ''' </summary>
            Public Sub Fill()
                Dim intProgress As Integer = 0
                Try
                    ' intProgress records the last step reached and goes into the error text: 1
                    ' before connecting, 2 querying, 3 mapping rows, 4 caching, 10 copying the
                    ' values.
                    intProgress = 1

                    ' Try using cached list
                    Dim tCached As Settings = CType(HttpContext.Current.Cache("DataTypes.SiteFunctions.Gallery.Settings"), Settings)
                    ' Nothing when the key is absent or has expired. If the key held another type,
                    ' CType would throw and the error would report step 1.
                    If tCached Is Nothing Then
                        ' The connection type has to be set before objConn is used. Opening here
                        ' rather than inside the adapter makes a connection failure report step 1.
                        tData.SetConnection(Provider.DataProvider.ConnectionType.Customer)
                        tData.objConn.Open()

                        intProgress = 2
                        Dim sSQL As String
                        sSQL = "SELECT TOP (1) id, TypeId FROM tbl_Gallery_Settings"

                        Dim objDa As New SqlDataAdapter(sSQL, tData.objConn)
                        Dim objDs As New DataSet

                        ' Fill adds one table named tblResult, which is why Tables(0) below refers
                        ' to it.
                        objDa.Fill(objDs, "tblResult")
                        objDa.Dispose()
                        ' Closed as soon as the rows are read, so mapping and caching do not hold
                        ' the connection. Closing it again in Finally does nothing to an already
                        ' closed SqlConnection.
                        tData.objConn.Close()

                        intProgress = 3

                        ' Check result 
                        Dim tSettings As New Settings
                        ' With an empty table, tSettings keeps SettingsId 0 and TypeId FancyBox.
                        ' That default object is still cached, so the table is not queried again
                        ' until the entry expires.
                        If objDs.Tables(0).Rows.Count > 0 Then
                            ' Data found - fill object
                            tSettings.SettingsId = CInt(objDs.Tables(0).Rows(0)("id"))
                            ' A NULL TypeId cannot be converted and fails at step 3, so nothing is
                            ' cached.
                            tSettings.TypeId = CType(objDs.Tables(0).Rows(0)("TypeId"), tTypeId)
                        End If

                        ' Insert replaces whatever is already stored under the key. If two
                        ' requests miss at the same time, both query the table and the last insert
                        ' is the one kept.
                        intProgress = 4

                        ' Create a new cache - first time or after timeout
                        HttpContext.Current.Cache.Insert(
                            "DataTypes.SiteFunctions.Gallery.Settings",
                            tSettings,
                            Nothing,
                            System.Web.Caching.Cache.NoAbsoluteExpiration,
                            Functions.Control.CacheExpire)
                        ' Pointing tCached at the new object lets the copy step below serve both
                        ' the cache-hit path and the freshly loaded path.
                        tCached = tSettings
                    End If

                    'Property filled from cached or loaded settings
                    intProgress = 10
                    ' Only the two values are copied, so later changes to this instance do not
                    ' alter the cached Settings.
                    _SettingsId = tCached.SettingsId
                    _TypeId = CInt(tCached.TypeId)

                Catch ex As Exception
                    ' The message carries the last step reached and the inner message, and the
                    ' original exception stays as InnerException. For example, a failed Open
                    ' yields "[1]".
                    Throw New Exception("Unable to fill list with data from database (DataTypes.SiteFunctions.Gallery.Settings.Fill) [" & intProgress & "] " & ex.Message, ex)
                Finally
                    ' Runs on success and on failure, including on a cache hit where no query was
                    ' run.
                    tData.objConn.Close()
                End Try
            End Sub
        End Class

        ''' <summary>
        ''' One row of tbl_Gallery_Category. CategoryList on any instance returns all categories.
        ''' </summary>
        <Serializable()>
        Public Class Category
            Private tData As New Provider.DataProvider

            ''' <summary>
            ''' Gallery.CategoryName creates a Category just to reach CategoryList, so each such
            ''' lookup also runs CheckCache.
            ''' </summary>
            Sub New()
                ' Make sure cache is checked
                Dim tControl As New QuasaDex.Functions.Control
                tControl.CheckCache()
            End Sub

            ''' <summary>
            ''' Mapped from the id column, and compared with Gallery.CategoryId when a category name
            ''' is resolved.
            ''' </summary>
            Private _CategoryId As Integer = 0
            Public Property CategoryId() As Integer
                Get
                    Return _CategoryId
                End Get
                Set(ByVal Value As Integer)
                    _CategoryId = Value
                End Set
            End Property
            Private _Name As String = ""
            Public Property Name() As String
                Get
                    Return _Name
                End Get
                Set(ByVal Value As String)
                    _Name = Value
                End Set
            End Property

            ''' <summary>
            ''' Loaded from the Hide column as it is. CategoryList returns hidden categories too.
            ''' </summary>
            Private _Hide As Boolean = False
            Public Property Hide() As Boolean
                Get
                    Return _Hide
                End Get
                Set(ByVal Value As Boolean)
                    _Hide = Value
                End Set
            End Property

            ''' <summary>
            ''' Returns the cached list object itself, so adding, removing or editing its items
            ''' changes what every later caller sees until the entry expires.
            ''' </summary>
            Public ReadOnly Property CategoryList As List(Of Category)
                Get
                    Dim intProgress As Integer = 0
                    Try
                        ' Try using cached list
                        Dim tCached As List(Of Category) = CType(HttpContext.Current.Cache("DataTypes.SiteFunctions.Gallery.Category"), List(Of Category))
                        ' An empty table produces an empty list, not Nothing, so it is cached and
                        ' later reads do not query again.
                        If tCached Is Nothing Then
                            intProgress = 1

                            tData.SetConnection(Provider.DataProvider.ConnectionType.Customer)
                            tData.objConn.Open()

                            intProgress = 2
                            Dim sSQL As String
                            ' Sorted by Name with id as tie-breaker, so categories with equal
                            ' names keep a stable order.
                            sSQL = "SELECT id, Name, Hide FROM tbl_Gallery_Category ORDER BY Name, id"

                            Dim objDa As New SqlDataAdapter(sSQL, tData.objConn)
                            Dim objDs As New DataSet

                            objDa.Fill(objDs, "tblResult")
                            objDa.Dispose()
                            tData.objConn.Close()

                            intProgress = 3

                            ' Check result 
                            Dim tList As New List(Of Category)
                            ' The order of the query result is kept because items are appended in
                            ' row order.
                            For Each objRow As DataRow In objDs.Tables(0).Rows
                                ' Data found - put into class
                                Dim tClass As New Category

                                tClass.CategoryId = CInt(objRow("id"))
                                ' A NULL Name cannot be converted by CStr. The whole load then
                                ' fails at step 3 and nothing is cached.
                                tClass.Name = CStr(objRow("Name"))
                                ' CBool turns the bit column into True or False. A NULL fails the
                                ' same way as a NULL Name.
                                tClass.Hide = CBool(objRow("Hide"))

                                ' Add class to list
                                tList.Add(tClass)
                            Next

                            intProgress = 4

                            ' Create a new cache - first time or after timeout
                            HttpContext.Current.Cache.Insert(
                            "DataTypes.SiteFunctions.Gallery.Category",
                            tList,
                            Nothing,
                            System.Web.Caching.Cache.NoAbsoluteExpiration,
                            Functions.Control.CacheExpire)
                            tCached = tList
                        End If

                        'Property filled from cached or loaded list
                        Return tCached

                    Catch ex As Exception
                        ' The same wrapping as Settings.Fill. A failure when reading or casting a
                        ' cached entry reports step 0.
                        Throw New Exception("Unable to fill list with data from database (DataTypes.SiteFunctions.Gallery.Category.CategoryList) [" & intProgress & "] " & ex.Message, ex)
                    Finally
                        tData.objConn.Close()
                    End Try
                End Get
            End Property
        End Class

        ''' <summary>
        ''' 0 on a new instance and set from id when loaded. No other code in this class reads it.
        ''' </summary>
        Private _GalleryId As Integer = 0

        Public Property GalleryId() As Integer
            Get
                Return _GalleryId
            End Get
            Set(ByVal Value As Integer)
                _GalleryId = Value
            End Set
        End Property

        ''' <summary>
        ''' Has no initializer, so a new Gallery holds Date.MinValue until it is loaded. Images, by
        ''' contrast, defaults to Date.Now.
        ''' </summary>
        Private _DateUpload As Date

        Public Property DateUpload() As Date
            Get
                Return _DateUpload
            End Get
            Set(ByVal Value As Date)
                _DateUpload = Value
            End Set
        End Property
        ''' <summary>
        ''' Stored without an extension. ImageUrl appends "_tn.jpg", "_mobile.jpg" or ".jpg" to it.
        ''' </summary>
        Private _FileName As String = ""
        Public Property FileName() As String
            Get
                Return _FileName
            End Get
            Set(ByVal Value As String)
                _FileName = Value
            End Set
        End Property
        ''' <summary>
        ''' Resolved to a name by CategoryName. A value of 0 or below is treated as having no
        ''' category.
        ''' </summary>
        Private _CategoryId As Integer = 0
        Public Property CategoryId() As Integer
            Get
                Return _CategoryId
            End Get
            Set(ByVal Value As Integer)
                _CategoryId = Value
            End Set
        End Property
        Private _Imagetext As String = ""
        Public Property Imagetext() As String
            Get
                Return _Imagetext
            End Get
            Set(ByVal Value As String)
                _Imagetext = Value
            End Set
        End Property
        ''' <summary>
        ''' Defaults to 1. GalleryList sorts on the stored Sort values in ascending order.
        ''' </summary>
        Private _Sort As Integer = 1
        Public Property Sort() As Integer
            Get
                Return _Sort
            End Get
            Set(ByVal Value As Integer)
                _Sort = Value
            End Set
        End Property
        ''' <summary>
        ''' Loaded as it is. GalleryList returns hidden images as well, and any filtering is up to
        ''' the caller.
        ''' </summary>
        Private _Hide As Boolean = False
        Public Property Hide() As Boolean
            Get
                Return _Hide
            End Get
            Set(ByVal Value As Boolean)
                _Hide = Value
            End Set
        End Property

        ''' <summary>
        ''' Built again on each call from Files.BaseFolderName. For example, a base folder of
        ''' "files" gives "/files/gallery/".
        ''' </summary>
        Private ReadOnly Property ImageFolder As String
            Get
                Return "/" & Files.BaseFolderName & "/gallery/"
            End Get
        End Property
        ''' <summary>
        ''' Selects which file variant ImageUrl returns: Thumb = 0, Mobile = 1, Normal = 2.
        ''' </summary>
        Public Enum tImageUrl
            Thumb
            Mobile
            Normal
        End Enum
        ''' <summary>
        ''' As the Default property, it can be read as item(tImageUrl.Thumb). For example, with
        ''' FileName "abc" and base folder "files", Thumb gives "/files/gallery/abc_tn.jpg" and
        ''' Normal gives "/files/gallery/abc.jpg".
        ''' </summary>
        Default Public ReadOnly Property ImageUrl(ByVal ImageType As tImageUrl) As String
            Get
                Dim sRet As String
                Dim sFolderFilename As String = ImageFolder & _FileName
                Select Case ImageType
                    Case tImageUrl.Thumb
                        ' The thumbnail path is built without checking that the file exists.
                        sRet = sFolderFilename & "_tn.jpg"
                    Case tImageUrl.Mobile
                        ' MapPath with a "~" prefix resolves the URL against the application root
                        ' on disk. Each Mobile request checks the file system and needs a current
                        ' HttpContext.
                        If IO.File.Exists(HttpContext.Current.Server.MapPath("~" & sFolderFilename & "_mobile.jpg")) Then
                            sRet = sFolderFilename & "_mobile.jpg"
                        Else
                            ' When there is no mobile variant, the full-size image is used. For
                            ' example, a missing "abc_mobile.jpg" gives "/files/gallery/abc.jpg".
                            sRet = sFolderFilename & ".jpg"
                        End If
                    ' Also catches any enum value outside the three members, which then falls back
                    ' to the normal image.
                    Case Else ' tImageUrl.Normal
                        sRet = sFolderFilename & ".jpg"
                End Select
                Return sRet
            End Get
        End Property
        ''' <summary>
        ''' Holds the resolved name per instance, so the category list is searched at most once for
        ''' each Gallery, unless the name found is empty.
        ''' </summary>
        Private _CategoryName As String = ""
        Public ReadOnly Property CategoryName As String
            Get
                ' Does no lookup when CategoryId is 0 or below and returns "". If the category's
                ' Name is an empty string, the search repeats on every read because the length
                ' check stays 0.
                If _CategoryId > 0 AndAlso _CategoryName.Length = 0 Then
                    ' The throwaway Category runs CheckCache and then reads the shared cached
                    ' category list, without querying the database on a cache hit.
                    _CategoryName = (New Category).CategoryList.Find(Function(n) n.CategoryId = _CategoryId).Name
                End If
                Return _CategoryName
            End Get
        End Property

        ''' <summary>
        ''' Ordered by Sort in ascending order, then newest DateUpload first, then highest id first.
        ''' For example, two images with Sort 1 uploaded on different days list the later one first.
        ''' </summary>
        Public ReadOnly Property GalleryList As List(Of Gallery)
            Get
                ' The step number goes into the error text. A failure on a cache hit reports 0,
                ' including a failure in the cast of the cached entry.
                Dim intProgress As Integer = 0
                Try
                    ' Try using cached list
                    Dim tCached As List(Of Gallery) = CType(HttpContext.Current.Cache("DataTypes.SiteFunctions.Gallery"), List(Of Gallery))
                    ' On a miss, the whole table is read, with no filter on Hide or category.
                    If tCached Is Nothing Then
                        intProgress = 1

                        tData.SetConnection(Provider.DataProvider.ConnectionType.Customer)
                        tData.objConn.Open()

                        intProgress = 2
                        Dim sSQL As String
                        sSQL = "SELECT id, DateUpload, FileName, CategoryId, Imagetext, Sort, Hide FROM tbl_Gallery ORDER BY Sort, DateUpload DESC, id DESC"

                        Dim objDa As New SqlDataAdapter(sSQL, tData.objConn)
                        Dim objDs As New DataSet

                        objDa.Fill(objDs, "tblResult")
                        objDa.Dispose()
                        tData.objConn.Close()

                        intProgress = 3

                        ' Check result 
                        Dim tList As New List(Of Gallery)
                        ' Each row builds a new Gallery, whose constructor runs CheckCache, and
                        ' appends it in query order.
                        For Each objRow As DataRow In objDs.Tables(0).Rows
                            ' Data found - put into class
                            Dim tGallery As New Gallery

                            tGallery.GalleryId = CInt(objRow("id"))
                            tGallery.DateUpload = CDate(objRow("DateUpload"))
                            ' A NULL in FileName, Imagetext or any other mapped column fails its
                            ' conversion. The load then stops at step 3 and nothing is cached.
                            tGallery.FileName = CStr(objRow("FileName"))
                            tGallery.CategoryId = CInt(objRow("CategoryId"))
                            tGallery.Imagetext = CStr(objRow("Imagetext"))
                            tGallery.Sort = CInt(objRow("Sort"))
                            tGallery.Hide = CBool(objRow("Hide"))

                            ' Add class to list
                            tList.Add(tGallery)
                        Next

                        ' An empty result is cached as an empty list, so it is served without a
                        ' query until the entry expires.
                        intProgress = 4

                        ' Create a new cache - first time or after timeout
                        HttpContext.Current.Cache.Insert(
                            "DataTypes.SiteFunctions.Gallery",
                            tList,
                            Nothing,
                            System.Web.Caching.Cache.NoAbsoluteExpiration,
                            Functions.Control.CacheExpire)
                        tCached = tList
                    End If

                    'Property filled from cached or loaded list
                    Return tCached

                Catch ex As Exception
                    ' Step 0 here means the failure happened on the cache-hit path.
                    Throw New Exception("Unable to fill list with data from database (DataTypes.SiteFunctions.Gallery.GalleryList) [" & intProgress & "] " & ex.Message, ex)
                Finally
                    ' Also runs after the early Return inside Try, because Finally runs on every
                    ' exit.
                    tData.objConn.Close()
                End Try
            End Get
        End Property

    End Class

    ''' <summary>
    ''' One row of tbl_ImageViewer, which is the display settings of one viewer. ImagesList links it
    ''' to its rows in tbl_ImageViewer_Image through ImageViewerId.
    ''' </summary>
    <Serializable()>
    Public Class ImageViewer
        Private tData As New Provider.DataProvider

        ''' <summary>
        ''' Every row built by ImageViewerList runs this too, so loading N viewers calls CheckCache
        ''' once per viewer.
        ''' </summary>
        Sub New()
            ' Make sure cache is checked
            Dim tControl As New QuasaDex.Functions.Control
            tControl.CheckCache()
        End Sub

        ''' <summary>
        ''' One row of tbl_ImageViewer_Image. ImageViewerId ties it to an ImageViewer, and ImageId
        ''' ties it to its ImageText rows.
        ''' </summary>
        <Serializable()>
        Public Class Images
            Private tData As New Provider.DataProvider

            ''' <summary>
            ''' ImageViewer.ImagesList creates an Images just to reach the full cached list, so each
            ''' call also runs CheckCache.
            ''' </summary>
            Sub New()
                ' Make sure cache is checked
                Dim tControl As New QuasaDex.Functions.Control
                tControl.CheckCache()
            End Sub

            ''' <summary>
            ''' One row of tbl_ImageViewer_Image_Text: the URL and description of an image in one
            ''' language.
            ''' </summary>
            <Serializable()>
            Public Class ImageText
                Private tData As New Provider.DataProvider

                ''' <summary>
                ''' Images.ImageTextList creates an ImageText just to reach the full list, so each
                ''' call also runs CheckCache.
                ''' </summary>
                Sub New()
                    ' Make sure cache is checked
                    Dim tControl As New QuasaDex.Functions.Control
                    tControl.CheckCache()
                End Sub


                ''' <summary>
                ''' Filled from the ImageId column, which is the image the text belongs to, not the
                ''' row's own id.
                ''' </summary>
                Private _ImageId As Integer = 0
                Public Property ImageId() As Integer
                    Get
                        Return _ImageId
                    End Get
                    Set(ByVal Value As Integer)
                        _ImageId = Value
                    End Set
                End Property
                ''' <summary>
                ''' Combined with ImageId, this picks the text for one language. Nothing here
                ''' enforces one row per pair.
                ''' </summary>
                Private _LanguageId As Integer = 0
                Public Property LanguageId() As Integer
                    Get
                        Return _LanguageId
                    End Get
                    Set(ByVal Value As Integer)
                        _LanguageId = Value
                    End Set
                End Property
                Private _URL As String = ""
                Public Property URL() As String
                    Get
                        Return _URL
                    End Get
                    Set(ByVal Value As String)
                        _URL = Value
                    End Set
                End Property
                Private _Description As String = ""
                Public Property Description() As String
                    Get
                        Return _Description
                    End Get
                    Set(ByVal Value As String)
                        _Description = Value
                    End Set
                End Property

                ''' <summary>
                ''' Returns the cached list object for all images and languages. Callers filter it,
                ''' as Images.ImageTextList does.
                ''' </summary>
                Public ReadOnly Property ImageTextList As List(Of ImageText)
                    Get
                        Dim intProgress As Integer = 0
                        Try
                            ' Try using cached list
                            Dim tCached As List(Of ImageText) = CType(HttpContext.Current.Cache("DataTypes.SiteFunctions.ImageViewer.Images.ImageText"), List(Of ImageText))
                            If tCached Is Nothing Then
                                intProgress = 1

                                tData.SetConnection(Provider.DataProvider.ConnectionType.Customer)
                                tData.objConn.Open()

                                intProgress = 2
                                Dim sSQL As String
                                ' The id column is selected but never mapped. The ordering by
                                ' ImageId and then LanguageId carries through to filtered results.
                                sSQL = "SELECT id, ImageId, LanguageId, URL, Description FROM tbl_ImageViewer_Image_Text ORDER BY ImageId, LanguageId"

                                Dim objDa As New SqlDataAdapter(sSQL, tData.objConn)
                                Dim objDs As New DataSet

                                objDa.Fill(objDs, "tblResult")
                                objDa.Dispose()
                                tData.objConn.Close()

                                intProgress = 3

                                ' Check result 
                                Dim tList As New List(Of ImageText)
                                ' An empty table is cached as an empty list, just as in the other
                                ' list loaders.
                                For Each objRow As DataRow In objDs.Tables(0).Rows
                                    ' Data found - put into class
                                    Dim tImageText As New ImageText

                                    tImageText.ImageId = CInt(objRow("ImageId"))
                                    tImageText.LanguageId = CInt(objRow("LanguageId"))
                                    ' A NULL URL or Description fails CStr. The load stops at step
                                    ' 3 and nothing is cached.
                                    tImageText.URL = CStr(objRow("URL"))
                                    tImageText.Description = CStr(objRow("Description"))

                                    ' Add class to list
                                    tList.Add(tImageText)

                                    ' Only clears the loop variable. The object stays in tList.
                                    tImageText = Nothing
                                Next

                                intProgress = 4

                                ' Create a new cache - first time or after timeout
                                HttpContext.Current.Cache.Insert(
                                "DataTypes.SiteFunctions.ImageViewer.Images.ImageText",
                                tList,
                                Nothing,
                                System.Web.Caching.Cache.NoAbsoluteExpiration,
                                Functions.Control.CacheExpire)
                                tCached = tList
                            End If

                            'Property filled from cached or loaded list
                            Return tCached

                        Catch ex As Exception
                            ' The message names this property and the last step reached, and the
                            ' original error is kept as the inner exception.
                            Throw New Exception("Unable to fill list with data from database (DataTypes.SiteFunctions.ImageViewer.Images.ImageText.ImageTextList) [" & intProgress & "] " & ex.Message, ex)
                        Finally
                            tData.objConn.Close()
                        End Try
                    End Get
                End Property

            End Class

            ''' <summary>
            ''' Mapped from the row id. Texts are matched on it, and a value below 1 means no texts
            ''' are looked up.
            ''' </summary>
            Private _ImageId As Integer = 0
            Public Property ImageId() As Integer
                Get
                    Return _ImageId
                End Get
                Set(ByVal Value As Integer)
                    _ImageId = Value
                End Set
            End Property
            ''' <summary>
            ''' Mapped from ImageViewerId. ImageViewer.ImagesList matches viewers on it.
            ''' </summary>
            Private _ImageViewerId As Integer = 0
            Public Property ImageViewerId() As Integer
                Get
                    Return _ImageViewerId
                End Get
                Set(ByVal Value As Integer)
                    _ImageViewerId = Value
                End Set
            End Property
            ''' <summary>
            ''' A new instance takes the current time when it is built. A loaded row overwrites it
            ''' with the stored DateUpload.
            ''' </summary>
            Private _DateUpload As Date = Date.Now
            Public Property DateUpload() As Date
                Get
                    Return _DateUpload
                End Get
                Set(ByVal Value As Date)
                    _DateUpload = Value
                End Set
            End Property
            ''' <summary>
            ''' Stored without an extension, as in Gallery. No URL builder exists in Images.
            ''' </summary>
            Private _FileName As String = ""
            Public Property FileName() As String
                Get
                    Return _FileName
                End Get
                Set(ByVal Value As String)
                    _FileName = Value
                End Set
            End Property
            Private _Sort As Integer = 1
            Public Property Sort() As Integer
                Get
                    Return _Sort
                End Get
                Set(ByVal Value As Integer)
                    _Sort = Value
                End Set
            End Property
            Private _Hide As Boolean = False
            Public Property Hide() As Boolean
                Get
                    Return _Hide
                End Get
                Set(ByVal Value As Boolean)
                    _Hide = Value
                End Set
            End Property
            ''' <summary>
            ''' Filled on the first read and kept for the life of the instance, so a later change to
            ''' Files.BaseFolderName is not seen by an existing Images. It points to the same
            ''' "/gallery/" folder as Gallery.
            ''' </summary>
            Private _ImageFolder As String = ""
            Public ReadOnly Property ImageFolder As String
                Get
                    If _ImageFolder.Length = 0 Then
                        _ImageFolder = "/" & Files.BaseFolderName & "/gallery/"
                    End If
                    Return _ImageFolder
                End Get
            End Property
            ''' <summary>
            ''' Returns Nothing rather than an empty list when ImageId is below 1. FindAll builds a
            ''' new list, but its items are the cached objects. For example, ImageId 7 returns every
            ''' text with ImageId 7 in LanguageId order.
            ''' </summary>
            Protected Friend ReadOnly Property ImageTextList As List(Of ImageText)
                Get
                    If _ImageId < 1 Then
                        Return Nothing
                    Else
                        Return (New ImageText).ImageTextList.FindAll(Function(n) n.ImageId = _ImageId)
                    End If
                End Get
            End Property

            ''' <summary>
            ''' Returns the cached list of images for every viewer, including hidden ones. Callers
            ''' narrow it to one viewer through ImageViewer.ImagesList.
            ''' </summary>
            Public ReadOnly Property ImagesList As List(Of Images)
                Get
                    Dim intProgress As Integer = 0
                    Try
                        ' Try using cached list
                        Dim tCached As List(Of Images) = CType(HttpContext.Current.Cache("DataTypes.SiteFunctions.ImageViewer.Images"), List(Of Images))
                        If tCached Is Nothing Then
                            intProgress = 1

                            tData.SetConnection(Provider.DataProvider.ConnectionType.Customer)
                            tData.objConn.Open()

                            intProgress = 2
                            Dim sSQL As String
                            ' Same order as GalleryList: Sort in ascending order, then newest
                            ' upload first, then highest id first.
                            sSQL = "SELECT id, ImageViewerId, DateUpload, FileName, Sort, Hide FROM tbl_ImageViewer_Image ORDER BY Sort, DateUpload DESC, id DESC"

                            Dim objDa As New SqlDataAdapter(sSQL, tData.objConn)
                            Dim objDs As New DataSet

                            objDa.Fill(objDs, "tblResult")
                            objDa.Dispose()
                            tData.objConn.Close()

                            intProgress = 3

                            ' Check result 
                            Dim tList As New List(Of Images)
                            For Each objRow As DataRow In objDs.Tables(0).Rows
                                ' Data found - put into class
                                Dim tImages As New Images

                                ' The row id becomes ImageId, which Images.ImageTextList later
                                ' matches against ImageText.ImageId.
                                tImages.ImageId = CInt(objRow("id"))
                                tImages.ImageViewerId = CInt(objRow("ImageViewerId"))
                                tImages.DateUpload = CDate(objRow("DateUpload"))
                                tImages.FileName = CStr(objRow("FileName"))
                                tImages.Sort = CInt(objRow("Sort"))
                                tImages.Hide = CBool(objRow("Hide"))

                                ' Add class to list
                                tList.Add(tImages)

                                ' Only clears the loop variable. The list keeps the object.
                                tImages = Nothing
                            Next

                            intProgress = 4

                            ' Create a new cache - first time or after timeout
                            HttpContext.Current.Cache.Insert(
                                "DataTypes.SiteFunctions.ImageViewer.Images",
                                tList,
                                Nothing,
                                System.Web.Caching.Cache.NoAbsoluteExpiration,
                                Functions.Control.CacheExpire)
                            tCached = tList
                        End If

                        'Property filled from cached or loaded list
                        Return tCached

                    Catch ex As Exception
                        ' The same wrapping as the other loaders. Step 4 means the cache insert
                        ' failed after a successful load.
                        Throw New Exception("Unable to fill list with data from database (DataTypes.SiteFunctions.ImageViewer.Images.ImagesList) [" & intProgress & "] " & ex.Message, ex)
                    Finally
                        tData.objConn.Close()
                    End Try
                End Get
            End Property

        End Class

        ''' <summary>
        ''' Mapped from id. ImagesList returns Nothing when this is below 1.
        ''' </summary>
        Private _ImageViewerId As Integer = 0
        Public Property ImageViewerId() As Integer
            Get
                Return _ImageViewerId
            End Get
            Set(ByVal Value As Integer)
                _ImageViewerId = Value
            End Set
        End Property
        Private _Name As String = ""
        Public Property Name() As String
            Get
                Return _Name
            End Get
            Set(ByVal Value As String)
                _Name = Value
            End Set
        End Property
        ''' <summary>
        ''' 2500 applies only to new, unloaded instances. ImageViewerList overwrites both limits
        ''' from the row.
        ''' </summary>
        Private _ImageMaxWidth As Integer = 2500
        Public Property ImageMaxWidth() As Integer
            Get
                Return _ImageMaxWidth
            End Get
            Set(ByVal Value As Integer)
                _ImageMaxWidth = Value
            End Set
        End Property
        Private _ImageMaxHeight As Integer = 2500
        Public Property ImageMaxHeight() As Integer
            Get
                Return _ImageMaxHeight
            End Get
            Set(ByVal Value As Integer)
                _ImageMaxHeight = Value
            End Set
        End Property
        Private _Active As Boolean = True
        Public Property Active() As Boolean
            Get
                Return _Active
            End Get
            Set(ByVal Value As Boolean)
                _Active = Value
            End Set
        End Property
        Private _UseFancybox As Boolean = False
        Public Property UseFancybox() As Boolean
            Get
                Return _UseFancybox
            End Get
            Set(ByVal Value As Boolean)
                _UseFancybox = Value
            End Set
        End Property
        Private _showCaption As Boolean = True
        Public Property showCaption() As Boolean
            Get
                Return _showCaption
            End Get
            Set(ByVal Value As Boolean)
                _showCaption = Value
            End Set
        End Property
        ''' <summary>
        ''' A plain string kept exactly as stored. No code here parses it.
        ''' </summary>
        Private _transition As String = "[1]"
        Public Property transition() As String
            Get
                Return _transition
            End Get
            Set(ByVal Value As String)
                _transition = Value
            End Set
        End Property
        Private _autoPlay As Boolean = False
        Public Property autoPlay() As Boolean
            Get
                Return _autoPlay
            End Get
            Set(ByVal Value As Boolean)
                _autoPlay = Value
            End Set
        End Property
        Private _hoverPause As Boolean = False
        Public Property hoverPause() As Boolean
            Get
                Return _hoverPause
            End Get
            Set(ByVal Value As Boolean)
                _hoverPause = Value
            End Set
        End Property
        ''' <summary>
        ''' An Integer loaded from the speed column. The default is 5000.
        ''' </summary>
        Private _speed As Integer = 5000
        Public Property speed() As Integer
            Get
                Return _speed
            End Get
            Set(ByVal Value As Integer)
                _speed = Value
            End Set
        End Property
        Private _showTooltips As Boolean = False
        Public Property showTooltips() As Boolean
            Get
                Return _showTooltips
            End Get
            Set(ByVal Value As Boolean)
                _showTooltips = Value
            End Set
        End Property
        ''' <summary>
        ''' A Double loaded with CDbl, so a decimal or float column converts without loss of type.
        ''' The default is 0.4.
        ''' </summary>
        Private _thumbOpacity As Double = 0.4
        Public Property thumbOpacity() As Double
            Get
                Return _thumbOpacity
            End Get
            Set(ByVal Value As Double)
                _thumbOpacity = Value
            End Set
        End Property

        ''' <summary>
        ''' An Integer loaded from animationSpeed. The default is 1000.
        ''' </summary>
        Private _animationSpeed As Integer = 1000
        Public Property animationSpeed() As Integer
            Get
                Return _animationSpeed
            End Get
            Set(ByVal Value As Integer)
                _animationSpeed = Value
            End Set
        End Property
        Private _carousel As Boolean = False
        Public Property carousel() As Boolean
            Get
                Return _carousel
            End Get
            Set(ByVal Value As Boolean)
                _carousel = Value
            End Set
        End Property
        Private _carouselCircular As Boolean = False
        Public Property carouselCircular() As Boolean
            Get
                Return _carouselCircular
            End Get
            Set(ByVal Value As Boolean)
                _carouselCircular = Value
            End Set
        End Property
        Private _fadeThumbsIn As Boolean = False
        Public Property fadeThumbsIn() As Boolean
            Get
                Return _fadeThumbsIn
            End Get
            Set(ByVal Value As Boolean)
                _fadeThumbsIn = Value
            End Set
        End Property

        Private _TextOnThumbs As Boolean = False
        Public Property TextOnThumbs() As Boolean
            Get
                Return _TextOnThumbs
            End Get
            Set(ByVal Value As Boolean)
                _TextOnThumbs = Value
            End Set
        End Property
        ''' <summary>
        ''' Values are Bottom = 0, Right = 1 and Left = 2. They must match the integers stored in
        ''' the ThumbsPosition column.
        ''' </summary>
        Public Enum tThumbsPosition
            Bottom
            Right
            Left
        End Enum
        Private _ThumbsPosition As tThumbsPosition = tThumbsPosition.Bottom
        Public Property ThumbsPosition() As tThumbsPosition
            Get
                Return _ThumbsPosition
            End Get
            Set(ByVal Value As tThumbsPosition)
                _ThumbsPosition = Value
            End Set
        End Property
        ''' <summary>
        ''' Values are Basic = 0 and Infofeed = 1. They must match the integers stored in the Themes
        ''' column.
        ''' </summary>
        Public Enum tThemes
            Basic
            Infofeed
        End Enum
        Private _Themes As tThemes = tThemes.Basic
        Public Property Themes() As tThemes
            Get
                Return _Themes
            End Get
            Set(ByVal Value As tThemes)
                _Themes = Value
            End Set
        End Property

        ''' <summary>
        ''' Returns Nothing, not an empty list, when ImageViewerId is below 1, so callers must check
        ''' for it. The result keeps the Sort, DateUpload and id order of the cached image list.
        ''' </summary>
        Protected Friend ReadOnly Property ImagesList As List(Of Images)
            Get
                If _ImageViewerId < 1 Then
                    Return Nothing
                Else
                    Return (New Images).ImagesList.FindAll(Function(n) n.ImageViewerId = _ImageViewerId)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Returns the cached list of all viewers, including inactive ones, ordered by Name.
        ''' </summary>
        Public ReadOnly Property ImageViewerList As List(Of ImageViewer)
            Get
                Dim intProgress As Integer = 0
                Try
                    ' Try using cached list
                    Dim tCached As List(Of ImageViewer) = CType(HttpContext.Current.Cache("DataTypes.SiteFunctions.ImageViewer"), List(Of ImageViewer))
                    If tCached Is Nothing Then
                        intProgress = 1

                        tData.SetConnection(Provider.DataProvider.ConnectionType.Customer)
                        tData.objConn.Open()

                        intProgress = 2
                        Dim sSQL As String
                        ' Created and Changed are selected but not mapped to any property.
                        sSQL = "SELECT id, Created, Changed, Name, ImageMaxWidth, ImageMaxHeight, Active, " &
                            "UseFancybox, showCaption, transition, autoPlay, hoverPause, speed, showTooltips, " &
                            "thumbOpacity, animationSpeed, carousel, carouselCircular, fadeThumbsIn, TextOnThumbs, " &
                            "ThumbsPosition, Themes " &
                            "FROM tbl_ImageViewer ORDER BY Name"

                        Dim objDa As New SqlDataAdapter(sSQL, tData.objConn)
                        Dim objDs As New DataSet

                        objDa.Fill(objDs, "tblResult")
                        objDa.Dispose()
                        tData.objConn.Close()

                        intProgress = 3

                        ' Check result 
                        Dim tList As New List(Of ImageViewer)
                        ' Each viewer row becomes a new ImageViewer appended in Name order. Its
                        ' images are not loaded here.
                        For Each objRow As DataRow In objDs.Tables(0).Rows
                            ' Data found - put into class
                            Dim tImageViewer As New ImageViewer

                            tImageViewer.ImageViewerId = CInt(objRow("id"))
                            tImageViewer.Name = CStr(objRow("Name"))
                            tImageViewer.ImageMaxWidth = CInt(objRow("ImageMaxWidth"))
                            tImageViewer.ImageMaxHeight = CInt(objRow("ImageMaxHeight"))
                            tImageViewer.Active = CBool(objRow("Active"))
                            tImageViewer.UseFancybox = CBool(objRow("UseFancybox"))
                            tImageViewer.showCaption = CBool(objRow("showCaption"))
                            tImageViewer.transition = CStr(objRow("transition"))
                            tImageViewer.autoPlay = CBool(objRow("autoPlay"))
                            tImageViewer.hoverPause = CBool(objRow("hoverPause"))
                            tImageViewer.speed = CInt(objRow("speed"))
                            tImageViewer.showTooltips = CBool(objRow("showTooltips"))
                            ' A NULL in any mapped column fails its conversion. The load then
                            ' stops at step 3 and nothing is cached.
                            tImageViewer.thumbOpacity = CDbl(objRow("thumbOpacity"))
                            tImageViewer.animationSpeed = CInt(objRow("animationSpeed"))
                            tImageViewer.carousel = CBool(objRow("carousel"))
                            tImageViewer.carouselCircular = CBool(objRow("carouselCircular"))
                            tImageViewer.fadeThumbsIn = CBool(objRow("fadeThumbsIn"))
                            tImageViewer.TextOnThumbs = CBool(objRow("TextOnThumbs"))
                            ' CType to an enum does no range check, so a stored 5 gives an
                            ' undefined tThumbsPosition with value 5. Themes is converted the same
                            ' way.
                            tImageViewer.ThumbsPosition = CType(objRow("ThumbsPosition"), tThumbsPosition)
                            tImageViewer.Themes = CType(objRow("Themes"), tThemes)

                            ' Add class to list
                            tList.Add(tImageViewer)
                            ' Only clears the loop variable. The object stays in tList.
                            tImageViewer = Nothing
                        Next

                        intProgress = 4

                        ' Create a new cache - first time or after timeout
                        HttpContext.Current.Cache.Insert(
                            "DataTypes.SiteFunctions.ImageViewer",
                            tList,
                            Nothing,
                            System.Web.Caching.Cache.NoAbsoluteExpiration,
                            Functions.Control.CacheExpire)
                        tCached = tList
                    End If

                    'Property filled from cached or loaded list
                    Return tCached

                Catch ex As Exception
                    ' A failure in the long mapping block reports step 3, and the inner exception
                    ' shows which column failed.
                    Throw New Exception("Unable to fill list with data from database (DataTypes.SiteFunctions.ImageViewer.ImageViewerList) [" & intProgress & "] " & ex.Message, ex)
                Finally
                    tData.objConn.Close()
                End Try
            End Get
        End Property

    End Class
End Namespace
