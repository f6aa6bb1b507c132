' Loads booking schemas, their time slots and their exceptions from three tables, and keeps each
' whole table as one list in the ASP.NET cache under its own key. Each list property checks the
' cache first. On a miss it opens the customer connection, fills a DataSet, turns each row into a
' new object and inserts the list with a sliding expiration of Control.CacheExpire. A Schema's
' TimeList and ExceptionsList do not query per schema: they take the shared cached list of the
' nested class and filter it by SchemaId. Every constructor calls Control.CheckCache, including
' the one run for each loaded row.
Imports QuasaDex.DataTypes.Booking.Objects
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports QuasaDex.Provider

Namespace DataTypes.Booking.Objects

    <System.Serializable()>
    Public Class Schema

        ''' <summary>
        ''' Each instance holds its own provider, which the list loaders set to the customer
        ''' connection, open and close in Finally. Because each mapped row is also a new Schema,
        ''' loading N rows creates N more providers and makes N more CheckCache calls.
        ''' </summary>
        Private tData As QuasaDex.Provider.DataProvider = New QuasaDex.Provider.DataProvider

        ''' <summary>
        ''' Stays 0 until set. The TimeList and ExceptionsList filters compare against this value,
        ''' so a schema that was never loaded matches child rows whose SchemaId is 0.
        ''' </summary>
        Private _SchemaId As Integer = 0
        Private _Name As String = ""

        Public Sub New()
            Dim pControl As QuasaDex.Functions.Control = New QuasaDex.Functions.Control()
            pControl.CheckCache()
            pControl = Nothing
        End Sub

        Public Property SchemaId As Integer
            Get
                Return _SchemaId
            End Get
            Set(ByVal value As Integer)
                _SchemaId = value
            End Set
        End Property

        Public Property Name As String
            Get
                Return _Name
            End Get
            Set(ByVal value As String)
                _Name = value
            End Set
        End Property

        ''' <summary>
        ''' Creates a throwaway SchemaTime only to reach its cached, table-wide TimeList, then
        ''' FindAll copies the matching rows into a new list. Example: cached slots with SchemaId 3,
        ''' 3, 5 and this schema at 3 give two items, still in WeekDay order because FindAll keeps
        ''' source order. No match gives an empty list, and a load failure in SchemaTime.TimeList
        ''' comes through as its wrapped exception.
        ''' </summary>
        Protected Friend ReadOnly Property TimeList As List(Of SchemaTime)
            Get
                Return New QuasaDex.DataTypes.Booking.Objects.Schema.SchemaTime().TimeList.FindAll(Function(n As SchemaTime) n.SchemaId = _SchemaId)
            End Get
        End Property

        ''' <summary>
        ''' Same pattern as TimeList, over the cached exceptions table; the result keeps the
        ''' SchemaId, ObjectsId, TimeFrom, TimeTo order of the query.
        ''' </summary>
        Protected Friend ReadOnly Property ExceptionsList As List(Of Exceptions)
            Get
                Return New QuasaDex.DataTypes.Booking.Objects.Schema.Exceptions().ExceptionsList.FindAll(Function(n As Exceptions) n.SchemaId = _SchemaId)
            End Get
        End Property

        ''' <summary>
        ''' Returns the cached list object itself, not a copy, so every caller within the expiration
        ''' window shares one instance and changes to it affect later readers.
        ''' </summary>
        Public ReadOnly Property SchemaList() As List(Of Schema)
            Get
                ' iStep records the last stage reached and goes into the wrapped error message: 0
                ' for the cache lookup (for example when HttpContext.Current is Nothing outside a
                ' request), 1 for connecting, 2 for querying, 3 for mapping rows and 4 for
                ' caching.
                Dim iStep As Integer = 0
                Try
                    Dim myCached As Object = HttpContext.Current.Cache("DataTypes.Booking.Objects.Schema")
                    ' Only a cache miss touches the database; a hit goes straight to the Return.
                    If myCached Is Nothing Then

                        iStep = 1
                        tData.SetConnection(DataProvider.ConnectionType.Customer)
                        tData.objConn.Open()
                        iStep = 2
                        Dim myData As DataSet = New DataSet
                        ' Ordering by Name and then id keeps schemas with equal names in a stable
                        ' order.
                        Dim dataCommand As String = "SELECT id, Name FROM tbl_Booking_Objects_Schema ORDER BY Name, id"
                        Dim adapter As SqlDataAdapter = New SqlDataAdapter(dataCommand, tData.objConn)
                        adapter.Fill(myData, "tblResult")

                        iStep = 3
                        Dim myList As New List(Of Schema)
                        For Each dr As DataRow In myData.Tables("tblResult").Rows
                            Dim pItem As New Schema()
                            ' dr.Item returns Object and is converted implicitly. A DBNull in id
                            ' or Name fails that conversion and is reported as step 3.
                            pItem.SchemaId = dr.Item("id")
                            pItem.Name = dr.Item("Name")
                            myList.Add(pItem)
                        Next

                        iStep = 4
                        ' Insert replaces any entry already under the key, so if two requests miss
                        ' at once, both query and the later one wins. There is no dependency and
                        ' no absolute expiry: the entry lives while it keeps being read within the
                        ' CacheExpire span, or until the cache evicts it.
                        HttpContext.Current.Cache.Insert("DataTypes.Booking.Objects.Schema", myList, Nothing, System.Web.Caching.Cache.NoAbsoluteExpiration, QuasaDex.Functions.Control.CacheExpire)
                        ' Assigning the new list here makes a fresh load return exactly the
                        ' instance that was cached.
                        myCached = myList
                    End If
                    ' myCached is Object, and the return converts it implicitly back to List(Of
                    ' Schema).
                    Return myCached
                Catch ex As Exception
                    ' The original exception is kept as InnerException, and its message is
                    ' appended after the step number.
                    Throw New Exception("Unable to fill list with data from database (DataTypes.Booking.Objects.Schema.SchemaList) [" & iStep & "] " & ex.Message, ex)
                Finally
                    ' Runs on every path, so a failure after the open in step 1 still releases the
                    ' connection.
                    tData.objConn.Close()
                End Try
            End Get
        End Property

        ''' <summary>
        ''' One time slot row of a schema, with its weekday and the date range it recurs in. It
        ''' carries its own cached loader, which Schema.TimeList filters.
        ''' </summary>
        <System.Serializable()>
        Public Class SchemaTime

            Private tData As QuasaDex.Provider.DataProvider = New QuasaDex.Provider.DataProvider

            Private _TimeId As Integer = 0
            Private _SchemaId As Integer = 0
            ''' <summary>
            ''' TimeFrom and TimeTo default to the moment of construction; rows loaded from the
            ''' table overwrite both.
            ''' </summary>
            Private _TimeFrom As DateTime = Date.Now
            Private _TimeTo As DateTime = Date.Now
            Private _WeekDay As Integer = -1
            Private _FixedTime As Boolean = False
            ''' <summary>
            ''' The string literals are converted to DateTime when the field is initialised, giving
            ''' a wide default recurrence range that loaded rows replace.
            ''' </summary>
            Private _RecurrentStart As DateTime = "1970-01-01"
            Private _RecurrentEnd As DateTime = "2070-01-01"

            Public Sub New()
                Dim pControl As QuasaDex.Functions.Control = New QuasaDex.Functions.Control()
                pControl.CheckCache()
                pControl = Nothing
            End Sub

            Public Property TimeId As Integer
                Get
                    Return _TimeId
                End Get
                Set(ByVal value As Integer)
                    _TimeId = value
                End Set
            End Property

            Public Property SchemaId As Integer
                Get
                    Return _SchemaId
                End Get
                Set(ByVal value As Integer)
                    _SchemaId = value
                End Set
            End Property

            Public Property TimeFrom As DateTime
                Get
                    Return _TimeFrom
                End Get
                Set(ByVal value As DateTime)
                    _TimeFrom = value
                End Set
            End Property

            Public Property TimeTo As DateTime
                Get
                    Return _TimeTo
                End Get
                Set(ByVal value As DateTime)
                    _TimeTo = value
                End Set
            End Property

            Public Property WeekDay As Integer
                Get
                    Return _WeekDay
                End Get
                Set(ByVal value As Integer)
                    _WeekDay = value
                End Set
            End Property

            Public Property FixedTime As Boolean
                Get
                    Return _FixedTime
                End Get
                Set(ByVal value As Boolean)
                    _FixedTime = value
                End Set
            End Property

            Public Property RecurrentStart As DateTime
                Get
                    Return _RecurrentStart
                End Get
                Set(ByVal value As DateTime)
                    _RecurrentStart = value
                End Set
            End Property

            Public Property RecurrentEnd As DateTime
                Get
                    Return _RecurrentEnd
                End Get
                Set(ByVal value As DateTime)
                    _RecurrentEnd = value
                End Set
            End Property

            ''' <summary>
            ''' Loads the whole time table once per cache lifetime, for all schemas; callers that
            ''' need one schema go through Schema.TimeList.
            ''' </summary>
            Public ReadOnly Property TimeList() As List(Of SchemaTime)
                Get
                    Dim iStep As Integer = 0
                    Try
                        Dim myCached As Object = HttpContext.Current.Cache("DataTypes.Booking.Objects.Schema.SchemaTime")
                        If myCached Is Nothing Then

                            iStep = 1
                            tData.SetConnection(DataProvider.ConnectionType.Customer)
                            tData.objConn.Open()
                            iStep = 2
                            Dim myData As DataSet = New DataSet
                            ' Sorting by SchemaId and then WeekDay groups each schema's slots
                            ' together in weekday order, and the filtered lists inherit that
                            ' order.
                            Dim dataCommand As String = "SELECT id, SchemaId, TimeFrom, TimeTo, WeekDay, FixedTime, RecurrentStart, RecurrentEnd FROM tbl_Booking_Objects_Schema_Time ORDER BY SchemaId, WeekDay"
                            Dim adapter As SqlDataAdapter = New SqlDataAdapter(dataCommand, tData.objConn)
                            adapter.Fill(myData, "tblResult")

                            iStep = 3
                            Dim myList As New List(Of SchemaTime)
                            For Each dr As DataRow In myData.Tables("tblResult").Rows
                                Dim pItem As New SchemaTime()
                                pItem.TimeId = dr.Item("id")
                                pItem.SchemaId = dr.Item("SchemaId")
                                pItem.TimeFrom = dr.Item("TimeFrom")
                                pItem.TimeTo = dr.Item("TimeTo")
                                pItem.WeekDay = dr.Item("WeekDay")
                                pItem.FixedTime = dr.Item("FixedTime")
                                pItem.RecurrentStart = dr.Item("RecurrentStart")
                                pItem.RecurrentEnd = dr.Item("RecurrentEnd")
                                myList.Add(pItem)
                            Next

                            iStep = 4
                            ' Uses a separate cache key from the schema list, so the two lists
                            ' expire independently and a schema can stay cached while its slots
                            ' are reloaded.
                            HttpContext.Current.Cache.Insert("DataTypes.Booking.Objects.Schema.SchemaTime", myList, Nothing, System.Web.Caching.Cache.NoAbsoluteExpiration, QuasaDex.Functions.Control.CacheExpire)
                            myCached = myList
                        End If
                        Return myCached
                    Catch ex As Exception
                        Throw New Exception("Unable to fill list with data from database (DataTypes.Booking.Objects.Schema.SchemaTime.TimeList) [" & iStep & "] " & ex.Message, ex)
                    Finally
                        tData.objConn.Close()
                    End Try
                End Get
            End Property

        End Class

        ''' <summary>
        ''' An exception row tied to a schema and to an ObjectsId, with a name, a time span and a
        ''' weekday; it is loaded and cached like SchemaTime.
        ''' </summary>
        <System.Serializable()>
        Public Class Exceptions

            Private tData As QuasaDex.Provider.DataProvider = New QuasaDex.Provider.DataProvider

            Private _ExceptionsId As Integer = 0
            Private _SchemaId As Integer = 0
            Private _ObjectsId As Integer = 0
            Private _Name As String = ""
            Private _TimeFrom As DateTime = Date.Now
            Private _TimeTo As DateTime = Date.Now
            Private _WeekDay As Integer = -1

            Public Sub New()
                Dim pControl As QuasaDex.Functions.Control = New QuasaDex.Functions.Control()
                pControl.CheckCache()
                pControl = Nothing
            End Sub

            Public Property ExceptionsId As Integer
                Get
                    Return _ExceptionsId
                End Get
                Set(ByVal value As Integer)
                    _ExceptionsId = value
                End Set
            End Property

            Public Property SchemaId As Integer
                Get
                    Return _SchemaId
                End Get
                Set(ByVal value As Integer)
                    _SchemaId = value
                End Set
            End Property

            Public Property ObjectsId As Integer
                Get
                    Return _ObjectsId
                End Get
                Set(ByVal value As Integer)
                    _ObjectsId = value
                End Set
            End Property

            Public Property Name As String
                Get
                    Return _Name
                End Get
                Set(ByVal value As String)
                    _Name = value
                End Set
            End Property

            Public Property TimeFrom As DateTime
                Get
                    Return _TimeFrom
                End Get
                Set(ByVal value As DateTime)
                    _TimeFrom = value
                End Set
            End Property

            Public Property TimeTo As DateTime
                Get
                    Return _TimeTo
                End Get
                Set(ByVal value As DateTime)
                    _TimeTo = value
                End Set
            End Property

            Public Property WeekDay As Integer
                Get
                    Return _WeekDay
                End Get
                Set(ByVal value As Integer)
                    _WeekDay = value
                End Set
            End Property

            ''' <summary>
            ''' Whole exceptions table, shared through the cache; Schema.ExceptionsList narrows it
            ''' to one schema.
            ''' </summary>
            Public ReadOnly Property ExceptionsList() As List(Of Exceptions)
                Get
                    Dim iStep As Integer = 0
                    Try
                        Dim myCached As Object = HttpContext.Current.Cache("DataTypes.Booking.Objects.Schema.Exceptions")
                        If myCached Is Nothing Then

                            iStep = 1
                            tData.SetConnection(DataProvider.ConnectionType.Customer)
                            tData.objConn.Open()
                            iStep = 2
                            Dim myData As DataSet = New DataSet
                            ' Ordering groups rows by schema, then by object, then chronologically
                            ' by TimeFrom and TimeTo.
                            Dim dataCommand As String = "SELECT id, SchemaId, ObjectsId, Name, TimeFrom, TimeTo, WeekDay FROM tbl_Booking_Objects_Schema_Exception ORDER BY SchemaId, ObjectsId, TimeFrom, TimeTo"
                            Dim adapter As SqlDataAdapter = New SqlDataAdapter(dataCommand, tData.objConn)
                            adapter.Fill(myData, "tblResult")

                            iStep = 3
                            Dim myList As New List(Of Exceptions)
                            For Each dr As DataRow In myData.Tables("tblResult").Rows
                                Dim pItem As New Exceptions()
                                pItem.ExceptionsId = dr.Item("id")
                                pItem.SchemaId = dr.Item("SchemaId")
                                pItem.ObjectsId = dr.Item("ObjectsId")
                                pItem.Name = dr.Item("Name")
                                pItem.TimeFrom = dr.Item("TimeFrom")
                                pItem.TimeTo = dr.Item("TimeTo")
                                ' As in the other loaders, a DBNull in any mapped column fails the
                                ' implicit conversion and surfaces as step 3.
                                pItem.WeekDay = dr.Item("WeekDay")
                                myList.Add(pItem)
                            Next

                            iStep = 4
                            HttpContext.Current.Cache.Insert("DataTypes.Booking.Objects.Schema.Exceptions", myList, Nothing, System.Web.Caching.Cache.NoAbsoluteExpiration, QuasaDex.Functions.Control.CacheExpire)
                            myCached = myList
                        End If
                        Return myCached
                    Catch ex As Exception
                        Throw New Exception("Unable to fill list with data from database (DataTypes.Booking.Objects.Schema.Exceptions.ExceptionsList) [" & iStep & "] " & ex.Message, ex)
                    Finally
                        ' Closes the connection on every path out of the getter.
                        tData.objConn.Close()
                    End Try
                End Get
            End Property

        End Class

    End Class

End Namespace
