' Loads three kinds of booking-schedule records from the customer database and keeps each set in
' the ASP.NET application cache: schemas, their weekly work times and their exceptions. Each class
' is both a record and a loader. An instance holds one row's values, and its list property returns
' every row of its table, querying the database only when its cache key is empty. Lists are cached
' with a sliding expiry taken from Functions.Control.CacheExpire, so an entry stays alive as long
' as it keeps being read. Each cached list is one shared object, so later readers see any change
' to it or its items until the entry expires.
Imports QuasaDex.Functions.Converting

Imports QuasaDex.Extensions.ListOfT

Imports System.Data.SqlClient


Namespace DataTypes.Booking.Person
    ''' <summary>
    ''' One row of tbl_Booking_Person_Schema. Any instance, even an empty one, can serve as the
    ''' entry point for SchemaList, because the list does not depend on the instance's own values.
    ''' </summary>
    <Serializable()> Public Class Schema
        ''' <summary>
        ''' Connection holder for SchemaList. It is set to the customer connection only on a cache
        ''' miss, but it is closed in Finally on every call.
        ''' </summary>
        Dim tData As Provider.DataProvider = New Provider.DataProvider

        Private _SchemaId As Integer = 0
        Private _Name As String = ""

        ''' <summary>
        ''' Every construction calls CheckCache, including the one made for each row while
        ''' SchemaList maps results. Loading 20 rows therefore makes 20 calls on top of the caller's
        ''' own.
        ''' </summary>
        Public Sub New()
            Dim myControl As New Functions.Control
            myControl.CheckCache()
        End Sub

        Public Property SchemaId() As Integer
            Get
                Return _SchemaId
            End Get
            Set(value As Integer)
                _SchemaId = value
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

        Public ReadOnly Property SchemaList() As List(Of DataTypes.Booking.Person.Schema)
            Get
                ' Step marker for the error message: 0 cache lookup, 1 opening the connection, 2
                ' running the query, 3 mapping rows, 4 caching. A failed Fill reports [2].
                Dim intProgress As Integer = 0
                Try

                    ' The value is read once into a local, so the value returned is the one
                    ' checked here rather than a second cache read.
                    Dim cachedList As Object = Web.HttpContext.Current.Cache("DataTypes.Booking.Person.Schema")
                    If cachedList Is Nothing Then
                        intProgress = 1

                        ' Only a cache miss reaches the database; a hit never sets or opens the
                        ' connection.
                        tData.SetConnection(Provider.DataProvider.ConnectionType.Customer)
                        tData.objConn.Open()

                        intProgress = 2
                        Dim ds As DataSet = New DataSet
                        Dim strSQL As String = "SELECT id, Name "
                        strSQL += "FROM tbl_Booking_Person_Schema "
                        ' Sorted by Name and then id, so schemas with the same name still come out
                        ' in id order.
                        strSQL += "ORDER BY Name, id"

                        Dim da As SqlDataAdapter = New SqlDataAdapter(strSQL, tData.objConn)
                        ' Because the connection is already open, Fill leaves it open; the Finally
                        ' block is what closes it.
                        da.Fill(ds, "tblResult")

                        intProgress = 3
                        Dim list As New List(Of DataTypes.Booking.Person.Schema)
                        ' An empty table gives an empty list, which is still cached, so the table
                        ' is not queried again until the entry expires.
                        For Each Row As Data.DataRow In ds.Tables("tblResult").Rows
                            Dim _Schema As New DataTypes.Booking.Person.Schema

                            ' Implicit conversion from the column value. A NULL id or Name throws
                            ' here and is reported with step 3.
                            _Schema.SchemaId = Row("id")
                            _Schema.Name = Row("Name")

                            list.Add(_Schema)
                        Next

                        intProgress = 4
                        ' There is no absolute expiry; CacheExpire is a sliding window, so the
                        ' entry is dropped only after that long without a read. No dependency is
                        ' given, so database edits stay unseen until then.
                        Web.HttpContext.Current.Cache.Insert("DataTypes.Booking.Person.Schema", list, Nothing, Web.Caching.Cache.NoAbsoluteExpiration, Functions.Control.CacheExpire)
                        cachedList = list
                    End If

                    ' The result is the list found in the cache or the one just loaded. This key
                    ' must only ever hold a List(Of Schema), or the cast fails.
                    Return CType(cachedList, List(Of DataTypes.Booking.Person.Schema))

                Catch ex As Exception
                    ' Wraps any failure with the property name and step number and keeps the
                    ' original as InnerException. For example, a timeout during Fill produces a
                    ' message containing [2] followed by the original text.
                    Throw New Exception("Unable to fill list with data from database (DataTypes.Booking.Person.Schema.SchemaList) [" & intProgress & "] " & ex.Message, ex)
                Finally
                    ' Runs on cache hits too, where this call did not open the connection.
                    tData.objConn.Close()
                End Try

            End Get
        End Property
        ''' <summary>
        ''' One weekly working-time row, nested in Schema. SchemaId links it to a Schema's SchemaId,
        ''' and WeekDay defaults to -1 until a row is loaded.
        ''' </summary>
        <Serializable()> Public Class Worktime
            Dim tData As Provider.DataProvider = New Provider.DataProvider

            Private _WorktimeId As Integer = 0
            Private _SchemaId As Integer = 0
            ''' <summary>
            ''' TimeFrom and TimeTo default to the moment of construction, not a fixed value, so two
            ''' unfilled records differ in these fields.
            ''' </summary>
            Private _TimeFrom As Date = Date.Now
            Private _TimeTo As Date = Date.Now
            Private _WeekDay As Integer = -1

            Public Sub New()
                Dim myControl As New Functions.Control
                myControl.CheckCache()
            End Sub

            Public Property WorktimeId() As Integer
                Get
                    Return _WorktimeId
                End Get
                Set(value As Integer)
                    _WorktimeId = value
                End Set
            End Property
            Public Property SchemaId() As Integer
                Get
                    Return _SchemaId
                End Get
                Set(value As Integer)
                    _SchemaId = value
                End Set
            End Property
            Public Property TimeFrom() As Date
                Get
                    Return _TimeFrom
                End Get
                Set(value As Date)
                    _TimeFrom = value
                End Set
            End Property
            Public Property TimeTo() As Date
                Get
                    Return _TimeTo
                End Get
                Set(value As Date)
                    _TimeTo = value
                End Set
            End Property
            Public Property WeekDay() As Integer
                Get
                    Return _WeekDay
                End Get
                Set(value As Integer)
                    _WeekDay = value
                End Set
            End Property


            ''' <summary>
            ''' Same cache-or-load pattern as SchemaList under its own key. The list holds work
            ''' times for every schema; nothing here filters by this instance's SchemaId.
            ''' </summary>
            Public ReadOnly Property WorktimeList() As List(Of DataTypes.Booking.Person.Schema.Worktime)
                Get
                    Dim intProgress As Integer = 0
                    Try

                        If Web.HttpContext.Current.Cache("DataTypes.Booking.Person.Schema.Worktime") Is Nothing Then
                            intProgress = 1

                            tData.SetConnection(Provider.DataProvider.ConnectionType.Customer)
                            tData.objConn.Open()

                            intProgress = 2
                            Dim ds As DataSet = New DataSet
                            Dim strSQL As String = "SELECT id, SchemaId, TimeFrom, TimeTo, WeekDay "
                            strSQL += "FROM tbl_Booking_Person_Schema_Worktime "
                            ' Grouped by SchemaId and then WeekDay; rows with the same schema and
                            ' day have no further order.
                            strSQL += "ORDER BY SchemaId, WeekDay"

                            Dim da As SqlDataAdapter = New SqlDataAdapter(strSQL, tData.objConn)
                            da.Fill(ds, "tblResult")

                            intProgress = 3
                            Dim list As New List(Of DataTypes.Booking.Person.Schema.Worktime)
                            For Each Row As Data.DataRow In ds.Tables("tblResult").Rows
                                Dim _Worktime As New DataTypes.Booking.Person.Schema.Worktime

                                _Worktime.WorktimeId = Row("id")
                                _Worktime.SchemaId = Row("SchemaId")
                                ' Date columns map directly onto Date. A NULL in any mapped column
                                ' fails the conversion and is reported with step 3.
                                _Worktime.TimeFrom = Row("TimeFrom")
                                _Worktime.TimeTo = Row("TimeTo")
                                _Worktime.WeekDay = Row("WeekDay")

                                list.Add(_Worktime)
                            Next

                            intProgress = 4
                            Web.HttpContext.Current.Cache.Insert("DataTypes.Booking.Person.Schema.Worktime", list, Nothing, Web.Caching.Cache.NoAbsoluteExpiration, Functions.Control.CacheExpire)
                        End If

                        ' Unlike SchemaList, this reads the key again after inserting instead of
                        ' returning the list built above from a local.
                        Return CType(Web.HttpContext.Current.Cache("DataTypes.Booking.Person.Schema.Worktime"), List(Of DataTypes.Booking.Person.Schema.Worktime))

                    Catch ex As Exception
                        Throw New Exception("Unable to fill list with data from database (DataTypes.Booking.Person.Schema.Worktime.WorktimeList) [" & intProgress & "] " & ex.Message, ex)
                    Finally
                        tData.objConn.Close()
                    End Try

                End Get
            End Property
        End Class
        ''' <summary>
        ''' One exception row carrying SchemaId, PersonId, a Name, a time range and WeekDay. It uses
        ''' the same defaults as Worktime, including WeekDay -1.
        ''' </summary>
        <Serializable()> Public Class Exceptions
            Dim tData As Provider.DataProvider = New Provider.DataProvider

            Private _ExceptionsId As Integer = 0
            Private _SchemaId As Integer = 0
            Private _PersonId As Integer = 0
            Private _Name As String = ""
            Private _TimeFrom As Date = Date.Now
            Private _TimeTo As Date = Date.Now
            Private _WeekDay As Integer = -1

            Public Sub New()
                Dim myControl As New Functions.Control
                myControl.CheckCache()
            End Sub

            Public Property ExceptionsId() As Integer
                Get
                    Return _ExceptionsId
                End Get
                Set(value As Integer)
                    _ExceptionsId = value
                End Set
            End Property
            Public Property SchemaId() As Integer
                Get
                    Return _SchemaId
                End Get
                Set(value As Integer)
                    _SchemaId = value
                End Set
            End Property
            Public Property PersonId() As Integer
                Get
                    Return _PersonId
                End Get
                Set(value As Integer)
                    _PersonId = value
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
            Public Property TimeFrom() As Date
                Get
                    Return _TimeFrom
                End Get
                Set(value As Date)
                    _TimeFrom = value
                End Set
            End Property
            Public Property TimeTo() As Date
                Get
                    Return _TimeTo
                End Get
                Set(value As Date)
                    _TimeTo = value
                End Set
            End Property
            Public Property WeekDay() As Integer
                Get
                    Return _WeekDay
                End Get
                Set(value As Integer)
                    _WeekDay = value
                End Set
            End Property


            ''' <summary>
            ''' Loads every exception row regardless of schema or person, with the same cache key
            ''' handling and step markers as the other loaders.
            ''' </summary>
            Public ReadOnly Property ExceptionsList() As List(Of DataTypes.Booking.Person.Schema.Exceptions)
                Get
                    Dim intProgress As Integer = 0
                    Try

                        If Web.HttpContext.Current.Cache("DataTypes.Booking.Person.Schema.Exceptions") Is Nothing Then
                            intProgress = 1

                            tData.SetConnection(Provider.DataProvider.ConnectionType.Customer)
                            tData.objConn.Open()

                            intProgress = 2
                            Dim ds As DataSet = New DataSet
                            Dim strSQL As String = "SELECT id, SchemaId, PersonId, Name, TimeFrom, TimeTo, WeekDay "
                            strSQL += "FROM tbl_Booking_Person_Schema_Exception "
                            ' Ordered by schema, person, start time and end time, so each person's
                            ' exceptions within a schema come out in time order.
                            strSQL += "ORDER BY SchemaId, PersonId, TimeFrom, TimeTo"

                            Dim da As SqlDataAdapter = New SqlDataAdapter(strSQL, tData.objConn)
                            da.Fill(ds, "tblResult")

                            intProgress = 3
                            Dim list As New List(Of DataTypes.Booking.Person.Schema.Exceptions)
                            For Each Row As Data.DataRow In ds.Tables("tblResult").Rows
                                Dim _Exceptions As New DataTypes.Booking.Person.Schema.Exceptions

                                _Exceptions.ExceptionsId = Row("id")
                                _Exceptions.SchemaId = Row("SchemaId")
                                _Exceptions.PersonId = Row("PersonId")
                                _Exceptions.Name = Row("Name")
                                _Exceptions.TimeFrom = Row("TimeFrom")
                                _Exceptions.TimeTo = Row("TimeTo")
                                _Exceptions.WeekDay = Row("WeekDay")

                                list.Add(_Exceptions)
                            Next

                            intProgress = 4
                            Web.HttpContext.Current.Cache.Insert("DataTypes.Booking.Person.Schema.Exceptions", list, Nothing, Web.Caching.Cache.NoAbsoluteExpiration, Functions.Control.CacheExpire)
                        End If

                        Return CType(Web.HttpContext.Current.Cache("DataTypes.Booking.Person.Schema.Exceptions"), List(Of DataTypes.Booking.Person.Schema.Exceptions))

                    Catch ex As Exception
                        Throw New Exception("Unable to fill list with data from database (DataTypes.Booking.Person.Schema.Exceptions.ExceptionsList) [" & intProgress & "] " & ex.Message, ex)
                    Finally
                        tData.objConn.Close()
                    End Try

                End Get
            End Property
        End Class
    End Class
End Namespace
