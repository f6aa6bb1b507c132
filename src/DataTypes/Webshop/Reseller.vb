' Loads webshop reseller settings and their per-category and per-product discount rows from the
' customer database, and caches each full table read in the ASP.NET cache under its own key.
' Reseller.Resellers returns every reseller. The nested ResellerCategory.DiscountsList and
' ResellerProducts.ResellerData split tbl_Webshop_Resellers_Discount by whether CategoryId or
' ProductId is positive. A Reseller whose LoginGUID is set narrows those shared cached lists to
' its own rows through CategoryList and ProductsList. Every type calls Control.CheckCache when
' constructed, and every list getter needs HttpContext.Current because the cache is reached
' through it.
Imports System.Data.SqlClient
Imports System.Web
Imports QuasaDex.Functions

Namespace DataTypes.Webshop
<Serializable> Public Class Reseller

    ''' <summary>
    ''' Each list getter calls SetConnection before opening objConn and closes it again in its
    ''' Finally block.
    ''' </summary>
    Private tData As New Provider.DataProvider

    Public Sub New()
        ' This runs for every Reseller created, including one per row while Resellers fills its
        ' list.
        Dim myCache As New Control
        myCache.CheckCache()
    End Sub

    Private _LoginGUID As String = ""

    Private _CustomerNo As String = ""

    Private _DiscountActive As Boolean

    Private _DiscountPercent As Int32

    Private _PriceGroup As Int32

    Private _PriceShow As Boolean

#Region "   Public Properties"


    Public Property LoginGUID As String
        Get
            Return _LoginGUID
        End Get
        Set(value As String)
            _LoginGUID = value
        End Set
    End Property

    Public Property CustomerNo As String
        Get
            Return _CustomerNo
        End Get
        Set(value As String)
            _CustomerNo = value
        End Set
    End Property



    Public Property DiscountActive As Boolean
        Get
            Return _DiscountActive
        End Get
        Set(value As Boolean)
            _DiscountActive = value
        End Set
    End Property

    Public Property DiscountPercent As Int32
        Get
            Return _DiscountPercent
        End Get
        Set(value As Int32)
            _DiscountPercent = value
        End Set
    End Property

    Public Property PriceGroup As Int32
        Get
            Return _PriceGroup
        End Get
        Set(value As Int32)
            _PriceGroup = value
        End Set
    End Property

    Public Property PriceShow As Boolean
        Get
            Return _PriceShow
        End Get
        Set(value As Boolean)
            _PriceShow = value
        End Set
    End Property


    ''' <summary>
    ''' Returns the cached list when present; otherwise it reads tbl_Webshop_Resellers once and
    ''' stores the result. The returned list is the same object held in the cache, so any change a
    ''' caller makes to it is seen by later callers until the entry expires.
    ''' </summary>
    Public ReadOnly Property Resellers() As List(Of Reseller)
        Get
            Dim SQL As String
            ' Progress marker written into the error message. 0 means the cache read failed, 1
            ' means opening the connection failed, 2 means the query failed, 3 means building the
            ' objects failed and 4 means storing in the cache failed. For example, a failing SQL
            ' statement makes DA.Fill throw, and the message shows [2] before the database error
            ' text.
            Dim step_Renamed As Int32

            Try
                Dim myCached As Object = HttpContext.Current.Cache("DataTypes.Webshop.Reseller")
                ' This is Nothing on first use or after the entry has expired. If two requests
                ' miss at the same time, both query, and Insert keeps whichever list is stored
                ' last.
                If myCached Is Nothing Then
                    step_Renamed = 1

                    tData.SetConnection(Provider.DataProvider.ConnectionType.Customer)
                    tData.objConn.Open()
                    step_Renamed = 2

                    SQL = "SELECT LoginGUID, CustomerNo, DiscountActive, DiscountPercent, PriceGroup, PriceShow FROM tbl_Webshop_Resellers"
                    'Fills Dataset
                    Dim DA As New SqlClient.SqlDataAdapter(SQL, tData.objConn)
                    Dim Ds As New DataSet
                    DA.Fill(Ds, "tblResult")
                    DA.Dispose()
                    ' Closed as soon as the fill is done, so the connection is not held while
                    ' objects are built; the Finally block closes it again.
                    tData.objConn.Close()

                    step_Renamed = 3

                    Dim myList = New List(Of Reseller)

                    ' Column values are converted implicitly to each property's type. A value that
                    ' does not convert throws, and the Catch wraps it with step 3.
                    For Each Rec As DataRow In Ds.Tables(0).Rows
                        Dim o As New Reseller
                        o.LoginGUID = Rec("LoginGUID")
                        o.CustomerNo = Rec("CustomerNo")
                        o.DiscountActive = Rec("DiscountActive")
                        o.DiscountPercent = Rec("DiscountPercent")
                        o.PriceGroup = Rec("PriceGroup")
                        o.PriceShow = Rec("PriceShow")
                        myList.Add(o)
                    Next

                    step_Renamed = 4
                    ' Sliding expiration only: the entry stays while it is read again within
                    ' Control.CacheExpire. With no dependency given, database changes show up only
                    ' after the entry drops out.
                    HttpContext.Current.Cache.Insert("DataTypes.Webshop.Reseller", myList, Nothing, Caching.Cache.NoAbsoluteExpiration, Control.CacheExpire)
                    myCached = myList
                End If

                Return myCached

            Catch ex As Exception
                ' Keeps the original exception as InnerException and adds the property name and
                ' the step to the text.
                Throw New Exception("Unable to fill list with data from database (DataTypes.Webshop.Reseller.Resellers) [" & step_Renamed & "] " & ex.Message, ex)
            Finally
                ' Runs after a load, on a cache hit and on an error, so the connection is not left
                ' open when Fill or the loop throws.
                tData.objConn.Close()
            End Try
        End Get
    End Property


    ''' <summary>
    ''' One category discount row, keyed by LoginGUID. Reseller creates an instance only to reach
    ''' the shared DiscountsList.
    ''' </summary>
    <Serializable> Public Class ResellerCategory

        Private tData As New Provider.DataProvider

        Public Sub New()
            Dim myCache As New Control
            myCache.CheckCache()
        End Sub

        Private _LoginGUID As String = ""
        Private _CategoryId As Int32
        ''' <summary>
        ''' These defaults hold only until the loader copies the row values over them.
        ''' </summary>
        Private _DiscountPercent As Int32 = 0
        Private _Access As Boolean = False


#Region "   Public Properties"


        Public Property LoginGUID As String
            Get
                Return _LoginGUID
            End Get
            Set(value As String)
                _LoginGUID = value
            End Set
        End Property


        Public Property CategoryId As Int32
            Get
                Return _CategoryId
            End Get
            Set(value As Int32)
                _CategoryId = value
            End Set
        End Property

        Public Property DiscountPercent As Int32
            Get
                Return _DiscountPercent
            End Get
            Set(value As Int32)
                _DiscountPercent = value
            End Set
        End Property

        Public Property Access As Boolean
            Get
                Return _Access
            End Get
            Set(value As Boolean)
                _Access = value
            End Set
        End Property

        ''' <summary>
        ''' Rows of tbl_Webshop_Resellers_Discount with a positive CategoryId, cached under their
        ''' own key with the same sliding expiration as Resellers. A row that also has a positive
        ''' ProductId appears here and in ResellerProducts.ResellerData.
        ''' </summary>
        Public ReadOnly Property DiscountsList() As List(Of ResellerCategory)
            Get
                Try
                    Dim myCached As Object = HttpContext.Current.Cache("DataTypes.Webshop.ResellerCategory")
                    If myCached Is Nothing Then
                        tData.SetConnection(Provider.DataProvider.ConnectionType.Customer)
                        tData.objConn.Open()

                        ' A row with neither CategoryId nor ProductId above 0 lands in neither
                        ' list.
                        Dim SQL As String = "SELECT id, LoginGUID, CategoryId, DiscountPercent, Access FROM tbl_Webshop_Resellers_Discount WHERE (CategoryId > 0)"

                        'Fills Dataset
                        Dim DA As New SqlClient.SqlDataAdapter(SQL, tData.objConn)
                        Dim Ds As New DataSet

                        DA.Fill(Ds, "tblResult")
                        DA.Dispose()
                        tData.objConn.Close()

                        Dim myList = New List(Of ResellerCategory)

                        For Each Rec As DataRow In Ds.Tables(0).Rows
                            Dim o As New ResellerCategory
                            o.LoginGUID = Rec("LoginGUID")
                            o.CategoryId = Rec("CategoryId")
                            o.DiscountPercent = Rec("DiscountPercent")
                            o.Access = Rec("Access")
                            myList.Add(o)
                        Next


                        ' Same caching rule as Resellers: sliding expiration, no dependency, and
                        ' the last Insert wins.
                        HttpContext.Current.Cache.Insert("DataTypes.Webshop.ResellerCategory", myList, Nothing, Caching.Cache.NoAbsoluteExpiration, Control.CacheExpire)
                        myCached = myList
                    End If

                    Return myCached

                Catch ex As Exception
                    Throw New Exception("Unable to fill with data from database (DataTypes.Webshop.Reseller.ResellerCategory.ResellerData) " & ex.Message, ex)
                Finally
                    tData.objConn.Close()
                End Try
            End Get
        End Property

#End Region

    End Class


    ''' <summary>
    ''' Per-product discount, access flag or fixed price, read from the same table as
    ''' ResellerCategory but filtered on ProductId.
    ''' </summary>
    <Serializable> Public Class ResellerProducts

        Private tData As New Provider.DataProvider

        Public Sub New()
            Dim myCache As New Control
            myCache.CheckCache()
        End Sub

        Private _LoginGUID As String = ""
        Private _ProductId As Int32
        Private _DiscountPercent As Int32
        Private _PriceFixed As Double
        Private _Access As Boolean

#Region "   Public Properties"


        Public Property LoginGUID As String
            Get
                Return _LoginGUID
            End Get
            Set(value As String)
                _LoginGUID = value
            End Set
        End Property


        Public Property ProductId As Int32
            Get
                Return _ProductId
            End Get
            Set(value As Int32)
                _ProductId = value
            End Set
        End Property

        Public Property DiscountPercent As Int32
            Get
                Return _DiscountPercent
            End Get
            Set(value As Int32)
                _DiscountPercent = value
            End Set
        End Property

        Public Property PriceFixed As Double
            Get
                Return _PriceFixed
            End Get
            Set(value As Double)
                _PriceFixed = value
            End Set
        End Property

        Public Property Access As Boolean
            Get
                Return _Access
            End Get
            Set(value As Boolean)
                _Access = value
            End Set
        End Property

        ''' <summary>
        ''' Same load-and-cache steps as DiscountsList, but this one keeps rows whose ProductId is
        ''' above 0 and also reads PriceFixed.
        ''' </summary>
        Public ReadOnly Property ResellerData() As List(Of ResellerProducts)
            Get
                Try
                    Dim myCached As Object = HttpContext.Current.Cache("DataTypes.Webshop.ResellerProducts")
                    If myCached Is Nothing Then
                        tData.SetConnection(Provider.DataProvider.ConnectionType.Customer)
                        tData.objConn.Open()

                        Dim SQL As String = "SELECT id, LoginGUID, CategoryId, ProductId, DiscountPercent, PriceFixed, Access FROM tbl_Webshop_Resellers_Discount WHERE (ProductId > 0)"

                        'Fills Dataset
                        Dim DA As New SqlClient.SqlDataAdapter(SQL, tData.objConn)
                        Dim Ds As New DataSet

                        DA.Fill(Ds, "tblResult")
                        DA.Dispose()
                        tData.objConn.Close()

                        Dim myList = New List(Of ResellerProducts)

                        For Each Rec As DataRow In Ds.Tables(0).Rows
                            Dim o As New ResellerProducts
                            o.LoginGUID = Rec("LoginGUID")
                            o.ProductId = Rec("ProductId")
                            o.DiscountPercent = Rec("DiscountPercent")
                            ' PriceFixed is stored as Double, so the database value is converted
                            ' implicitly here.
                            o.PriceFixed = Rec("PriceFixed")
                            o.Access = Rec("Access")
                            myList.Add(o)
                        Next


                        ' Uses its own cache key, so this list expires independently of the
                        ' category and reseller lists.
                        HttpContext.Current.Cache.Insert("DataTypes.Webshop.ResellerProducts", myList, Nothing, Caching.Cache.NoAbsoluteExpiration, Control.CacheExpire)
                        myCached = myList
                    End If

                    Return myCached

                Catch ex As Exception
                    Throw New Exception("Unable to fill with data from database (DataTypes.Webshop.Reseller.ResellerProducts.ResellerData) " & ex.Message, ex)
                Finally
                    tData.objConn.Close()
                End Try
            End Get
        End Property

#End Region

    End Class

    Private _CategoryList As List(Of ResellerCategory) = Nothing
    ''' <summary>
    ''' Filtered once per Reseller instance. The first read keeps the rows whose LoginGUID equals
    ''' this instance's _LoginGUID. Later reads return that same list even if LoginGUID has changed
    ''' since. With no matching rows the result is an empty list, not Nothing.
    ''' </summary>
    Public ReadOnly Property CategoryList As List(Of ResellerCategory)
        Get
            If _CategoryList Is Nothing Then
                ' The new ResellerCategory serves only to reach DiscountsList, which loads or
                ' reuses the cached table. FindAll builds a new list, so adding to or removing
                ' from it leaves the cache alone, but its elements are the cached objects
                ' themselves.
                _CategoryList = New Reseller.ResellerCategory().DiscountsList.FindAll(Function(n) n.LoginGUID = _LoginGUID)
            End If
            Return _CategoryList
        End Get
    End Property

    Private _ProductsList As List(Of ResellerProducts) = Nothing
    Public ReadOnly Property ProductsList As List(Of ResellerProducts)
        Get
            If _ProductsList Is Nothing Then
                ' Works like CategoryList over the product rows: it filters on this instance's
                ' LoginGUID at first read and keeps that result for the life of the instance.
                _ProductsList = New Reseller.ResellerProducts().ResellerData.FindAll(Function(n) n.LoginGUID = _LoginGUID)
            End If
            Return _ProductsList
        End Get
    End Property

#End Region

End Class
End Namespace
