Namespace Handlers.Booking.Place
''' <summary>
''' Page-derived handler that builds the place-booking UI as server controls and also does the
''' booking work behind it: the service list, time search, checkout, cancellation, saving and
''' cancelling bookings, the confirmation mails and the XML time feed. Callers set the public
''' properties first and then read ShowControl. The checkout and cancel user controls get this
''' instance back as MyHandler so they can call BookTime, CancelBooking and PriceString on it.
''' </summary>
Public Class Place
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Booking settings created together with the instance. They decide whether the function is
    ''' allowed at all, the login requirements (Type, ShowForNotLoggedin), which countries can be
    ''' sold to, mandatory phone, newsletter signup, the extra confirmation text, and the shop
    ''' contact data printed at the bottom of both mails.
    ''' </summary>
    Private tSettings As New DataTypes.Booking.Settings(True)
    ''' <summary>
    ''' Shared page state that can only be set from outside. ShowControl writes script-inclusion
    ''' flags into it at step 20, so it must be assigned before ShowControl is read. Otherwise that
    ''' step fails and surfaces as the wrapped "Unable to create control" exception.
    ''' </summary>
    Private _GlobalData As DataTypes.GlobalData = Nothing
    Public WriteOnly Property GlobalData() As DataTypes.GlobalData
        Set(ByVal value As DataTypes.GlobalData)
            _GlobalData = value
        End Set
    End Property
    ''' <summary>
    ''' Language used for every TextsList lookup, for TextsStandard texts and for the feed's "name"
    ''' element. CalendarFeed overwrites it from the "lang" query value, so the AJAX request follows
    ''' the language the page wrote into its script.
    ''' </summary>
    Private _LanguageId As Integer
    Public Property LanguageId() As Integer
        Get
            Return _LanguageId
        End Get
        Set(ByVal value As Integer)
            _LanguageId = value
        End Set
    End Property

    ''' <summary>
    ''' Passed on to the login, checkout, cancel and payment controls. ImageControl uses it to link
    ''' the "_mobile.jpg" variant of an image when that file exists.
    ''' </summary>
    Private _IsMobile As Boolean = False
    Public Property IsMobile() As Boolean
        Get
            Return _IsMobile
        End Get
        Set(ByVal value As Boolean)
            _IsMobile = value
        End Set
    End Property

    ''' <summary>
    ''' Comma-separated category ids parsed by GetListFilter. A positive id limits the list to that
    ''' category and a negative id excludes it. For example, "4,-7" keeps category 4 only and drops
    ''' category 7.
    ''' </summary>
    Private _CategoryFilter As String = ""
    Public Property CategoryFilter() As String
        Get
            Return _CategoryFilter
        End Get
        Set(value As String)
            _CategoryFilter = value
        End Set
    End Property

    ''' <summary>
    ''' Comma-separated service ids with the same sign rule as CategoryFilter. ShowService replaces
    ''' it with a numeric "s" query value before ServiceList is first read, so a link such as
    ''' "?s=12" narrows the list to service 12.
    ''' </summary>
    Private _ServiceFilter As String = ""
    Public Property ServiceFilter() As String
        Get
            Return _ServiceFilter
        End Get
        Set(value As String)
            _ServiceFilter = value
        End Set
    End Property

    ''' <summary>
    ''' When True, slots with no free places are left out. This applies both to the server-rendered
    ''' time list in ShowService and, through an inserted "if", to the client script that SearchTime
    ''' writes.
    ''' </summary>
    Private _HideFilled As Boolean = False
    Public Property HideFilled() As Boolean
        Get
            Return _HideFilled
        End Get
        Set(ByVal value As Boolean)
            _HideFilled = value
        End Set
    End Property

    ''' <summary>
    ''' When True, ShowService adds a jQuery UI datepicker. Picking a date opens the time search for
    ''' all services on that day.
    ''' </summary>
    Private _ShowCalendar As Boolean = False
    Public Property ShowCalendar() As Boolean
        Get
            Return _ShowCalendar
        End Get
        Set(ByVal value As Boolean)
            _ShowCalendar = value
        End Set
    End Property

    ''' <summary>
    ''' When True, a booker may take more than one place. Checkout passes the remaining places to
    ''' the checkout control, and BookTime multiplies the price by the place count.
    ''' </summary>
    Private _SelectPlaces As Boolean = False
    Public Property SelectPlaces() As Boolean
        Get
            Return _SelectPlaces
        End Get
        Set(ByVal value As Boolean)
            _SelectPlaces = value
        End Set
    End Property

    ''' <summary>
    ''' When True, each service shows its upcoming slots inline with book links, instead of a search
    ''' link that leads to SearchTime.
    ''' </summary>
    Private _ListTimes As Boolean = False
    Public Property ListTimes() As Boolean
        Get
            Return _ListTimes
        End Get
        Set(ByVal value As Boolean)
            _ListTimes = value
        End Set
    End Property

    ''' <summary>
    ''' Default True: the service info block is rendered hidden, and a toggle link is added to open
    ''' it. When False, the info is shown directly and no toggle link is added.
    ''' </summary>
    Private _HideInfo As Boolean = True
    Public Property HideInfo() As Boolean
        Get
            Return _HideInfo
        End Get
        Set(ByVal value As Boolean)
            _HideInfo = value
        End Set
    End Property

    ''' <summary>
    ''' When True, ShowService renders a dropdown of services instead of the grouped list. A numeric
    ''' "s" query value switches it back off so that the chosen service is shown in full.
    ''' </summary>
    Private _DropdownSelect As Boolean = False
    Public Property DropdownSelect() As Boolean
        Get
            Return _DropdownSelect
        End Get
        Set(ByVal value As Boolean)
            _DropdownSelect = value
        End Set
    End Property

    ''' <summary>
    ''' Entry point. It picks the view from the "d" query value and applies the login rules for that
    ''' view. Any failure is rethrown with the last StepNr reached, so the message tells how far the
    ''' build got.
    ''' </summary>
    Protected Friend ReadOnly Property ShowControl() As System.Web.UI.Control
        Get
            Dim StepNr As Integer = 0
            Try
                StepNr = 10
                ' A site without the place-booking function gets only a notice label. No other
                ' state is touched.
                If tSettings.IsFunctionAllowed(DataTypes.Booking.Settings.tFunction.Place) = False Then
                    Return New System.Web.UI.WebControls.Label With {.CssClass = "obs", .Text = "Function missing for this site"}
                End If

                StepNr = 20
                ' These flags make the page include the scripts that the generated markup relies
                ' on. jQuery provides the $(...) calls, Datejs provides Date.parse and
                ' toString('yyyy-MM-dd') in the time search, and FancyBox uses the gallery name
                ' that matches the "service_gallery" link class in ImageControl.
                _GlobalData.jQuery = True
                _GlobalData.Datejs = True
                _GlobalData.FancyBox = True
                _GlobalData.FancyBoxGalleryName = "service_gallery"

                StepNr = 30
                ' The handler is called like a default property with the booking function and 0. A
                ' False result counts as "not logged in" in the checks below.
                Dim LoginHandler As New LoginHandler
                'Location Determines layout
                StepNr = 100
                Dim MyHook As String = ""
                ' A missing "d" leaves the hook empty, which falls through to Case Else and shows
                ' the service list. Lowercasing makes "BookingSearch" and "bookingsearch" route
                ' the same way.
                If System.Web.HttpContext.Current.Request.QueryString("d") <> Nothing Then MyHook = System.Web.HttpContext.Current.Request.QueryString("d").ToLower
                Select Case MyHook
                    Case "bookingsearch"
                        ' Login rules differ per view for member-type settings. Search asks for
                        ' login unless ShowForNotLoggedin is None. The final step always asks for
                        ' login. The default list asks for login only when ShowForNotLoggedin is
                        ' None. Cancel never asks. So with None a guest is stopped at the list,
                        ' and with any other value a guest sees the list but is stopped at the
                        ' search.
                        If (tSettings.Type = QuasaDex.DataTypes.Booking.Settings.tType.Member AndAlso tSettings.ShowForNotLoggedin <> QuasaDex.DataTypes.Booking.Settings.eShowForNotLoggedin.None AndAlso (LoginHandler(DataTypes.SiteFunctions.PasswordProtection.tFromFunction.Booking, 0) = False)) Then Return ShowLogin()
                        Return SearchTime
                    Case "bookingfinal"
                        If (tSettings.Type = QuasaDex.DataTypes.Booking.Settings.tType.Member AndAlso (LoginHandler(DataTypes.SiteFunctions.PasswordProtection.tFromFunction.Booking, 0) = False)) Then Return ShowLogin()
                        Return Checkout
                    Case "bookingcancel"
                        ' An empty GUID makes Cancellation read the booking GUID from the "bg"
                        ' query value, which is the link put into the confirmation mail.
                        Return Cancellation("", False)
                    Case Else
                        If tSettings.Type = QuasaDex.DataTypes.Booking.Settings.tType.Member AndAlso tSettings.ShowForNotLoggedin = QuasaDex.DataTypes.Booking.Settings.eShowForNotLoggedin.None AndAlso (LoginHandler(DataTypes.SiteFunctions.PasswordProtection.tFromFunction.Booking, 0) = False) Then Return ShowLogin()
                        Return ShowService
                End Select
            Catch ex As Exception
                Throw New Exception("Unable to create control (Handlers.Booking.Place.Place.ShowControl) [" & StepNr.ToString & "] " & ex.Message, ex)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Wraps the shared password-protection control, set up for the booking function and with this
    ''' handler's language, device and page state, and returns its login control in place of the
    ''' booking view.
    ''' </summary>
    Private Function ShowLogin() As System.Web.UI.Control
        Dim PasswordProtection As New Handlers.SiteFunctions.Controls.PasswordProtection
        PasswordProtection.FromFunction = DataTypes.SiteFunctions.PasswordProtection.tFromFunction.Booking
        PasswordProtection.GlobalData = _GlobalData
        PasswordProtection.IsMobile = _IsMobile
        PasswordProtection.LanguageId = _LanguageId

        Return PasswordProtection.LoginSiteControl
    End Function

    ''' <summary>
    ''' One parsed filter entry. Id is stored as a positive number for all four kinds, because the
    ''' remove kinds keep the negated value of the negative input.
    ''' </summary>
    Private Structure ListFilter
        Private _Type As eType
        Public Property Type() As eType
            Get
                Return _Type
            End Get
            Set(ByVal value As eType)
                _Type = value
            End Set
        End Property

        Private _Id As Integer
        Public Property Id() As Integer
            Get
                Return _Id
            End Get
            Set(ByVal value As Integer)
                _Id = value
            End Set
        End Property

        Public Enum eType
            CategoryAdd
            CategoryRemove
            ServiceAdd
            ServiceRemove
        End Enum
    End Structure

    ''' <summary>
    ''' Turns CategoryFilter and ServiceFilter into ListFilter entries. Parts that are empty or not
    ''' numeric after trimming are skipped, and duplicates are kept as they are. For example,
    ''' CategoryFilter "4, -7,x" with ServiceFilter "" gives CategoryAdd 4 and CategoryRemove 7,
    ''' with "x" ignored.
    ''' </summary>
    Private Function GetListFilter() As List(Of ListFilter)
        Dim StepNr As Integer = 0
        Try
            StepNr = 100
            Dim MyReturn As New List(Of ListFilter)
            If _CategoryFilter.Length > 0 Then
                For Each MyFilterPart In _CategoryFilter.Split(",").ToList
                    If MyFilterPart.Trim.Length > 0 AndAlso IsNumeric(MyFilterPart.Trim) Then
                        ' The sign of the number picks between add and remove. Multiplying by -1
                        ' stores the positive id, so "-7" becomes CategoryRemove with Id 7.
                        If CInt(MyFilterPart.Trim) < 0 Then
                            MyReturn.Add(New ListFilter With {.Type = ListFilter.eType.CategoryRemove, .Id = CInt(MyFilterPart.Trim) * -1})
                        Else
                            MyReturn.Add(New ListFilter With {.Type = ListFilter.eType.CategoryAdd, .Id = CInt(MyFilterPart.Trim)})
                        End If
                    End If
                Next
            End If

            StepNr = 200
            If _ServiceFilter.Length > 0 Then
                For Each MyFilterPart In _ServiceFilter.Split(",").ToList
                    If MyFilterPart.Trim.Length > 0 AndAlso IsNumeric(MyFilterPart.Trim) Then
                        If CInt(MyFilterPart.Trim) < 0 Then
                            MyReturn.Add(New ListFilter With {.Type = ListFilter.eType.ServiceRemove, .Id = CInt(MyFilterPart.Trim) * -1})
                        Else
                            MyReturn.Add(New ListFilter With {.Type = ListFilter.eType.ServiceAdd, .Id = CInt(MyFilterPart.Trim)})
                        End If
                    End If
                Next
            End If

            StepNr = 300
            Return MyReturn
        Catch ex As Exception
            Throw New Exception("Unable to read filters (Handlers.Booking.Place.Place.GetListFilter) [" & StepNr.ToString & "] " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Cached result of ServiceList for the life of this instance. It stays Nothing until the first
    ''' read, and the filters are applied only at that moment.
    ''' </summary>
    Private _ServiceList As List(Of DataTypes.Booking.Place.Service) = Nothing
    ''' <summary>
    ''' Active services that still have a bookable schema, after the category and service filters,
    ''' sorted by ServiceSort. It is computed on the first read and then returned from the cache.
    ''' </summary>
    Protected Friend ReadOnly Property ServiceList() As List(Of DataTypes.Booking.Place.Service)
        Get
            Dim StepNr As Integer = 0
            Try
                StepNr = 10
                If _ServiceList Is Nothing Then
                    StepNr = 20
                    ' The filters are read here, on the first access. A later change to
                    ' CategoryFilter or ServiceFilter has no effect once the list is cached.
                    Dim MyListFilter As List(Of ListFilter) = GetListFilter() 'Add from Filter

                    'Get Service List
                    StepNr = 50
                    _ServiceList = New List(Of DataTypes.Booking.Place.Service)
                    Dim mySchema As New DataTypes.Booking.Place.Schema

                    StepNr = 100
                    ' With filters the query keeps the empty-filter branch's conditions and adds
                    ' four filter rules. An add kind acts as a whitelist only when at least one
                    ' entry of that kind exists, and a remove kind excludes matching ids. Example:
                    ' CategoryAdd 4 and ServiceRemove 9 keep service 10 in category 4, but drop
                    ' service 9 in category 4 and any service in category 5.
                    If MyListFilter.Count > 0 Then
                        StepNr = 110
                        ' A schema keeps a service listed when it is active and either recurring
                        ' (WeekDay > -1) with RecurrentEnd after now, or one-off (WeekDay < 0)
                        ' with TimeFrom after now. A recurring schema that ended yesterday, or a
                        ' one-off from this morning, no longer counts.
                        Dim MyServiceList As IEnumerable(Of DataTypes.Booking.Place.Service) = (From tService In ((New QuasaDex.DataTypes.Booking.Place.Service).ServiceList) Where tService.Active AndAlso (MyListFilter.Exists(Function(x) x.Type = ListFilter.eType.CategoryAdd) = False OrElse MyListFilter.Exists(Function(x) x.Type = ListFilter.eType.CategoryAdd And x.Id = tService.CategoryId)) AndAlso (MyListFilter.Exists(Function(x) x.Type = ListFilter.eType.ServiceAdd) = False OrElse MyListFilter.Exists(Function(x) x.Type = ListFilter.eType.ServiceAdd And x.Id = tService.ServiceId)) AndAlso (MyListFilter.Exists(Function(x) x.Type = ListFilter.eType.CategoryRemove) = False OrElse MyListFilter.Exists(Function(x) x.Type = ListFilter.eType.CategoryRemove And x.Id = tService.CategoryId) = False) AndAlso (MyListFilter.Exists(Function(x) x.Type = ListFilter.eType.ServiceRemove) = False OrElse MyListFilter.Exists(Function(x) x.Type = ListFilter.eType.ServiceRemove And x.Id = tService.ServiceId) = False) AndAlso mySchema.SchemaList.Exists(Function(n) n.ServiceId = tService.ServiceId And n.Active And ((n.WeekDay > -1 And n.RecurrentEnd > Date.Now) Or (n.WeekDay < 0 And n.TimeFrom > Date.Now))))
                        StepNr = 120
                        _ServiceList.AddRange(MyServiceList)
                    Else
                        StepNr = 150
                        ' Without filters only the active flag and the live-schema rule are
                        ' applied, as described for the filtered query.
                        Dim MyServiceList As IEnumerable(Of DataTypes.Booking.Place.Service) = (From tService In ((New QuasaDex.DataTypes.Booking.Place.Service).ServiceList) Where tService.Active AndAlso (mySchema.SchemaList.Exists(Function(n) n.ServiceId = tService.ServiceId And n.Active And ((n.WeekDay > -1 And n.RecurrentEnd > Date.Now) Or (n.WeekDay < 0 And n.TimeFrom > Date.Now))) = True))
                        StepNr = 160
                        _ServiceList.AddRange(MyServiceList)
                    End If

                    StepNr = 200
                    ' Sorting here fixes the order in which ShowService's Group By meets the
                    ' categories, and the order of the services inside each group.
                    _ServiceList.Sort(AddressOf ServiceSort)

                    StepNr = 250
                    MyListFilter = Nothing
                    mySchema = Nothing
                End If
                ' The cached list itself is returned, not a copy. SearchTime's RemoveAll therefore
                ' narrows what later reads of ServiceList return on this same instance.
                Return _ServiceList
            Catch ex As Exception
                Throw New Exception("Unable to create list (Handlers.Booking.Place.Place.ServiceList) [" & StepNr.ToString & "] " & ex.Message, ex)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' One dated occurrence of a schema, with its capacity and how many places are already booked.
    ''' Weekday comes from StartTime.DayOfWeek (0 = Sunday … 6 = Saturday) and is used to index
    ''' WeekdayNames.
    ''' </summary>
    Private Structure structEventList
        Private _SchemaId As Integer
        Public Property SchemaId() As Integer
            Get
                Return _SchemaId
            End Get
            Set(ByVal value As Integer)
                _SchemaId = value
            End Set
        End Property
        Private _StartTime As Date
        Public Property StartTime() As Date
            Get
                Return _StartTime
            End Get
            Set(ByVal value As Date)
                _StartTime = value
            End Set
        End Property
        Private _EndTime As Date
        Public Property EndTime() As Date
            Get
                Return _EndTime
            End Get
            Set(ByVal value As Date)
                _EndTime = value
            End Set
        End Property
        Private _ServiceId As Integer
        Public Property ServiceId() As Integer
            Get
                Return _ServiceId
            End Get
            Set(ByVal value As Integer)
                _ServiceId = value
            End Set
        End Property
        Private _Places As Integer
        Public Property Places() As Integer
            Get
                Return _Places
            End Get
            Set(ByVal value As Integer)
                _Places = value
            End Set
        End Property
        Private _Bookings As Integer
        Public Property Bookings() As Integer
            Get
                Return _Bookings
            End Get
            Set(ByVal value As Integer)
                _Bookings = value
            End Set
        End Property
        Public ReadOnly Property Weekday() As Integer
            Get
                Return _StartTime.DayOfWeek
            End Get
        End Property
    End Structure

    ''' <summary>
    ''' Expands the active schemas of the given services into dated occurrences for each day from
    ''' DateStart to DateEnd, both included. With AllFixed it also adds one-off schemas dated after
    ''' DateEnd. It returns Nothing for a null or empty service list, which CalendarFeed replaces
    ''' with an empty list. ShowService always passes one id.
    ''' </summary>
    Private Function EventList(ByVal ServiceList As List(Of Integer), ByVal DateStart As Date, ByVal DateEnd As Date, ByVal AllFixed As Boolean) As List(Of structEventList)
        If ServiceList Is Nothing OrElse ServiceList.Count = 0 Then Return Nothing
        Dim StepNr As Integer = 0
        Try
            StepNr = 10
            Dim MyReturn As New List(Of structEventList)
            Dim mySchema As New DataTypes.Booking.Place.Schema
            Dim tBooking As New DataTypes.Booking.Place.Booking

            StepNr = 20
            ' DateStart is passed ByVal, so moving it day by day changes only this local copy.
            Do While DateStart <= DateEnd
                StepNr = 100
                ' The short-date string of today converts back to midnight today, so days before
                ' today are skipped and today itself is kept. When CalendarFeed asks for a whole
                ' month on the 15th, the 1st to the 14th produce nothing.
                If DateStart >= Date.Now.ToShortDateString Then
                    StepNr = 110
                    ' A recurring schema matches a day when its WeekDay equals that day's
                    ' DayOfWeek, it started on or before that date, and its RecurrentEnd is later
                    ' than that day. A one-off schema (WeekDay -1) matches only its own date.
                    Dim MySchemas As IEnumerable(Of DataTypes.Booking.Place.Schema) = (From sch In mySchema.SchemaList
                                                                                             Where sch.Active AndAlso ServiceList.Exists(Function(x) x = sch.ServiceId) AndAlso ((sch.WeekDay = DateStart.DayOfWeek AndAlso sch.TimeFrom.Date <= DateStart.Date AndAlso sch.RecurrentEnd > DateStart) OrElse (sch.WeekDay = -1 AndAlso sch.TimeFrom.Date = DateStart.Date)))
                    For Each mydetail As DataTypes.Booking.Place.Schema In MySchemas
                        StepNr = 120
                        ' The booking window. The slot must start at least BookMin plus 5 minutes
                        ' from now, and when BookMax is not 0, no more than BookMax minutes ahead.
                        ' With now 10:00 and BookMin 60, a 11:00 slot fails (10:00 + 65 min =
                        ' 11:05) while 11:10 passes. BookMax 0 means there is no upper limit.
                        If (Date.Now.AddMinutes(mydetail.ServiceData.BookMin + 5) <= DateStart.ToShortDateString & " " & mydetail.TimeFrom.ToShortTimeString) And ((mydetail.ServiceData.BookMax <> 0 AndAlso Date.Now.AddMinutes(mydetail.ServiceData.BookMax) >= DateStart.ToShortDateString & " " & mydetail.TimeFrom.ToShortTimeString) OrElse mydetail.ServiceData.BookMax = 0) Then
                            StepNr = 150
                            ' Start and end are built from the day's short date plus the schema's
                            ' short times and converted back to Date. An occurrence therefore
                            ' carries the schema's clock times on the expanded day.
                            MyReturn.Add(New structEventList With {.SchemaId = mydetail.SchemaId,
                                                                   .StartTime = DateStart.ToShortDateString & " " & mydetail.TimeFrom.ToShortTimeString,
                                                                   .EndTime = DateStart.ToShortDateString & " " & mydetail.TimeTo.ToShortTimeString,
                                                                   .ServiceId = mydetail.ServiceId,
                                                                   .Places = mydetail.Places,
                                                                   .Bookings = tBooking.BookingList(False).FindAll(Function(n) n.SchemaId = mydetail.SchemaId And n.TimeFrom = DateStart.ToShortDateString & " " & mydetail.TimeFrom.ToShortTimeString).Select(Function(myBooking) myBooking.PlaceCount).Sum})
                        End If
                    Next
                End If
                DateStart = DateStart.AddDays(1)
            Loop

            StepNr = 200
            ' Only ShowService passes True. Its one-month list then also shows one-off events
            ' dated later than the month.
            If AllFixed = True Then
                StepNr = 210
                ' Both dates are cut to their date part before comparing, so a one-off on
                ' DateEnd's own date was already produced by the day loop and is not added twice.
                For Each mydetail As DataTypes.Booking.Place.Schema In mySchema.SchemaList.FindAll(Function(n) n.Active And ServiceList.Exists(Function(x) x = n.ServiceId) And (n.WeekDay = -1 And CDate(n.TimeFrom.ToShortDateString) > CDate(DateEnd.ToShortDateString)))
                    StepNr = 220
                    ' Same booking-window rule as in the day loop, applied to the one-off's own
                    ' date and time.
                    If (Date.Now.AddMinutes(mydetail.ServiceData.BookMin + 5) <= mydetail.TimeFrom.ToShortDateString & " " & mydetail.TimeFrom.ToShortTimeString) And ((mydetail.ServiceData.BookMax <> 0 AndAlso Date.Now.AddMinutes(mydetail.ServiceData.BookMax) >= mydetail.TimeFrom.ToShortDateString & " " & mydetail.TimeFrom.ToShortTimeString) OrElse mydetail.ServiceData.BookMax = 0) Then
                        StepNr = 250
                        MyReturn.Add(New structEventList With {.SchemaId = mydetail.SchemaId,
                                                               .StartTime = mydetail.TimeFrom,
                                                               .EndTime = mydetail.TimeTo,
                                                               .ServiceId = mydetail.ServiceId,
                                                               .Places = mydetail.Places,
                                                               .Bookings = tBooking.BookingList(False).FindAll(Function(n) n.SchemaId = mydetail.SchemaId And n.TimeFrom = mydetail.TimeFrom.ToShortDateString & " " & mydetail.TimeFrom.ToShortTimeString).Select(Function(myBooking) myBooking.PlaceCount).Sum})
                    End If
                Next
            End If

            StepNr = 300
            ' The day loop and the one-off pass add entries out of order relative to each other,
            ' so the final sort by StartTime gives one chronological list.
            MyReturn.Sort(Function(a As structEventList, b As structEventList) a.StartTime.CompareTo(b.StartTime))

            StepNr = 350
            mySchema = Nothing
            tBooking = Nothing
            Return MyReturn
        Catch ex As Exception
            Throw New Exception("Unable to generate list (Handlers.Booking.Place.Place.EventList) [" & StepNr.ToString & "] " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Person handler created on the first PriceString call and reused for later calls on this
    ''' instance.
    ''' </summary>
    Private _hPerson As QuasaDex.Handlers.Booking.Person.Person = Nothing
    ''' <summary>
    ''' Formats a price by delegating to the Person handler, so the list, checkout, mails and feed
    ''' all show prices the same way.
    ''' </summary>
    Public Function PriceString(ByVal BasePrice As Double) As String
        If _hPerson Is Nothing Then
            _hPerson = New QuasaDex.Handlers.Booking.Person.Person
        End If
        Return _hPerson.PriceString(BasePrice)
    End Function

    ''' <summary>
    ''' Builds raw HTML for the thumbnails of a service. Each thumbnail links to the full image for
    ''' the FancyBox gallery. The rel value carries the service id, so the gallery pages only
    ''' through that service's images. The title holds the description in the current language, or
    ''' stays empty when there is none.
    ''' </summary>
    Public Function ImageControl(ByVal ImagesList As List(Of DataTypes.Booking.Place.Service.Images)) As System.Web.UI.Control
        ' The folder is site-relative for the links, and MapPath turns the same folder into a disk
        ' path for the file-exists check below.
        Dim MyFolder As String = "/" & Functions3DG.Files.BaseFolderName & "/" & Functions3DG.Files.BookingFolderName & "/"
        Dim MyFolderMap As String = System.Web.HttpContext.Current.Server.MapPath(MyFolder)
        Dim MyControl As New System.Web.UI.WebControls.Literal
        For Each myImage In ImagesList
            MyControl.Text &= "<div class=""ServiceImage"">" & _
                                        "<a class=""service_gallery"" rel=""service_gallery" & myImage.ServiceId & """ " & _
                                        "title="""
            If myImage.TextsList.Exists(Function(n) n.LanguageId = _LanguageId) Then MyControl.Text &= myImage.TextsList.Find(Function(n) n.LanguageId = _LanguageId).Description
            MyControl.Text &= """ " & _
                               "href=""" & MyFolder
            ' The mobile variant is linked only when the device is mobile and "<image>_mobile.jpg"
            ' exists on disk. Otherwise the plain ".jpg" is linked. The thumbnail is
            ' "<image>_tn.jpg" in both cases.
            If _IsMobile = True AndAlso System.IO.File.Exists(MyFolderMap & myImage.Image & "_mobile.jpg") Then
                MyControl.Text &= myImage.Image & "_mobile.jpg"
            Else
                MyControl.Text &= myImage.Image & ".jpg"
            End If
            MyControl.Text &= """>" & _
                                    "<img src=""" & MyFolder & myImage.Image & "_tn.jpg"" border=""0"" />" & _
                               "</a>" & _
                          "</div>"
        Next
        Return MyControl
    End Function

    ''' <summary>
    ''' The service list view. It writes the client script, the optional datepicker, and then either
    ''' a dropdown or category groups of services with info, images and optionally their upcoming
    ''' times.
    ''' </summary>
    Private ReadOnly Property ShowService() As System.Web.UI.Control
        Get
            Dim StepNr As Integer = 0
            Try
                StepNr = 10
                Dim tText As New DataTypes.TextsStandard With {.LanguageId = _LanguageId}
                'Generate control
                StepNr = 100
                Dim MyControlMain As New System.Web.UI.HtmlControls.HtmlGenericControl("div") : MyControlMain.Attributes.Add("id", "BookingPlace")
                ' The script recovers ids by stripping every non-digit from the class attribute.
                ' Class "ServiceItemSearchLink ServiceItemSearchLink12" yields "12", so these
                ' class names must keep exactly one number. SearchTime() moves to
                ' "?d=bookingsearch&s=…&t=…". With ListTimes, a book link sends its schema id and
                ' the value of the hidden input next to it as "?d=bookingfinal&e=…&t=…", which is
                ' what Checkout reads.
                MyControlMain.Controls.Add(New System.Web.UI.WebControls.Literal With {.Text = "<script type=""text/javascript"">" & vbCrLf & _
                                                                                               vbTab & "$(document).ready(function() { " & _
                                                                                                        "$('.ServiceItemSearchLink').click(function(e){e.preventDefault();SearchTime($(this).attr('class').replace(/\D/gi,''),'');});" & _
                                                                                                        "$('.ServiceItemShowLink').click(function(e){e.preventDefault();var s = $(this).attr('class').replace(/\D/gi,'');$('.ServiceItemShowLink' + s).text(($('.ServiceItemInfo' + s).is(':visible') ? '" & tText.Text(251, 0) & "' : '" & tText.Text(252, 0) & "'));$('.ServiceItemInfo' + s).toggle('blind');" & _
                                                                                                        "});" & If(ListTimes = True, "$('.ServiceTimeItemBook a').click(function(e){e.preventDefault();window.location = ($(location).attr('href')).split('?')[0].split('#')[0] + '?d=bookingfinal&e=' + $(this).attr('class').replace(/\D/gi,'') + '&t=' + encodeURIComponent($(this).parent().find('input').val());});", "") & _
                                                                                                "});" & vbCrLf & _
                                                                                               vbTab & "function SearchTime(ServiceId,ServiceTime) {window.location = ($(location).attr('href')).split('?')[0].split('#')[0] + '?d=bookingsearch&s=' + ServiceId + '&t=' + ServiceTime;}" & vbCrLf & _
                                                                                               "</script>" & vbCrLf})

                'Calendar
                StepNr = 200
                ' minDate 0 blocks past days and firstDay 1 starts weeks on Monday. Selecting a
                ' day calls SearchTime(0, 'yyyy-MM-dd'). SearchTime then gets s=0 with a valid
                ' date and shows all listed services for that day.
                If _ShowCalendar = True Then
                    StepNr = 210
                    _GlobalData.jQueryUI = True
                    Dim MyMonthNames As String = ""
                    ' MonthNames builds a fresh list on every read, so this loop builds twelve
                    ' lists to take one name from each.
                    For myC As Integer = 0 To 11
                        MyMonthNames &= If(MyMonthNames.Length > 0, ",", "") & "'" & MonthNames(myC) & "'"
                    Next
                    Dim MyDayNames As String = ""
                    For myC As Integer = 0 To 6
                        ' The same short names fill both dayNames and dayNamesMin of the
                        ' datepicker.
                        MyDayNames &= If(MyDayNames.Length > 0, ",", "") & "'" & New Functions3DG.Dates.DateNames().GetDayName(myC, True) & "'"
                    Next
                    MyControlMain.Controls.Add(New System.Web.UI.WebControls.Literal With {.Text = "<script type=""text/javascript"">" & vbCrLf & _
                                                                                                    vbTab & "$(document).ready(function() { $('#CalendarSelection').append($('<div></div>').datepicker({monthNames: [" & MyMonthNames & "], dayNames: [" & MyDayNames & "], dayNamesMin: [" & MyDayNames & "], minDate: 0, firstDay: 1, onSelect: function(d){" & _
                                                                                                    "SearchTime(0,new Date(d).toString('yyyy-MM-dd'));}}));});" & vbCrLf & _
                                                                                                    "</script>" & vbCrLf})
                    Dim mySelection As New System.Web.UI.HtmlControls.HtmlGenericControl("div") : mySelection.Attributes.Add("id", "CalendarSelection")
                    MyControlMain.Controls.Add(mySelection)
                End If

                StepNr = 300
                Dim MyControl As New System.Web.UI.HtmlControls.HtmlGenericControl("div") : MyControl.Attributes.Add("id", "ServiceList")

                StepNr = 350
                ' A numeric "s" replaces the configured ServiceFilter and turns off the dropdown.
                ' This must happen before the first ServiceList read below, since the list is
                ' cached after that. A negative value such as "-3" becomes a ServiceRemove filter
                ' under GetListFilter's sign rule.
                If System.Web.HttpContext.Current.Request.QueryString("s") IsNot Nothing AndAlso System.Web.HttpContext.Current.Request.QueryString("s").ToString.Length > 0 AndAlso IsNumeric(System.Web.HttpContext.Current.Request.QueryString("s")) Then
                    _ServiceFilter = System.Web.HttpContext.Current.Request.QueryString("s")
                    _DropdownSelect = False
                End If
                If _DropdownSelect Then
                    StepNr = 400
                    Dim myDD As New System.Web.UI.WebControls.DropDownList
                    ' Choosing a service reloads the page with "?s=<id>", which the check above
                    ' turns into a one-service list. The empty first item has value 0, which the
                    ' script ignores.
                    myDD.Attributes.Add("onchange", "if(this.value != 0){window.location = ($(location).attr('href')).split('?')[0].split('#')[0] + '?s=' + this.value;}")
                    myDD.Items.Add(New System.Web.UI.WebControls.ListItem("", 0))
                    For Each myService In ServiceList
                        Dim myText As New DataTypes.Booking.Place.Service.Texts
                        ' A service with no text in the current language keeps the blank Texts
                        ' instance, so its dropdown entry shows that instance's Name.
                        If myService.TextsList.Exists(Function(n) n.LanguageId = _LanguageId) Then
                            myText = myService.TextsList.Find(Function(n) n.LanguageId = _LanguageId)
                        End If
                        myDD.Items.Add(New System.Web.UI.WebControls.ListItem(myText.Name, myService.ServiceId))
                    Next
                    MyControl.Controls.Add(myDD)
                Else
                    StepNr = 500
                    ' Services are grouped by CategoryId in the order ServiceSort left them. The
                    ' header text comes from the first service's category in the current language
                    ' and stays empty when there is none.
                    For Each myCategoryGroup In (From serv In ServiceList Group By CategoryId = serv.CategoryId Into Group)
                        Dim MyControlCategory As New System.Web.UI.HtmlControls.HtmlGenericControl("div") : MyControlCategory.Attributes.Add("class", "ServiceCategory")
                        Dim MyControlCategoryHeader As New System.Web.UI.HtmlControls.HtmlGenericControl("h2") : MyControlCategoryHeader.Attributes.Add("class", "ServiceHead ServiceHead" & myCategoryGroup.CategoryId)
                        If myCategoryGroup.Group.First.CategoryData.TextsList.Exists(Function(n) n.LanguageId = _LanguageId) Then MyControlCategoryHeader.InnerText = myCategoryGroup.Group.First.CategoryData.TextsList.Find(Function(n) n.LanguageId = _LanguageId).Name
                        MyControlCategory.Controls.Add(MyControlCategoryHeader)

                        StepNr = 600
                        ' For services without text in this language the blank Texts instance is
                        ' used for name and description.
                        For Each myService As DataTypes.Booking.Place.Service In myCategoryGroup.Group
                            Dim myTextTmp As New DataTypes.Booking.Place.Service.Texts
                            If myService.TextsList.Exists(Function(n) n.LanguageId = _LanguageId) Then myTextTmp = myService.TextsList.Find(Function(n) n.LanguageId = _LanguageId)

                            Dim MyControlService As New System.Web.UI.HtmlControls.HtmlGenericControl("div") : MyControlService.Attributes.Add("id", "ServiceItem" & myService.ServiceId) : MyControlService.Attributes.Add("class", "ServiceItem ServiceItem" & myService.ServiceId)
                            Dim MyControlName As New System.Web.UI.HtmlControls.HtmlGenericControl("div") : MyControlName.Attributes.Add("class", "ServiceItemName") : MyControlName.InnerText = myTextTmp.Name
                            MyControlService.Controls.Add(MyControlName)
                            ' The duration is shown only when Time is above 0, followed by a
                            ' lowercased standard text. For 0 the div stays empty.
                            Dim MyControlTime As New System.Web.UI.HtmlControls.HtmlGenericControl("div") : MyControlTime.Attributes.Add("class", "ServiceItemTime") : MyControlTime.InnerText = If(myService.Time > 0, myService.Time & " " & tText.Text(254, 0).ToLower, "") : MyControlService.Controls.Add(MyControlTime)
                            Dim MyControlPrice As New System.Web.UI.HtmlControls.HtmlGenericControl("div") : MyControlPrice.Attributes.Add("class", "ServiceItemPrice") : MyControlPrice.InnerText = PriceString(myService.Price) : MyControlService.Controls.Add(MyControlPrice)
                            ' Inline times replace the search link, so a service shows either a
                            ' search link or its slot list.
                            If _ListTimes = False Then
                                Dim MyControlSearch As New System.Web.UI.HtmlControls.HtmlGenericControl("div") : MyControlSearch.Attributes.Add("class", "ServiceItemSearch") : MyControlSearch.InnerHtml = "<a class=""ServiceItemSearchLink ServiceItemSearchLink" & myService.ServiceId & """ href=""#"" >" & tText.Text(253, 0) & "</a>" : MyControlService.Controls.Add(MyControlSearch)
                            End If
                            If _HideInfo Then
                                Dim MyControlShow As New System.Web.UI.HtmlControls.HtmlGenericControl("div") : MyControlShow.Attributes.Add("class", "ServiceItemShow") : MyControlShow.InnerHtml = "<a class=""ServiceItemShowLink ServiceItemShowLink" & myService.ServiceId & """ href=""#"">" & tText.Text(251, 0) & "</a>" : MyControlService.Controls.Add(MyControlShow)
                            End If
                            ' The info block is always rendered. HideInfo only hides it with CSS
                            ' so the toggle script can reveal it.
                            Dim MyControlInfo As New System.Web.UI.HtmlControls.HtmlGenericControl("div") : MyControlInfo.Attributes.Add("class", "ServiceItemInfo ServiceItemInfo" & myService.ServiceId) : If _HideInfo = True Then MyControlInfo.Style.Add("display", "none")
                            If myService.ImagesList.Count > 0 Then
                                Dim MyControlInfoImages As New System.Web.UI.HtmlControls.HtmlGenericControl("div") : MyControlInfoImages.Attributes.Add("class", "ServiceItemImageList ServiceItemImageList" & myService.ServiceId)
                                MyControlInfoImages.Controls.Add(ImageControl(myService.ImagesList))
                                MyControlInfo.Controls.Add(MyControlInfoImages)
                            End If
                            ' The description goes into a Literal, so it is emitted as HTML
                            ' markup, not as encoded text.
                            Dim MyControlInfoText As New System.Web.UI.HtmlControls.HtmlGenericControl("div") : MyControlInfoText.Attributes.Add("class", "ServiceItemInfoText ServiceItemInfoText" & myService.ServiceId) : MyControlInfoText.Controls.Add(New System.Web.UI.WebControls.Literal With {.Text = myTextTmp.Description}) : MyControlInfo.Controls.Add(MyControlInfoText)
                            If ListTimes = True Then
                                Dim MyControlInfoTime As New System.Web.UI.HtmlControls.HtmlGenericControl("div") : MyControlInfoTime.Attributes.Add("class", "ServiceItemInfoTime ServiceItemInfoTime" & myService.ServiceId)
                                Dim MyServiceIds As New List(Of Integer) From {myService.ServiceId}
                                ' The Date arguments come from short-date strings, so the range
                                ' runs from midnight today to midnight of the same day next month.
                                ' AllFixed True adds one-off events beyond that range.
                                For Each MySchema In EventList(MyServiceIds, Date.Now.ToShortDateString, Date.Now.AddMonths(1).ToShortDateString, True)
                                    ' With HideFilled a slot is shown only while Places exceeds
                                    ' Bookings. For example, 10 places with 10 booked is hidden.
                                    If HideFilled = False OrElse MySchema.Places > MySchema.Bookings Then
                                        Dim myTmpTimeItem As New System.Web.UI.HtmlControls.HtmlGenericControl("div") : myTmpTimeItem.Attributes.Add("class", "ServiceTimeItem ServiceTimeItem" & MySchema.ServiceId)
                                        Dim myTmpTimeItemDay As New System.Web.UI.HtmlControls.HtmlGenericControl("div") : myTmpTimeItemDay.Attributes.Add("class", "ServiceTimeItemDay") : myTmpTimeItemDay.Controls.Add(New System.Web.UI.WebControls.Label With {.CssClass = "ServiceTimeItemSubhead", .Text = tText.Text(119, 0) & " "}) : myTmpTimeItemDay.Controls.Add(New System.Web.UI.WebControls.Literal With {.Text = WeekdayNames(MySchema.Weekday) & " " & MySchema.StartTime.ToShortDateString}) : myTmpTimeItem.Controls.Add(myTmpTimeItemDay)
                                        ' When the end is not after the start, only the start time
                                        ' is shown, as a single "HH:mm".
                                        Dim myTmpTimeItemTime As New System.Web.UI.HtmlControls.HtmlGenericControl("div") : myTmpTimeItemTime.Attributes.Add("class", "ServiceTimeItemTime") : myTmpTimeItemTime.Controls.Add(New System.Web.UI.WebControls.Label With {.CssClass = "ServiceTimeItemSubhead", .Text = tText.Text(256, 0) & " "}) : myTmpTimeItemTime.Controls.Add(New System.Web.UI.WebControls.Literal With {.Text = MySchema.StartTime.ToString("HH:mm") & If(MySchema.StartTime >= MySchema.EndTime, "", " - " & MySchema.EndTime.ToString("HH:mm"))}) : myTmpTimeItem.Controls.Add(myTmpTimeItemTime)
                                        Dim myTmpTimeItemName As New System.Web.UI.HtmlControls.HtmlGenericControl("div") : myTmpTimeItemName.Attributes.Add("class", "ServiceTimeItemName") : myTmpTimeItemName.Controls.Add(New System.Web.UI.WebControls.Literal With {.Text = myTextTmp.Name}) : myTmpTimeItem.Controls.Add(myTmpTimeItemName)
                                        Dim myTmpTimeItemPrice As New System.Web.UI.HtmlControls.HtmlGenericControl("div") : myTmpTimeItemPrice.Attributes.Add("class", "ServiceTimeItemPrice") : myTmpTimeItemPrice.Controls.Add(New System.Web.UI.WebControls.Label With {.CssClass = "ServiceTimeItemSubhead", .Text = tText.Text(0, 10) & " "}) : myTmpTimeItemPrice.Controls.Add(New System.Web.UI.WebControls.Literal With {.Text = PriceString(myService.Price)}) : myTmpTimeItem.Controls.Add(myTmpTimeItemPrice)
                                        ' Free places are shown as Places minus Bookings, for
                                        ' example 10 - 4 = 6.
                                        Dim myTmpTimeItemPlaces As New System.Web.UI.HtmlControls.HtmlGenericControl("div") : myTmpTimeItemPlaces.Attributes.Add("class", "ServiceTimeItemPlaces") : myTmpTimeItemPlaces.Controls.Add(New System.Web.UI.WebControls.Label With {.CssClass = "ServiceTimeItemSubhead", .Text = tText.Text(322, 0) & " "}) : myTmpTimeItemPlaces.Controls.Add(New System.Web.UI.WebControls.Literal With {.Text = MySchema.Places - MySchema.Bookings}) : myTmpTimeItem.Controls.Add(myTmpTimeItemPlaces)
                                        Dim myTmpTimeItemBook As New System.Web.UI.HtmlControls.HtmlGenericControl("div") : myTmpTimeItemBook.Attributes.Add("class", "ServiceTimeItemBook")
                                        ' The book link and its hidden time are added only while
                                        ' places remain. The hidden value is StartTime's default
                                        ' string form, which Checkout later checks with IsDate.
                                        If MySchema.Places - MySchema.Bookings > 0 Then
                                            myTmpTimeItemBook.Controls.Add(New System.Web.UI.WebControls.Literal With {.Text = "<input type=""hidden"" value=""" & MySchema.StartTime & """ />"})
                                            myTmpTimeItemBook.Controls.Add(New System.Web.UI.WebControls.Literal With {.Text = "<a href=""#"" class=""ServiceTimeItemBook" & MySchema.SchemaId & """>" & tText.Text(262, 0) & "</a>"})
                                        End If
                                        myTmpTimeItem.Controls.Add(myTmpTimeItemBook)
                                        MyControlInfoTime.Controls.Add(myTmpTimeItem)
                                    End If
                                Next
                                MyControlInfo.Controls.Add(MyControlInfoTime)
                            End If
                            MyControlService.Controls.Add(MyControlInfo)
                            MyControlCategory.Controls.Add(MyControlService)
                        Next
                        MyControl.Controls.Add(MyControlCategory)
                    Next
                End If
                MyControlMain.Controls.Add(MyControl)
                tText = Nothing
                Return MyControlMain
            Catch ex As Exception
                Throw New Exception("Unable to list services (Handlers.Booking.Place.Place.ShowService) [" & StepNr.ToString & "] " & ex.Message, ex)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Comparison for ServiceList. It orders by the category's Sort value, then by category name,
    ''' then by service name. A name step is used only when both sides have a text in the current
    ''' language. Otherwise that step leaves the result at 0, so the two count as equal at that
    ''' level.
    ''' </summary>
    Private Function ServiceSort(ByVal a As QuasaDex.DataTypes.Booking.Place.Service, ByVal b As QuasaDex.DataTypes.Booking.Place.Service) As Integer
        Dim MyReturn As Integer = a.CategoryData.Sort.CompareTo(b.CategoryData.Sort)
        If MyReturn = 0 Then
            If (a.CategoryData.TextsList.Exists(Function(n) n.LanguageId = _LanguageId) And b.CategoryData.TextsList.Exists(Function(n) n.LanguageId = _LanguageId)) Then MyReturn = a.CategoryData.TextsList.Find(Function(n) n.LanguageId = _LanguageId).Name.CompareTo(b.CategoryData.TextsList.Find(Function(n) n.LanguageId = _LanguageId).Name)
            If MyReturn = 0 Then
                If (a.TextsList.Exists(Function(n) n.LanguageId = _LanguageId) And b.TextsList.Exists(Function(n) n.LanguageId = _LanguageId)) Then MyReturn = a.TextsList.Find(Function(n) n.LanguageId = _LanguageId).Name.CompareTo(b.TextsList.Find(Function(n) n.LanguageId = _LanguageId).Name)
            End If
        End If
        Return MyReturn
    End Function

    ''' <summary>
    ''' Time search view. From "s" (service id) and "t" (date) it writes the script and containers
    ''' for a calendar that loads slots over AJAX from CalendarFeed. A search with neither a service
    ''' nor a valid date falls back to the list.
    ''' </summary>
    Private ReadOnly Property SearchTime() As System.Web.UI.Control
        Get
            Dim StepNr As Integer = 0
            Try
                StepNr = 10
                ' Enables Spin.js for the loading spinner that the script shows on
                ' #BookingTimesText during each request.
                _GlobalData.SpinJs = True
                Dim tText As New DataTypes.TextsStandard With {.LanguageId = _LanguageId}

                Dim MyServiceId As Integer = 0
                Dim MyTimeString As String = ""
                ' CInt throws on a non-numeric "s". The failure surfaces as this view's wrapped
                ' exception.
                If System.Web.HttpContext.Current.Request.QueryString("s") <> Nothing Then MyServiceId = CInt(System.Web.HttpContext.Current.Request.QueryString("s"))
                If System.Web.HttpContext.Current.Request.QueryString("t") <> Nothing Then MyTimeString = System.Web.HttpContext.Current.Request.QueryString("t")
                ' Service 0 together with a missing or invalid date has nothing to search, so the
                ' service list is shown instead.
                If MyServiceId = 0 And (MyTimeString.Length = 0 OrElse Not IsDate(MyTimeString)) Then Return ShowService
                Dim MyServiceList As List(Of DataTypes.Booking.Place.Service) = ServiceList

                StepNr = 50
                ' This narrows the cached ServiceList of this instance to the one requested
                ' service. An id that is not in the list leaves it empty, and no slots are loaded.
                If MyServiceId > 0 Then MyServiceList.RemoveAll(Function(n) Not n.ServiceId = MyServiceId)

                StepNr = 70
                Dim MyDate As Date = Date.Now
                ' Without a valid "t" the search starts from now. With one it starts from that
                ' date.
                If MyTimeString.Length > 0 AndAlso IsDate(MyTimeString) Then MyDate = CDate(MyTimeString)

                StepNr = 100
                Dim MyControl As New System.Web.UI.HtmlControls.HtmlGenericControl("div") : MyControl.Attributes.Add("id", "BookingPlace")

                StepNr = 110
                Dim MyCalendarNames As String = ""
                ' The month and day names are pushed into JavaScript arrays, so MonthName[0] is
                ' the first month and DayName[n] matches a Date.getDay() index.
                For Each t As String In MonthNames : MyCalendarNames &= "MonthName.push({name: '" & t & "', });" : Next
                For Each t As String In WeekdayNames : MyCalendarNames &= "DayName.push({name: '" & t & "', });" : Next
                ' For a search over all services the id string starts with "0", for example
                ' "0;3;7". The client and the feed then always see more than one part and work day
                ' by day. A single service gives "12", one part, and they work month by month.
                Dim MyServices As String = If(MyServiceId = 0, "0", "")
                For Each MyService As DataTypes.Booking.Place.Service In MyServiceList
                    MyServices &= If(MyServices.Length > 0, ";", "") & MyService.ServiceId
                Next

                StepNr = 150
                ' updatecalendar(direction) asks "place.cal" for XML with lang, s and d. d is
                ' caldate moved by direction days in day mode or months in month mode, in
                ' yyyy-MM-dd. From the "base" element it shows a day name when ListStart equals
                ' ListEnd, and otherwise a month name and range. It then stores ListStart as the
                ' new caldate, so Previous and Next always step from the range shown.
                MyControl.Controls.Add(New System.Web.UI.WebControls.Literal With {.Text = "<script type=""text/javascript"">" & vbCrLf & _
                                                                                          vbTab & "var MonthName = [];" & _
                                                                                          "var DayName = [];" & _
                                                                                          "var services = '" & MyServices & "';" & _
                                                                                          "var caldate = '" & MyDate.ToShortDateString & "';" & vbCrLf & _
                                                                                          vbTab & "$(document).ready(function() {" & MyCalendarNames & "$('#BookingTimesPrevious a').click(function(e) {e.preventDefault(); updatecalendar(-1); });$('#BookingTimesNext a').click(function(e) {e.preventDefault(); updatecalendar(1); });updatecalendar(0);});" & vbCrLf & _
                                                                                          vbTab & "function updatecalendar(direction) {" & _
                                                                                                    "$('#BookingTimesText').empty().spin(spinjsopts);$('#BookingTimes').empty();" & _
                                                                                                    "$.ajax({url: 'place.cal', dataType: 'xml', data: {lang: " & _LanguageId & ", s: services, d: (caldate.toString().length != 0 ? (services.split(';').length > 1 ? new Date.parse(caldate).addDays(direction).toString('yyyy-MM-dd') : new Date.parse(caldate).addMonths(direction).toString('yyyy-MM-dd')) : Date.today().toString('yyyy-MM-dd'))}, success: function(doc) {var dateFrom; var dateTo;$(doc).find('base').each(function() { dateFrom = new Date.parse($(this).find('ListStart').text());dateTo = new Date.parse($(this).find('ListEnd').text());if ($(this).find('ListStart').text() == $(this).find('ListEnd').text()) {$('#BookingTimesText').append($('<div></div>').attr('id', 'dayname').text(DayName[dateFrom.getDay()].name)).append($('<div></div>').attr('id', 'datespan').text($(this).find('ListStart').text()));} else {$('#BookingTimesText').append($('<div></div>').attr('id', 'monthname').text((MonthName[parseInt(dateFrom.toString('MM')) - 1] != undefined ? MonthName[parseInt(dateFrom.toString('MM')) - 1].name:dateFrom.toString('MM')) + ' ' + dateFrom.toString('yyyy'))).append($('<div></div>').attr('id', 'datespan').text($(this).find('ListStart').text() + ' - ' + $(this).find('ListEnd').text()));}caldate = $(this).find('ListStart').text();});" & _
                                                                                                             "$(doc).find('event').each(function() {" & If(HideFilled, "if(parseInt($(this).find('places').text()) != 0){", "") & "var ServiceId = parseInt($(this).find('type').text());var eventId = parseInt($(this).find('id').text());var thisTimeFrom = new Date.parse($(this).find('start').text()); var thisTimeTo = new Date.parse($(this).find('end').text());$('#BookingTimes').append($('<div></div>').attr('class', 'ServiceTimeItem ServiceTimeItem' + ServiceId).append((dateFrom.toString('yyyy-MM-dd') != dateTo.toString('yyyy-MM-dd') ? $('<div></div>').attr('class', 'ServiceTimeItemDay').text(DayName[$(this).find('weekday').text()].name + ' ' + thisTimeFrom.toString('yyyy-MM-dd')) : '')).append($('<div></div>').attr('class', 'ServiceTimeItemTime').text((thisTimeFrom.getTime() != thisTimeTo.getTime() ? thisTimeFrom.toString('HH:mm') + ' - ' + thisTimeTo.toString('HH:mm') : thisTimeFrom.toString('HH:mm')))).append($('<div></div>').attr('class', 'ServiceTimeItemName').text($(this).find('name').text())).append($('<div></div>').attr('class', 'ServiceTimeItemPrice').text($(this).find('price').text())).append($('<div></div>').attr('class', 'ServiceTimeItemPlaces').text($(this).find('places').text() + ' " & tText.Text(277, 0).ToLower & "')).append($('<div></div>').attr('class', 'ServiceTimeItemBook').append($('<a></a>').attr('href','#').text('" & tText.Text(262, 0) & "').click(function(e){e.preventDefault();window.location = ($(location).attr('href')).split('?')[0].split('#')[0] + '?d=bookingfinal&e=' + eventId + '&t=' + encodeURIComponent(thisTimeFrom.toString('yyyy-MM-dd HH:mm:ss'));}))));" & _
                                                                                                                If(HideFilled, "}", "") & _
                                                                                                             "});$('#BookingTimesText').spin(false);}, error: function(jqXHR, textStatus, errorThrown) { $('#BookingTimesText').empty().spin(false).append($('<span></span>').attr('class', 'obs').text('Error: ' + textStatus + ' ' + errorThrown)); }});}" & vbCrLf & _
                                                                                          "</script>"})

                'Calendar
                StepNr = 500
                ' These element ids are the ones the script above looks up, so renaming them needs
                ' the same change in the script.
                Dim MyControlCal As New System.Web.UI.HtmlControls.HtmlGenericControl("div") : MyControlCal.Attributes.Add("id", "BookingCalendar")
                Dim MyControlCalHead As New System.Web.UI.HtmlControls.HtmlGenericControl("div") : MyControlCalHead.Attributes.Add("id", "CalendarHead")
                MyControlCalHead.Controls.Add(New System.Web.UI.WebControls.Literal With {.Text = "<div id=""BookingTimesPrevious""><a href=""#"">" & tText.Text(275, 0) & "</a></div>"})
                MyControlCalHead.Controls.Add(New System.Web.UI.WebControls.Literal With {.Text = "<div id=""BookingTimesNext""><a href=""#"">" & tText.Text(276, 0) & "</a></div>"})
                MyControlCalHead.Controls.Add(New System.Web.UI.WebControls.Literal With {.Text = "<div id=""BookingTimesText""></div>"})
                MyControlCal.Controls.Add(MyControlCalHead)
                MyControlCal.Controls.Add(New System.Web.UI.WebControls.Literal With {.Text = "<div id=""BookingTimes""></div>"})
                MyControl.Controls.Add(MyControlCal)
                tText = Nothing

                Return MyControl
            Catch ex As Exception
                Throw New Exception("Unable to create control for available times (Handlers.Booking.Place.Place.SearchTime) [" & StepNr.ToString & "] " & ex.Message, ex)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Twelve long month names from the date-name helper. Index 0 holds month 1. A new list is
    ''' built on every read.
    ''' </summary>
    Public ReadOnly Property MonthNames() As List(Of String)
        Get
            Dim MyDateNames As New Functions3DG.Dates.DateNames

            Dim MyReturn As New List(Of String)
            For MyMonth As Integer = 1 To 12
                MyReturn.Add(MyDateNames.GetMonthName(MyMonth, False))
            Next

            MyDateNames = Nothing
            Return MyReturn
        End Get
    End Property

    ''' <summary>
    ''' Seven day names for 0 to 6, indexed by DayOfWeek values in ShowService and by the feed's
    ''' weekday element in the client script.
    ''' </summary>
    Public ReadOnly Property WeekdayNames() As List(Of String)
        Get
            Dim MyDateNames As New Functions3DG.Dates.DateNames

            Dim MyReturn As New List(Of String)
            For MyWeekday As Integer = 0 To 6
                MyReturn.Add(MyDateNames.GetDayName(MyWeekday, False))
            Next

            MyDateNames = Nothing
            Return MyReturn
        End Get
    End Property

    ''' <summary>
    ''' Checkout view. It checks "e" (schema id) and "t" (start time), collects addons, a warning,
    ''' the sellable countries and the logged-in user, and passes them by reflection into the
    ''' checkout user control. Missing or unknown input falls back to the service list.
    ''' </summary>
    Private ReadOnly Property Checkout() As System.Web.UI.Control
        Get
            Dim StepNr As Integer = 0
            Try
                StepNr = 10
                If System.Web.HttpContext.Current.Request.QueryString("e") Is Nothing Or System.Web.HttpContext.Current.Request.QueryString("t") Is Nothing Then Return ShowService
                StepNr = 20
                ' The query string is converted to Integer implicitly, so a non-numeric "e" throws
                ' and surfaces as this view's wrapped exception.
                Dim MyScedule As Integer = System.Web.HttpContext.Current.Request.QueryString("e")
                Dim mySchema As New DataTypes.Booking.Place.Schema
                ' The schema must exist and be active. Otherwise the list is shown and nothing is
                ' booked. mySchema is then replaced by the found entry.
                If MyScedule = 0 OrElse (mySchema.SchemaList.Exists(Function(n) n.SchemaId = MyScedule And n.Active) = False) Then Return ShowService
                mySchema = mySchema.SchemaList.Find(Function(n) n.SchemaId = MyScedule And n.Active)

                StepNr = 30
                ' The value is URL-decoded once more after the framework's own decoding, and must
                ' parse as a date.
                If Not IsDate(System.Web.HttpContext.Current.Server.UrlDecode(System.Web.HttpContext.Current.Request.QueryString("t"))) Then Return ShowService
                Dim MyTime As Date = System.Web.HttpContext.Current.Server.UrlDecode(System.Web.HttpContext.Current.Request.QueryString("t"))

                StepNr = 100
                Dim MyAddons As New List(Of DataTypes.Booking.Addon)
                ' Addon ids listed on the service are kept only when an active addon with that id
                ' exists. Others are dropped without notice.
                If mySchema.ServiceData.Addons.Length > 0 Then
                    Dim MyAddonTmp As New DataTypes.Booking.Addon
                    For Each MyAddon As String In mySchema.ServiceData.AddonsList
                        Dim myCompAddon As Integer = CInt(MyAddon)
                        If MyAddonTmp.AddonList.Exists(Function(n) n.Active And n.AddonId = myCompAddon) Then
                            Dim myFoundAddon As DataTypes.Booking.Addon = MyAddonTmp.AddonList.Find(Function(n) n.Active And n.AddonId = myCompAddon)
                            MyAddons.Add(myFoundAddon)
                            myFoundAddon = Nothing
                        End If
                    Next
                    MyAddonTmp = Nothing
                End If

                StepNr = 150
                ' Cancel deadline: the start minus CancelMin minutes. A 14:00 start with CancelMin
                ' 120 gives 12:00.
                Dim MyTimeCancelMin As Date = MyTime.AddMinutes(0 - mySchema.ServiceData.CancelMin)

                StepNr = 200
                'Check available
                Dim MyPlaceCount As Integer = (New QuasaDex.DataTypes.Booking.Place.Booking).BookingList(False).FindAll(Function(n) n.SchemaId = MyScedule And n.TimeFrom = MyTime).Select(Function(myBooking) myBooking.PlaceCount).Sum
                Dim MyWarning As QuasaDex.Handlers.Booking.Person.Person.WarningMessage = QuasaDex.Handlers.Booking.Person.Person.WarningMessage.None
                ' The checks run in order and the first hit sets the warning. The time is outside
                ' the booking window, with no 5-minute buffer here unlike EventList. Or it does
                ' not fit the schema, meaning weekday before RecurrentEnd or the one-off date,
                ' plus the same clock time. Or no place is left. The checkout control is built in
                ' every case and receives the warning to act on.
                If Date.Now.AddMinutes(mySchema.ServiceData.BookMin) > MyTime OrElse (mySchema.ServiceData.BookMax > 0 AndAlso Date.Now.AddMinutes(mySchema.ServiceData.BookMax) < MyTime) Then
                    StepNr = 250
                    MyWarning = Handlers.Booking.Person.Person.WarningMessage.TimeNoLongerAvailable
                ElseIf Not (((mySchema.WeekDay = MyTime.DayOfWeek And mySchema.RecurrentEnd > MyTime) Or (mySchema.WeekDay = -1 And mySchema.TimeFrom.ToShortDateString = MyTime.ToShortDateString)) And mySchema.TimeFrom.ToShortTimeString = MyTime.ToShortTimeString) Then
                    StepNr = 275
                    MyWarning = Handlers.Booking.Person.Person.WarningMessage.TimeNoLongerAvailable
                ElseIf mySchema.Places - MyPlaceCount < 1 Then
                    StepNr = 300
                    MyWarning = Handlers.Booking.Person.Person.WarningMessage.TimeNoLongerAvailable
                End If

                StepNr = 300
                Dim MyCountries As New List(Of DataTypes.Country)
                Dim MyCountriesTmp As New DataTypes.Country
                ' With the Sweden option set, only the active country with id 43 is offered.
                ' Otherwise the active countries of each enabled continent are added, and with no
                ' continent enabled the list stays empty.
                If tSettings.IsSellToContinent(DataTypes.Booking.Settings.tContinent.Sweden) Then
                    StepNr = 310
                    MyCountries.AddRange(MyCountriesTmp.Countries.FindAll(Function(n) n.Active And n.CountryId = 43))
                Else
                    StepNr = 320
                    If tSettings.IsSellToContinent(DataTypes.Booking.Settings.tContinent.Europe) Then
                        MyCountries.AddRange(MyCountriesTmp.Countries.FindAll(Function(n) n.Active And n.ContinentId = DataTypes.Country.tContinent.Europe))
                    End If

                    If tSettings.IsSellToContinent(DataTypes.Booking.Settings.tContinent.Africa) Then
                        MyCountries.AddRange(MyCountriesTmp.Countries.FindAll(Function(n) n.Active And n.ContinentId = DataTypes.Country.tContinent.Africa))
                    End If

                    If tSettings.IsSellToContinent(DataTypes.Booking.Settings.tContinent.Asia) Then
                        MyCountries.AddRange(MyCountriesTmp.Countries.FindAll(Function(n) n.Active And n.ContinentId = DataTypes.Country.tContinent.Asia))
                    End If

                    If tSettings.IsSellToContinent(DataTypes.Booking.Settings.tContinent.NorthAmerica) Then
                        MyCountries.AddRange(MyCountriesTmp.Countries.FindAll(Function(n) n.Active And n.ContinentId = DataTypes.Country.tContinent.NorthAmerica))
                    End If

                    If tSettings.IsSellToContinent(DataTypes.Booking.Settings.tContinent.SouthAmerica) Then
                        MyCountries.AddRange(MyCountriesTmp.Countries.FindAll(Function(n) n.Active And n.ContinentId = DataTypes.Country.tContinent.SouthAmerica))
                    End If

                    If tSettings.IsSellToContinent(DataTypes.Booking.Settings.tContinent.Oceania) Then
                        MyCountries.AddRange(MyCountriesTmp.Countries.FindAll(Function(n) n.Active And n.ContinentId = DataTypes.Country.tContinent.Oceania))
                    End If
                End If

                StepNr = 400
                ' A blank user is passed unless the settings type is Mix or Member and a login is
                ' present. Then it is replaced by the user whose LoginGUID matches the current
                ' one, or by Nothing when Find gets no match.
                Dim tUser As New DataTypes.SiteFunctions.PasswordProtection
                If tSettings.Type = DataTypes.Booking.Settings.tType.Mix Or tSettings.Type = DataTypes.Booking.Settings.tType.Member Then
                    Dim LoginHandler As New LoginHandler
                    If LoginHandler(DataTypes.SiteFunctions.PasswordProtection.tFromFunction.Booking, 0) Then
                        tUser = tUser.Users.Find(Function(n) n.LoginGUID = LoginHandler.GetUserGUID)
                    End If
                    LoginHandler = Nothing
                End If

                StepNr = 450
                Dim Baseprice As Double = mySchema.ServiceData.Price

                StepNr = 500
                ' The user control's properties are set by name through reflection. Renaming or
                ' removing one of them in the control makes GetProperty return Nothing and the
                ' SetValue call throw at run time.
                Dim MyControl As New System.Web.UI.UserControl
                MyControl = LoadControl("~/UserControls/Booking/PlaceCheckout01/PlaceCheckout01.ascx")
                MyControl.GetType().GetProperty("LanguageId").SetValue(MyControl, _LanguageId, Nothing)
                MyControl.GetType().GetProperty("IsMobile").SetValue(MyControl, _IsMobile, Nothing)
                MyControl.GetType().GetProperty("Service").SetValue(MyControl, mySchema.ServiceData, Nothing)
                MyControl.GetType().GetProperty("SchemaId").SetValue(MyControl, MyScedule, Nothing)
                MyControl.GetType().GetProperty("AddonsList").SetValue(MyControl, MyAddons, Nothing)
                ' BookingPrice is the formatted service price without addons. BookTime later
                ' computes the final amount with addons and places.
                MyControl.GetType().GetProperty("BookingPrice").SetValue(MyControl, PriceString(Baseprice), Nothing)
                MyControl.GetType().GetProperty("TimeFrom").SetValue(MyControl, MyTime, Nothing)
                MyControl.GetType().GetProperty("TimeTo").SetValue(MyControl, MyTime.AddMinutes(mySchema.ServiceData.Time), Nothing)
                MyControl.GetType().GetProperty("TimeCancelMin").SetValue(MyControl, MyTimeCancelMin, Nothing)
                MyControl.GetType().GetProperty("MyWarning").SetValue(MyControl, MyWarning, Nothing)
                ' The control gets this handler so it can call BookTime and PriceString on it.
                MyControl.GetType().GetProperty("MyHandler").SetValue(MyControl, Me, Nothing)
                MyControl.GetType().GetProperty("PhoneMandatory").SetValue(MyControl, tSettings.PhoneMandatory, Nothing)
                MyControl.GetType().GetProperty("ValidatePno").SetValue(MyControl, tSettings.ValidatePno, Nothing)
                MyControl.GetType().GetProperty("NewsletteraddAtCheckout").SetValue(MyControl, tSettings.NewsletteraddAtCheckout, Nothing)
                MyControl.GetType().GetProperty("CountriesList").SetValue(MyControl, MyCountries, Nothing)
                MyControl.GetType().GetProperty("tUser").SetValue(MyControl, tUser, Nothing)
                ' Places carries the remaining capacity only when SelectPlaces is on, for example
                ' 10 - 4 = 6. Otherwise it is 0.
                MyControl.GetType().GetProperty("Places").SetValue(MyControl, If(_SelectPlaces = True, mySchema.Places - MyPlaceCount, 0), Nothing)

                StepNr = 525
                ' The payment choices are built for the base service price only.
                MyControl.GetType().GetProperty("PaymentControl").SetValue(MyControl, (New PaymentTypesHandler(_LanguageId, _IsMobile)).PaymentControl(Baseprice), Nothing)

                StepNr = 550
                mySchema = Nothing
                tUser = Nothing
                MyAddons = Nothing

                Return MyControl
            Catch ex As Exception
                Throw New Exception("Unable to list services (Handlers.Booking.Palce.Palce.Checkout) [" & StepNr.ToString & "] " & ex.Message, ex)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Saves a booking from the checkout form. It validates the customer data, prices addons and
    ''' places, saves, optionally adds a newsletter address, records the payment and sends the
    ''' confirmation. It returns False with ErrorString set on any exception. It returns True when
    ''' saved, even if the confirmation mail fails, in which case only ErrorString is set.
    ''' </summary>
    Public Function BookTime(ByVal FirstName As String, ByVal LastName As String, ByVal Company As String, ByVal OrgNo As String, ByVal Address1 As String, ByVal Address2 As String, ByVal Zipcode As String, ByVal City As String, ByVal Country As Integer, ByVal Phone As String, ByVal Mobile As String, ByVal Fax As String, ByVal Mail As String, ByVal Comment As String, ByVal NewsletterAdd As Boolean, ByVal tService As QuasaDex.DataTypes.Booking.Place.Service, ByVal TimeFrom As Date, ByVal TimeTo As Date, ByVal TimeCancelMin As Date, ByVal AddonsString As String, ByVal SchemaId As Integer, ByVal PaymentId As Integer, ByVal PlaceCount As Integer, ByRef _BookingPrice As String, ByRef ErrorString As String, ByRef BookingId As Integer) As Boolean
        Dim StepNr As Integer = 0
        Try
            StepNr = 10
            ' Name, first address line, zip code and city are required. When phone is mandatory,
            ' either the phone or the mobile field is enough.
            If FirstName.Length = 0 Or LastName.Length = 0 Or Address1.Length = 0 Or Zipcode.Length = 0 Or City.Length = 0 Or (tSettings.PhoneMandatory And Phone.Length = 0 And Mobile.Length = 0) Then Throw New Exception((New ErrorHandler).FieldDataMissing)
            If Not Functions3DG.Mail.SharedFunctions.IsEmail(Mail) Then Throw New Exception((New ErrorHandler).MailInvalid(Mail))

            StepNr = 20
            Dim MyBooking As New DataTypes.Booking.Place.Booking
            MyBooking.SchemaId = SchemaId
            MyBooking.TimeFrom = TimeFrom
            MyBooking.TimeTo = TimeTo

            StepNr = 30
            MyBooking.Addons = AddonsString
            Dim MyBaseprice As Double = tService.Price
            Dim MyBookingAddons As New List(Of DataTypes.Booking.Addon)
            ' Each listed addon that exists and is active adds its price. With a base of 300 and
            ' addons of 50 and 20 the price becomes 370. Unknown or inactive ids add nothing.
            If AddonsString.Length > 0 Then
                Dim MyAddonTmp As New DataTypes.Booking.Addon
                Dim myComparerAddon As Integer = 0
                For Each MyAddon As String In MyBooking.AddonsList
                    myComparerAddon = CInt(MyAddon)
                    If MyAddonTmp.AddonList.Exists(Function(n) n.AddonId = myComparerAddon And n.Active) Then
                        MyBaseprice += MyAddonTmp.AddonList.Find(Function(n) n.AddonId = myComparerAddon).Price
                        MyBookingAddons.Add(MyAddonTmp.AddonList.Find(Function(n) n.AddonId = myComparerAddon))
                    End If
                Next
                MyAddonTmp = Nothing
            End If
            ' With SelectPlaces the whole price is multiplied by the place count, so 370 for 3
            ' places becomes 1110. A count of 1 or less leaves both the price and the booking's
            ' PlaceCount untouched.
            If _SelectPlaces = True AndAlso PlaceCount > 1 Then
                MyBaseprice = MyBaseprice * PlaceCount
                MyBooking.PlaceCount = PlaceCount
            End If
            ' The formatted total is handed back to the caller through the ByRef parameter before
            ' saving, and it does not include the payment fee added later.
            _BookingPrice = PriceString(MyBaseprice)

            StepNr = 50
            ' The booking is tied to whatever GUID the login handler reports for the current
            ' visitor.
            MyBooking.LoginGUID = (New LoginHandler).GetUserGUID
            StepNr = 60
            MyBooking.FirstName = FirstName
            MyBooking.LastName = LastName
            MyBooking.Company = Company
            MyBooking.OrgNo = OrgNo
            MyBooking.PostAdress1 = Address1
            MyBooking.PostAdress2 = Address2
            MyBooking.PostZip = Zipcode
            MyBooking.PostCity = City
            MyBooking.Country = Country
            MyBooking.PhoneNo = Phone
            MyBooking.MobileNo = Mobile
            MyBooking.FaxNo = Fax
            MyBooking.Mail = Mail
            MyBooking.Comment = Comment
            MyBooking.Price = MyBaseprice

            StepNr = 100
            MyBooking.Save(False)

            StepNr = 110
            ' BookingId is read back only after Save, for the caller.
            BookingId = MyBooking.BookingId

            StepNr = 200
            ' The newsletter address is saved only when the settings allow it and the customer
            ' asked. Any error there is swallowed so that the booking still goes through.
            If tSettings.NewsletteraddAtCheckout And NewsletterAdd Then
                Try
                    Dim MyAddress As New DataTypes.SiteFunctions.Newsletter.Address
                    MyAddress.Name = (MyBooking.FirstName & " " & MyBooking.LastName)
                    MyAddress.Mail = MyBooking.Mail
                    MyAddress.Save()
                Catch : End Try
            End If

            StepNr = 300
            ' A payment id is honoured only if it is among the payment types offered for this
            ' price. A positive fee is added to the price and the booking is saved again. The
            ' payment record gets the final amount. One payment type redirects the response to a
            ' start page that carries the language, the device and the booking GUID.
            If PaymentId > 0 Then
                Dim myPayments As List(Of PaymentTypesHandler) = (New PaymentTypesHandler(_LanguageId, _IsMobile))(MyBooking.Price)
                If myPayments.Exists(Function(n) n.PaymentId = PaymentId) Then
                    Dim myPayemntTmp As PaymentTypesHandler = myPayments.Find(Function(n) n.PaymentId = PaymentId)
                    If myPayemntTmp.Price > 0 Then MyBooking.Price += myPayemntTmp.Price : MyBooking.Save(False)

                    Dim MyBookingPayment As New DataTypes.Booking.Payment With {.BookingGUID = MyBooking.BookingGUID, .PaymentType = PaymentId, .PaymentAmount = MyBooking.Price}
                    MyBookingPayment.Save()
                    Select Case MyBookingPayment.PaymentType
                        Case DataTypes.Webshop.PaymenttypesCustomer.Settings.tPaymentType.Dibs : System.Web.HttpContext.Current.Response.Redirect(Functions3DG.URL.GetFullHost(True, True) & "/plstartdibs.system.htm?lang=" & _LanguageId & "&ismobile=" & _IsMobile.ToString.ToLower & "&bg=" & MyBooking.BookingGUID)
                    End Select
                End If
            End If

            StepNr = 400
            ' A failed confirmation only sets ErrorString. The booking stays saved and the
            ' function still reports success.
            If Not SendConfirmation(MyBooking.BookingGUID) Then ErrorString = New ErrorHandler().MailSendError

            StepNr = 500
            Return True
        Catch ex As Exception
            ErrorString = "Error! Unable to book time (Handlers.Booking.Place.Place.BookTime) [" & StepNr.ToString & "] " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds the HTML confirmation for the booking with this GUID and mails it to the customer,
    ''' then sends a copy to the settings' mail and the schema's mail. Every exception is swallowed
    ''' by the outer Catch, and the function then ends without a Return and yields False. So False
    ''' means "not sent", for any reason.
    ''' </summary>
    Protected Friend Function SendConfirmation(ByVal BookingGUID As String) As Boolean
        Dim StepNr As Integer = 0
        Try
            StepNr = 10
            Dim MyBooking As New DataTypes.Booking.Place.Booking
            MyBooking = MyBooking.BookingList(False).Find(Function(n) n.BookingGUID = BookingGUID)
            Dim mySchema As New DataTypes.Booking.Place.Service
            ' Despite its name, this variable holds the booking's Service, found through the
            ' schema's ServiceId.
            mySchema = mySchema.ServiceList.Find(Function(n) n.ServiceId = MyBooking.SchemaData.ServiceId)
            Dim tText As New DataTypes.TextsStandard With {.LanguageId = _LanguageId}

            Dim MyMailText As String = ""
            Try
                StepNr = 100
                MyMailText = "<div>" & vbCrLf & _
                                "<h1>" & tText.Text(268, 0) & "</h1>" & vbCrLf
                ' The extra confirmation text from the settings is included only when the current
                ' language has a non-empty one.
                If tSettings.TextsList.Exists(Function(n) n.LanguageId = _LanguageId And n.ConfirmationExtraInfo.Length > 0) Then
                    MyMailText &= "<div>" & tSettings.TextsList.Find(Function(n) n.LanguageId = _LanguageId).ConfirmationExtraInfo & "</div><br />" & vbCrLf
                End If
                MyMailText &= "<div><strong>" & tText.Text(267, 0) & ":</strong> " & MyBooking.BookingId & "</div><br />" & vbCrLf
                MyMailText &= "<div>" & vbCrLf
                MyMailText &= "<table>" & vbCrLf
                MyMailText &= "<tr><th align=""left"">" & tText.Text(264, 0) & "</th><td>"
                ' Find returns Nothing when the service has no text in this language, and .Name
                ' then throws. The inner Catch wraps it, and the outer Catch turns it into a False
                ' result.
                MyMailText &= mySchema.TextsList.Find(Function(n) n.LanguageId = _LanguageId).Name

                StepNr = 130
                If MyBooking.Addons.Length > 0 Then
                    Dim MyAddonNames As String = ""
                    Dim MyAddonsTmp As New DataTypes.Booking.Addon
                    For Each myAddon In MyBooking.AddonsList
                        Dim MyComparerAddon As Integer = CInt(myAddon)
                        MyAddonNames &= If(MyAddonNames.Length > 0, ", ", "") & MyAddonsTmp.AddonList.Find(Function(n) n.AddonId = MyComparerAddon).TextsList.Find(Function(n) n.LanguageId = _LanguageId).Name
                    Next
                    MyAddonsTmp = Nothing
                    If MyAddonNames.Length > 0 Then MyMailText &= " (" & MyAddonNames & ")"
                End If
                MyMailText &= "</td></tr>" & vbCrLf
                MyMailText &= "<tr><th align=""left"">" & tText.Text(119, 0) & "</th><td>" & MyBooking.TimeFrom.ToShortDateString & " (" & New Functions3DG.Dates.DateNames().GetDayName(MyBooking.TimeFrom.DayOfWeek, False) & ")</td></tr>" & vbCrLf
                ' The end time is omitted when it equals the start time.
                MyMailText &= "<tr><th align=""left"">" & tText.Text(256, 0) & "</th><td>" & Functions3DG.Dates.GetTimeString(MyBooking.TimeFrom, "", False) & If(MyBooking.TimeFrom = MyBooking.TimeTo, "", " - " & Functions3DG.Dates.GetTimeString(MyBooking.TimeTo, "", False)) & "</td></tr>" & vbCrLf
                If MyBooking.PlaceCount > 1 Then
                    MyMailText &= "<tr><th align=""left"">" & tText.Text(277, 0) & "</th><td>" & MyBooking.PlaceCount & "</td></tr>" & vbCrLf
                End If
                ' The price row appears only for a price above 0. A paid marker is added for
                ' online-paid and paid status.
                If MyBooking.Price > 0 Then
                    MyMailText &= "<tr><th align=""left"">" & tText.Text(0, 10) & "</th><td>" & PriceString(MyBooking.Price)
                    Select Case MyBooking.PaymentStatus
                        Case DataTypes.Booking.Place.Booking.ePaymentstatus.PayedOnline, DataTypes.Booking.Place.Booking.ePaymentstatus.Payed
                            MyMailText &= " (" & tText.Text(0, 129) & ")"
                        Case Else
                    End Select
                    MyMailText &= "</td></tr>" & vbCrLf
                End If
                ' Customer-entered fields are HTML-encoded before they go into the mail body.
                MyMailText &= "<tr><th align=""left"">" & tText.Text(103, 0) & "</th><td>" & System.Web.HttpUtility.HtmlEncode(MyBooking.FirstName) & " " & System.Web.HttpUtility.HtmlEncode(MyBooking.LastName) & "</td></tr>" & vbCrLf
                If MyBooking.Company.Length > 0 Then
                    MyMailText &= "<tr><th align=""left"">" & tText.Text(104, 0) & "</th><td>" & System.Web.HttpUtility.HtmlEncode(MyBooking.Company) & "</td></tr>" & vbCrLf
                End If
                If MyBooking.OrgNo.Length > 0 Then
                    MyMailText &= "<tr><th align=""left"">" & tText.Text(105, 0) & "</th><td>" & System.Web.HttpUtility.HtmlEncode(MyBooking.OrgNo) & "</td></tr>" & vbCrLf
                End If
                If MyBooking.PostAdress1.Length > 0 Then
                    MyMailText &= "<tr><th align=""left"">" & tText.Text(106, 0) & " 1</th><td>" & System.Web.HttpUtility.HtmlEncode(MyBooking.PostAdress1) & "</td></tr>" & vbCrLf
                End If
                If MyBooking.PostAdress2.Length > 0 Then
                    MyMailText &= "<tr><th align=""left"">" & tText.Text(106, 0) & " 2</th><td>" & System.Web.HttpUtility.HtmlEncode(MyBooking.PostAdress2) & "</td></tr>" & vbCrLf
                End If
                MyMailText &= "<tr><th align=""left"">" & tText.Text(107, 0) & "</th><td>" & System.Web.HttpUtility.HtmlEncode(MyBooking.PostZip) & "</td></tr>" & vbCrLf
                MyMailText &= "<tr><th align=""left"">" & tText.Text(108, 0) & "</th><td>" & System.Web.HttpUtility.HtmlEncode(MyBooking.PostCity) & "</td></tr>" & vbCrLf
                MyMailText &= "<tr><th align=""left"">" & tText.Text(109, 0) & "</th><td>" & (New QuasaDex.DataTypes.Country).Countries.Find(Function(n) n.CountryId = MyBooking.Country).Name & "</td></tr>" & vbCrLf
                If MyBooking.PhoneNo.Length > 0 Then
                    MyMailText &= "<tr><th align=""left"">" & tText.Text(111, 0) & "</th><td>" & System.Web.HttpUtility.HtmlEncode(MyBooking.PhoneNo) & "</td></tr>" & vbCrLf
                End If
                If MyBooking.MobileNo.Length > 0 Then
                    MyMailText &= "<tr><th align=""left"">" & tText.Text(191, 0) & "</th><td>" & System.Web.HttpUtility.HtmlEncode(MyBooking.MobileNo) & "</td></tr>" & vbCrLf
                End If
                If MyBooking.FaxNo.Length > 0 Then
                    MyMailText &= "<tr><th align=""left"">" & tText.Text(112, 0) & "</th><td>" & System.Web.HttpUtility.HtmlEncode(MyBooking.FaxNo) & "</td></tr>" & vbCrLf
                End If
                MyMailText &= "<tr><th align=""left"">" & tText.Text(110, 0) & "</th><td>" & System.Web.HttpUtility.HtmlEncode(MyBooking.Mail) & "</td></tr>" & vbCrLf
                If MyBooking.Comment.Length > 0 Then
                    MyMailText &= "<tr><th align=""left"">" & tText.Text(138, 0) & "</th><td>" & System.Web.HttpUtility.HtmlEncode(MyBooking.Comment) & "</td></tr>" & vbCrLf
                End If
                MyMailText &= "</table>" & vbCrLf
                MyMailText &= "</div>" & vbCrLf

                StepNr = 200
                ' The cancellation block appears only while the deadline (start minus the
                ' service's CancelMin) is still ahead. The cancel link leads to
                ' "?d=bookingcancel&bg=<GUID>", which ShowControl routes to Cancellation, and it
                ' is left out for bookings paid online.
                Dim MyCancelSellMin As Date = MyBooking.TimeFrom.AddMinutes(0 - mySchema.CancelMin)
                If MyCancelSellMin > Date.Now Then
                    MyMailText &= "<br /><br />" & vbCrLf
                    MyMailText &= "<div>" & vbCrLf
                    If MyBooking.PaymentStatus <> QuasaDex.DataTypes.Booking.Place.Booking.ePaymentstatus.PayedOnline Then
                        MyMailText &= "<div><strong>" & tText.Text(269, 0) & ":</strong> " & vbCrLf
                        Dim MyLink As String = Functions3DG.URL.GetFullRawURL(False, True) & "?d=bookingcancel&bg=" & MyBooking.BookingGUID
                        MyMailText &= "<span><a href=""" & MyLink & """>" & MyLink & "</a></span></div>" & vbCrLf
                    End If
                    MyMailText &= "<div><strong>" & tText.Text(265, 0) & ":</strong> " & vbCrLf
                    MyMailText &= "<span>" & Functions3DG.Dates.DateDisplay(MyCancelSellMin, Functions3DG.Dates.tDisplayType.ToDate, tText.Text(226, 0), Nothing) & "</span></div>" & vbCrLf
                    MyMailText &= "</div>" & vbCrLf
                End If

                StepNr = 250
                ' The contact block is added when any contact setting is filled. A line break
                ' separates the name and address part from the phone, mail and homepage part only
                ' when both parts have content.
                If (Not tSettings.Mail.Length = 0 Or Not tSettings.Phone.Length = 0 Or Not tSettings.Homepage.Length = 0 Or Not tSettings.Company.Length = 0 Or Not tSettings.Address.Length = 0 Or Not tSettings.ZipCode.Length = 0 Or Not tSettings.City.Length = 0) Then
                    MyMailText &= "<br /><br />" & vbCrLf
                    MyMailText &= "<div>" & vbCrLf
                    Dim MyAdmin As String = ""
                    If Not tSettings.Company.Length = 0 Then
                        MyAdmin &= "<div><strong>" & tSettings.Company & "</strong></div>"
                    End If
                    If Not tSettings.Address.Length = 0 Then
                        MyAdmin &= "<div>" & tSettings.Address & "</div>"
                    End If
                    If (Not tSettings.ZipCode.Length = 0 Or Not tSettings.City.Length = 0) Then
                        MyAdmin &= "<div>" & tSettings.ZipCode & " " & tSettings.City & "</div>"
                    End If
                    If (MyAdmin.Length > 0 And ((Not tSettings.Phone.Length = 0 Or Not tSettings.Mail.Length = 0) Or Not tSettings.Homepage.Length = 0)) Then MyAdmin &= "<br />"
                    If Not tSettings.Phone.Length = 0 Then
                        MyAdmin &= "<div>" & tSettings.Phone & "</div>"
                    End If
                    If Not tSettings.Mail.Length = 0 Then
                        MyAdmin &= "<div>" & tSettings.Mail & "</div>"
                    End If
                    If Not tSettings.Homepage.Length = 0 Then
                        MyAdmin &= "<div>" & tSettings.Homepage & "</div>"
                    End If
                    If (Not MyAdmin.Length = 0) Then MyMailText &= MyAdmin
                    MyMailText &= "</div>" & vbCrLf
                End If
                MyMailText &= "</div>"
            Catch ex As Exception
                Throw New Exception("Unable to create mail text (Handlers.Booking.Place.Place.SendConfirmation) [" & StepNr.ToString & "] " & ex.Message, ex)
            End Try

            ' The customer address is checked again before sending. A failed send throws, and the
            ' outer Catch turns that into False.
            Dim myMail As New Functions3DG.Mail.Sender
            If Not myMail.IsEmail(MyBooking.Mail) Then Throw New Exception((New ErrorHandler).MailInvalid(MyBooking.Mail))
            myMail.UseSystemAddress = False
            myMail.IsHTML = True
            myMail.Priority = Net.Mail.MailPriority.Normal
            myMail.FromName = tSettings.Company
            myMail.AddAddress(MyBooking.Mail, Trim(MyBooking.FirstName & " " & MyBooking.LastName), Functions3DG.Mail.Sender.tAddressType.To)
            myMail.Subject = tText.Text(268, 0)
            myMail.Message = MyMailText
            Dim MySettings As New QuasaDex.Functions.Mail
            myMail.AddHTML = MySettings.HasMailextras
            myMail.Header = MySettings.MailHeader
            myMail.CSS = MySettings.MailCSS
            myMail.Footer = MySettings.MailFooter
            myMail.SMTP_Account = MySettings.MailSettings
            MySettings = Nothing
            If myMail.SendMail() = False Then Throw New Exception("An error occured when message was beeing sent.")

            StepNr = 300
            ' The copy to the settings' mail and to the schema's mail reuses the same message.
            ' ToMail is cleared first so the customer does not get it twice. Each address is added
            ' only if valid, and the result of this second send is ignored.
            If tSettings.Mail.Length > 0 Or MyBooking.SchemaData.Mail.Length > 0 Then
                myMail.ToMail.Clear()
                If tSettings.Mail.Length > 0 AndAlso myMail.IsEmail(tSettings.Mail) Then myMail.AddAddress(tSettings.Mail, "", Functions3DG.Mail.Sender.tAddressType.To)
                If MyBooking.SchemaData.Mail.Length > 0 AndAlso myMail.IsEmail(MyBooking.SchemaData.Mail) Then myMail.AddAddress(MyBooking.SchemaData.Mail, "", Functions3DG.Mail.Sender.tAddressType.To)
                If myMail.ToMail.Count > 0 Then myMail.SendMail()
            End If

            StepNr = 500
            tText = Nothing
            mySchema = Nothing
            MyBooking = Nothing
            myMail = Nothing
            Return True
        Catch : End Try
    End Function

    ''' <summary>
    ''' Cancel view for one booking. It takes the GUID from the argument, or from the "bg" query
    ''' value when the argument is empty. It falls back to the service list when the booking or its
    ''' active schema cannot be found, and otherwise passes booking, addons, price, deadline and
    ''' warning into the cancel user control by reflection.
    ''' </summary>
    Protected Friend ReadOnly Property Cancellation(Optional ByVal BookingGUID As String = "", Optional ByVal OverrideStopError As Boolean = False) As System.Web.UI.Control
        Get
            Dim StepNr As Integer = 0
            Try
                StepNr = 10
                If BookingGUID.Length = 0 AndAlso System.Web.HttpContext.Current.Request.QueryString("bg") Is Nothing Then Return ShowService
                If BookingGUID.Length = 0 Then BookingGUID = System.Web.HttpContext.Current.Request.QueryString("bg")

                StepNr = 20
                Dim MyBooking As New DataTypes.Booking.Place.Booking
                If MyBooking.BookingList(False).Exists(Function(n) n.BookingGUID = BookingGUID) = False Then Return ShowService
                MyBooking = MyBooking.BookingList(False).Find(Function(n) n.BookingGUID = BookingGUID)

                StepNr = 40
                Dim mySchema As New DataTypes.Booking.Place.Schema
                If mySchema.SchemaList.Exists(Function(n) n.SchemaId = MyBooking.SchemaId And n.Active) = False Then Return ShowService
                mySchema = mySchema.SchemaList.Find(Function(n) n.SchemaId = MyBooking.SchemaId And n.Active)

                StepNr = 100
                Dim MyAddons As New List(Of DataTypes.Booking.Addon)
                If MyBooking.Addons.Length > 0 Then
                    Dim MyAddonTmp As New DataTypes.Booking.Addon
                    ' Unlike Checkout, there is no Active check here, so addons stored on the
                    ' booking are listed even when they are now inactive.
                    For Each MyAddon As String In MyBooking.AddonsList
                        Dim MyAddonId As Integer = CInt(MyAddon)
                        MyAddons.Add(MyAddonTmp.AddonList.Find(Function(n) n.AddonId = MyAddonId))
                    Next
                    MyAddonTmp = Nothing
                End If

                StepNr = 150
                Dim MyTimeCancelMin As Date = MyBooking.TimeFrom.AddMinutes(0 - mySchema.ServiceData.CancelMin)
                Dim MyWarning As String = ""
                ' Past the deadline a standard warning is shown, followed by the settings' phone
                ' number when one is set.
                If MyTimeCancelMin < Date.Now Then
                    StepNr = 160
                    Dim tText As New DataTypes.TextsStandard With {.LanguageId = _LanguageId}
                    MyWarning = tText.Text(270, 0)
                    If tSettings.Phone.Length > 0 Then MyWarning &= " " & tText.Text(271, 0) & " " & tSettings.Phone
                End If

                StepNr = 170
                ' A booking paid online replaces any deadline warning and forces OverrideStopError
                ' to True, whatever the caller passed.
                If MyBooking.PaymentStatus = DataTypes.Booking.Place.Booking.ePaymentstatus.PayedOnline Then
                    MyWarning = "Payed online" : OverrideStopError = True
                End If

                StepNr = 200
                ' As in Checkout, the properties are matched by name at run time, so the cancel
                ' control must expose each one listed here.
                Dim MyControlCancel As New System.Web.UI.UserControl
                MyControlCancel = LoadControl("~/UserControls/Booking/PlaceCancel01/PlaceCancel01.ascx")
                MyControlCancel.GetType().GetProperty("LanguageId").SetValue(MyControlCancel, _LanguageId, Nothing)
                MyControlCancel.GetType().GetProperty("IsMobile").SetValue(MyControlCancel, _IsMobile, Nothing)
                MyControlCancel.GetType().GetProperty("tBooking").SetValue(MyControlCancel, MyBooking, Nothing)
                MyControlCancel.GetType().GetProperty("Service").SetValue(MyControlCancel, mySchema.ServiceData, Nothing)
                MyControlCancel.GetType().GetProperty("AddonsList").SetValue(MyControlCancel, MyAddons, Nothing)
                MyControlCancel.GetType().GetProperty("BookingPrice").SetValue(MyControlCancel, PriceString(MyBooking.Price), Nothing)
                MyControlCancel.GetType().GetProperty("TimeCancelMin").SetValue(MyControlCancel, MyTimeCancelMin, Nothing)
                MyControlCancel.GetType().GetProperty("MyWarning").SetValue(MyControlCancel, MyWarning, Nothing)
                MyControlCancel.GetType().GetProperty("MyHandler").SetValue(MyControlCancel, Me, Nothing)
                MyControlCancel.GetType().GetProperty("OverrideStopError").SetValue(MyControlCancel, OverrideStopError, Nothing)

                StepNr = 300
                MyBooking = Nothing
                mySchema = Nothing
                MyAddons = Nothing
                Return MyControlCancel
            Catch ex As Exception
                Throw New Exception("Unable to open cancellation (Handlers.Booking.Place.Place.Cancellation) [" & StepNr.ToString & "] " & ex.Message, ex)
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Default indexer, so callers can write handler(guid) to get the cancel view for a given
    ''' booking.
    ''' </summary>
    Default Protected Friend ReadOnly Property Item(ByVal BookingGUID As String, Optional ByVal OverrideStopError As Boolean = False) As System.Web.UI.Control
        Get
            Return Cancellation(BookingGUID, OverrideStopError)
        End Get
    End Property

    ''' <summary>
    ''' Deletes the booking with this id and then mails a cancellation notice to the customer and
    ''' the shop addresses. It returns False when the id is unknown or the lookup or delete throws.
    ''' After a delete it returns True even if the mail fails, since the mail part has its own
    ''' swallowing Catch.
    ''' </summary>
    Public Function CancelBooking(ByVal BookingId As Integer) As Boolean
        Dim StepNr As Integer = 0
        Try
            StepNr = 10
            Dim MyBooking As New DataTypes.Booking.Place.Booking
            If MyBooking.BookingList(False).Exists(Function(n) n.BookingId = BookingId) = False Then Return False
            MyBooking = MyBooking.BookingList(False).Find(Function(n) n.BookingId = BookingId)

            StepNr = 20
            MyBooking.Delete()

            StepNr = 30
            Try
                StepNr = 100
                Dim tText As New DataTypes.TextsStandard With {.LanguageId = _LanguageId}
                ' The notice is built from the in-memory booking object, which still holds its
                ' values after Delete.
                Dim MyMailText As String = "<div>" & vbCrLf & "<h1>" & tText.Text(269, 0) & "</h1>" & vbCrLf
                MyMailText &= "<div>" & tText.Text(273, 0) & "</div><br />" & vbCrLf
                MyMailText &= "<div><strong>" & tText.Text(267, 0) & ":</strong> " & MyBooking.BookingId & "</div><br />" & vbCrLf

                StepNr = 110
                MyMailText &= "<div>" & vbCrLf
                MyMailText &= "<table>" & vbCrLf
                MyMailText &= "<tr><th align=""left"">" & tText.Text(264, 0) & "</th><td>"
                ' The schema is looked up without the Active check that the other views use, so
                ' bookings on deactivated schemas still get a service name.
                MyMailText &= (New DataTypes.Booking.Place.Schema).SchemaList.Find(Function(n) n.SchemaId = MyBooking.SchemaId).ServiceData.TextsList.Find(Function(n) n.LanguageId = _LanguageId).Name
                StepNr = 120
                Dim MyAddonNames As String = ""
                If MyBooking.Addons.Length > 0 Then
                    Dim MyAddonsTmp As New DataTypes.Booking.Addon
                    For Each myAddon In MyBooking.AddonsList
                        Dim MyComparerAddon As Integer = CInt(myAddon)
                        If MyAddonNames.Length > 0 Then MyAddonNames &= ", "
                        MyAddonNames &= MyAddonsTmp.AddonList.Find(Function(n) n.AddonId = MyComparerAddon).TextsList.Find(Function(n) n.LanguageId = _LanguageId).Name
                    Next
                    MyAddonsTmp = Nothing
                End If
                If MyAddonNames.Length > 0 Then MyMailText &= " (" & MyAddonNames & ")"

                StepNr = 130
                MyMailText &= "</td></tr>" & vbCrLf
                MyMailText &= "<tr><th align=""left"">" & tText.Text(119, 0) & "</th><td>" & MyBooking.TimeFrom.ToShortDateString & " (" & New Functions3DG.Dates.DateNames().GetDayName(MyBooking.TimeFrom.DayOfWeek, False) & ")</td></tr>" & vbCrLf
                ' Unlike the confirmation, this always prints both times joined by " - ".
                MyMailText &= "<tr><th align=""left"">" & tText.Text(256, 0) & "</th><td>" & Functions3DG.Dates.GetTimeString(MyBooking.TimeFrom, "", False) & " - " & Functions3DG.Dates.GetTimeString(MyBooking.TimeTo, "", False) & "</td></tr>" & vbCrLf
                MyMailText &= "<tr><th align=""left"">" & tText.Text(0, 10) & "</th><td>" & PriceString(MyBooking.Price) & "</td></tr>" & vbCrLf
                MyMailText &= "<tr><th align=""left"">" & tText.Text(103, 0) & "</th><td>" & System.Web.HttpUtility.HtmlEncode(MyBooking.FirstName) & " " & System.Web.HttpUtility.HtmlEncode(MyBooking.LastName) & "</td></tr>" & vbCrLf
                MyMailText &= "<tr><th align=""left"">" & tText.Text(111, 0) & "</th><td>" & System.Web.HttpUtility.HtmlEncode(MyBooking.PhoneNo) & "</td></tr>" & vbCrLf
                MyMailText &= "<tr><th align=""left"">" & tText.Text(191, 0) & "</th><td>" & System.Web.HttpUtility.HtmlEncode(MyBooking.MobileNo) & "</td></tr>" & vbCrLf
                MyMailText &= "<tr><th align=""left"">" & tText.Text(110, 0) & "</th><td>" & System.Web.HttpUtility.HtmlEncode(MyBooking.Mail) & "</td></tr>" & vbCrLf
                MyMailText &= "</table>" & vbCrLf
                MyMailText &= "</div>" & vbCrLf

                StepNr = 140
                If (Not tSettings.Mail.Length = 0 Or Not tSettings.Phone.Length = 0 Or Not tSettings.Homepage.Length = 0 Or Not tSettings.Company.Length = 0 Or Not tSettings.Address.Length = 0 Or Not tSettings.ZipCode.Length = 0 Or Not tSettings.City.Length = 0) Then
                    MyMailText &= "<br /><br />" & vbCrLf
                    MyMailText &= "<div>" & vbCrLf
                    Dim MyAdmin As String = ""
                    If Not tSettings.Company.Length = 0 Then
                        MyAdmin &= "<div><strong>" & tSettings.Company & "</strong></div>"
                    End If
                    If Not tSettings.Address.Length = 0 Then
                        MyAdmin &= "<div>" & tSettings.Address & "</div>"
                    End If
                    If (Not tSettings.ZipCode.Length = 0 Or Not tSettings.City.Length = 0) Then
                        MyAdmin &= "<div>" & tSettings.ZipCode & " " & tSettings.City & "</div>"
                    End If
                    If (MyAdmin.Length > 0 And ((Not tSettings.Phone.Length = 0 Or Not tSettings.Mail.Length = 0) Or Not tSettings.Homepage.Length = 0)) Then MyAdmin &= "<br />"
                    If Not tSettings.Phone.Length = 0 Then
                        MyAdmin &= "<div>" & tSettings.Phone & "</div>"
                    End If
                    If Not tSettings.Mail.Length = 0 Then
                        MyAdmin &= "<div>" & tSettings.Mail & "</div>"
                    End If
                    If Not tSettings.Homepage.Length = 0 Then
                        MyAdmin &= "<div>" & tSettings.Homepage & "</div>"
                    End If
                    If (Not MyAdmin.Length = 0) Then MyMailText &= MyAdmin
                    MyMailText &= "</div>" & vbCrLf
                End If
                MyMailText &= "</div>"

                StepNr = 150
                Dim myMail As New Functions3DG.Mail.Sender
                If Not myMail.IsEmail(MyBooking.Mail) Then Throw New Exception((New ErrorHandler).MailInvalid(MyBooking.Mail))
                myMail.UseSystemAddress = False
                myMail.IsHTML = True
                myMail.Priority = Net.Mail.MailPriority.Normal
                myMail.FromName = tSettings.Company
                myMail.AddAddress(MyBooking.Mail, Trim(MyBooking.FirstName & " " & MyBooking.LastName), Functions3DG.Mail.Sender.tAddressType.To)
                myMail.Subject = tText.Text(269, 0)
                myMail.Message = MyMailText

                Dim MySettings As New QuasaDex.Functions.Mail
                myMail.AddHTML = MySettings.HasMailextras
                myMail.Header = MySettings.MailHeader
                myMail.CSS = MySettings.MailCSS
                myMail.Footer = MySettings.MailFooter
                myMail.SMTP_Account = MySettings.MailSettings
                MySettings = Nothing

                If myMail.SendMail() = False Then Throw New Exception("An error occured when message was beeing sent.")

                StepNr = 160
                ' As in SendConfirmation, the copy goes to the valid settings and schema addresses
                ' with ToMail cleared first, and its result is ignored.
                If tSettings.Mail.Length > 0 Or MyBooking.SchemaData.Mail.Length > 0 Then
                    myMail.ToMail.Clear()
                    If tSettings.Mail.Length > 0 AndAlso myMail.IsEmail(tSettings.Mail) Then myMail.AddAddress(tSettings.Mail, "", Functions3DG.Mail.Sender.tAddressType.To)
                    If MyBooking.SchemaData.Mail.Length > 0 AndAlso myMail.IsEmail(MyBooking.SchemaData.Mail) Then myMail.AddAddress(MyBooking.SchemaData.Mail, "", Functions3DG.Mail.Sender.tAddressType.To)
                    If myMail.ToMail.Count > 0 Then myMail.SendMail()
                End If
            Catch : End Try

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Answers the AJAX "place.cal" request from SearchTime's script with an XML list of slots. It
    ''' reads "lang", "d" and "s" from the query and writes a base element with the range plus one
    ''' event element per occurrence from EventList.
    ''' </summary>
    Protected Friend Sub CalendarFeed(ByRef context As System.Web.HttpContext)
        Dim StepNr As Integer = 0
        Try
            StepNr = 10
            Dim MyDate As Date = Date.Now
            Dim mySourceIds As String = ""

            ' A non-numeric or missing value leaves each setting at its default: current language,
            ' today, no services.
            If context.Request.QueryString("lang") IsNot Nothing AndAlso IsNumeric(context.Request.QueryString("lang").ToString) Then _LanguageId = CInt(context.Request.QueryString("lang"))
            If context.Request.QueryString("d") IsNot Nothing AndAlso IsDate(context.Request.QueryString("d").ToString) Then MyDate = CDate(context.Request.QueryString("d"))
            If context.Request.QueryString("s") IsNot Nothing AndAlso context.Request.QueryString("s").ToString.Length > 0 Then mySourceIds = System.Web.HttpContext.Current.Server.UrlDecode(context.Request.QueryString("s"))
            StepNr = 20

            Dim MyTmpDate As Date = MyDate
            ' One id (or an empty "s") means month mode: the range becomes the first through the
            ' last day of d's month. Several ids keep the single day d as both ends. So s "12"
            ' with d on the 17th lists the whole month, while "0;3;7" lists only the 17th.
            If mySourceIds.Split(";").Length = 1 Then
                MyDate = Functions3DG.Dates.GetFirstDayOfMonth(MyDate)
                MyTmpDate = Functions3DG.Dates.GetLastDayOfMonth(MyDate)
            End If

            StepNr = 30
            Dim tService As New DataTypes.Booking.Place.Service
            Dim tServiceTexts As New DataTypes.Booking.Place.Service.Texts

            StepNr = 50
            ' No-cache headers keep every AJAX call from showing stale availability after new
            ' bookings.
            context.Response.Clear()
            context.Response.AddHeader("Cache-Control", "no-cache")
            context.Response.Expires = 0
            context.Response.Cache.SetNoStore()
            context.Response.AddHeader("Pragma", "no-cache")
            context.Response.ContentType = "application/xml"

            ' The XML is written straight to the response stream in UTF-8.
            Dim MyXML As New System.Xml.XmlTextWriter(context.Response.OutputStream, System.Text.Encoding.UTF8)

            'Skriv start-dokument
            MyXML.WriteStartDocument()

            'Element times
            MyXML.WriteStartElement("times")

            'Extra
            MyXML.WriteStartElement("base")
            MyXML.WriteElementString("Now", Date.Now.ToString("yyyy-MM-dd HH:mm:ss"))
            ' The client compares ListStart with ListEnd to pick day or month display, and stores
            ' ListStart as its next caldate. Both are short-date strings in the server's culture.
            MyXML.WriteElementString("ListStart", MyDate.ToShortDateString)
            MyXML.WriteElementString("ListEnd", MyTmpDate.ToShortDateString)
            MyXML.WriteEndElement()

            StepNr = 100
            If Not mySourceIds.Length = 0 Then
                Dim myServiceList As New List(Of Integer)
                ' Parts that are empty or not numeric are skipped. The leading "0" that SearchTime
                ' adds for all-service searches is numeric and is kept as id 0.
                For Each tempService In mySourceIds.Split(";")
                    If tempService.Length > 0 AndAlso IsNumeric(tempService) Then myServiceList.Add(CInt(tempService))
                Next
                ' AllFixed False keeps the feed to the requested range. A Nothing result from
                ' EventList becomes an empty list, so the loop is simply skipped.
                For Each MySchema In If(EventList(myServiceList, MyDate, MyTmpDate, False), New List(Of structEventList))
                    'Skriv element event
                    MyXML.WriteStartElement("event")
                    MyXML.WriteElementString("id", MySchema.SchemaId)
                    MyXML.WriteElementString("type", MySchema.ServiceId)
                    MyXML.WriteElementString("start", MySchema.StartTime.ToString("yyyy-MM-dd HH:mm:ss"))
                    MyXML.WriteElementString("end", MySchema.EndTime.ToString("yyyy-MM-dd HH:mm:ss"))
                    ' Free places, computed as Places minus Bookings. The client's HideFilled
                    ' check skips an event when this parses to 0.
                    MyXML.WriteElementString("places", MySchema.Places - MySchema.Bookings)
                    MyXML.WriteElementString("weekday", MySchema.Weekday)
                    MyXML.WriteElementString("price", PriceString(tService.ServiceList.Find(Function(n) n.ServiceId = MySchema.ServiceId).Price))
                    ' The name is empty when the service has no text in the language taken from
                    ' "lang".
                    MyXML.WriteElementString("name", If(tServiceTexts.TextsList.Exists(Function(n) n.ServiceId = MySchema.ServiceId And n.LanguageId = _LanguageId), tServiceTexts.TextsList.Find(Function(n) n.ServiceId = MySchema.ServiceId And n.LanguageId = _LanguageId).Name, ""))
                    MyXML.WriteEndElement()
                Next
            End If
            MyXML.WriteEndElement()

            StepNr = 300
            'Stäng objekt
            MyXML.WriteEndDocument()
            ' Closing the writer finishes the document on the response stream before the request
            ' ends.
            MyXML.Close()

            StepNr = 500
            tService = Nothing
            tServiceTexts = Nothing
        Catch ex As Exception
            Throw New Exception("Unable to create XML (Handlers.Booking.Place.Place.SearchTime.CalendarFeed) [" & StepNr.ToString & "] " & ex.Message, ex)
        End Try
    End Sub
End Class
End Namespace
