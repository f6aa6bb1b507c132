' Represents one booking with its contact and address details. A list of all bookings is loaded
' once from the database, held in the ASP.NET cache, and returned from there on later reads. Save
' writes one booking through a stored procedure and then calls the shared cache helper with the
' same key; Delete reuses Save and sends object id 0. For a new booking, Save takes its discount
' from the nested PriceCalculate. That class splits a period into months, weeks, days, hours and
' minutes, charges tiered prices and addons for each, then applies the discount and rounds.
Imports System.Web
Imports QuasaDex.Provider
Namespace DataTypes.Booking.Objects
<Serializable()> Public Class Booking
    ''' <summary>
    ''' Shared by BookingList and Save, which both open its customer connection and close it in
    ''' their Finally blocks.
    ''' </summary>
    Private tData As New DataProvider
    Private _BookingId As Integer = 0
    Private _BookingGUID As String = ""
    Private _ObjectId As Integer = 0
    ''' <summary>
    ''' Defaults to the moment the instance is created, so an unset period has zero length.
    ''' </summary>
    Private _TimeFrom As Date = Now
    Private _TimeTo As Date = Now
    ''' <summary>
    ''' Holds addon ids separated by ";"; AddonsList splits it and PriceCalculate parses each piece
    ''' as an integer.
    ''' </summary>
    Private _Addons As String = ""
    Private _Price As Double = 0
    Private _Discount As Integer = 0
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
    ''' <summary>
    ''' Default country id, used until a row or caller sets another; CountryName looks up its name.
    ''' </summary>
    Private _Country As Integer = 43
    ''' <summary>
    ''' Filled on the first read of CountryName and reused afterwards.
    ''' </summary>
    Private _CountryName As String = ""
    Private _PhoneNo As String = ""
    Private _MobileNo As String = ""
    Private _FaxNo As String = ""
    Private _Mail As String = ""
    Private _Comment As String = ""
    Private _IP As String = ""

    ''' <summary>
    ''' Derived by PaymentStatus from this booking's payment record; it is never stored.
    ''' </summary>
    Public Enum ePaymentstatus
        None = 0
        Payed = 1
        PayedOnline = 2
        Unpayed = 3
        UnpayedOnline = 4
    End Enum
#Region " Properties "
    ''' <summary>
    ''' Runs for every instance, including each row that BookingList builds and each booking that
    ''' ObjectData or PaymentData lookups create.
    ''' </summary>
    Public Sub New()
        'Load configuration
        Dim CurControl As New QuasaDex.Functions.Control
        CurControl.CheckCache()
    End Sub
    Public Property BookingId() As Integer
        Get
            Return _BookingId
        End Get
        Set(value As Integer)
            _BookingId = value
        End Set
    End Property
    Public Property BookingGUID() As String
        Get
            Return _BookingGUID
        End Get
        Set(value As String)
            _BookingGUID = value
        End Set
    End Property
    Public Property ObjectId() As Integer
        Get
            Return _ObjectId
        End Get
        Set(value As Integer)
            _ObjectId = value
        End Set
    End Property
    ''' <summary>
    ''' Builds a new Objects on each read and returns the first entry with this ObjectId, or Nothing
    ''' when none matches.
    ''' </summary>
    Public ReadOnly Property ObjectData As Objects
        Get
            Dim NewObjects As New Objects
            Return NewObjects.ObjectsList.Find(Function(n) n.ObjectId = _ObjectId)
        End Get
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
    Public Property Addons() As String
        Get
            Return _Addons
        End Get
        Set(value As String)
            _Addons = value
        End Set
    End Property
    ''' <summary>
    ''' String.Split on an empty string yields one empty element, so an empty Addons gives a
    ''' one-item list, not an empty one.
    ''' </summary>
    Public ReadOnly Property AddonsList As List(Of String)
        Get
            Return _Addons.Split(";").ToList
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
    Public Property Discount() As Integer
        Get
            Return _Discount
        End Get
        Set(value As Integer)
            _Discount = value
        End Set
    End Property
    Public Property AdminComment() As String
        Get
            Return _AdminComment
        End Get
        Set(value As String)
            _AdminComment = value
        End Set
    End Property
    Public Property LoginGUID() As String
        Get
            Return _LoginGUID
        End Get
        Set(value As String)
            _LoginGUID = value
        End Set
    End Property
    Public Property FirstName() As String
        Get
            Return _FirstName
        End Get
        Set(value As String)
            _FirstName = value
        End Set
    End Property
    Public Property LastName() As String
        Get
            Return _LastName
        End Get
        Set(value As String)
            _LastName = value
        End Set
    End Property
    Public Property Company() As String
        Get
            Return _Company
        End Get
        Set(value As String)
            _Company = value
        End Set
    End Property
    Public Property OrgNo() As String
        Get
            Return _OrgNo
        End Get
        Set(value As String)
            _OrgNo = value
        End Set
    End Property

    Public Property PostAdress1() As String
        Get
            Return _PostAdress1
        End Get
        Set(value As String)
            _PostAdress1 = value
        End Set
    End Property
    Public Property PostAdress2() As String
        Get
            Return _PostAdress2
        End Get
        Set(value As String)
            _PostAdress2 = value
        End Set
    End Property
    Public Property StateProvince() As String
        Get
            Return _StateProvince
        End Get
        Set(value As String)
            _StateProvince = value
        End Set
    End Property
    Public Property PostZip() As String
        Get
            Return _PostZip
        End Get
        Set(value As String)
            _PostZip = value
        End Set
    End Property
    Public Property PostCity() As String
        Get
            Return _PostCity
        End Get
        Set(value As String)
            _PostCity = value
        End Set
    End Property
    Public Property Country() As Integer
        Get
            Return _Country
        End Get
        Set(value As Integer)
            _Country = value
        End Set
    End Property
    Public ReadOnly Property CountryName As String
        Get
            ' Because the name is kept after the first lookup, changing Country later does not
            ' change the returned name.
            If _CountryName.Length = 0 Then
                Dim Country As New Country
                _CountryName = Country.Countries.Find(Function(n) n.CountryId = _Country).Name
            End If
            Return _CountryName
        End Get
    End Property
    Public Property PhoneNo() As String
        Get
            Return _PhoneNo
        End Get
        Set(value As String)
            _PhoneNo = value
        End Set
    End Property
    Public Property MobileNo() As String
        Get
            Return _MobileNo
        End Get
        Set(value As String)
            _MobileNo = value
        End Set
    End Property
    Public Property FaxNo() As String
        Get
            Return _FaxNo
        End Get
        Set(value As String)
            _FaxNo = value
        End Set
    End Property
    Public Property Mail() As String
        Get
            Return _Mail
        End Get
        Set(value As String)
            _Mail = value
        End Set
    End Property
    Public Property Comment() As String
        Get
            Return _Comment
        End Get
        Set(value As String)
            _Comment = value
        End Set
    End Property
    Public Property IP() As String
        Get
            Return _IP
        End Get
        Set(value As String)
            _IP = value
        End Set
    End Property
    ''' <summary>
    ''' Select Case True tests the cases top down, so paid-and-online must come before plain paid.
    ''' For example, a Payed payment whose type is in OnlinePayments gives PayedOnline, an unpaid
    ''' online one gives UnpayedOnline, and an unpaid one of any other type gives Unpayed.
    ''' </summary>
    Protected Friend ReadOnly Property PaymentStatus As ePaymentstatus
        Get
            ' Read once into a local so that every case tests the same record; each read of
            ' PaymentData builds a new payment list.
            Dim CurrentPayment As Payment = PaymentData
            Select Case True
                Case CurrentPayment Is Nothing
                    Return ePaymentstatus.None
                Case CurrentPayment.PaymentStatus = DataTypes.Webshop.Order.tPaymentStatus.Payed AndAlso Payment.OnlinePayments.Exists(Function(n) n = CurrentPayment.PaymentType)
                    Return ePaymentstatus.PayedOnline
                Case CurrentPayment.PaymentStatus = DataTypes.Webshop.Order.tPaymentStatus.Payed
                    Return ePaymentstatus.Payed
                Case Payment.OnlinePayments.Exists(Function(n) n = CurrentPayment.PaymentType)
                    Return ePaymentstatus.UnpayedOnline
                Case Else
                    Return ePaymentstatus.Unpayed
            End Select
        End Get
    End Property
    ''' <summary>
    ''' Links by BookingGUID rather than id and returns the first matching payment, or Nothing when
    ''' the booking has none.
    ''' </summary>
    Protected Friend ReadOnly Property PaymentData As Payment
        Get
            Dim NewPayments As New Payment
            Return NewPayments.PaymentList.Find(Function(n) n.BookingGUID = _BookingGUID)
        End Get
    End Property
#End Region

#Region " Functions "
    ''' <summary>
    ''' One list is shared by all instances under a fixed cache key. OverridePaymentCheck matters
    ''' only when the cache is empty: then unpaid bookings are removed first unless it is True. A
    ''' cached list is returned as it is, whatever value is passed.
    ''' </summary>
    Public ReadOnly Property BookingList(Optional OverridePaymentCheck As Boolean = False) As List(Of Booking)
        Get
            ' Records the step reached (10 removal, 15 connect, 20 query, 30 mapping, 40 caching)
            ' so the wrapped exception message shows where the load failed.
            Dim Part As Integer = 0
            Try
                ' Needs a current HTTP request, because HttpContext.Current is Nothing outside
                ' one.
                If HttpContext.Current.Cache("DataTypes.Booking.Objects.Booking") Is Nothing Then
                    Part = 10 'Remove unpayed
                    ' Removal runs before the query, so the rows it removes do not enter the
                    ' cached list.
                    If OverridePaymentCheck = False Then
                        Dim RemoveUnpayed As New Payment
                        RemoveUnpayed.RemoveUnpaied()
                    End If
                    Part = 15
                    tData.SetConnection(DataProvider.ConnectionType.Customer)
                    tData.objConn.Open()
                    Part = 20
                    Dim NewData As New DataSet
                    ' Fixes the list order: by start time, then end time, then id as a tie-break.
                    Dim SQLstring As String = "SELECT id, BookingGUID, ObjectId, TimeFrom, TimeTo, Addons, Price, Discount, AdminComment, LoginGUID, FirstName, LastName, Company, OrgNo, PostAdress1, PostAdress2, StateProvince, PostZip, PostCity, Country, PhoneNo, MobileNo, FaxNo, Mail, Comment, IP FROM tbl_Booking_Objects_Booking ORDER BY TimeFrom, TimeTo, id"
                    Dim myCommand As New SqlClient.SqlDataAdapter(SQLstring, tData.objConn)
                    myCommand.Fill(NewData, "tblResult")
                    Part = 30
                    Dim ReturnList As New List(Of Booking)
                    For Each rsRow As DataRow In NewData.Tables("tblResult").Rows
                        ' Each row gets a fresh Booking, whose constructor calls CheckCache again.
                        Dim tmp As New Booking
                        tmp.BookingId = rsRow("id")
                        tmp.BookingGUID = rsRow("BookingGUID")
                        tmp.ObjectId = rsRow("ObjectId")
                        tmp.TimeFrom = rsRow("TimeFrom")
                        tmp.TimeTo = rsRow("TimeTo")
                        tmp.Addons = rsRow("Addons")
                        tmp.Price = rsRow("Price")
                        tmp.Discount = rsRow("Discount")
                        tmp.AdminComment = rsRow("AdminComment")
                        tmp.LoginGUID = rsRow("LoginGUID")
                        tmp.FirstName = rsRow("FirstName")
                        tmp.LastName = rsRow("LastName")
                        tmp.Company = rsRow("Company")
                        tmp.OrgNo = rsRow("OrgNo")
                        tmp.PostAdress1 = rsRow("PostAdress1")
                        tmp.PostAdress2 = rsRow("PostAdress2")
                        tmp.StateProvince = rsRow("StateProvince")
                        tmp.PostZip = rsRow("PostZip")
                        tmp.PostCity = rsRow("PostCity")
                        tmp.Country = rsRow("Country")
                        tmp.PhoneNo = rsRow("PhoneNo")
                        tmp.MobileNo = rsRow("MobileNo")
                        tmp.FaxNo = rsRow("FaxNo")
                        tmp.Mail = rsRow("Mail")
                        tmp.Comment = rsRow("Comment")
                        tmp.IP = rsRow("IP")
                        ReturnList.Add(tmp)
                    Next
                    Part = 40
                    ' No absolute expiry; CacheExpire is passed as the sliding expiration, so the
                    ' list stays cached while it keeps being read, until ClearCache removes it.
                    HttpContext.Current.Cache.Insert("DataTypes.Booking.Objects.Booking", ReturnList, Nothing, System.Web.Caching.Cache.NoAbsoluteExpiration, QuasaDex.Functions.Control.CacheExpire)
                End If
                ' The cache holds an Object, which VB converts back to List(Of Booking) on return.
                Return HttpContext.Current.Cache("DataTypes.Booking.Objects.Booking")
            Catch ex As Exception
                ' The Part value goes into the message, and the original exception is kept as
                ' InnerException.
                Throw New Exception("Unable to fill list with data from database (DataTypes.Booking.Objects.Booking.BookingList) [" & Part & "] " & ex.Message, ex)
            Finally
                ' Runs on a cache hit too, where the connection was never opened in this call.
                tData.objConn.Close()
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Default property, so instance(True) is the same as instance.BookingList(True).
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal OverridePaymentCheck As Boolean) As List(Of Booking)
        Get
            Return BookingList(OverridePaymentCheck)
        End Get
    End Property

    ''' <summary>
    ''' Sends every field, new or existing, to one stored procedure. With _Delete set, the only
    ''' change is that ObjectId is sent as 0; all other fields are sent as they are.
    ''' </summary>
    Public Sub Save(Optional _Delete As Boolean = False)
        Try
            'Open database connection
            Dim CurrentConnection As New SqlClient.SqlCommand
            tData.SetConnection(DataProvider.ConnectionType.Customer)
            tData.objConn.Open()
            CurrentConnection.Connection = tData.objConn
            CurrentConnection.CommandType = CommandType.StoredProcedure
            CurrentConnection.CommandText = "spBooking_Objects_Booking_Save"

            ' Input/output parameter: 0 for a new booking; after ExecuteNonQuery its value is
            ' copied back to _BookingId.
            Dim WCurrentConnectionId As SqlClient.SqlParameter = CurrentConnection.Parameters.Add("@iId", SqlDbType.Int)
            WCurrentConnectionId.Direction = ParameterDirection.InputOutput
            WCurrentConnectionId.Value = _BookingId

            ' A GUID is created only for a new booking that has none. An existing GUID is kept,
            ' and PaymentData finds payments by it.
            If _BookingId = 0 And _BookingGUID.Length = 0 Then
                _BookingGUID = Guid.NewGuid.ToString
            End If

            ' Text values pass through the Functions3DG.Security helpers before being sent; the
            ' int, date and money values are sent unchanged.
            CurrentConnection.Parameters.Add("@BookingGUID", SqlDbType.NVarChar).Value = Functions3DG.Security.DataSafePage(_BookingGUID)
            If _Delete = True Then
                CurrentConnection.Parameters.Add("@ObjectId", SqlDbType.Int).Value = 0
            Else
                CurrentConnection.Parameters.Add("@ObjectId", SqlDbType.Int).Value = _ObjectId
            End If
            ' SmallDateTime keeps only minutes and covers a narrower date range than .NET Date, so
            ' seconds are lost when stored.
            CurrentConnection.Parameters.Add("@TimeFrom", SqlDbType.SmallDateTime).Value = _TimeFrom
            CurrentConnection.Parameters.Add("@TimeTo", SqlDbType.SmallDateTime).Value = _TimeTo
            CurrentConnection.Parameters.Add("@Addons", SqlDbType.NVarChar).Value = Functions3DG.Security.DataSafePage(_Addons)
            CurrentConnection.Parameters.Add("@Price", SqlDbType.Money).Value = _Price
            ' For new bookings only, any Discount set by the caller is replaced by the logged-in
            ' member's discount, which the PriceCalculate constructor looks up. Existing bookings
            ' keep their stored value.
            If _BookingId = 0 Then
                Dim Price As New PriceCalculate
                _Discount = Price.Discount
                Price = Nothing
            End If
            CurrentConnection.Parameters.Add("@Discount", SqlDbType.Int).Value = _Discount
            CurrentConnection.Parameters.Add("@AdminComment", SqlDbType.NText).Value = Functions3DG.Security.SafeHTML(_AdminComment, False, False)
            CurrentConnection.Parameters.Add("@LoginGUID", SqlDbType.NVarChar).Value = Functions3DG.Security.DataSafePage(_LoginGUID)
            CurrentConnection.Parameters.Add("@FirstName", SqlDbType.NText).Value = Functions3DG.Security.SafeHTML(_FirstName, False, False)
            CurrentConnection.Parameters.Add("@LastName", SqlDbType.NText).Value = Functions3DG.Security.SafeHTML(_LastName, False, False)
            CurrentConnection.Parameters.Add("@Company", SqlDbType.NText).Value = Functions3DG.Security.SafeHTML(_Company, False, False)
            CurrentConnection.Parameters.Add("@OrgNo", SqlDbType.NText).Value = Functions3DG.Security.SafeHTML(_OrgNo, False, False)
            CurrentConnection.Parameters.Add("@PostAdress1", SqlDbType.NText).Value = Functions3DG.Security.SafeHTML(_PostAdress1, False, False)
            CurrentConnection.Parameters.Add("@PostAdress2", SqlDbType.NText).Value = Functions3DG.Security.SafeHTML(_PostAdress2, False, False)
            CurrentConnection.Parameters.Add("@StateProvince", SqlDbType.NText).Value = Functions3DG.Security.SafeHTML(_StateProvince, False, False)
            CurrentConnection.Parameters.Add("@PostZip", SqlDbType.NText).Value = Functions3DG.Security.SafeHTML(_PostZip, False, False)
            CurrentConnection.Parameters.Add("@PostCity", SqlDbType.NText).Value = Functions3DG.Security.SafeHTML(_PostCity, False, False)
            CurrentConnection.Parameters.Add("@Country", SqlDbType.Int).Value = _Country
            CurrentConnection.Parameters.Add("@PhoneNo", SqlDbType.NText).Value = Functions3DG.Security.SafeHTML(_PhoneNo, False, False)
            CurrentConnection.Parameters.Add("@MobileNo", SqlDbType.NText).Value = Functions3DG.Security.SafeHTML(_MobileNo, False, False)
            CurrentConnection.Parameters.Add("@FaxNo", SqlDbType.NText).Value = Functions3DG.Security.SafeHTML(_FaxNo, False, False)
            CurrentConnection.Parameters.Add("@Mail", SqlDbType.NText).Value = Functions3DG.Security.SafeHTML(_Mail, False, False)
            CurrentConnection.Parameters.Add("@Comment", SqlDbType.NText).Value = Functions3DG.Security.SafeHTML(_Comment, False, False)
            'IP
            If _BookingId = 0 And _IP.Length = 0 Then
                _IP = HttpContext.Current.Request.UserHostAddress
            End If
            CurrentConnection.Parameters.Add("@IP", SqlDbType.NText).Value = Functions3DG.Security.SafeHTML(_IP, False, False)

            CurrentConnection.Parameters.Add("return_value", SqlDbType.Int).Direction = ParameterDirection.ReturnValue

            CurrentConnection.ExecuteNonQuery()
            ' Closed here before the output parameter is read; the Finally block closes it again,
            ' which has no effect on a closed SqlConnection.
            tData.objConn.Close()

            ' For an insert this becomes the new id, so a second Save on the same instance sends
            ' it as an update.
            _BookingId = WCurrentConnectionId.Value

            ' Uses the same key as BookingList and ClearCache.
            Dim MyCache As New QuasaDex.Functions.Cache With {.CacheKey = "DataTypes.Booking.Objects.Booking"}
            MyCache.Save()

        Catch ex As Exception
            Throw New Exception("Unable to save data to database (DataTypes.Booking.Objects.Booking.Save) " & ex.Message, ex)
        Finally
            'Closes the data provider connection.
            tData.objConn.Close()
        End Try
    End Sub
    Public Sub Delete()
        ' Goes through the same path as saving, with ObjectId sent as 0.
        Save(True)
    End Sub
    Protected Friend Sub ClearCache()
        ' After removal, the next BookingList read reloads from the database and runs the unpaid
        ' removal again unless overridden.
        If Not HttpContext.Current.Cache("DataTypes.Booking.Objects.Booking") Is Nothing Then
            HttpContext.Current.Cache.Remove("DataTypes.Booking.Objects.Booking")
        End If
    End Sub
    ''' <summary>
    ''' Callers set ObjectId, TimeFrom, TimeTo and Addons, then read Price. Discount is already set
    ''' by the constructor but can be overwritten before Price is first read.
    ''' </summary>
    Protected Friend Class PriceCalculate
#Region " Properties "
        Private _ObjectId As Integer = 0
        Private _TimeFrom As Date = Now
        Private _TimeTo As Date = Now
        Private _Addons As String = ""
        Private _Discount As Integer = 0
        ''' <summary>
        ''' 0 means not yet calculated; see Price.
        ''' </summary>
        Private _Price As Double = 0

        Public Sub New()
            Dim Login As New Handlers.LoginHandler
            ' A discount is taken only when the user is logged in for the booking function and a
            ' member with this login GUID has a discount above zero; otherwise it stays 0.
            If Login.IsLogedIn(SiteFunctions.PasswordProtection.tFromFunction.Booking, 0) Then
                Dim Members As New Member
                If Members.Members.Exists(Function(n) n.LoginGUID = Login.GetUserGUID And n.Discount > 0) Then
                    _Discount = Members.Members.Find(Function(n) n.LoginGUID = Login.GetUserGUID).Discount
                End If
                Members = Nothing
            End If
            Login = Nothing
        End Sub
        Public Property ObjectId() As Integer
            Get
                Return _ObjectId
            End Get
            Set(value As Integer)
                _ObjectId = value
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
        Public Property Addons() As String
            Get
                Return _Addons
            End Get
            Set(value As String)
                _Addons = value
            End Set
        End Property
        Public Property Discount() As Integer
            Get
                Return _Discount
            End Get
            Set(value As Integer)
                _Discount = value
            End Set
        End Property
        Public ReadOnly Property Price() As Double
            Get
                ' The price is calculated only while the stored result is not positive. A result
                ' of 0 is recalculated on every read.
                If _Price <= 0 Then
                    Calculator()
                End If
                Return _Price
            End Get
        End Property
#End Region

#Region " Functions "
        ''' <summary>
        ''' Pairs the start of one 24-hour slot with the day-price type chosen for it. The day step
        ''' uses these to track which days are still uncharged.
        ''' </summary>
        Private Structure DatePriceList
            Private _PriceDate As Date
            Public Property PriceDate As Date
                Get
                    Return _PriceDate
                End Get
                Set(value As Date)
                    _PriceDate = value
                End Set
            End Property
            Private _PriceType As Objects.Prices.tType
            Public Property PriceType As Objects.Prices.tType
                Get
                    Return _PriceType
                End Get
                Set(value As Objects.Prices.tType)
                    _PriceType = value
                End Set
            End Property
        End Structure
        ''' <summary>
        ''' Works from the largest unit down. Each step charges what its price tiers cover and
        ''' leaves any uncharged time in Hours for the next, smaller unit. _TimeFrom is advanced as
        ''' the steps go and restored at the end.
        ''' </summary>
        Private Sub Calculator()
            ' Kept so the last line can restore _TimeFrom after the month, week and day steps have
            ' moved it.
            Dim StartTime As Date = _TimeFrom
            Dim Hours As TimeSpan = _TimeTo - _TimeFrom
            Dim Price As Double = 0
            Dim AddonsPrice As Double = 0

            ' Counts whole months strictly before TimeTo. From 10 Jan to 10 Mar gives 1, because
            ' 10 Mar is not earlier than TimeTo; to 11 Mar it gives 2.
            Dim Months As Integer = 0
            Do
                If _TimeFrom.AddMonths(Months + 1) < _TimeTo Then
                    Months += 1
                Else
                    Exit Do
                End If
            Loop

            ' Only addons of this object whose id appears in the list are priced, using the full
            ' booked span. Example: a daily addon at 100 for 36 hours adds 100 × 1.5 = 150.
            ' Monthly addons count at least one month.
            If _Addons.Length > 0 Then
                Dim Addons As New Objects.Addon
                For Each tempAddon In Addons.AddonsList.FindAll(Function(n) n.ObjectId = _ObjectId AndAlso _Addons.Split(";").ToList.Exists(Function(x) CInt(x) = n.AddonId))
                    Select Case tempAddon.PriceType
                        Case Objects.Addon.ePriceType.Once
                            AddonsPrice += tempAddon.AddonData.Price
                        Case Objects.Addon.ePriceType.Hourly
                            AddonsPrice += tempAddon.AddonData.Price * (Hours.TotalHours)
                        Case Objects.Addon.ePriceType.Daily
                            AddonsPrice += tempAddon.AddonData.Price * (Hours.TotalHours / 24)
                        Case Objects.Addon.ePriceType.Weekly
                            AddonsPrice += tempAddon.AddonData.Price * (Hours.TotalHours / 168)
                        Case Objects.Addon.ePriceType.Monthly
                            AddonsPrice += tempAddon.AddonData.Price * If(Months < 1, 1, Months)
                    End Select
                Next
            End If

            Dim Prices As New Objects.Prices
            ' Tiers are sorted by CountFrom in descending order, so higher thresholds are applied
            ' first and lower tiers price only what is left.
            Prices.PricesList.Sort(Function(a As Objects.Prices, b As Objects.Prices) b.CountFrom.CompareTo(a.CountFrom))

            'MONTHS
            If Months > 0 AndAlso Prices.PricesList.Exists(Function(n) n.ObjectId = _ObjectId And n.TypeId = Objects.Prices.tType.Months) Then
                Dim tmpTotalMonths As Integer = Months
                For Each tempPriceGroup In Prices.PricesList.FindAll(Function(n) n.ObjectId = _ObjectId And n.TypeId = Objects.Prices.tType.Months AndAlso Not n.IsLimited(_TimeFrom, _TimeTo))
                    If tempPriceGroup.CountFrom <= tmpTotalMonths Then
                        Dim PricePerCount As Integer = 0
                        If tempPriceGroup.CountFrom < 2 Then
                            PricePerCount = tmpTotalMonths
                        Else
                            PricePerCount = tmpTotalMonths - tempPriceGroup.CountFrom + 1
                        End If
                        Price += tempPriceGroup.Price * PricePerCount
                        tmpTotalMonths -= PricePerCount
                    End If
                Next
                ' _TimeFrom is moved forward while the price is calculated and is set back to the
                ' original start afterwards.
                _TimeFrom = _TimeFrom.AddMonths(Months - tmpTotalMonths)
                ' Recomputed from the advanced start, so the week step sees only what the month
                ' tiers did not charge; if no tier applied, the start does not move.
                Hours = _TimeTo - _TimeFrom
            End If

            'WEEKS
            If Hours.TotalHours >= (7 * 24) AndAlso Prices.PricesList.Exists(Function(n) n.ObjectId = _ObjectId And n.TypeId = Objects.Prices.tType.Weeks) Then
                ' Whole weeks only: 17 days is 408 hours, which gives 2 weeks.
                Dim TotalWeeks As Integer = System.Math.Floor(Hours.TotalHours / (7 * 24))
                For Each tempPriceGroup In Prices.PricesList.FindAll(Function(n) n.ObjectId = _ObjectId And n.TypeId = Objects.Prices.tType.Weeks AndAlso Not n.IsLimited(_TimeFrom, _TimeTo))
                    If tempPriceGroup.CountFrom <= TotalWeeks Then
                        Dim PricePerCount As Integer = 0
                        If tempPriceGroup.CountFrom < 2 Then
                            PricePerCount = TotalWeeks
                        Else
                            PricePerCount = TotalWeeks - tempPriceGroup.CountFrom + 1
                        End If
                        Price += tempPriceGroup.Price * PricePerCount
                        TotalWeeks -= PricePerCount
                    End If
                Next
                ' The start moves forward and Hours shrinks by the weeks actually charged (counted
                ' minus uncharged); uncharged weeks fall through to day pricing.
                _TimeFrom = _TimeFrom.AddDays((System.Math.Floor(Hours.TotalHours / (7 * 24)) - TotalWeeks) * 7)
                Hours = Hours.Subtract(New TimeSpan((System.Math.Floor(Hours.TotalHours / (7 * 24)) - TotalWeeks) * (7 * 24), 0, 0))
            End If

            'DAYS
            If Hours.TotalHours >= 24 AndAlso Prices.PricesList.Exists(Function(n) n.ObjectId = _ObjectId AndAlso (n.TypeId = Objects.Prices.tType.Days Or n.TypeId = Objects.Prices.tType.Days_MonToThurs Or n.TypeId = Objects.Prices.tType.Days_Friday Or n.TypeId = Objects.Prices.tType.Days_SatToSun)) Then
                Dim TotalDays As Integer = System.Math.Floor(Hours.TotalHours / 24)
                Dim TotalAdays As Integer = 0
                Dim TotalACountDays As Integer = 0
                Dim TotalBCountDays As Integer = 0
                Dim TotalCCountDays As Integer = 0
                Dim DaysFilterSearch As New List(Of DatePriceList)
                For tempDays = 1 To TotalDays
                    If (_TimeFrom.DayOfWeek = DayOfWeek.Monday Or _TimeFrom.DayOfWeek = DayOfWeek.Tuesday Or _TimeFrom.DayOfWeek = DayOfWeek.Wednesday Or _TimeFrom.DayOfWeek = DayOfWeek.Thursday) AndAlso Prices.PricesList.Exists(Function(n) n.ObjectId = _ObjectId AndAlso n.TypeId = Objects.Prices.tType.Days_MonToThurs AndAlso Not n.IsLimited(_TimeFrom, _TimeFrom.AddHours(24))) Then
                        TotalACountDays += 1
                        DaysFilterSearch.Add(New DatePriceList With {.PriceDate = _TimeFrom, .PriceType = Objects.Prices.tType.Days_MonToThurs})
                    ElseIf _TimeFrom.DayOfWeek = DayOfWeek.Friday AndAlso Prices.PricesList.Exists(Function(n) n.ObjectId = _ObjectId AndAlso n.TypeId = Objects.Prices.tType.Days_Friday AndAlso Not n.IsLimited(_TimeFrom, _TimeFrom.AddHours(24))) Then
                        TotalBCountDays += 1
                        DaysFilterSearch.Add(New DatePriceList With {.PriceDate = _TimeFrom, .PriceType = Objects.Prices.tType.Days_Friday})
                    ElseIf (_TimeFrom.DayOfWeek = DayOfWeek.Saturday Or _TimeFrom.DayOfWeek = DayOfWeek.Sunday) AndAlso Prices.PricesList.Exists(Function(n) n.ObjectId = _ObjectId AndAlso n.TypeId = Objects.Prices.tType.Days_SatToSun AndAlso Not n.IsLimited(_TimeFrom, _TimeFrom.AddHours(24))) Then
                        TotalCCountDays += 1
                        DaysFilterSearch.Add(New DatePriceList With {.PriceDate = _TimeFrom, .PriceType = Objects.Prices.tType.Days_SatToSun})
                    ElseIf Prices.PricesList.Exists(Function(n) n.ObjectId = _ObjectId AndAlso n.TypeId = Objects.Prices.tType.Days AndAlso Not n.IsLimited(_TimeFrom, _TimeFrom.AddHours(24))) Then
                        TotalAdays += 1
                        DaysFilterSearch.Add(New DatePriceList With {.PriceDate = _TimeFrom, .PriceType = Objects.Prices.tType.Days})
                    End If
                    ' Advances for every slot, charged or not, so the hour and minute limit checks
                    ' later use the time after the last day slot.
                    _TimeFrom = _TimeFrom.AddHours(24)
                Next

                ' Holds a copy to iterate, because DaysFilterSearch is changed by RemoveAll inside
                ' the loop and a List cannot change while For Each runs over it.
                Dim ps As New List(Of DatePriceList)

                If DaysFilterSearch.Exists(Function(n) n.PriceType = Objects.Prices.tType.Days_MonToThurs) Then
                    For Each tempPriceGroup In Prices.PricesList.FindAll(Function(n) n.ObjectId = _ObjectId And n.TypeId = Objects.Prices.tType.Days_MonToThurs)
                        ' The threshold is compared with all counted days, not just this type.
                        ' Each qualifying tier charges its price for every remaining day of the
                        ' type that it does not limit. Example: 10 days with Mon–Thu tiers from 7
                        ' at 80 and from 1 at 100: every unlimited Mon–Thu day costs 80, and the
                        ' 100 tier finds none left.
                        If tempPriceGroup.CountFrom <= TotalDays Then
                            ps.AddRange(DaysFilterSearch.FindAll(Function(n) n.PriceType = Objects.Prices.tType.Days_MonToThurs))
                            For Each tmp As DatePriceList In ps
                                ' Checked per day, so a limited tier leaves that day for a lower
                                ' tier.
                                If Not tempPriceGroup.IsLimited(tmp.PriceDate, tmp.PriceDate) Then
                                    Price += tempPriceGroup.Price
                                    DaysFilterSearch.RemoveAll(Function(n) n.PriceDate = tmp.PriceDate And n.PriceType = tmp.PriceType)
                                End If
                            Next
                            ps.Clear()
                        End If
                    Next
                End If

                If DaysFilterSearch.Exists(Function(n) n.PriceType = Objects.Prices.tType.Days_Friday) Then
                    For Each tempPriceGroup In Prices.PricesList.FindAll(Function(n) n.ObjectId = _ObjectId And n.TypeId = Objects.Prices.tType.Days_Friday)
                        If tempPriceGroup.CountFrom <= TotalDays Then
                            ps.AddRange(DaysFilterSearch.FindAll(Function(n) n.PriceType = Objects.Prices.tType.Days_Friday))
                            For Each tmp As DatePriceList In ps
                                If Not tempPriceGroup.IsLimited(tmp.PriceDate, tmp.PriceDate) Then
                                    Price += tempPriceGroup.Price
                                    DaysFilterSearch.RemoveAll(Function(n) n.PriceDate = tmp.PriceDate And n.PriceType = tmp.PriceType)
                                End If
                            Next
                            ps.Clear()
                        End If
                    Next
                End If

                If DaysFilterSearch.Exists(Function(n) n.PriceType = Objects.Prices.tType.Days_SatToSun) Then
                    For Each tempPriceGroup In Prices.PricesList.FindAll(Function(n) n.ObjectId = _ObjectId And n.TypeId = Objects.Prices.tType.Days_SatToSun)
                        If tempPriceGroup.CountFrom <= TotalDays Then
                            ps.AddRange(DaysFilterSearch.FindAll(Function(n) n.PriceType = Objects.Prices.tType.Days_SatToSun))
                            For Each tmp As DatePriceList In ps
                                If Not tempPriceGroup.IsLimited(tmp.PriceDate, tmp.PriceDate) Then
                                    Price += tempPriceGroup.Price
                                    DaysFilterSearch.RemoveAll(Function(n) n.PriceDate = tmp.PriceDate And n.PriceType = tmp.PriceType)
                                End If
                            Next
                            ps.Clear()
                        End If
                    Next
                End If

                If DaysFilterSearch.Exists(Function(n) n.PriceType = Objects.Prices.tType.Days) Then
                    For Each tempPriceGroup In Prices.PricesList.FindAll(Function(n) n.ObjectId = _ObjectId And n.TypeId = Objects.Prices.tType.Days)
                        If tempPriceGroup.CountFrom <= DaysFilterSearch.FindAll(Function(n) n.PriceType = Objects.Prices.tType.Days).Count Then
                            ps.AddRange(DaysFilterSearch.FindAll(Function(n) n.PriceType = Objects.Prices.tType.Days))
                            For Each tmp As DatePriceList In ps
                                If Not tempPriceGroup.IsLimited(tmp.PriceDate, tmp.PriceDate) Then
                                    Price += tempPriceGroup.Price
                                    DaysFilterSearch.RemoveAll(Function(n) n.PriceDate = tmp.PriceDate And n.PriceType = tmp.PriceType)
                                End If
                                If tempPriceGroup.CountFrom > DaysFilterSearch.FindAll(Function(n) n.PriceType = Objects.Prices.tType.Days).Count Then
                                    Exit For
                                End If
                            Next
                            ps.Clear()
                        End If
                    Next
                End If

                ' Removes only the days that were charged above; the other days remain for hourly
                ' pricing.
                Hours = Hours.Subtract(New TimeSpan(((TotalAdays + TotalACountDays + TotalBCountDays + TotalCCountDays - DaysFilterSearch.Count) * 24), 0, 0))
            End If

            'HOURS
            If Hours.TotalHours >= 1 AndAlso Prices.PricesList.Exists(Function(n) n.ObjectId = _ObjectId And n.TypeId = Objects.Prices.tType.Hours) Then
                ' Whole hours are removed from Hours before the tiers run, so only the part under
                ' an hour reaches the minute step. Without hour prices this step is skipped: 2h30
                ' then reaches minutes as 150 minutes instead of 30.
                Dim TotalHours As Integer = System.Math.Floor(Hours.TotalHours / 1)
                Hours = Hours.Subtract(New TimeSpan(TotalHours * 1, 0, 0))
                ' Limits are tested at a single instant, the start left after the day slots, not
                ' over the whole hour span.
                For Each tempPriceGroup In Prices.PricesList.FindAll(Function(n) n.ObjectId = _ObjectId And n.TypeId = Objects.Prices.tType.Hours AndAlso Not n.IsLimited(_TimeFrom, _TimeFrom))
                    If tempPriceGroup.CountFrom <= TotalHours Then
                        Dim PricePerCount As Integer = 0
                        If tempPriceGroup.CountFrom < 2 Then
                            PricePerCount = TotalHours
                        Else
                            PricePerCount = TotalHours - tempPriceGroup.CountFrom + 1
                        End If
                        Price += tempPriceGroup.Price * PricePerCount
                        TotalHours -= PricePerCount
                    End If
                Next
            End If

            'MINUTES
            If Hours.TotalMinutes >= 1 AndAlso Prices.PricesList.Exists(Function(n) n.ObjectId = _ObjectId And n.TypeId = Objects.Prices.tType.Minutes) Then
                ' Same tier scheme as hours, applied to whole minutes; seconds left over are not
                ' charged.
                Dim TotalMinutes As Integer = System.Math.Floor(Hours.TotalMinutes / 1)
                Hours = Hours.Subtract(New TimeSpan(0, TotalMinutes, 0))
                For Each tempPriceGroup In Prices.PricesList.FindAll(Function(n) n.ObjectId = _ObjectId And n.TypeId = Objects.Prices.tType.Minutes AndAlso Not n.IsLimited(_TimeFrom, _TimeFrom))
                    If tempPriceGroup.CountFrom <= TotalMinutes Then
                        Dim PricePerCount As Integer = 0
                        If tempPriceGroup.CountFrom < 2 Then
                            PricePerCount = TotalMinutes
                        Else
                            PricePerCount = TotalMinutes - tempPriceGroup.CountFrom + 1
                        End If
                        Price += tempPriceGroup.Price * PricePerCount
                        TotalMinutes -= PricePerCount
                    End If
                Next
            End If

            Prices = Nothing
            ' Discount is a whole percentage: 10 multiplies the sum by 0.9. The "/" gives a
            ' floating-point result, so no integer truncation occurs.
            Price *= (100 - Discount) / 100
            ' Addons get the same discount, applied separately before the two totals are added.
            AddonsPrice *= (100 - Discount) / 100

            ' Rounds down to the nearest half unit: 123.74 gives Floor(247.48) / 2 = 123.5.
            _Price = System.Math.Floor((Price + AddonsPrice) * 2) / 2
            ' Restores the caller's start so repeated reads and later property reads see the
            ' original TimeFrom.
            _TimeFrom = StartTime
        End Sub
#End Region
    End Class
#End Region

End Class
End Namespace
