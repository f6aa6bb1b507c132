' Represents one person booking and loads, caches and saves all bookings through the customer
' database connection. BookingList can first run Payment.RemoveUnpaied, then reads the booking
' table once into a list kept in the ASP.NET cache under the key DataTypes.Booking.Person.Booking,
' and later reads return that cached list until it expires or is removed. Save writes the current
' object through a stored procedure and reads back the id it was given, and Delete reuses Save
' with a flag. ReservedTimeFrom and ReservedTimeTo widen the booked span by the reservation
' margins of the services named in the semicolon-separated Services string. PersonData and
' CountryName resolve ids against the cached Person and Country lists.
Imports System.Data.SqlClient
Imports QuasaDex.Provider
Imports QuasaDex.Functions
Imports QuasaDex.Functions.Control
Imports System.Web
Imports System.Web.Caching
Imports QuasaDex.Errors
Imports Functions3DG.Security

Namespace DataTypes.Booking.Person
''' <summary>
''' Each instance is both a single record and the way to reach the whole list, so code can create a
''' new Booking() only to read BookingList or to save.
''' </summary>
<Serializable> Public Class Booking

#Region " Init "

    '----- Database provider -----
    Private tData As New DataProvider

    ''' <summary>
    ''' Every construction runs CheckCache on a fresh Control, and BookingList builds one object per
    ''' row, so this also runs once for each row it loads.
    ''' </summary>
    Public Sub New()
        Call New QuasaDex.Functions.Control().CheckCache()
    End Sub
#End Region

#Region " properties "

    Private _BookingId As Integer = 0
    Public Property BookingId() As Integer
        Get
            Return _BookingId
        End Get
        Set(ByVal Value As Integer)
            _BookingId = Value
        End Set
    End Property

    Private _BookingGUID As String = ""
    Public Property BookingGUID() As String
        Get
            Return _BookingGUID
        End Get
        Set(ByVal Value As String)
            _BookingGUID = Value
        End Set
    End Property

    Private _PersonId As Integer = 0
    Public Property PersonId() As Integer
        Get
            Return _PersonId
        End Get
        Set(ByVal Value As Integer)
            _PersonId = Value
        End Set
    End Property
    ''' <summary>
    ''' Resolves PersonId against the cached person list on each read and returns Nothing when no
    ''' person has that id.
    ''' </summary>
    Public ReadOnly Property PersonData As Person
        Get
            Return New Person().PersonList.Find(Function(n) n.PersonId = _PersonId)
        End Get
    End Property

    ''' <summary>
    ''' Both times default to the moment of construction, so a new booking that never sets them
    ''' spans almost no time.
    ''' </summary>
    Private _TimeFrom As Date = DateTime.Now
    Public Property TimeFrom() As DateTime
        Get
            Return _TimeFrom
        End Get
        Set(ByVal Value As DateTime)
            _TimeFrom = Value
        End Set
    End Property
    Private _TimeTo As Date = DateTime.Now
    Public Property TimeTo() As DateTime
        Get
            Return _TimeTo
        End Get
        Set(ByVal Value As DateTime)
            _TimeTo = Value
        End Set
    End Property

    ''' <summary>
    ''' Nothing for a Date is DateTime.MinValue, which marks the value as not yet computed; both
    ''' reserved times are computed together on the first read and are kept even if TimeFrom, TimeTo
    ''' or Services change afterwards.
    ''' </summary>
    Private _ReservedTimeFrom As Date = Nothing
    Public ReadOnly Property ReservedTimeFrom() As DateTime
        Get
            If _ReservedTimeFrom = Nothing Then SetReservedTimes()
            Return _ReservedTimeFrom
        End Get
    End Property
    Private _ReservedTimeTo As Date = Nothing
    Public ReadOnly Property ReservedTimeTo() As DateTime
        Get
            If _ReservedTimeTo = Nothing Then SetReservedTimes()
            Return _ReservedTimeTo
        End Get
    End Property
    ''' <summary>
    ''' Starts from the booked span and widens it: each matching service moves the start earlier by
    ''' its ReservationBefore minutes and the end later by its ReservationAfter minutes. Example:
    ''' 10:00 to 11:00 with two services whose margins are 10/5 and 15/20 gives a reserved span of
    ''' 09:35 to 11:25.
    ''' </summary>
    Private Sub SetReservedTimes()
        Dim iStep As Integer = 0
        Try
            _ReservedTimeFrom = _TimeFrom
            _ReservedTimeTo = _TimeTo

            ' Each matching service counts once, even if its id appears twice in Services. Every
            ' non-empty entry must convert with CInt. Empty entries, such as the one an empty
            ' Services string splits into, are skipped.
            For Each S As Service In New Service().ServiceList.FindAll(Function(n) ServicesList.Exists(Function(x) x.Length > 0 AndAlso CInt(x) = n.ServiceId))
                _ReservedTimeFrom = _ReservedTimeFrom.AddMinutes(-S.ReservationBefore)
                _ReservedTimeTo = _ReservedTimeTo.AddMinutes(S.ReservationAfter)
            Next
        Catch ex As Exception
            ' Any failure, such as a Services entry that CInt cannot convert, is rethrown with the
            ' method name and the original exception as the inner one.
            Throw New Exception("Unable to calcualte reserved times (DataTypes.Booking.Person.Booking.SetReservedTimes) [" & iStep & "] " & ex.Message, ex)
        End Try
    End Sub

    Private _Services As String = ""
    Public Property Services() As String
        Get
            Return _Services
        End Get
        Set(ByVal Value As String)
            _Services = Value
        End Set
    End Property
    ''' <summary>
    ''' Split keeps empty entries, so "1;3;" gives "1", "3" and "". A new list is built on every
    ''' read, so changes made to it never reach Services.
    ''' </summary>
    Public ReadOnly Property ServicesList As List(Of String)
        Get
            Return _Services.Split(";").ToList
        End Get
    End Property
    Private _Addons As String = ""
    Public Property Addons() As String
        Get
            Return _Addons
        End Get
        Set(ByVal Value As String)
            _Addons = Value
        End Set
    End Property
    ''' <summary>
    ''' Uses the same format as ServicesList and also builds a fresh copy on each read.
    ''' </summary>
    Public ReadOnly Property AddonsList As List(Of String)
        Get
            Return _Addons.Split(";").ToList
        End Get
    End Property

    Private _Price As Double = 0
    Public Property Price() As Double
        Get
            Return _Price
        End Get
        Set(ByVal Value As Double)
            _Price = Value
        End Set
    End Property

    Private _AdminComment As String = ""
    Public Property AdminComment() As String
        Get
            Return _AdminComment
        End Get
        Set(ByVal Value As String)
            _AdminComment = Value
        End Set
    End Property

    Private _LoginGUID As String = ""
    Public Property LoginGUID() As String
        Get
            Return _LoginGUID
        End Get
        Set(ByVal Value As String)
            _LoginGUID = Value
        End Set
    End Property

    Private _FirstName As String = ""
    Public Property FirstName() As String
        Get
            Return _FirstName
        End Get
        Set(ByVal Value As String)
            _FirstName = Value
        End Set
    End Property
    Private _LastName As String = ""
    Public Property LastName() As String
        Get
            Return _LastName
        End Get
        Set(ByVal Value As String)
            _LastName = Value
        End Set
    End Property

    Private _Company As String = ""
    Public Property Company() As String
        Get
            Return _Company
        End Get
        Set(ByVal Value As String)
            _Company = Value
        End Set
    End Property

    Private _OrgNo As String = ""
    Public Property OrgNo() As String
        Get
            Return _OrgNo
        End Get
        Set(ByVal Value As String)
            _OrgNo = Value
        End Set
    End Property

    Private _PostAdress1 As String = ""
    Public Property PostAdress1() As String
        Get
            Return _PostAdress1
        End Get
        Set(ByVal Value As String)
            _PostAdress1 = Value
        End Set
    End Property
    Private _PostAdress2 As String = ""
    Public Property PostAdress2() As String
        Get
            Return _PostAdress2
        End Get
        Set(ByVal Value As String)
            _PostAdress2 = Value
        End Set
    End Property

    Private _StateProvince As String = ""
    Public Property StateProvince() As String
        Get
            Return _StateProvince
        End Get
        Set(ByVal Value As String)
            _StateProvince = Value
        End Set
    End Property
    Private _PostZip As String = ""
    Public Property PostZip() As String
        Get
            Return _PostZip
        End Get
        Set(ByVal Value As String)
            _PostZip = Value
        End Set
    End Property
    Private _PostCity As String = ""
    Public Property PostCity() As String
        Get
            Return _PostCity
        End Get
        Set(ByVal Value As String)
            _PostCity = Value
        End Set
    End Property

    ''' <summary>
    ''' A new booking uses country id 43 until Country is set.
    ''' </summary>
    Private _Country As Integer = 43
    Public Property Country() As Integer
        Get
            Return _Country
        End Get
        Set(ByVal Value As Integer)
            _Country = Value
        End Set
    End Property
    Private _CountryName As String = ""
    Public ReadOnly Property CountryName() As String
        Get
            ' The name is looked up only while _CountryName is still empty and is then kept, so
            ' later reads skip the Country list.
            If _CountryName.Length = 0 Then _CountryName = New Country().Countries.Find(Function(n) n.CountryId = _Country).Name
            Return _CountryName
        End Get
    End Property

    Private _PhoneNo As String = ""
    Public Property PhoneNo() As String
        Get
            Return _PhoneNo
        End Get
        Set(ByVal Value As String)
            _PhoneNo = Value
        End Set
    End Property
    Private _MobileNo As String = ""
    Public Property MobileNo() As String
        Get
            Return _MobileNo
        End Get
        Set(ByVal Value As String)
            _MobileNo = Value
        End Set
    End Property
    Private _FaxNo As String = ""
    Public Property FaxNo() As String
        Get
            Return _FaxNo
        End Get
        Set(ByVal Value As String)
            _FaxNo = Value
        End Set
    End Property
    Private _Mail As String = ""
    Public Property Mail() As String
        Get
            Return _Mail
        End Get
        Set(ByVal Value As String)
            _Mail = Value
        End Set
    End Property

    Private _Comment As String = ""
    Public Property Comment() As String
        Get
            Return _Comment
        End Get
        Set(ByVal Value As String)
            _Comment = Value
        End Set
    End Property

    Private _IP As String = ""
    Public Property IP() As String
        Get
            Return _IP
        End Get
        Set(ByVal Value As String)
            _IP = Value
        End Set
    End Property

#End Region

#Region " Functions & Subs "

    '----- This returns a list of all bookings -----
    Public ReadOnly Property BookingList(Optional OverridePaymentCheck As Boolean = False) As List(Of Booking)
        Get
            ' iStep records the stage reached (10 payment check, 15 connection, 20 query, 30
            ' mapping, 40 caching) and goes into the rethrown message to show where loading
            ' failed.
            Dim iStep As Integer = 0
            Try
                ' Only an empty cache triggers a load, so OverridePaymentCheck matters only on
                ' that load and not when the cached list is returned.
                If HttpContext.Current.Cache("DataTypes.Booking.Person.Booking") Is Nothing Then
                    iStep = 10

                    'Check Payment
                    If Not OverridePaymentCheck Then
                        ' Payment.RemoveUnpaied runs before the read, so whatever it changes in
                        ' the database shows up in the list that gets cached.
                        Dim tPayment As New Payment
                        tPayment.RemoveUnpaied()
                    End If

                    iStep = 15

                    tData.SetConnection(DataProvider.ConnectionType.Customer)
                    tData.objConn.Open()

                    iStep = 20

                    Dim ds As New DataSet

                    ' The ORDER BY sorts the cached list by start time, then end time, then id,
                    ' and callers receive it in that order.
                    Dim strSQL As String = "SELECT id, BookingGUID, PersonId, TimeFrom, TimeTo, Services, Addons, Price, AdminComment, LoginGUID, FirstName, LastName, Company, OrgNo, PostAdress1, PostAdress2, StateProvince, PostZip, PostCity, Country, PhoneNo, MobileNo, FaxNo, Mail, Comment, IP FROM tbl_Booking_Person_Booking ORDER BY TimeFrom, TimeTo, id"
                    Dim da As New SqlDataAdapter(strSQL, tData.objConn)
                    da.Fill(ds, "tblResult")

                    iStep = 30
                    Dim tList As New List(Of Booking)

                    For Each row As DataRow In ds.Tables("tblResult").Rows
                        ' Inside the loop this local hides the tData provider field; the field
                        ' still holds the connection that the Finally block closes.
                        Dim tData As New Booking

                        ' Values are assigned through implicit conversions, so every column must
                        ' be non-null and convertible. A DBNull stops the load and is reported
                        ' with step 30.
                        tData.BookingId = row("id")
                        tData.BookingGUID = row("BookingGUID")
                        tData.PersonId = row("PersonId")
                        tData.TimeFrom = row("TimeFrom")
                        tData.TimeTo = row("TimeTo")
                        tData.Services = row("Services")
                        tData.Addons = row("Addons")
                        tData.Price = row("Price")
                        tData.AdminComment = row("AdminComment")
                        tData.LoginGUID = row("LoginGUID")
                        tData.FirstName = row("FirstName")
                        tData.LastName = row("LastName")
                        tData.Company = row("Company")
                        tData.OrgNo = row("OrgNo")
                        tData.PostAdress1 = row("PostAdress1")
                        tData.PostAdress2 = row("PostAdress2")
                        tData.StateProvince = row("StateProvince")
                        tData.PostZip = row("PostZip")
                        tData.PostCity = row("PostCity")
                        tData.Country = row("Country")
                        tData.PhoneNo = row("PhoneNo")
                        tData.MobileNo = row("MobileNo")
                        tData.FaxNo = row("FaxNo")
                        tData.Mail = row("Mail")
                        tData.Comment = row("Comment")
                        tData.IP = row("IP")

                        tList.Add(tData)
                    Next row

                    iStep = 40

                    ' Uses a sliding expiration of Control.CacheExpire and no absolute expiry, so
                    ' the list stays cached as long as it keeps being read within that window.
                    HttpContext.Current.Cache.Insert("DataTypes.Booking.Person.Booking", tList, Nothing, System.Web.Caching.Cache.NoAbsoluteExpiration, CacheExpire)
                End If
                ' Reads the result back from the cache instead of returning tList, so all callers
                ' share one cached list instance and changes to its items are seen by later
                ' readers.
                BookingList = CType(HttpContext.Current.Cache("DataTypes.Booking.Person.Booking"), List(Of Booking))
            Catch ex As Exception
                Throw New Exception("Unable to fill list with data from database (DataTypes.Booking.Person.Booking.BookingList) [" & iStep & "] " & ex.Message, ex)
            Finally
                ' The connection is closed whether loading succeeded or failed.
                tData.objConn.Close()
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Default property, so an instance can be indexed with the payment flag; for example, New
    ''' Booking()(True) returns the list without running the payment check.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal OverridePaymentCheck As Boolean) As List(Of Booking)
        Get
            Return BookingList(OverridePaymentCheck)
        End Get
    End Property

    '----- This saves the current item
    Public Sub Save(Optional ByVal _Delete As Boolean = False)
        ' iStep marks the stages 10 setup, 20 parameters, 30 execution, 40 reading the id and 50
        ' cache handling, for the error message.
        Dim iStep As Integer = 0
        Try
            iStep = 10
            Dim cmd As New SqlCommand
            tData.SetConnection(DataProvider.ConnectionType.Customer)
            tData.objConn.Open()
            cmd.Connection = tData.objConn
            cmd.CommandType = CommandType.StoredProcedure
            ' The procedure receives every field. Times go as SmallDateTime, which SQL Server
            ' stores only to the minute, and text fields pass through DataSafePage or SafeHTML
            ' first.
            cmd.CommandText = "spBooking_Person_Booking_Save"

            iStep = 20

            '----- ID -----
            Dim output As SqlParameter = cmd.Parameters.Add("@iId", SqlDbType.Int)
            ' InputOutput lets the procedure receive the current id (0 for a new booking) and
            ' return the id it used, which is read after execution.
            output.Direction = ParameterDirection.InputOutput
            output.Value = _BookingId

            '----- BookingGUID -----
            If _BookingId = 0 And _BookingGUID.Length = 0 Then _BookingGUID = Guid.NewGuid.ToString
            ' A GUID is generated only when the id is 0 and no GUID is set, so repeated saves of
            ' the same object send the same value.
            cmd.Parameters.Add("@BookingGUID", SqlDbType.NVarChar).Value = DataSafePage(_BookingGUID)

            '----- PersonId -----
            If _Delete And _BookingId > 0 Then
                ' Deletion is signalled only by sending PersonId 0 for an existing booking; every
                ' other field is sent as usual. Delete on an unsaved booking (id 0) sends the real
                ' PersonId.
                cmd.Parameters.Add("@PersonId", SqlDbType.Int).Value = 0

            Else
                cmd.Parameters.Add("@PersonId", SqlDbType.Int).Value = _PersonId
            End If

            '----- TimeFrom -----
            cmd.Parameters.Add("@TimeFrom", SqlDbType.SmallDateTime).Value = _TimeFrom

            '----- TimeTo -----
            cmd.Parameters.Add("@TimeTo", SqlDbType.SmallDateTime).Value = _TimeTo

            '----- Services -----
            cmd.Parameters.Add("@Services", SqlDbType.NVarChar).Value = DataSafePage(_Services)

            '----- Addons -----
            cmd.Parameters.Add("@Addons", SqlDbType.NVarChar).Value = DataSafePage(_Addons)

            '----- Price -----
            cmd.Parameters.Add("@Price", SqlDbType.Money).Value = _Price

            '----- Admin Comment -----
            cmd.Parameters.Add("@AdminComment", SqlDbType.NText).Value = SafeHTML(_AdminComment, False, False)

            '----- LoginGUID -----
            cmd.Parameters.Add("@LoginGUID", SqlDbType.NVarChar).Value = DataSafePage(_LoginGUID)

            '----- FirstName -----
            cmd.Parameters.Add("@FirstName", SqlDbType.NText).Value = SafeHTML(_FirstName, False, False)

            '----- LastName -----
            cmd.Parameters.Add("@LastName", SqlDbType.NText).Value = SafeHTML(_LastName, False, False)

            '----- Company -----
            cmd.Parameters.Add("@Company", SqlDbType.NText).Value = SafeHTML(_Company, False, False)

            '----- OrgNo -----
            cmd.Parameters.Add("@OrgNo", SqlDbType.NText).Value = SafeHTML(_OrgNo, False, False)

            '----- PostAdress1 -----
            cmd.Parameters.Add("@PostAdress1", SqlDbType.NText).Value = SafeHTML(_PostAdress1, False, False)

            '----- PostAdress2 -----
            cmd.Parameters.Add("@PostAdress2", SqlDbType.NText).Value = SafeHTML(_PostAdress2, False, False)

            '----- StateProvince -----
            cmd.Parameters.Add("@StateProvince", SqlDbType.NText).Value = SafeHTML(_StateProvince, False, False)

            '----- PostZip -----
            cmd.Parameters.Add("@PostZip", SqlDbType.NText).Value = SafeHTML(_PostZip, False, False)

            '----- PostCity -----
            cmd.Parameters.Add("@PostCity", SqlDbType.NText).Value = SafeHTML(_PostCity, False, False)

            '----- Country -----
            cmd.Parameters.Add("@Country", SqlDbType.Int).Value = _Country

            '----- PhoneNo -----
            cmd.Parameters.Add("@PhoneNo", SqlDbType.NText).Value = SafeHTML(_PhoneNo, False, False)

            '----- MobileNo -----
            cmd.Parameters.Add("@MobileNo", SqlDbType.NText).Value = SafeHTML(_MobileNo, False, False)

            '----- FaxNo -----
            cmd.Parameters.Add("@FaxNo", SqlDbType.NText).Value = SafeHTML(_FaxNo, False, False)

            '----- Mail -----
            cmd.Parameters.Add("@Mail", SqlDbType.NText).Value = SafeHTML(_Mail, False, False)

            '----- Comment -----
            cmd.Parameters.Add("@Comment", SqlDbType.NText).Value = SafeHTML(_Comment, False, False)
            ' For a new booking with no IP yet, the address of the current request is recorded.
            ' This needs an active HttpContext, and later saves keep the stored IP.
            If _BookingId = 0 And _IP.Length = 0 Then _IP = HttpContext.Current.Request.UserHostAddress
            cmd.Parameters.Add("@IP", SqlDbType.NText).Value = SafeHTML(_IP, False, False)

            '----- Return value -----
            cmd.Parameters.Add("return_value", SqlDbType.Int).Direction = ParameterDirection.ReturnValue

            iStep = 30

            ' output.Value holds the assigned id only after ExecuteNonQuery finishes. The
            ' connection is closed here and again in Finally.
            cmd.ExecuteNonQuery()
            tData.objConn.Close()

            ' From here on a newly inserted booking carries its database id, so a second Save
            ' sends that id instead of 0.
            iStep = 40
            '----- Set the new Id to the current Data -----
            _BookingId = output.Value

            iStep = 50

            ' Passes the same cache key BookingList uses to QuasaDex.Functions.Cache.Save after
            ' the write; this method does not remove the cached list itself.
            Dim tCache As New QuasaDex.Functions.Cache With {.CacheKey = "DataTypes.Booking.Person.Booking"}
            tCache.Save()

        Catch ex As Exception
            ' Errors from any stage are rethrown with the stage number and the original exception
            ' as the inner one.
            Throw New Exception("Unable to save data to database (DataTypes.Booking.Person.Booking.Save) [" & iStep & "] " & ex.Message, ex)
        Finally
            tData.objConn.Close()
        End Try
    End Sub

    '----- This deletes the current item -----
    Public Sub Delete()
        ' Delete is a Save with the delete flag, so it writes the current field values together
        ' with PersonId 0.
        Save(True)
    End Sub

    '----- This clears the class chache
    Protected Friend Sub ClearCache()
        ' Removes the cached list, so the next BookingList read reloads it from the database and
        ' runs the payment check again unless that is overridden.
        If HttpContext.Current.Cache("DataTypes.Booking.Person.Booking") IsNot Nothing Then HttpContext.Current.Cache.Remove("DataTypes.Booking.Person.Booking")
    End Sub
#End Region

End Class
End Namespace
