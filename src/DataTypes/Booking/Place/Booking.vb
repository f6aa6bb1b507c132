' Represents one place booking and moves bookings between the customer database's
' tbl_Booking_Place_Booking table and a list kept in the ASP.NET cache. BookingList returns the
' cached list or rebuilds it from every booking whose TimeTo has not passed. SchemaData and
' PaymentData resolve the related Schema and Payment by searching those classes' own cached lists.
' Save sends all fields to a stored procedure, copies the returned id back, and then hands the
' shared cache key to Functions.Cache; Delete is the same save with a flag set. Every instance
' runs Functions.Control.CheckCache in its constructor, so even an instance created only to reach
' a list triggers that check.
Imports System.Web
Namespace DataTypes.Booking.Place
    <Serializable()> _
    Public Class Booking
        '############################################################
        Private tData As New Provider.DataProvider

        ''' <summary>
        ''' Stays 0 until the booking has been stored; Save treats 0 as new when deciding whether to
        ''' generate a GUID and capture the caller's IP.
        ''' </summary>
        Private _BookingId As Integer = 0
        ''' <summary>
        ''' Key that PaymentData matches against Payment.BookingGUID; Save creates one when the id
        ''' is 0 and this is still empty.
        ''' </summary>
        Private _BookingGUID As String = ""
        Private _SchemaId As Integer = 0
        ''' <summary>
        ''' Both times start at the moment the instance is created, until a loaded row or a caller
        ''' sets them.
        ''' </summary>
        Private _TimeFrom As Date = Date.Now
        Private _TimeTo As Date = Date.Now
        ''' <summary>
        ''' Semicolon-separated text; AddonsList splits it, and Save stores it through DataSafePage.
        ''' </summary>
        Private _Addons As String = ""
        Private _Price As Double = 0
        Private _AdminComment As String = ""
        Private _LoginGUID As String = ""
        Private _FirstName As String = ""
        Private _LastName As String = ""
        Private _Company As String = ""
        Private _OrgNo As String = ""
        Private _PostAdress1 As String = ""
        Private _PostAdress2 As String = ""
        Private _StateProvince As String = ""
        Private _PostZip As String = ""
        Private _PostCity As String = ""
        Private _Country As Integer = 43
        Private _PhoneNo As String = ""
        Private _MobileNo As String = ""
        Private _FaxNo As String = ""
        Private _Mail As String = ""
        Private _Comment As String = ""
        ''' <summary>
        ''' Captured from the current request by Save for a new booking that has no IP yet.
        ''' </summary>
        Private _IP As String = ""
        ''' <summary>
        ''' Raised to 1 both when rows are loaded and when values are saved, so a stored booking
        ''' counts at least one place.
        ''' </summary>
        Private _PlaceCount As Integer = 1


        ''' <summary>
        ''' Result of PaymentStatus, combining whether the linked payment has status 1 with whether
        ''' its type appears in Payment.OnlinePayments.
        ''' </summary>
        Public Enum ePaymentstatus
            None = 0
            Payed = 1
            PayedOnline = 2
            Unpayed = 3
            UnpayedOnline = 4
        End Enum
        '############################################################
        Sub New()
            ' Runs for every instance, including the one created per row while BookingList fills
            ' itself and the temporary ones SchemaData and PaymentData create.
            Dim tControl As New Functions.Control()
            tControl.CheckCache()
        End Sub
        '############################################################
        Public Property BookingId() As Integer
            Set(ByVal Value As Integer)
                _BookingId = Value
            End Set
            Get
                Return _BookingId
            End Get
        End Property
        '############################################################
        Public Property BookingGUID As String
            Set(value As String)
                _BookingGUID = value
            End Set
            Get
                Return _BookingGUID
            End Get
        End Property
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
        Public ReadOnly Property SchemaData As Schema
            Get
                ' An id of 0 or less gives a blank Schema instead of a lookup; a positive id
                ' missing from the cached schema list gives Nothing, because List.Find returns the
                ' default when nothing matches.
                If _SchemaId > 0 Then
                    Return (New Schema).SchemaList.Find(Function(n) n.SchemaId = _SchemaId)
                Else
                    Return New Schema()
                End If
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
        Public Property Addons() As String
            Set(ByVal Value As String)
                _Addons = Value
            End Set
            Get
                Return _Addons
            End Get
        End Property
        '############################################################
        Public ReadOnly Property AddonsList As List(Of String)
            Get
                ' String.Split keeps empty entries, so an empty Addons gives a list with one empty
                ' string, and "a;;b" gives three items, the middle one empty.
                Return _Addons.Split(";"c).ToList
            End Get
        End Property
        '############################################################
        Public Property Price() As Double
            Set(ByVal Value As Double)
                _Price = Value
            End Set
            Get
                Return _Price
            End Get
        End Property
        '############################################################
        Public Property AdminComment() As String
            Set(ByVal Value As String)
                _AdminComment = Value
            End Set
            Get
                Return _AdminComment
            End Get
        End Property
        '############################################################
        Public Property LoginGUID() As String
            Set(ByVal Value As String)
                _LoginGUID = Value
            End Set
            Get
                Return _LoginGUID
            End Get
        End Property
        '############################################################
        Public Property FirstName() As String
            Set(ByVal Value As String)
                _FirstName = Value
            End Set
            Get
                Return _FirstName
            End Get
        End Property
        '############################################################
        Public Property LastName() As String
            Set(ByVal Value As String)
                _LastName = Value
            End Set
            Get
                Return _LastName
            End Get
        End Property
        '############################################################
        Public Property Company() As String
            Set(ByVal Value As String)
                _Company = Value
            End Set
            Get
                Return _Company
            End Get
        End Property
        '############################################################
        Public Property OrgNo() As String
            Set(ByVal Value As String)
                _OrgNo = Value
            End Set
            Get
                Return _OrgNo
            End Get
        End Property
        '############################################################
        Public Property PostAdress1() As String
            Set(ByVal Value As String)
                _PostAdress1 = Value
            End Set
            Get
                Return _PostAdress1
            End Get
        End Property
        '############################################################
        Public Property PostAdress2() As String
            Set(ByVal Value As String)
                _PostAdress2 = Value
            End Set
            Get
                Return _PostAdress2
            End Get
        End Property
        '############################################################
        Public Property StateProvince() As String
            Set(ByVal Value As String)
                _StateProvince = Value
            End Set
            Get
                Return _StateProvince
            End Get
        End Property
        '############################################################
        Public Property PostZip() As String
            Set(ByVal Value As String)
                _PostZip = Value
            End Set
            Get
                Return _PostZip
            End Get
        End Property
        '############################################################
        Public Property PostCity() As String
            Set(ByVal Value As String)
                _PostCity = Value
            End Set
            Get
                Return _PostCity
            End Get
        End Property
        '############################################################
        Public Property Country() As Integer
            Set(ByVal Value As Integer)
                _Country = Value
            End Set
            Get
                Return _Country
            End Get
        End Property
        '############################################################
        Public Property PhoneNo() As String
            Set(ByVal Value As String)
                _PhoneNo = Value
            End Set
            Get
                Return _PhoneNo
            End Get
        End Property
        '############################################################
        Public Property MobileNo() As String
            Set(ByVal Value As String)
                _MobileNo = Value
            End Set
            Get
                Return _MobileNo
            End Get
        End Property
        '############################################################
        Public Property FaxNo() As String
            Set(ByVal Value As String)
                _FaxNo = Value
            End Set
            Get
                Return _FaxNo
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
        Public Property Comment() As String
            Set(ByVal Value As String)
                _Comment = Value
            End Set
            Get
                Return _Comment
            End Get
        End Property
        '############################################################
        Public Property IP() As String
            Set(ByVal Value As String)
                _IP = Value
            End Set
            Get
                Return _IP
            End Get
        End Property
        '############################################################
        Public Property PlaceCount() As Integer
            Set(ByVal Value As Integer)
                _PlaceCount = Value
            End Set
            Get
                Return _PlaceCount
            End Get
        End Property
        '############################################################
        Protected Friend ReadOnly Property PaymentStatus As ePaymentstatus
            Get
                ' PaymentData is read once, so every branch tests the same record. Paid status 1
                ' is checked before the online type. For example, status 1 with an online type
                ' gives PayedOnline; any other status with an online type gives UnpayedOnline; no
                ' payment at all gives None.
                Dim tPayment As Payment = PaymentData
                If tPayment Is Nothing Then
                    Return ePaymentstatus.None
                ElseIf tPayment.PaymentStatus = 1 AndAlso Payment.OnlinePayments.Exists(Function(n) n = tPayment.PaymentType) Then
                    Return ePaymentstatus.PayedOnline
                ElseIf tPayment.PaymentStatus = 1 Then
                    Return ePaymentstatus.Payed
                ElseIf Payment.OnlinePayments.Exists(Function(n) n = tPayment.PaymentType) Then
                    Return ePaymentstatus.UnpayedOnline
                Else
                    Return ePaymentstatus.Unpayed
                End If
            End Get
        End Property
        '############################################################
        Protected Friend ReadOnly Property PaymentData As Payment
            Get
                ' Returns the first payment whose BookingGUID equals this booking's, or Nothing
                ' when none matches, which PaymentStatus maps to None.
                Return (New Payment).PaymentList.Find(Function(n) n.BookingGUID = _BookingGUID)
            End Get
        End Property
        '############################################################
        Public ReadOnly Property BookingList(Optional ByVal OverridePaymentCheck As Boolean = False) As List(Of Booking)
            Get
                ' Records how far loading got. The value is placed in brackets in the wrapped
                ' error message: 10 before payment cleanup, 15 connection, 20 query, 30 row
                ' mapping, 40 caching.
                Dim iStep As Integer = 0
                Try
                    ' On a cache hit, the same list object stored in the cache is returned, so
                    ' OverridePaymentCheck only matters while the list is being rebuilt, and a
                    ' caller that modifies the list changes what every later reader sees.
                    Dim tCachedList As List(Of Booking) = CType(HttpContext.Current.Cache("DataTypes.Booking.Place.Booking"), List(Of Booking))
                    If tCachedList Is Nothing Then
                        iStep = 10

                        ' Unless overridden, Payment.RemoveUnpaied runs before the database is
                        ' read, so whatever it changes is already in place when the SELECT runs.
                        If Not OverridePaymentCheck Then
                            Dim tPayment As New Payment
                            tPayment.RemoveUnpaied()
                        End If

                        iStep = 15
                        tData.SetConnection(Provider.DataProvider.ConnectionType.Customer)

                        tData.objConn.Open()
                        iStep = 20
                        'Get the data from the DB
                        Dim objDs As New DataSet()
                        ' Only bookings whose TimeTo is now or later are loaded, ordered by start,
                        ' end, schema and id, so past bookings are absent from the list and from
                        ' anything looked up in it.
                        Dim strSQL As String = "SELECT id, BookingGUID, SchemaId, TimeFrom, TimeTo, Addons, Price, AdminComment, LoginGUID, FirstName, LastName, Company, OrgNo, PostAdress1, PostAdress2, " &
                                                "StateProvince, PostZip, PostCity, Country, PhoneNo, MobileNo, FaxNo, Mail, Comment, IP, PlaceCount " &
                                                "FROM tbl_Booking_Place_Booking " &
                                                "WHERE TimeTo >= GETDATE() " &
                                                "ORDER BY TimeFrom, TimeTo, SchemaId, id"

                        Dim objAdapter As New SqlClient.SqlDataAdapter(strSQL, tData.objConn)
                        objAdapter.Fill(objDs, "tblResult")

                        iStep = 30
                        'fill array
                        Dim tBookingList As New List(Of Booking)
                        For Each objDr As DataRow In objDs.Tables("tblResult").Rows
                            ' Columns are assigned by late-bound conversion. PlaceCount below 1 is
                            ' raised to 1, so a stored 0 loads as 1.
                            Dim tTempData As New Booking With {
                                .BookingId = objDr("id"),
                                .BookingGUID = objDr("BookingGUID"),
                                .SchemaId = objDr("SchemaId"),
                                .TimeFrom = objDr("TimeFrom"),
                                .TimeTo = objDr("TimeTo"),
                                .Addons = objDr("Addons"),
                                .Price = objDr("Price"),
                                .AdminComment = objDr("AdminComment"),
                                .LoginGUID = objDr("LoginGUID"),
                                .FirstName = objDr("FirstName"),
                                .LastName = objDr("LastName"),
                                .Company = objDr("Company"),
                                .OrgNo = objDr("OrgNo"),
                                .PostAdress1 = objDr("PostAdress1"),
                                .PostAdress2 = objDr("PostAdress2"),
                                .StateProvince = objDr("StateProvince"),
                                .PostZip = objDr("PostZip"),
                                .PostCity = objDr("PostCity"),
                                .Country = objDr("Country"),
                                .PhoneNo = objDr("PhoneNo"),
                                .MobileNo = objDr("MobileNo"),
                                .FaxNo = objDr("FaxNo"),
                                .Mail = objDr("Mail"),
                                .Comment = objDr("Comment"),
                                .IP = objDr("IP"),
                                .PlaceCount = If(objDr("PlaceCount") < 1, 1, objDr("PlaceCount"))
                            }
                            tBookingList.Add(tTempData)
                        Next

                        iStep = 40
                        Dim objDependency As Caching.CacheDependency = Nothing
                        ' Stored without a dependency or an absolute expiry, using
                        ' Functions.Control.CacheExpire as the sliding expiration, so the entry
                        ' stays until it sits idle that long or is removed, for example by
                        ' ClearCache.
                        HttpContext.Current.Cache.Insert("DataTypes.Booking.Place.Booking", tBookingList, objDependency, Web.Caching.Cache.NoAbsoluteExpiration, Functions.Control.CacheExpire)
                        tCachedList = tBookingList
                    End If
                    Return tCachedList
                Catch ex As Exception
                    ' Any failure, including one during payment cleanup or caching, is rethrown
                    ' with the step reached and the original exception as the inner exception.
                    Throw New Exception("Unable to fill list with data from database (DataTypes.Booking.Place.Booking.BookingList) [" & iStep & "] " & ex.Message, ex)
                Finally
                    ' Runs on cache hits as well as on rebuilds, closing the shared connection
                    ' object either way.
                    tData.objConn.Close()
                End Try
            End Get
        End Property
        ''' <summary>
        ''' Default property, so instance(True) or instance(False) returns BookingList with that
        ''' override flag.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal OverridePaymentCheck As Boolean) As List(Of Booking)
            Get
                Return BookingList(OverridePaymentCheck)
            End Get
        End Property
        '############################################################
        Public Sub Save(Optional ByVal _Delete As Boolean = False)
            ' Inserts or updates through a stored procedure. A new booking sends id 0, and the
            ' procedure's InputOutput @iId value is copied back into BookingId once the procedure
            ' has run.
            Try
                'Connect to DB
                Dim cmd As New SqlClient.SqlCommand
                tData.SetConnection(Provider.DataProvider.ConnectionType.Customer)
                tData.objConn.Open()

                'make the command to the db
                cmd.Connection = tData.objConn
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "spBooking_Place_Booking_Save"

                'params
                Dim paramId = cmd.Parameters.Add("@iId", SqlDbType.Int)
                paramId.Direction = ParameterDirection.InputOutput
                paramId.Value = _BookingId
                ' A new booking without a GUID gets a fresh one before it is sent, so this
                ' instance keeps the same GUID the database receives, and PaymentData can match
                ' payments by it afterwards.
                If _BookingId = 0 And _BookingGUID.Length = 0 Then
                    _BookingGUID = Guid.NewGuid().ToString
                End If
                cmd.Parameters.Add("@BookingGUID", SqlDbType.NVarChar).Value = Functions3DG.Security.DataSafePage(_BookingGUID)

                ' A delete sends SchemaId 0 while every other field is sent as usual; this
                ' instance's own _SchemaId is not changed.
                If _Delete Then
                    cmd.Parameters.Add("@SchemaId", SqlDbType.Int).Value = 0
                Else
                    cmd.Parameters.Add("@SchemaId", SqlDbType.Int).Value = _SchemaId
                End If
                ' SmallDateTime has minute precision, so seconds in TimeFrom and TimeTo are
                ' rounded when stored.
                cmd.Parameters.Add("@TimeFrom", SqlDbType.SmallDateTime).Value = _TimeFrom
                cmd.Parameters.Add("@TimeTo", SqlDbType.SmallDateTime).Value = _TimeTo
                ' Identifier-like strings are passed through DataSafePage, and free-text fields
                ' through SafeHTML with both flags False.
                cmd.Parameters.Add("@Addons", SqlDbType.NVarChar).Value = Functions3DG.Security.DataSafePage(_Addons)
                cmd.Parameters.Add("@Price", SqlDbType.Money).Value = _Price
                cmd.Parameters.Add("@AdminComment", SqlDbType.NText).Value = Functions3DG.Security.SafeHTML(_AdminComment, False, False)
                cmd.Parameters.Add("@LoginGUID", SqlDbType.NVarChar).Value = Functions3DG.Security.DataSafePage(_LoginGUID)
                cmd.Parameters.Add("@FirstName", SqlDbType.NText).Value = Functions3DG.Security.SafeHTML(_FirstName, False, False)
                cmd.Parameters.Add("@LastName", SqlDbType.NText).Value = Functions3DG.Security.SafeHTML(_LastName, False, False)
                cmd.Parameters.Add("@Company", SqlDbType.NText).Value = Functions3DG.Security.SafeHTML(_Company, False, False)
                cmd.Parameters.Add("@OrgNo", SqlDbType.NText).Value = Functions3DG.Security.SafeHTML(_OrgNo, False, False)
                cmd.Parameters.Add("@PostAdress1", SqlDbType.NText).Value = Functions3DG.Security.SafeHTML(_PostAdress1, False, False)
                cmd.Parameters.Add("@PostAdress2", SqlDbType.NText).Value = Functions3DG.Security.SafeHTML(_PostAdress2, False, False)
                cmd.Parameters.Add("@StateProvince", SqlDbType.NText).Value = Functions3DG.Security.SafeHTML(_StateProvince, False, False)
                cmd.Parameters.Add("@PostZip", SqlDbType.NText).Value = Functions3DG.Security.SafeHTML(_PostZip, False, False)
                cmd.Parameters.Add("@PostCity", SqlDbType.NText).Value = Functions3DG.Security.SafeHTML(_PostCity, False, False)
                cmd.Parameters.Add("@Country", SqlDbType.Int).Value = _Country
                cmd.Parameters.Add("@PhoneNo", SqlDbType.NText).Value = Functions3DG.Security.SafeHTML(_PhoneNo, False, False)
                cmd.Parameters.Add("@MobileNo", SqlDbType.NText).Value = Functions3DG.Security.SafeHTML(_MobileNo, False, False)
                cmd.Parameters.Add("@FaxNo", SqlDbType.NText).Value = Functions3DG.Security.SafeHTML(_FaxNo, False, False)
                cmd.Parameters.Add("@Mail", SqlDbType.NText).Value = Functions3DG.Security.SafeHTML(_Mail, False, False)
                cmd.Parameters.Add("@Comment", SqlDbType.NText).Value = Functions3DG.Security.SafeHTML(_Comment, False, False)
                ' For a new booking with no IP, the current request's address is taken here; this
                ' needs an active HttpContext.
                If _BookingId = 0 And _IP.Length = 0 Then
                    _IP = HttpContext.Current.Request.UserHostAddress
                End If
                cmd.Parameters.Add("@IP", SqlDbType.NText).Value = Functions3DG.Security.SafeHTML(_IP, False, False)
                ' Values below 1 are sent as 1; for example, PlaceCount 0 or -2 is stored as 1.
                cmd.Parameters.Add("@PlaceCount", SqlDbType.Int).Value = If(_PlaceCount < 1, 1, _PlaceCount)

                'run command
                cmd.Parameters.Add("return_value", SqlDbType.Int).Direction = ParameterDirection.ReturnValue
                ' The output value of @iId is only available after the procedure has finished.
                cmd.ExecuteNonQuery()

                tData.objConn.Close()
                ' The procedure's output is converted to Integer, so a newly inserted booking now
                ' carries its database id.
                _BookingId = paramId.Value

                ' Reached only after a successful save or delete; gives Functions.Cache the same
                ' key that BookingList and ClearCache use.
                Dim tCache As New Functions.Cache
                tCache.CacheKey = "DataTypes.Booking.Place.Booking"
                tCache.Save()
            Catch ex As Exception
                ' Wraps the failure with the method name and keeps the original exception as the
                ' inner exception; BookingId is not updated in that case.
                Throw New Exception("Unable to save data to database (DataTypes.Booking.Place.Booking.Save) " & ex.Message, ex)
            Finally
                tData.objConn.Close()
            End Try
        End Sub
        '############################################################
        Public Sub Delete()
            ' Deletion is a save with the delete flag set, so it needs the same state a normal
            ' save would send, including BookingId.
            Save(True)
        End Sub
        '############################################################
        Protected Friend Sub ClearCache()
            ' Drops the cached list so that the next BookingList read rebuilds it from the
            ' database, running the unpaid-payment step unless overridden.
            If HttpContext.Current.Cache("DataTypes.Booking.Place.Booking") IsNot Nothing Then
                HttpContext.Current.Cache.Remove("DataTypes.Booking.Place.Booking")
            End If
        End Sub
        '############################################################
    End Class
End Namespace
