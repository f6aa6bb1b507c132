' Models bookable services with their per-language texts, images and image descriptions, each
' loaded as a whole table from the customer database and kept in the ASP.NET application cache.
' Each of the four list getters first looks up its own cache key. On a miss it sets up a
' connection through its DataProvider, fills a DataSet, maps every row into a new object, inserts
' the list into the cache with a sliding expiration from Functions.Control.CacheExpire, and
' returns it. Per-item getters such as TextsList, ImagesList and CategoryData create a throwaway
' instance only to reach the full cached list, then filter that list by this object's id. All
' cache access goes through HttpContext.Current, so these getters need a live request.
Imports Microsoft.VisualBasic
Imports System.Collections.Generic
Imports System.Web
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.Caching

Namespace DataTypes.Booking.Place

    <Serializable()> Public Class Service

        ''' <summary>
        ''' Each instance has its own provider. The list getters set its connection, and their
        ''' Finally blocks close it.
        ''' </summary>
        Private tData As New Provider.DataProvider

        ''' <summary>
        ''' Backing fields match the columns of tbl_Booking_Place_Service one to one, with
        ''' _ServiceId filled from the id column.
        ''' </summary>
        Private _ServiceId As Integer = 0
        Private _CategoryId As Integer = 0
        Private _Time As Integer = 0
        Private _Addons As String = ""
        Private _Price As Double = 0
        Private _BookMin As Integer = 0
        Private _BookMax As Integer = 0
        Private _CancelMin As Integer = 0
        ''' <summary>
        ''' Services built in code start out active. Loaded services take the Active column instead.
        ''' </summary>
        Private _Active As Boolean = True

        ''' <summary>
        ''' Every construction runs Functions.Control.CheckCache, including the one for each row
        ''' inside ServiceList, so loading N rows runs it N more times.
        ''' </summary>
        Sub New()
            Dim tC As New Functions.Control
            tC.CheckCache()
            tC = Nothing
        End Sub


        Public Property ServiceId() As Integer
            Get
                Return _ServiceId
            End Get
            Set(ByVal value As Integer)
                _ServiceId = value
            End Set
        End Property
        Public Property CategoryId() As Integer
            Get
                Return _CategoryId
            End Get
            Set(ByVal value As Integer)
                _CategoryId = value
            End Set
        End Property
        ''' <summary>
        ''' Creates a throwaway Category only to reach the full category list, then returns the
        ''' first entry whose CategoryId equals _CategoryId. The result is looked up again on every
        ''' read, not stored.
        ''' </summary>
        Public ReadOnly Property CategoryData() As Category
            Get
                'Construct new object 
                Dim tC As New Category

                'Return the category of this service from the list of all categories
                Return tC.CategoriesList.Find( _
                    Function(n As Category) n.CategoryId = _CategoryId)
            End Get
        End Property
        Public Property Time() As Integer
            Get
                Return _Time
            End Get
            Set(ByVal value As Integer)
                _Time = value
            End Set
        End Property
        Public Property Addons() As String
            Get
                Return _Addons
            End Get
            Set(ByVal value As String)
                _Addons = value
            End Set
        End Property
        ''' <summary>
        ''' Splits the stored semicolon-separated text on every read and keeps empty pieces. For
        ''' example, "a;b;" gives "a", "b" and "", and an empty Addons gives one empty string, so
        ''' callers must skip blanks themselves.
        ''' </summary>
        Public ReadOnly Property AddonsList() As List(Of String)
            Get
                Return _Addons.Split(";"c).ToList()
            End Get
        End Property
        Public Property Price() As Double
            Get
                Return _Price
            End Get
            Set(ByVal value As Double)
                _Price = value
            End Set
        End Property
        Public Property BookMin() As Integer
            Get
                Return _BookMin
            End Get
            Set(ByVal value As Integer)
                _BookMin = value
            End Set
        End Property
        Public Property BookMax() As Integer
            Get
                Return _BookMax
            End Get
            Set(ByVal value As Integer)
                _BookMax = value
            End Set
        End Property
        Public Property CancelMin() As Integer
            Get
                Return _CancelMin
            End Get
            Set(ByVal value As Integer)
                _CancelMin = value
            End Set
        End Property
        Public Property Active() As Boolean
            Get
                Return _Active
            End Get
            Set(ByVal value As Boolean)
                _Active = value
            End Set
        End Property

        ''' <summary>
        ''' Filters Texts.TextsList, which is ordered by ServiceId then LanguageId, so FindAll
        ''' returns this service's texts in LanguageId order. A service with no texts gets an empty
        ''' list.
        ''' </summary>
        Public ReadOnly Property TextsList() As List(Of Texts)
            Get
                'Construct new object 
                Dim tC As New Texts

                'Return the texts of this service from the list of all texts
                Return tC.TextsList.FindAll(
                    Function(n As Texts) n.ServiceId = _ServiceId)
            End Get
        End Property

        '***********************************************************
        'Get a list of all Service from database, or cache
        '***********************************************************
        Public ReadOnly Property ServiceList() As List(Of Service)
            Get
                ' Stage marker, set before each step and shown in brackets in the wrapped error.
                ' For example, a failing Fill reports [2] and a bad cast while mapping rows
                ' reports [3].
                Dim tmp As Integer = 0

                Try
                    ' The same key string must be used in this read and in the Insert below, or
                    ' the list is reloaded on every call. HttpContext.Current
                    ' must be set, so this getter only works on a request thread.
                    Dim tCached As List(Of Service) = CType(HttpContext.Current.Cache("DataTypes.Booking.Place.Service"), List(Of Service))
                    ' On a hit no database work is done and the cached list object itself is
                    ' returned. Any change a caller makes to the list or its items is therefore
                    ' seen by every other request until the entry expires.
                    If tCached Is Nothing Then

                        'Set connectionstring
                        tmp = 1
                        tData.SetConnection(Provider.DataProvider.ConnectionType.Customer)
                        tData.objConn.Open()

                        'Create dataset and fill with data
                        tmp = 2
                        Dim ds As New DataSet
                        ' The id column feeds ServiceId. There is no ORDER BY, so list order is
                        ' whatever the server returns.
                        Dim sqlStmt As String = "SELECT id, CategoryId, Time, Addons, Price, BookMin, BookMax, CancelMin, Active FROM tbl_Booking_Place_Service"
                        Dim adapter As New SqlDataAdapter(sqlStmt, tData.objConn)
                        adapter.Fill(ds, "tblResult")

                        '********************************************************
                        tmp = 3
                        Dim tUserList As New List(Of Service)

                        'Loop true dataset and read each row into service-object 
                        For Each row As DataRow In ds.Tables("tblResult").Rows
                            Dim tC As New Service
                            ' CType throws on a DBNull value, so a NULL in any of these columns
                            ' aborts the whole load and surfaces as the wrapped exception with
                            ' stage 3.
                            tC.ServiceId = CType(row("id"), Integer)
                            tC.CategoryId = CType(row("CategoryId"), Integer)
                            tC.Time = CType(row("Time"), Integer)
                            tC.Addons = CType(row("Addons"), String)
                            tC.Price = CType(row("Price"), Double)
                            tC.BookMin = CType(row("BookMin"), Integer)
                            tC.BookMax = CType(row("BookMax"), Integer)
                            tC.CancelMin = CType(row("CancelMin"), Integer)
                            tC.Active = CType(row("Active"), Boolean)
                            tUserList.Add(tC)
                        Next
                        '********************************************************

                        'Add the object into the cache
                        tmp = 4
                        ' There is no dependency and no absolute expiry. The last argument is a
                        ' sliding expiration, so the list stays cached as long as it is read again
                        ' within that span.
                        HttpContext.Current.Cache.Insert("DataTypes.Booking.Place.Service", tUserList, Nothing, Cache.NoAbsoluteExpiration, Functions.Control.CacheExpire)
                        tCached = tUserList

                    End If

                    'Return all services from the cache
                    Return tCached

                Catch ex As Exception
                    ' Wraps every failure with the stage marker and keeps the original as
                    ' InnerException. A failure before any stage, such as a missing HttpContext,
                    ' shows as [0].
                    Throw New Exception("Unable to fill list with data from database (DataTypes.Booking.Place.Service.ServiceList) [" & tmp & "] " & ex.Message, ex)

                Finally
                    ' Runs on success, on failure and on cache hits alike.
                    tData.objConn.Close()

                End Try
            End Get
        End Property


        ''' <summary>
        ''' Filters Images.ImagesList, which is ordered by ServiceId then Sort, so this service's
        ''' images come back in Sort order. A service without images gets an empty list.
        ''' </summary>
        Public ReadOnly Property ImagesList() As List(Of Images)
            Get
                'Construct new object 
                Dim tC As New Images

                'Return the images of this service from the list of all images
                Return tC.ImagesList.FindAll(
                    Function(n As Images) n.ServiceId = _ServiceId)
            End Get
        End Property


        ''' <summary>
        ''' Holds one row of tbl_Booking_Place_Service_Texts: a service's name and description in
        ''' one language.
        ''' </summary>
        <Serializable()> Public Class Texts

            Private tData As New Provider.DataProvider

            Private _ServiceId As Integer = 0
            Private _LanguageId As Integer = 0
            Private _Name As String = ""
            Private _Description As String = ""

            ''' <summary>
            ''' Runs CheckCache just as Service does, so TextsList runs it once for every row it
            ''' maps.
            ''' </summary>
            Sub New()
                Dim tC As New Functions.Control
                tC.CheckCache()
                tC = Nothing
            End Sub


            Public Property ServiceId() As Integer
                Get
                    Return _ServiceId
                End Get
                Set(ByVal value As Integer)
                    _ServiceId = value
                End Set
            End Property
            Public Property LanguageId() As Integer
                Get
                    Return _LanguageId
                End Get
                Set(ByVal value As Integer)
                    _LanguageId = value
                End Set
            End Property
            Public Property Name() As String
                Get
                    Return _Name
                End Get
                Set(ByVal value As String)
                    _Name = value
                End Set
            End Property
            Public Property Description() As String
                Get
                    Return _Description
                End Get
                Set(ByVal value As String)
                    _Description = value
                End Set
            End Property

            '***********************************************************
            'Get a list of all Service texts from database, or cache
            '***********************************************************
            Public ReadOnly Property TextsList() As List(Of Texts)
                Get
                    ' Uses the same stage numbers, 1 to 4, as ServiceList.
                    Dim tmp As Integer = 0

                    Try
                        Dim tCached As List(Of Texts) = CType(HttpContext.Current.Cache("DataTypes.Booking.Place.Service.Texts"), List(Of Texts))
                        If tCached Is Nothing Then

                            'Set connectionstring
                            tmp = 1
                            tData.SetConnection(Provider.DataProvider.ConnectionType.Customer)
                            tData.objConn.Open()

                            'Fill data in dataset
                            tmp = 2
                            ' Ordering by ServiceId then LanguageId lets Service.TextsList return
                            ' each service's texts in language order without sorting again.
                            Dim sqlStmt As String = "SELECT ServiceId, LanguageId, Name, Description" & _
                                                    " FROM tbl_Booking_Place_Service_Texts" & _
                                                    " ORDER BY ServiceId, LanguageId"
                            Dim tAdapter As New SqlDataAdapter(sqlStmt, tData.objConn)
                            Dim tDs As New DataSet
                            tAdapter.Fill(tDs, "tblResult")
                            tAdapter.Dispose()
                            ' Closed as soon as the rows are in memory, before the mapping loop.
                            ' The Finally block closes it again afterwards.
                            tData.objConn.Close()

                            '********************************************************
                            tmp = 3
                            'Create list to hold data
                            Dim tUserList As New List(Of Texts)

                            'Loop true all row in dataset
                            For Each row As DataRow In tDs.Tables(0).Rows
                                Dim tC As New Texts
                                tC.ServiceId = CType(row("ServiceId"), Integer)
                                tC.LanguageId = CType(row("LanguageId"), Integer)
                                ' Name and Description must not be NULL. CType on DBNull throws,
                                ' which fails the whole load at stage 3.
                                tC.Name = CType(row("Name"), String)
                                tC.Description = CType(row("Description"), String)
                                tUserList.Add(tC)
                            Next
                            '********************************************************

                            'Insert data in cache
                            tmp = 4
                            ' Uses its own key, separate from the service list, so the two lists
                            ' expire and reload independently.
                            HttpContext.Current.Cache.Insert("DataTypes.Booking.Place.Service.Texts", tUserList, Nothing, Cache.NoAbsoluteExpiration, Functions.Control.CacheExpire)
                            tCached = tUserList
                        End If

                        'Return list from cache
                        Return tCached

                    Catch ex As Exception
                        Throw New Exception("Unable to fill list with data from database (DataTypes.Booking.Place.Service.Texts.TextsList) [" & tmp & "] " & ex.Message, ex)

                    Finally
                        tData.objConn.Close()
                    End Try
                End Get
            End Property

        End Class

        ''' <summary>
        ''' Holds one row of tbl_Booking_Place_Service_Image. Unlike Service and Service.Texts it
        ''' has no constructor, so creating an instance does not run CheckCache.
        ''' </summary>
        <Serializable()> Public Class Images

            Private tData As New Provider.DataProvider

            Private _ImageId As Integer = 0
            Private _ServiceId As Integer = 0
            Private _Image As String = ""
            ''' <summary>
            ''' Images built in code default to Sort 1. Loaded rows take the Sort column.
            ''' </summary>
            Private _Sort As Integer = 1
            Private _UseMobile As Boolean = False


            Public Property ImageId() As Integer
                Get
                    Return _ImageId
                End Get
                Set(ByVal value As Integer)
                    _ImageId = value
                End Set
            End Property
            Public Property ServiceId() As Integer
                Get
                    Return _ServiceId
                End Get
                Set(ByVal value As Integer)
                    _ServiceId = value
                End Set
            End Property
            Public Property Image() As String
                Get
                    Return _Image
                End Get
                Set(ByVal value As String)
                    _Image = value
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
            ''' <summary>
            ''' Only a True result is remembered. While SiteFunctions says False, every read creates
            ''' a new SiteFunctions and asks again. Once it says True, the instance keeps returning
            ''' True without asking. The value is never read from the database.
            ''' </summary>
            Public ReadOnly Property UseMobile() As Boolean
                Get
                    If Not _UseMobile Then
                        Dim CS As New QuasaDex.DataTypes.Settings.SiteFunctions(False)
                        _UseMobile = CS.IsFunctionAllowed(SiteFunctionType.Images_UseMobileVersion)
                        CS = Nothing
                    End If
                    Return _UseMobile
                End Get
            End Property

            '***********************************************************
            'Get a list of all images from database, or cache
            '***********************************************************
            Public ReadOnly Property ImagesList() As List(Of Images)
                Get
                    ' Stage markers here step by ten, from 10 to 60, unlike the 1 to 4 used by the
                    ' other lists.
                    Dim tmp As Integer = 0

                    Try
                        tmp = 10
                        ' Tests the cache entry directly instead of holding a local reference, so
                        ' the Return at the end reads the cache a second time.
                        If HttpContext.Current.Cache("DataTypes.Booking.Place.Service.Images") Is Nothing Then

                            'Set connectionstring
                            tmp = 20
                            tData.SetConnection(Provider.DataProvider.ConnectionType.Customer)
                            tData.objConn.Open()

                            'Fill data in dataset
                            tmp = 30
                            ' Ordering by ServiceId then Sort makes Service.ImagesList return each
                            ' service's images by Sort.
                            Dim sqlStmt As String = "SELECT id, ServiceId, Image, Sort" & _
                                                                    " FROM tbl_Booking_Place_Service_Image" & _
                                                                    " ORDER BY ServiceId, Sort"
                            Dim tAdapter As New SqlDataAdapter(sqlStmt, tData.objConn)
                            Dim tDs As New DataSet
                            tAdapter.Fill(tDs, "tblResult")
                            tAdapter.Dispose()
                            tData.objConn.Close()

                            '********************************************************
                            tmp = 40
                            'Create new list to hold data
                            Dim tList As New List(Of Images)

                            'Loop true all rows in dataset
                            For Each row As DataRow In tDs.Tables(0).Rows
                                Dim tC As New Images
                                tC.ImageId = CType(row("id"), Integer)
                                tC.ServiceId = CType(row("ServiceId"), Integer)
                                tC.Image = CType(row("Image"), String)
                                tC.Sort = CType(row("Sort"), Integer)
                                tList.Add(tC)
                            Next
                            '********************************************************

                            tmp = 50
                            'Insert data in cache
                            HttpContext.Current.Cache.Insert("DataTypes.Booking.Place.Service.Images", tList, Nothing, Cache.NoAbsoluteExpiration, Functions.Control.CacheExpire)
                        End If

                        'Return list from cache
                        tmp = 60
                        ' On a miss this returns the list just inserted. On a hit it returns the
                        ' shared cached list, so changes to it reach every caller.
                        Return CType(HttpContext.Current.Cache("DataTypes.Booking.Place.Service.Images"), List(Of Images))

                    Catch ex As Exception
                        ' Wraps every failure with the stage marker and keeps the original as
                        ' InnerException.
                        Throw New Exception("Unable to fill list with data from database (DataTypes.Booking.Place.Service.Images.ImagesList) [" & tmp & "] " & ex.Message, ex)

                    Finally
                        tData.objConn.Close()
                    End Try
                End Get
            End Property

            '***********************************************************
            'Get a list of all images language texts from database, or cache
            '***********************************************************
            Protected Friend ReadOnly Property TextsList() As List(Of Texts)
                Get
                    'Construct new object 
                    Dim tC As New Texts

                    'Return the texts of this image from the list of all image texts
                    Return tC.TextsList.FindAll(
                        Function(n As Texts) n.ImageId = _ImageId)
                End Get
            End Property

            ''' <summary>
            ''' Inside Images the name Texts resolves to this nested class, not Service.Texts. That
            ''' is why Images.TextsList filters these image descriptions by ImageId.
            ''' </summary>
            <Serializable()> Public Class Texts

                Private tData As New Provider.DataProvider

                Private _ImageId As Integer = 0
                Private _LanguageId As Integer = 0
                Private _Description As String = ""


                Public Property ImageId() As Integer
                    Get
                        Return _ImageId
                    End Get
                    Set(ByVal value As Integer)
                        _ImageId = value
                    End Set
                End Property
                Public Property LanguageId() As Integer
                    Get
                        Return _LanguageId
                    End Get
                    Set(ByVal value As Integer)
                        _LanguageId = value
                    End Set
                End Property
                Public Property Description() As String
                    Get
                        Return _Description
                    End Get
                    Set(ByVal value As String)
                        _Description = value
                    End Set
                End Property

                '***********************************************************
                'Get a list of all image texts from database, or cache
                '***********************************************************
                Public ReadOnly Property TextsList() As List(Of Texts)
                    Get
                        Dim tmp As Integer = 0

                        Try
                            ' Follows the same pattern as Images.ImagesList: check the cache key,
                            ' fill on a miss, then read the cache again to return.
                            If HttpContext.Current.Cache("DataTypes.Booking.Place.Service.Images.Texts") Is Nothing Then

                                'Set connectionstring
                                tmp = 1
                                tData.SetConnection(Provider.DataProvider.ConnectionType.Customer)
                                tData.objConn.Open()

                                'Fill data in dataset
                                tmp = 2
                                ' Ordering by ImageId then LanguageId makes Images.TextsList
                                ' return an image's descriptions in language order.
                                Dim sqlStmt As String = "SELECT id, ImageId, LanguageId, Description" & _
                                                        " FROM tbl_Booking_Place_Service_Image_Text" & _
                                                        " ORDER BY ImageId, LanguageId"
                                Dim tAdapter As New SqlDataAdapter(sqlStmt, tData.objConn)
                                Dim tDs As New DataSet
                                tAdapter.Fill(tDs, "tblResult")
                                tAdapter.Dispose()
                                tData.objConn.Close()

                                '********************************************************
                                tmp = 3
                                'Create list to hold data
                                Dim tUserList As New List(Of Texts)

                                'Loop true all row in dataset
                                For Each row As DataRow In tDs.Tables(0).Rows
                                    Dim tC As New Texts
                                    tC.ImageId = CType(row("ImageId"), Integer)
                                    tC.LanguageId = CType(row("LanguageId"), Integer)
                                    ' CType throws if Description is NULL, which fails the load at
                                    ' stage 3.
                                    tC.Description = CType(row("Description"), String)
                                    tUserList.Add(tC)
                                Next
                                '********************************************************

                                'Insert data in cache
                                tmp = 4
                                ' Uses its own key, so image descriptions expire separately from
                                ' the images they belong to.
                                HttpContext.Current.Cache.Insert("DataTypes.Booking.Place.Service.Images.Texts", tUserList, Nothing, Cache.NoAbsoluteExpiration, Functions.Control.CacheExpire)
                            End If

                            'Return list from cache
                            Return CType(HttpContext.Current.Cache("DataTypes.Booking.Place.Service.Images.Texts"), List(Of Texts))

                        Catch ex As Exception
                            Throw New Exception("Unable to fill list with data from database (DataTypes.Booking.Place.Service.Images.Texts.TextsList) [" & tmp & "] " & ex.Message, ex)

                        Finally
                            ' Runs on success, on failure and on cache hits, after the early close
                            ' that follows Fill on a miss.
                            tData.objConn.Close()
                        End Try
                    End Get
                End Property

            End Class

        End Class

    End Class

End Namespace
