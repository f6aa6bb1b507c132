' Describes bookable services and their per-language texts, loading both from the customer
' database into the ASP.NET application cache on first use. A Service instance is both one row and
' the entry point for ServiceList. Each Service fetches related data on demand: its category by
' searching Category.CategoriesList and its texts by filtering Texts.TextsList.
' Semicolon-separated strings for connected services and add-ons are kept raw and split on each
' read. Cached lists are shared objects that expire after Functions.Control.CacheExpire passes
' without a read.
Imports QuasaDex.Functions.Converting

Imports QuasaDex.Extensions.ListOfT

Imports System.Data.SqlClient

Namespace DataTypes.Booking.Person
    ''' <summary>
    ''' One row of tbl_Booking_Person_Service plus the loader for all rows. Its derived properties
    ''' query other lists on every call and store nothing on the instance.
    ''' </summary>
    <Serializable()> Public Class Service
        Dim tData As Provider.DataProvider = New Provider.DataProvider

        Private _ServiceId As Integer = 0
        Private _CategoryId As Integer = 0
        Private _Time As Integer = 0
        Private _ReservationBefore As Integer = 0
        Private _ReservationAfter As Integer = 0
        Private _ServiceConnect As String = ""
        Private _Addons As String = ""
        Private _Price As Double = 0
        Private _NotBookable As Boolean = False
        Private _BookMin As Integer = 0
        Private _BookMax As Integer = 0
        Private _CancelMin As Integer = 0
        ''' <summary>
        ''' Sort starting at 1 and Active starting at True are the only non-zero defaults, so a
        ''' Service built in code is active with sort 1 until set.
        ''' </summary>
        Private _Sort As Integer = 1
        Private _Active As Boolean = True
        Private _StartInterval As Integer = 0

        ''' <summary>
        ''' CheckCache runs on every construction: once per row while ServiceList maps results, and
        ''' once per call of TextsList through its helper Texts instance.
        ''' </summary>
        Public Sub New()
            Dim myControl As New Functions.Control
            myControl.CheckCache()
        End Sub

        Public Property ServiceId() As Integer
            Get
                Return _ServiceId
            End Get
            Set(value As Integer)
                _ServiceId = value
            End Set
        End Property
        Public Property CategoryId() As Integer
            Get
                Return _CategoryId
            End Get
            Set(value As Integer)
                _CategoryId = value
            End Set
        End Property
        ''' <summary>
        ''' Builds a throwaway Category only to reach its list, then returns the first entry whose
        ''' CategoryId matches. Find returns Nothing when none matches, for example for the default
        ''' CategoryId 0 if no category has that id.
        ''' </summary>
        Public ReadOnly Property CategoryData() As DataTypes.Booking.Category
            Get
                Dim t As New DataTypes.Booking.Category

                Return t.CategoriesList.Find(Function(n) n.CategoryId = _CategoryId)
            End Get
        End Property
        Public Property Time() As Integer
            Get
                Return _Time
            End Get
            Set(value As Integer)
                _Time = value
            End Set
        End Property
        Public Property ReservationBefore() As Integer
            Get
                Return _ReservationBefore
            End Get
            Set(value As Integer)
                _ReservationBefore = value
            End Set
        End Property
        Public Property ReservationAfter() As Integer
            Get
                Return _ReservationAfter
            End Get
            Set(value As Integer)
                _ReservationAfter = value
            End Set
        End Property
        Public Property ServiceConnect() As String
            Get
                Return _ServiceConnect
            End Get
            Set(value As String)
                _ServiceConnect = value
            End Set
        End Property
        ''' <summary>
        ''' Splits on ';' into a fresh list on each call. An empty string gives one empty entry and
        ''' a trailing separator adds one, so "3;7;" yields "3", "7" and "".
        ''' </summary>
        Public ReadOnly Property ServiceConnectList() As List(Of String)
            Get
                Return _ServiceConnect.Split(";").ToList()
            End Get
        End Property
        Public Property Addons() As String
            Get
                Return _Addons
            End Get
            Set(value As String)
                _Addons = value
            End Set
        End Property
        ''' <summary>
        ''' Same splitting rules as ServiceConnectList, applied to Addons.
        ''' </summary>
        Public ReadOnly Property AddonsList() As List(Of String)
            Get
                Return _Addons.Split(";").ToList()
            End Get
        End Property
        Public Property Price() As Double
            Get
                Return _Price
            End Get
            Set(value As Double)
                _Price = value
            End Set
        End Property
        Public Property NotBookable() As Boolean
            Get
                Return _NotBookable
            End Get
            Set(value As Boolean)
                _NotBookable = value
            End Set
        End Property
        Public Property BookMin() As Integer
            Get
                Return _BookMin
            End Get
            Set(value As Integer)
                _BookMin = value
            End Set
        End Property
        Public Property BookMax() As Integer
            Get
                Return _BookMax
            End Get
            Set(value As Integer)
                _BookMax = value
            End Set
        End Property
        Public Property CancelMin() As Integer
            Get
                Return _CancelMin
            End Get
            Set(value As Integer)
                _CancelMin = value
            End Set
        End Property
        Public Property Sort() As Integer
            Get
                Return _Sort
            End Get
            Set(value As Integer)
                _Sort = value
            End Set
        End Property
        Public Property Active() As Boolean
            Get
                Return _Active
            End Get
            Set(value As Boolean)
                _Active = value
            End Set
        End Property
        ''' <summary>
        ''' Stored as its Integer value, both in _StartInterval and in the StartInterval column.
        ''' </summary>
        Public Enum tStartInterval
            None = 0
            Hour = 1
            HalfHour = 2
            Fifteenmin = 3
        End Enum
        ''' <summary>
        ''' The cast does not check the range, so a stored 5 comes back as tStartInterval 5, which
        ''' has no named member.
        ''' </summary>
        Public Property StartInterval() As tStartInterval
            Get
                Return CType(_StartInterval, tStartInterval)
            End Get
            Set(value As tStartInterval)
                _StartInterval = CType(value, Integer)
            End Set
        End Property

        ''' <summary>
        ''' Filters the shared texts list by this service's id, giving one entry per language row.
        ''' FindAll returns an empty list, not Nothing, when the service has no texts.
        ''' </summary>
        Public ReadOnly Property TextsList() As List(Of DataTypes.Booking.Person.Service.Texts)
            Get
                Dim t As New DataTypes.Booking.Person.Service.Texts

                Return t.TextsList.FindAll(Function(n) n.ServiceId = _ServiceId)
            End Get
        End Property

        ''' <summary>
        ''' Follows the same cache-or-load steps as the Schema lists: a hit returns the cached list,
        ''' and a miss queries, maps and caches it.
        ''' </summary>
        Public ReadOnly Property ServiceList() As List(Of DataTypes.Booking.Person.Service)
            Get
                Dim intProgress As Integer = 0
                Try

                    ' CType of an empty cache entry gives Nothing, which is what selects the load
                    ' path below.
                    Dim cachedList As List(Of DataTypes.Booking.Person.Service) = CType(Web.HttpContext.Current.Cache("DataTypes.Booking.Person.Service"), List(Of DataTypes.Booking.Person.Service))
                    If cachedList Is Nothing Then
                        intProgress = 1

                        tData.SetConnection(Provider.DataProvider.ConnectionType.Customer)
                        tData.objConn.Open()

                        intProgress = 2
                        Dim ds As DataSet = New DataSet
                        Dim strSQL As String = "SELECT id, CategoryId, Time, ReservationBefore, ReservationAfter, ServiceConnect, Addons, Price, NotBookable, BookMin, BookMax, CancelMin, Sort, Active, StartInterval "
                        ' There is no ORDER BY, so list order is whatever the server returns; Sort
                        ' is only carried as a field.
                        strSQL += "FROM tbl_Booking_Person_Service"

                        Dim da As SqlDataAdapter = New SqlDataAdapter(strSQL, tData.objConn)
                        da.Fill(ds, "tblResult")

                        intProgress = 3
                        Dim list As New List(Of DataTypes.Booking.Person.Service)
                        For Each Row As Data.DataRow In ds.Tables("tblResult").Rows
                            Dim _Service As New DataTypes.Booking.Person.Service

                            _Service.ServiceId = Row("id")
                            _Service.CategoryId = Row("CategoryId")
                            _Service.Time = Row("Time")
                            _Service.ReservationBefore = Row("ReservationBefore")
                            _Service.ReservationAfter = Row("ReservationAfter")
                            _Service.ServiceConnect = Row("ServiceConnect")
                            _Service.Addons = Row("Addons")
                            ' Price reaches Double through implicit conversion. A NULL in this or
                            ' any other mapped column throws and is reported as step 3.
                            _Service.Price = Row("Price")
                            _Service.NotBookable = Row("NotBookable")
                            _Service.BookMin = Row("BookMin")
                            _Service.BookMax = Row("BookMax")
                            _Service.CancelMin = Row("CancelMin")
                            _Service.Sort = Row("Sort")
                            _Service.Active = Row("Active")
                            ' Goes through the enum cast, so values outside 0-3 pass through
                            ' unchecked, as they do in the property.
                            _Service.StartInterval = CType(Row("StartInterval"), DataTypes.Booking.Person.Service.tStartInterval)

                            list.Add(_Service)
                        Next

                        intProgress = 4
                        ' Sliding expiry only: each read of this key pushes its removal back by
                        ' CacheExpire.
                        Web.HttpContext.Current.Cache.Insert("DataTypes.Booking.Person.Service", list, Nothing, Web.Caching.Cache.NoAbsoluteExpiration, Functions.Control.CacheExpire)
                        cachedList = list
                    End If

                    ' This is the same list object the cache holds, so adding, removing or editing
                    ' items changes what every later request sees.
                    Return cachedList

                Catch ex As Exception
                    Throw New Exception("Unable to fill list with data from database (DataTypes.Booking.Person.Service.ServiceList) [" & intProgress & "] " & ex.Message, ex)
                Finally
                    ' Closes on every path, including cache hits where nothing was opened here.
                    tData.objConn.Close()
                End Try

            End Get
        End Property
        ''' <summary>
        ''' The Name and Description of one service in one language. The query reads no id column,
        ''' so a text is known only by its ServiceId and LanguageId.
        ''' </summary>
        <Serializable()> Public Class Texts
            Dim tData As Provider.DataProvider = New Provider.DataProvider

            Private _ServiceId As Integer = 0
            Private _LanguageId As Integer = 0
            Private _Name As String = ""
            Private _Description As String = ""

            Public Sub New()
                Dim myControl As New Functions.Control
                myControl.CheckCache()
            End Sub

            Public Property ServiceId() As Integer
                Get
                    Return _ServiceId
                End Get
                Set(value As Integer)
                    _ServiceId = value
                End Set
            End Property
            Public Property LanguageId() As Integer
                Get
                    Return _LanguageId
                End Get
                Set(value As Integer)
                    _LanguageId = value
                End Set
            End Property
            Public Property Name() As String
                Get
                    Return _Name
                End Get
                Set(value As String)
                    _Name = value
                End Set
            End Property
            Public Property Description() As String
                Get
                    Return _Description
                End Get
                Set(value As String)
                    _Description = value
                End Set
            End Property


            ''' <summary>
            ''' Loads every text of every service; Service.TextsList narrows the result to one
            ''' service.
            ''' </summary>
            Public ReadOnly Property TextsList() As List(Of DataTypes.Booking.Person.Service.Texts)
                Get
                    Dim intProgress As Integer = 0
                    Try

                        Dim cachedList As List(Of DataTypes.Booking.Person.Service.Texts) = CType(Web.HttpContext.Current.Cache("DataTypes.Booking.Person.Service.Texts"), List(Of DataTypes.Booking.Person.Service.Texts))
                        If cachedList Is Nothing Then
                            intProgress = 1

                            tData.SetConnection(Provider.DataProvider.ConnectionType.Customer)
                            tData.objConn.Open()

                            intProgress = 2
                            Dim strSQL As String = "SELECT ServiceId, LanguageId, Name, Description "
                            strSQL += "FROM tbl_Booking_Person_Service_Texts "
                            strSQL += "ORDER BY ServiceId, LanguageId"

                            Dim da As New System.Data.SqlClient.SqlDataAdapter(strSQL, tData.objConn)
                            Dim ds As New DataSet

                            ' The table is read back below by index 0, which is the only table in
                            ' this DataSet, named tblResult.
                            da.Fill(ds, "tblResult")
                            da.Dispose()
                            ' The connection is closed right after the fill, before the rows are
                            ' mapped. The later Close in Finally then acts on an already closed
                            ' SqlConnection, which does nothing.
                            tData.objConn.Close()

                            intProgress = 3
                            Dim list As New List(Of DataTypes.Booking.Person.Service.Texts)
                            For Each Row As Data.DataRow In ds.Tables(0).Rows
                                Dim t As New DataTypes.Booking.Person.Service.Texts

                                t.ServiceId = Row("ServiceId")
                                t.LanguageId = Row("LanguageId")
                                ' A NULL Name or Description fails the String conversion and is
                                ' reported with step 3.
                                t.Name = Row("Name")
                                t.Description = Row("Description")

                                list.Add(t)
                            Next

                            intProgress = 4
                            Web.HttpContext.Current.Cache.Insert("DataTypes.Booking.Person.Service.Texts", list, Nothing, Web.Caching.Cache.NoAbsoluteExpiration, Functions.Control.CacheExpire)
                            cachedList = list
                        End If

                        Return cachedList

                    Catch ex As Exception
                        ' Step numbers match the other loaders. For example, a missing Description
                        ' column throws while mapping and gives [3].
                        Throw New Exception("Unable to fill list with data from database (DataTypes.Booking.Person.Service.Texts.TextsList) [" & intProgress & "] " & ex.Message, ex)
                    Finally
                        tData.objConn.Close()
                    End Try

                End Get
            End Property
        End Class
    End Class
End Namespace
