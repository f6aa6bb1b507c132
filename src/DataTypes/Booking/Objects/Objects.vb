' Models bookable objects and their related rows (texts, images with per-language captions, addon
' links and prices) as classes whose list properties read a whole table once and keep it in the
' ASP.NET application cache. Each list getter checks its own cache key. On a miss it opens a
' customer connection, fills a DataSet, maps each row into a new instance and inserts the list
' with a sliding expiry taken from Functions.Control.CacheExpire. Per-object views such as
' TextsList or ImagesList construct a throwaway instance only to reach the shared cached list,
' then filter it by id. The items handed out come from the cached lists, so they are the same
' instances every caller in the application receives.
Imports Microsoft.VisualBasic
Imports System.Collections.Generic
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.Caching
Imports System.Web.UI.WebControls
Imports QuasaDex.Provider

Namespace DataTypes.Booking.Objects
''' <summary>
''' An instance is either a row of tbl_Booking_Objects or an empty carrier used to reach
''' ObjectsList. The nested classes follow the same pattern for their related tables, each under its
''' own cache key.
''' </summary>
<Serializable()> Public Class Objects
#Region " Private Variables "

    ''' <summary>
    ''' Each instance has its own provider. ObjectsList sets the connection type and opens and
    ''' closes objConn on it, so the connection belongs to the instance whose getter is running.
    ''' </summary>
    Private tData As DataProvider = New DataProvider
    Private _ObjectId As Integer = 0
    Private _CategoryId As Integer = 0
    ''' <summary>
    ''' Filled lazily by CategoryData. It stays Nothing while no category matches CategoryId.
    ''' </summary>
    Private _CategoryData As Category = Nothing
    Private _CategorySub As Integer = 0
    ''' <summary>
    ''' Same lazy pattern for CategorySub. It is left untouched while CategorySub is 0.
    ''' </summary>
    Private _CategorySubData As Category = Nothing
    Private _SchemaId As Integer = 0
    Private _TimeMin As Integer = 0
    Private _TimeMax As Integer = 0
    Private _BookMin As Integer = 0
    Private _BookMax As Integer = 0
    Private _CancelMin As Integer = 0
    Private _Mail As String = ""

    ''' <summary>
    ''' Defaults to True for instances not built from the table. ObjectsList copies the Active
    ''' column as stored and does not drop inactive rows.
    ''' </summary>
    Private _Active As Boolean = True

#End Region

    ''' <summary>
    ''' The constructor calls CheckCache on a new Control every time. ObjectsList builds one
    ''' instance per row, so a reload of 50 rows makes 50 further CheckCache calls on top of the one
    ''' for the instance running the getter.
    ''' </summary>
    Public Sub New()
        Call New Functions.Control().CheckCache()
    End Sub

#Region " Class Properties "
    Public Property ObjectId() As Integer
        Set(ByVal value As Integer)
            _ObjectId = value
        End Set
        Get
            Return _ObjectId
        End Get
    End Property
    Public Property CategoryId() As Integer
        Set(ByVal value As Integer)
            _CategoryId = value
        End Set
        Get
            Return _CategoryId
        End Get
    End Property
    ''' <summary>
    ''' Resolves CategoryId to its Category through CategoriesList on first read and remembers the
    ''' result. Setting CategoryId later does not clear the remembered value, so the earlier
    ''' category keeps coming back.
    ''' </summary>
    Public ReadOnly Property CategoryData() As Category
        Get
            If _CategoryData Is Nothing Then
                _CategoryData = New Category
                ' The temporary Category only serves to reach CategoriesList. Find returns Nothing
                ' when no category has this id, which leaves the field Nothing, so the search runs
                ' again on every later read until a match exists.
                _CategoryData = _CategoryData.CategoriesList.Find(Function(n) n.CategoryId = _CategoryId)
            End If
            Return _CategoryData
        End Get
    End Property
    Public Property CategorySub() As Integer
        Set(ByVal value As Integer)
            _CategorySub = value
        End Set
        Get
            Return _CategorySub
        End Get
    End Property
    ''' <summary>
    ''' Works like CategoryData but for CategorySub, where 0 means there is no sub-category.
    ''' </summary>
    Public ReadOnly Property CategorySubData() As Category
        Get
            ' This is tested before the remembered value, so once CategorySub is set back to 0 the
            ' result is Nothing even if a sub-category was found earlier.
            If _CategorySub = 0 Then
                Return Nothing
            Else
                If _CategorySubData Is Nothing Then
                    _CategorySubData = New Category
                    _CategorySubData = _CategorySubData.CategoriesList.Find(Function(n) n.CategoryId = _CategorySub)
                End If
                Return _CategorySubData
            End If
        End Get
    End Property
    Public Property SchemaId() As Integer
        Set(ByVal value As Integer)
            _SchemaId = value
        End Set
        Get
            Return _SchemaId
        End Get
    End Property
    Public Property TimeMin() As Integer
        Set(ByVal value As Integer)
            _TimeMin = value
        End Set
        Get
            Return _TimeMin
        End Get
    End Property
    Public Property TimeMax() As Integer
        Set(ByVal value As Integer)
            _TimeMax = value
        End Set
        Get
            Return _TimeMax
        End Get
    End Property
    Public Property BookMin() As Integer
        Set(ByVal value As Integer)
            _BookMin = value
        End Set
        Get
            Return _BookMin
        End Get
    End Property
    Public Property BookMax() As Integer
        Set(ByVal value As Integer)
            _BookMax = value
        End Set
        Get
            Return _BookMax
        End Get
    End Property
    Public Property CancelMin() As Integer
        Set(ByVal value As Integer)
            _CancelMin = value
        End Set
        Get
            Return _CancelMin
        End Get
    End Property
    Public Property Mail() As String
        Set(ByVal value As String)
            _Mail = value
        End Set
        Get
            Return _Mail
        End Get
    End Property
    Public Property Active() As Boolean
        Set(ByVal value As Boolean)
            _Active = value
        End Set
        Get
            Return _Active
        End Get
    End Property
#End Region

#Region " Class Objects "
    ''' <summary>
    ''' Returns the List(Of Objects.Texts) for this object
    ''' </summary>
    ''' <remarks>List of Objects.Text, Filtered by ObjectId</remarks>
    Public ReadOnly Property TextsList() As List(Of Texts)
        Get
            ' The Texts instance is only a way into the cached text list. FindAll builds a new
            ' list on each call, but its items are the cached Texts, so editing one changes what
            ' every later reader sees. Rows arrive ordered by ObjectId then LanguageId, and
            ' FindAll keeps that order, so an object's texts come back sorted by LanguageId.
            Return New Texts().TextsList.FindAll(Function(n) n.ObjectId = _ObjectId)
        End Get
    End Property
    ''' <summary>
    ''' Returns the List(Of Objects.Images) for this object
    ''' </summary>
    ''' <remarks>List of Objects.Images, Filtered by ObjectId</remarks>
    Public ReadOnly Property ImagesList() As List(Of Images)
        Get
            ' Filters the cached image list the same way. The query sorts by ObjectId then Sort,
            ' so each object's images come back in ascending Sort order.
            Return New Images().ImagesList.FindAll(Function(n) n.ObjectId = _ObjectId)
        End Get
    End Property

#End Region

#Region " Class Collections "

    ''' <summary>
    ''' Returns a List of Objects of type Booking.Objects
    ''' </summary>
    ''' <remarks>List(Of Objects)</remarks>
    Public ReadOnly Property ObjectsList() As List(Of Objects)
        Get
            ' Records how far the load got before a failure: 0 cache read, 1 opening the
            ' connection, 2 running the query, 3 mapping rows, 4 storing in the cache. The number
            ' appears in square brackets in the wrapped exception message.
            Dim iStep As Integer = 0
            Try
                ' CType of a missing key yields Nothing, which counts as a cache miss. The same
                ' happens after the entry has expired through its sliding timeout.
                Dim objCached As List(Of Objects) = CType(HttpContext.Current.Cache("DataTypes.Booking.Objects.Objects"), List(Of Objects))
                If objCached Is Nothing Then
                    iStep = 1
                    ' Reached only on a miss, so a cache hit never opens a connection.
                    tData.SetConnection(DataProvider.ConnectionType.Customer)
                    tData.objConn.Open()
                    iStep = 2
                    Dim mySqlResults As DataSet = New DataSet()
                    ' There is no ORDER BY, so ObjectsList keeps whatever row order the database
                    ' returns.
                    Dim mySqlString As String = "SELECT id, CategoryId, CategorySub, SchemaId, TimeMin, TimeMax, BookMin, BookMax, CancelMin, Mail, Active" _
                        & " FROM tbl_Booking_Objects"
                    Dim mySqlAdapter As SqlDataAdapter = New SqlDataAdapter(mySqlString, tData.objConn)
                    mySqlAdapter.Fill(mySqlResults, "tblResult")
                    iStep = 3
                    Dim objListContent As List(Of Objects) = New List(Of Objects)()
                    ' The adapter named the filled table tblResult, and that name is read back
                    ' here. Each row becomes a new Objects, whose constructor runs CheckCache
                    ' again.
                    For Each tRow As DataRow In mySqlResults.Tables("tblResult").Rows
                        Dim tmpData As New Objects
                        ' CType throws on a DBNull column value. Any NULL in these columns, for
                        ' example a NULL Mail, aborts the whole load at step 3 with "[3]" in the
                        ' message, and nothing is cached.
                        tmpData.ObjectId = CType(tRow("id"), Integer)
                        tmpData.CategoryId = CType(tRow("CategoryId"), Integer)
                        tmpData.CategorySub = CType(tRow("CategorySub"), Integer)
                        tmpData.SchemaId = CType(tRow("SchemaId"), Integer)
                        tmpData.TimeMin = CType(tRow("TimeMin"), Integer)
                        tmpData.TimeMax = CType(tRow("TimeMax"), Integer)
                        tmpData.BookMin = CType(tRow("BookMin"), Integer)
                        tmpData.BookMax = CType(tRow("BookMax"), Integer)
                        tmpData.CancelMin = CType(tRow("CancelMin"), Integer)
                        tmpData.Mail = CType(tRow("Mail"), String)
                        tmpData.Active = CType(tRow("Active"), Boolean)
                        objListContent.Add(tmpData)
                    Next
                    iStep = 4
                    ' Uses a sliding expiry only, so each read resets the timer. A list that is
                    ' read often stays cached, and edits to the table are only picked up once this
                    ' entry is gone from the cache.
                    HttpContext.Current.Cache.Insert("DataTypes.Booking.Objects.Objects", objListContent, Nothing, Cache.NoAbsoluteExpiration, Functions.Control.CacheExpire)
                    objCached = objListContent
                End If
                ' On a hit this is the cached list object itself, so adding or removing items
                ' changes it for every caller.
                Return objCached
            Catch ex As Exception
                ' Any failure, including one at step 0 during the cache read, is rethrown as a
                ' plain Exception that carries the step number and keeps the original as
                ' InnerException.
                Throw New Exception("Unable to fill list with data from database (DataTypes.Booking.Objects.Objects.ObjectsList) [" & iStep & "] " & ex.Message, ex)
            Finally
                ' Runs on every exit path, including cache hits and failures that happen before
                ' the connection was opened.
                tData.objConn.Close()
            End Try
        End Get
    End Property
#End Region

#Region " Sub-Classes "

    ''' <summary>
    ''' One localized name and description of an object, keyed by ObjectId and LanguageId. TextsList
    ''' holds every row of tbl_Booking_Objects_Text for all objects at once.
    ''' </summary>
    <Serializable()> Public Class Texts

#Region " Private Variables "

        ''' <summary>
        ''' A separate provider per instance, used only while TextsList reloads.
        ''' </summary>
        Private tData As DataProvider = New DataProvider
        Private _ObjectId As Integer = 0
        Private _LanguageId As Integer = 0
        Private _Name As String = ""
        Private _Description As String = ""

#End Region

        ''' <summary>
        ''' CheckCache also runs for every text row built during a reload.
        ''' </summary>
        Public Sub New()
            Call New Functions.Control().CheckCache()
        End Sub

#Region " Class Properties "
        Public Property ObjectId() As Integer
            Set(ByVal value As Integer)
                _ObjectId = value
            End Set
            Get
                Return _ObjectId
            End Get
        End Property
        Public Property LanguageId() As Integer
            Set(ByVal value As Integer)
                _LanguageId = value
            End Set
            Get
                Return _LanguageId
            End Get
        End Property
        Public Property Name() As String
            Set(ByVal value As String)
                _Name = value
            End Set
            Get
                Return _Name
            End Get
        End Property
        Public Property Description() As String
            Set(ByVal value As String)
                _Description = value
            End Set
            Get
                Return _Description
            End Get
        End Property

#End Region

#Region " Class Collection "

        ''' <summary>
        ''' Returns a List of Objects.Text (of type Booking.Objects.Texts)
        ''' </summary>
        ''' <remarks>List(Of Texts)</remarks>
        Public ReadOnly Property TextsList() As List(Of Texts)
            Get
                ' Uses the same step codes as ObjectsList, from 0 (cache read) through 4 (cache
                ' insert).
                Dim iStep As Integer = 0
                Try
                    ' The key string must match the Insert exactly. A mismatch
                    ' reloads from the database on every call.
                    Dim objCached As List(Of Texts) = CType(HttpContext.Current.Cache("DataTypes.Booking.Objects.Objects.Texts"), List(Of Texts))
                    ' On a miss, every text row for every object is loaded in one go. Later calls
                    ' reuse that list until it leaves the cache.
                    If objCached Is Nothing Then
                        iStep = 1
                        tData.SetConnection(DataProvider.ConnectionType.Customer)
                        tData.objConn.Open()
                        iStep = 2
                        ' Sorting by ObjectId then LanguageId here is what gives Objects.TextsList
                        ' its per-language order.
                        Dim mySqlString As String = "SELECT id, ObjectId, LanguageId, Name, Description" _
                            & " FROM tbl_Booking_Objects_Text" _
                            & " ORDER BY ObjectId, LanguageId"
                        Dim mySqlAdapter As SqlDataAdapter = New SqlDataAdapter(mySqlString, tData.objConn)
                        Dim mySqlResults As DataSet = New DataSet()
                        mySqlAdapter.Fill(mySqlResults, "tblResult")
                        ' The rows are already in the DataSet, so the adapter and connection are
                        ' released before mapping. The Finally block closes the connection again,
                        ' and Close on a closed SqlConnection does nothing.
                        mySqlAdapter.Dispose()
                        tData.objConn.Close()
                        iStep = 3
                        Dim objListContent As List(Of Texts) = New List(Of Texts)()
                        ' Tables(0) is the tblResult table filled above. A NULL Name or
                        ' Description makes CType throw and fails the load at step 3.
                        For Each tRow As DataRow In mySqlResults.Tables(0).Rows
                            Dim tmpData As Texts = New Texts()
                            tmpData.ObjectId = CType(tRow("ObjectId"), Integer)
                            tmpData.LanguageId = CType(tRow("LanguageId"), Integer)
                            tmpData.Name = CType(tRow("Name"), String)
                            tmpData.Description = CType(tRow("Description"), String)
                            objListContent.Add(tmpData)
                        Next
                        iStep = 4
                        ' This key must equal the one read at the top of the getter. The list
                        ' expires on the same sliding timeout as ObjectsList.
                        HttpContext.Current.Cache.Insert("DataTypes.Booking.Objects.Objects.Texts", objListContent, Nothing, Cache.NoAbsoluteExpiration, Functions.Control.CacheExpire)
                        objCached = objListContent
                    End If
                    Return objCached
                Catch ex As Exception
                    Throw New Exception("Unable to fill list with data from database (DataTypes.Booking.Objects.Objects.Texts.TextsList) [" & iStep & "] " & ex.Message, ex)
                Finally
                    tData.objConn.Close()
                End Try
            End Get
        End Property

#End Region

    End Class

    ''' <summary>
    ''' Handles the Booking Objects Addon data
    ''' </summary>
    <Serializable()> Public Class Addon

#Region " Private Variables "

        ''' <summary>
        ''' A separate provider per instance, used only by AddonsList during a reload.
        ''' </summary>
        Private tData As DataProvider = New DataProvider
        Private _Id As Integer = 0
        Private _ObjectId As Integer = 0
        Private _AddonId As Integer = 0
        ''' <summary>
        ''' Holds either the matching Addon or, when none matches AddonId, the empty Addon created
        ''' for the lookup.
        ''' </summary>
        Private _AddonData As QuasaDex.DataTypes.Booking.Addon = Nothing
        ''' <summary>
        ''' Stored as Integer and exposed as ePriceType through a cast in the getter.
        ''' </summary>
        Private _PriceType As Integer = 0

        ''' <summary>
        ''' Members map directly to the integers in the PriceType column, so renumbering one changes
        ''' the meaning of rows already stored.
        ''' </summary>
        Public Enum ePriceType As Integer
            Once = 0
            Hourly = 1
            Daily = 2
            Weekly = 3
            Monthly = 4
        End Enum

#End Region

        Public Sub New()
            Call New Functions.Control().CheckCache()
        End Sub

#Region " Class Properties "
        Public Property Id() As Integer
            Set(ByVal value As Integer)
                _Id = value
            End Set
            Get
                Return _Id
            End Get
        End Property
        Public Property ObjectId() As Integer
            Set(ByVal value As Integer)
                _ObjectId = value
            End Set
            Get
                Return _ObjectId
            End Get
        End Property
        Public Property AddonId() As Integer
            Set(ByVal value As Integer)
                _AddonId = value
            End Set
            Get
                Return _AddonId
            End Get
        End Property
        ''' <summary>
        ''' Returns the Addon class based on the AddonId in this class
        ''' </summary>
        Public ReadOnly Property AddonData() As QuasaDex.DataTypes.Booking.Addon
            Get
                ' The lookup runs once per instance. Changing AddonId afterwards does not refresh
                ' the result.
                If _AddonData Is Nothing Then
                    _AddonData = New QuasaDex.DataTypes.Booking.Addon
                    ' Unlike CategoryData, a miss does not give Nothing: the new, empty Addon from
                    ' the line above is kept and returned. Callers therefore never get Nothing
                    ' here and cannot detect a miss with a null check. Exists and Find each scan
                    ' the list, so a hit walks it twice.
                    If _AddonData.AddonList.Exists(Function(n) n.AddonId = _AddonId) Then
                        _AddonData = _AddonData.AddonList.Find(Function(n) n.AddonId = _AddonId)
                    End If
                End If
                Return _AddonData
            End Get
        End Property
        Public Property PriceType() As ePriceType
            Set(ByVal value As ePriceType)
                _PriceType = value
            End Set
            Get
                ' CType from Integer to an enum does no range check. A stored 7 comes back as
                ' ePriceType 7 with no named member.
                Return CType(_PriceType, ePriceType)
            End Get
        End Property
#End Region

#Region " Class Collection "

        ''' <summary>
        ''' Returns a List of Objects.Addon (of type Booking.Objects.Addon)
        ''' </summary>
        ''' <remarks>List(Of Addon)</remarks>
        Public ReadOnly Property AddonsList() As List(Of Addon)
            Get
                Dim iStep As Integer = 0
                Try
                    ' Uses the same step codes as the other lists, under a key separate from every
                    ' other list.
                    Dim objCached As List(Of Addon) = CType(HttpContext.Current.Cache("DataTypes.Booking.Objects.Objects.Addon"), List(Of Addon))
                    If objCached Is Nothing Then
                        iStep = 1
                        tData.SetConnection(DataProvider.ConnectionType.Customer)
                        tData.objConn.Open()
                        iStep = 2
                        ' Rows are sorted by ObjectId then AddonId, so filtering this list by
                        ' ObjectId yields the addons in AddonId order.
                        Dim mySqlString As String = "SELECT id, ObjectId, AddonId, PriceType" _
                            & " FROM tbl_Booking_Objects_Addon" _
                            & " ORDER BY ObjectId, AddonId"
                        Dim mySqlAdapter As SqlDataAdapter = New SqlDataAdapter(mySqlString, tData.objConn)
                        Dim mySqlResults As DataSet = New DataSet()
                        mySqlAdapter.Fill(mySqlResults, "tblResult")
                        mySqlAdapter.Dispose()
                        tData.objConn.Close()
                        iStep = 3
                        Dim objListContent As List(Of Addon) = New List(Of Addon)()
                        For Each tRow As DataRow In mySqlResults.Tables(0).Rows
                            Dim tmpData As Addon = New Addon()
                            tmpData.Id = CType(tRow("id"), Integer)
                            tmpData.ObjectId = CType(tRow("ObjectId"), Integer)
                            tmpData.AddonId = CType(tRow("AddonId"), Integer)
                            ' Casting the column straight to ePriceType keeps any integer value. A
                            ' NULL fails the load at step 3.
                            tmpData.PriceType = CType(tRow("PriceType"), ePriceType)
                            objListContent.Add(tmpData)
                        Next
                        iStep = 4
                        ' Addon links for all objects are cached together with the same sliding
                        ' expiry.
                        HttpContext.Current.Cache.Insert("DataTypes.Booking.Objects.Objects.Addon", objListContent, Nothing, Cache.NoAbsoluteExpiration, Functions.Control.CacheExpire)
                        objCached = objListContent
                    End If
                    Return objCached
                Catch ex As Exception
                    Throw New Exception("Unable to fill list with data from database (DataTypes.Booking.Objects.Objects.Addon.AddonsList) [" & iStep & "] " & ex.Message, ex)
                Finally
                    tData.objConn.Close()
                End Try
            End Get
        End Property

#End Region

    End Class

    ''' <summary>
    ''' One image file name per row of tbl_Booking_Objects_Image. Sort sets the display order, and
    ''' per-language captions are held in Images.Texts.
    ''' </summary>
    <Serializable()> Public Class Images
#Region " Private Variables "

        Private tData As DataProvider = New DataProvider
        Private _ImageId As Integer = 0
        Private _ObjectId As Integer = 0
        Private _Image As String = ""
        ''' <summary>
        ''' Defaults to 1 for instances not loaded from the table. Loaded rows overwrite it with the
        ''' Sort column.
        ''' </summary>
        Private _Sort As Integer = 1

        ''' <summary>
        ''' Only a True answer from the site-function check is kept here.
        ''' </summary>
        Private _UseMobile As Boolean = False

#End Region

        Public Sub New()
            Call New Functions.Control().CheckCache()
        End Sub

#Region " Class Properties "
        Public Property ImageId() As Integer
            Set(ByVal value As Integer)
                _ImageId = value
            End Set
            Get
                Return _ImageId
            End Get
        End Property
        Public Property ObjectId() As Integer
            Set(ByVal value As Integer)
                _ObjectId = value
            End Set
            Get
                Return _ObjectId
            End Get
        End Property
        Public Property Image() As String
            Set(ByVal value As String)
                _Image = value
            End Set
            Get
                Return _Image
            End Get
        End Property
        Public Property Sort() As Integer
            Set(ByVal value As Integer)
                _Sort = value
            End Set
            Get
                Return _Sort
            End Get
        End Property

        ''' <summary>
        ''' Asks SiteFunctions whether Images_UseMobileVersion is allowed. Because only True is
        ''' remembered, a site without the function repeats the check on every read, while one with
        ''' it checks once. Images from the cached list are shared, so once True the value stays
        ''' True until the list is reloaded.
        ''' </summary>
        Public ReadOnly Property UseMobile() As Boolean
            Get
                If _UseMobile = False Then
                    Dim MySiteFunctions As New QuasaDex.DataTypes.Settings.SiteFunctions(False)
                    _UseMobile = MySiteFunctions.IsFunctionAllowed(SiteFunctionType.Images_UseMobileVersion)
                    MySiteFunctions = Nothing
                End If
                Return _UseMobile
            End Get
        End Property

#End Region


#Region " Class Objects "
        ''' <summary>
        ''' Returns the LIst(Of Objects.Images.Texts)
        ''' </summary>
        ''' <remarks>Object.Images.Texts collection, filtered by ImageId</remarks>
        Public ReadOnly Property TextsList() As List(Of Images.Texts)
            Get
                ' Filters the cached caption list by this image's ImageId. Captions arrive in
                ' LanguageId order because of the query's sort.
                Return New Images.Texts().TextsList.FindAll(Function(n) n.ImageId = _ImageId)
            End Get
        End Property

#End Region

#Region " Class Collection "

        ''' <summary>
        ''' Returns a List of Objects.Images (of type Booking.Objects.Images)
        ''' </summary>
        ''' <remarks>List(Of Images)</remarks>
        Public ReadOnly Property ImagesList() As List(Of Images)
            Get
                Dim iStep As Integer = 0
                Try
                    ' Uses the same cache-then-load pattern and step codes as the other lists.
                    Dim objCached As List(Of Images) = CType(HttpContext.Current.Cache("DataTypes.Booking.Objects.Objects.Images"), List(Of Images))
                    If objCached Is Nothing Then
                        iStep = 1
                        tData.SetConnection(DataProvider.ConnectionType.Customer)
                        tData.objConn.Open()
                        iStep = 2
                        ' Sorting by Sort within ObjectId is what orders Objects.ImagesList.
                        Dim mySqlString As String = "SELECT id, ObjectId, Image, Sort" _
                            & " FROM tbl_Booking_Objects_Image" _
                            & " ORDER BY ObjectId, Sort"
                        Dim mySqlAdapter As SqlDataAdapter = New SqlDataAdapter(mySqlString, tData.objConn)
                        Dim mySqlResults As DataSet = New DataSet()
                        mySqlAdapter.Fill(mySqlResults, "tblResult")
                        mySqlAdapter.Dispose()
                        tData.objConn.Close()
                        iStep = 3
                        Dim objListContent As List(Of Images) = New List(Of Images)()
                        ' ImageId comes from the id column, which is the value Images.Texts rows
                        ' point to through their own ImageId.
                        For Each tRow As DataRow In mySqlResults.Tables(0).Rows
                            Dim tmpData As Images = New Images()
                            tmpData.ImageId = CType(tRow("id"), Integer)
                            tmpData.ObjectId = CType(tRow("ObjectId"), Integer)
                            tmpData.Image = CType(tRow("Image"), String)
                            tmpData.Sort = CType(tRow("Sort"), Integer)
                            objListContent.Add(tmpData)
                        Next
                        iStep = 4
                        HttpContext.Current.Cache.Insert("DataTypes.Booking.Objects.Objects.Images", objListContent, Nothing, Cache.NoAbsoluteExpiration, Functions.Control.CacheExpire)
                        objCached = objListContent
                    End If
                    Return objCached
                Catch ex As Exception
                    Throw New Exception("Unable to fill list with data from database (DataTypes.Booking.Objects.Objects.Images.ImagesList) [" & iStep & "] " & ex.Message, ex)
                Finally
                    ' Runs on every exit path, including cache hits.
                    tData.objConn.Close()
                End Try
            End Get
        End Property

#End Region


#Region " Class SubClasses "
        ''' <summary>
        ''' The caption of one image in one language, keyed by ImageId and LanguageId. All caption
        ''' rows are cached together.
        ''' </summary>
        <Serializable()> Public Class Texts

            Private tData As DataProvider = New DataProvider
            Private _ImageId As Integer = 0
            Private _LanguageId As Integer = 0
            Private _Description As String = ""

            ''' <summary>
            ''' CheckCache runs for every caption row built during a reload too.
            ''' </summary>
            Public Sub New()
                Call New Functions.Control().CheckCache()
            End Sub

            Public Property ImageId() As Integer
                Set(ByVal value As Integer)
                    _ImageId = value
                End Set
                Get
                    Return _ImageId
                End Get
            End Property
            Public Property LanguageId() As Integer
                Set(ByVal value As Integer)
                    _LanguageId = value
                End Set
                Get
                    Return _LanguageId
                End Get
            End Property
            Public Property Description() As String
                Set(ByVal value As String)
                    _Description = value
                End Set
                Get
                    Return _Description
                End Get
            End Property


#Region " Class Collection "

            ''' <summary>
            ''' Returns a List of Objects.Text (of type Booking.Objects.Images.Texts)
            ''' </summary>
            ''' <remarks>List(Of Objects.Images.Texts)</remarks>
            Public ReadOnly Property TextsList() As List(Of QuasaDex.DataTypes.Booking.Objects.Objects.Images.Texts)
                Get
                    Dim iStep As Integer = 0
                    Try
                        ' Uses its own key, separate from the one in Objects.Texts, although both
                        ' classes are named Texts.
                        Dim objCached As List(Of QuasaDex.DataTypes.Booking.Objects.Objects.Images.Texts) = CType(HttpContext.Current.Cache("DataTypes.Booking.Objects.Objects.Images.Texts"), List(Of QuasaDex.DataTypes.Booking.Objects.Objects.Images.Texts))
                        If objCached Is Nothing Then
                            iStep = 1
                            tData.SetConnection(DataProvider.ConnectionType.Customer)
                            tData.objConn.Open()
                            iStep = 2
                            ' Sorting by ImageId then LanguageId gives each image's captions in
                            ' LanguageId order once filtered.
                            Dim mySqlString As String = "SELECT id, ImageId, LanguageId, Description" _
                                & " FROM tbl_Booking_Objects_Image_Text" _
                                & " ORDER BY ImageId, LanguageId"
                            Dim mySqlAdapter As SqlDataAdapter = New SqlDataAdapter(mySqlString, tData.objConn)
                            Dim mySqlResults As DataSet = New DataSet()
                            mySqlAdapter.Fill(mySqlResults, "tblResult")
                            mySqlAdapter.Dispose()
                            tData.objConn.Close()
                            iStep = 3
                            Dim objListContent As List(Of QuasaDex.DataTypes.Booking.Objects.Objects.Images.Texts) = New List(Of QuasaDex.DataTypes.Booking.Objects.Objects.Images.Texts)()
                            ' A NULL Description makes CType throw and fails the load at step 3.
                            For Each tRow As DataRow In mySqlResults.Tables(0).Rows
                                Dim tmpData As QuasaDex.DataTypes.Booking.Objects.Objects.Images.Texts = New QuasaDex.DataTypes.Booking.Objects.Objects.Images.Texts()
                                tmpData.ImageId = CType(tRow("ImageId"), Integer)
                                tmpData.LanguageId = CType(tRow("LanguageId"), Integer)
                                tmpData.Description = CType(tRow("Description"), String)
                                objListContent.Add(tmpData)
                            Next
                            iStep = 4
                            HttpContext.Current.Cache.Insert("DataTypes.Booking.Objects.Objects.Images.Texts", objListContent, Nothing, Cache.NoAbsoluteExpiration, Functions.Control.CacheExpire)
                            objCached = objListContent
                        End If
                        Return objCached
                    Catch ex As Exception
                        Throw New Exception("Unable to fill list with data from database (DataTypes.Booking.Objects.Objects.Images.Texts.TextsList) [" & iStep & "] " & ex.Message, ex)
                    Finally
                        tData.objConn.Close()
                    End Try
                End Get
            End Property

#End Region
        End Class

#End Region
    End Class

    ''' <summary>
    ''' One price row for an object: an amount in the unit given by TypeId, with CountFrom and
    ''' CountTo bounds and an optional date window that IsLimited checks.
    ''' </summary>
    <Serializable()> Public Class Prices
#Region " Private Variables "

        ''' <summary>
        ''' A separate provider per instance, used only while PricesList reloads.
        ''' </summary>
        Private tData As DataProvider = New DataProvider
        Private _PriceId As Integer = 0
        Private _ObjectId As Integer = 0
        Private _TypeId As Integer = 0
        ''' <summary>
        ''' Read from the Price column by CType into a Double, so the stored value is held as binary
        ''' floating point.
        ''' </summary>
        Private _Price As Double = 0
        Private _CountFrom As Integer = 0
        Private _CountTo As Integer = 0

        Private _UseDateLimits As Boolean = False
        ''' <summary>
        ''' Nothing for a DateTime is DateTime.MinValue, so an instance not loaded from the table
        ''' has both window ends at the earliest possible date.
        ''' </summary>
        Private _DateLimitStart As DateTime = Nothing
        Private _DateLimitEnd As DateTime = Nothing

#End Region

        Public Sub New()
            Call New Functions.Control().CheckCache()
        End Sub

#Region " Class Properties "
        Public Property PriceId() As Integer
            Set(ByVal value As Integer)
                _PriceId = value
            End Set
            Get
                Return _PriceId
            End Get
        End Property
        Public Property ObjectId() As Integer
            Set(ByVal value As Integer)
                _ObjectId = value
            End Set
            Get
                Return _ObjectId
            End Get
        End Property

        ''' <summary>
        ''' Backed by an Integer. The getter casts it back, so any stored integer passes through
        ''' even when no tType member matches it.
        ''' </summary>
        Public Property TypeId() As tType
            Set(ByVal value As tType)
                _TypeId = value
            End Set
            Get
                Return CType(_TypeId, tType)
            End Get
        End Property

        ''' <summary>
        ''' The numbers are not contiguous (5, 7 and 8 are skipped). They are the integers stored in
        ''' TypeId, so each member must keep its value.
        ''' </summary>
        Enum tType As Integer
            Minutes = 0
            Hours = 1
            Days = 2
            Days_MonToThurs = 3
            Days_Friday = 4
            Days_SatToSun = 6
            Weeks = 9
            Months = 10
        End Enum

        Public Property Price() As Double
            Set(ByVal value As Double)
                _Price = value
            End Set
            Get
                Return _Price
            End Get
        End Property
        Public Property CountFrom() As Integer
            Set(ByVal value As Integer)
                _CountFrom = value
            End Set
            Get
                Return _CountFrom
            End Get
        End Property
        Public Property CountTo() As Integer
            Set(ByVal value As Integer)
                _CountTo = value
            End Set
            Get
                Return _CountTo
            End Get
        End Property

        Public Property UseDateLimits() As Boolean
            Set(ByVal value As Boolean)
                _UseDateLimits = value
            End Set
            Get
                Return _UseDateLimits
            End Get
        End Property

        Public Property DateLimitStart() As DateTime
            Set(ByVal value As DateTime)
                _DateLimitStart = value
            End Set
            Get
                Return _DateLimitStart
            End Get
        End Property
        Public Property DateLimitEnd() As DateTime
            Set(ByVal value As DateTime)
                _DateLimitEnd = value
            End Set
            Get
                Return _DateLimitEnd
            End Get
        End Property

        ''' <summary>
        ''' Returns True when this price must not be used for a booking that starts at TimeStart.
        ''' With UseDateLimits off it is always False. With it on, the result is False only when
        ''' TimeStart lies between DateLimitStart and DateLimitEnd, both ends inclusive. For a
        ''' window from day 10 to day 20, a start on day 20 gives False and a start on day 21 gives
        ''' True.
        ''' </summary>
        Protected Friend ReadOnly Property IsLimited(ByVal TimeStart As DateTime, ByVal TimeEnd As DateTime) As Boolean
            Get
                '' Always allowed
                If _UseDateLimits = False Then
                    Return False
                ElseIf (_UseDateLimits = True AndAlso _DateLimitStart <= TimeStart AndAlso _DateLimitEnd >= TimeStart) Then
                    'Limited, but is allowed
                    Return False
                Else
                    'Limited and is not allowed
                    Return True
                End If
            End Get
        End Property

#End Region

#Region " Class Collection "

        ''' <summary>
        ''' Returns a List of Objects.Prices (of type Booking.Objects.Prices)
        ''' </summary>
        ''' <remarks>List(Of Prices)</remarks>
        Public ReadOnly Property PricesList() As List(Of Prices)
            Get
                Dim iStep As Integer = 0
                Try
                    ' Uses the same cache-then-load pattern and step codes as the other lists.
                    Dim objCached As List(Of Prices) = CType(HttpContext.Current.Cache("DataTypes.Booking.Objects.Objects.Prices"), List(Of Prices))
                    If objCached Is Nothing Then
                        iStep = 1
                        tData.SetConnection(DataProvider.ConnectionType.Customer)
                        tData.objConn.Open()
                        iStep = 2
                        ' Rows are sorted only by ObjectId, so the prices of one object have no
                        ' defined order among themselves.
                        Dim mySqlString As String = "SELECT id, ObjectId, TypeId, Price, CountFrom, CountTo, UseDateLimits, DateLimitStart, DateLimitEnd" _
                            & " FROM tbl_Booking_Objects_Price" _
                            & " ORDER BY ObjectId"
                        Dim mySqlAdapter As SqlDataAdapter = New SqlDataAdapter(mySqlString, tData.objConn)
                        Dim mySqlResults As DataSet = New DataSet()
                        mySqlAdapter.Fill(mySqlResults, "tblResult")
                        mySqlAdapter.Dispose()
                        tData.objConn.Close()
                        iStep = 3
                        Dim objListContent As List(Of Prices) = New List(Of Prices)()
                        For Each tRow As DataRow In mySqlResults.Tables(0).Rows
                            Dim tmpData As Prices = New Prices()
                            tmpData.PriceId = CType(tRow("id"), Integer)
                            tmpData.ObjectId = CType(tRow("ObjectId"), Integer)
                            ' CType to tType keeps any integer from the column, including ones
                            ' with no named member.
                            tmpData.TypeId = CType(tRow("TypeId"), tType)
                            tmpData.Price = CType(tRow("Price"), Double)
                            tmpData.CountFrom = CType(tRow("CountFrom"), Integer)
                            tmpData.CountTo = CType(tRow("CountTo"), Integer)

                            tmpData.UseDateLimits = CType(tRow("UseDateLimits"), Boolean)
                            ' Both date columns are read for every row, even when UseDateLimits is
                            ' False, so they must be non-NULL. A NULL aborts the load at step 3.
                            tmpData.DateLimitStart = CType(tRow("DateLimitStart"), DateTime)
                            tmpData.DateLimitEnd = CType(tRow("DateLimitEnd"), DateTime)

                            objListContent.Add(tmpData)
                        Next
                        iStep = 4
                        ' Prices for all objects are stored under one key with the same sliding
                        ' expiry as the other lists.
                        HttpContext.Current.Cache.Insert("DataTypes.Booking.Objects.Objects.Prices", objListContent, Nothing, Cache.NoAbsoluteExpiration, Functions.Control.CacheExpire)
                        objCached = objListContent
                    End If
                    Return objCached
                Catch ex As Exception
                    Throw New Exception("Unable to fill list with data from database (DataTypes.Booking.Objects.Objects.Prices.PricesList) [" & iStep & "] " & ex.Message, ex)
                Finally
                    tData.objConn.Close()
                End Try
            End Get
        End Property

#End Region

    End Class
#End Region

End Class
End Namespace
