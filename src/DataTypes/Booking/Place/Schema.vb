' Represents a schema that bookings refer to through their SchemaId, holding a service link, a
' place count, a time span, a weekday, a recurrence end and an active flag. SchemaList returns
' every row of tbl_Booking_Place_Schema, reading the ASP.NET cache first and querying the customer
' database only when the entry is missing, then caching the result with the sliding expiry from
' Functions.Control.CacheExpire. ServiceData finds the related Service through that class's list
' in the same way. Each new instance runs the cache check in its constructor, including the
' instance created for each row while the list is filled.
Imports System.Web
Namespace DataTypes.Booking.Place
    <Serializable()> _
    Public Class Schema
        '############################################################
        Private tData As New Provider.DataProvider

        ''' <summary>
        ''' Stays 0 unless loaded; Booking.SchemaData treats an id of 0 or less as no schema and
        ''' returns a blank instance.
        ''' </summary>
        Private _SchemaId As Integer = 0
        Private _ServiceId As Integer = 0
        Private _Places As Integer = 0
        Private _Mail As String = ""
        Private _TimeFrom As Date = Date.Now
        Private _TimeTo As Date = Date.Now
        Private _WeekDay As Integer = -1
        ''' <summary>
        ''' Default recurrence end, kept until a loaded row or a caller supplies one.
        ''' </summary>
        Private _RecurrentEnd As Date = "2070-01-01"
        Private _Active As Boolean = True
        '############################################################
        Sub New()
            ' Runs for every instance, including the temporary one Booking.SchemaData creates just
            ' to reach SchemaList.
            Dim tControl As New Functions.Control()
            tControl.CheckCache()
        End Sub
        '############################################################
        Public Property SchemaId() As Integer
            Set(ByVal Value As Integer)
                _SchemaId = Value
            End Set
            Get
                Return _SchemaId
            End Get
        End Property
        '############################################################
        Public Property ServiceId() As Integer
            Set(ByVal Value As Integer)
                _ServiceId = Value
            End Set
            Get
                Return _ServiceId
            End Get
        End Property
        '############################################################
        Public ReadOnly Property ServiceData As Service
            Get
                ' Returns Nothing when no service in Service's list has this id.
                Return (New Service).ServiceList.Find(Function(n) n.ServiceId = _ServiceId)
            End Get
        End Property
        '############################################################
        Public Property Places() As Integer
            Set(ByVal Value As Integer)
                _Places = Value
            End Set
            Get
                Return _Places
            End Get
        End Property
        '############################################################
        Public Property Mail() As String
            Set(ByVal Value As String)
                _Mail = Value
            End Set
            Get
                Return _Mail
            End Get
        End Property
        '############################################################
        Public Property TimeFrom As Date
            Set(value As Date)
                _TimeFrom = value
            End Set
            Get
                Return _TimeFrom
            End Get
        End Property
        '############################################################
        Public Property TimeTo As Date
            Set(value As Date)
                _TimeTo = value
            End Set
            Get
                Return _TimeTo
            End Get
        End Property
        '############################################################
        Public Property WeekDay As Integer
            Set(value As Integer)
                _WeekDay = value
            End Set
            Get
                Return _WeekDay
            End Get
        End Property
        '############################################################
        Public Property RecurrentEnd As Date
            Set(value As Date)
                _RecurrentEnd = value
            End Set
            Get
                Return _RecurrentEnd
            End Get
        End Property
        '############################################################
        Public Property Active() As Boolean
            Set(ByVal Value As Boolean)
                _Active = Value
            End Set
            Get
                Return _Active
            End Get
        End Property
        '############################################################
        Public ReadOnly Property SchemaList() As List(Of Schema)
            Get
                ' Records the stage reached, 1 connection, 2 query, 3 row mapping, 4 caching, for
                ' the bracketed number in the wrapped error.
                Dim iStep As Integer = 0
                Try
                    ' A cache hit returns the shared cached list itself, so changes a caller makes
                    ' to it are seen by every later reader.
                    Dim tCached As List(Of Schema) = CType(HttpContext.Current.Cache("DataTypes.Booking.Place.Schema"), List(Of Schema))
                    If tCached Is Nothing Then
                        iStep = 1
                        tData.SetConnection(Provider.DataProvider.ConnectionType.Customer)

                        tData.objConn.Open()
                        iStep = 2
                        'Get the data from the DB
                        Dim objDs As New DataSet()
                        ' Loads every schema, active or not and whatever its RecurrentEnd, so
                        ' filtering on those is left to callers; Booking.SchemaData can therefore
                        ' return an inactive schema.
                        Dim strSQL As String = "SELECT id, ServiceId, Places, Mail, TimeFrom, TimeTo, WeekDay, RecurrentEnd, Active " &
                                                "FROM tbl_Booking_Place_Schema " &
                                                "ORDER BY TimeFrom, TimeTo, WeekDay"

                        Dim objAdapter As New SqlClient.SqlDataAdapter(strSQL, tData.objConn)
                        objAdapter.Fill(objDs, "tblResult")

                        iStep = 3
                        'fill array
                        Dim tSchemaList As New List(Of Schema)
                        ' Each row becomes a new Schema, whose constructor runs the cache check
                        ' again, and columns are assigned by late-bound conversion.
                        For Each objDr As DataRow In objDs.Tables("tblResult").Rows
                            Dim tTempData As New Schema With {
                                .SchemaId = objDr("id"),
                                .ServiceId = objDr("ServiceId"),
                                .Places = objDr("Places"),
                                .Mail = objDr("Mail"),
                                .TimeFrom = objDr("TimeFrom"),
                                .TimeTo = objDr("TimeTo"),
                                .WeekDay = objDr("WeekDay"),
                                .RecurrentEnd = objDr("RecurrentEnd"),
                                .Active = objDr("Active")
                            }
                            tSchemaList.Add(tTempData)
                        Next

                        iStep = 4
                        Dim objDependency As Caching.CacheDependency = Nothing
                        ' Cached without a dependency or an absolute expiry; the entry stays until
                        ' it sits idle for Functions.Control.CacheExpire or is removed.
                        HttpContext.Current.Cache.Insert("DataTypes.Booking.Place.Schema", tSchemaList, objDependency, Web.Caching.Cache.NoAbsoluteExpiration, Functions.Control.CacheExpire)
                        tCached = tSchemaList
                    End If
                    Return tCached
                Catch ex As Exception
                    ' Wraps any failure with the stage number and keeps the original as the inner
                    ' exception.
                    Throw New Exception("Unable to fill list with data from database (DataTypes.Booking.Place.Schema.SchemaList) [" & iStep & "] " & ex.Message, ex)
                Finally
                    ' Runs on cache hits as well as on rebuilds.
                    tData.objConn.Close()
                End Try
            End Get
        End Property
        '############################################################
    End Class
End Namespace
