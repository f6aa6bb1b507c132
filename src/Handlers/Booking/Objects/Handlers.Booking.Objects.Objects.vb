Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Functions3DG

Namespace Handlers.Booking.Objects
''' <summary>
''' Page-derived handler behind the object booking pages. ShowControl is the entry point. It picks
''' the search form, the availability list, the checkout or the cancellation view from the "d" query
''' value. BookTime, CancelBooking, SendConfirmation and PriceFeed do the work those views trigger.
''' Deriving from Page gives access to LoadControl, which every view uses to load its user control
''' before filling it by reflection. GlobalData has to be assigned before ShowControl is read,
''' because most paths write flags onto it.
''' </summary>
Public Class Objects
    Inherits System.Web.UI.Page

#Region "Objects"

    ''' <summary>
    ''' One parsed entry from the three comma-separated filter strings. GetListFilter stores a
    ''' negative number as the matching Remove type with its absolute value in Id, so Id is never
    ''' negative here.
    ''' </summary>
    Private Structure ListFilter
        Private _Type As eType
        Private _Id As Integer
        Property Type() As eType
            Get
                Return _Type
            End Get
            Set(ByVal Value As eType)
                _Type = Value
            End Set
        End Property
        Property Id() As Integer
            Get
                Return _Id
            End Get
            Set(ByVal Value As Integer)
                _Id = Value
            End Set
        End Property

        ''' <summary>
        ''' Add types narrow the result to the listed ids. Remove types are applied afterwards and
        ''' drop ids from whatever the Add step produced. Category values apply to categories,
        ''' CategorySub values to sub-categories and Object values to single objects.
        ''' </summary>
        Enum eType
            CategoryAdd = 0
            CategoryRemove = 1
            CategorySubAdd = 2
            CategorySubRemove = 3
            ObjectAdd = 4
            ObjectRemove = 5
        End Enum
    End Structure

    ''' <summary>
    ''' Requested start and end for one object after GetObjectsList has moved them onto the object's
    ''' schema times. Resultset hands the whole list to the result control. Checkout reads the entry
    ''' whose ObjectId matches "oid" to get the times it prices and books.
    ''' </summary>
    Structure ObjectDates
        Private _ObjectId As Integer
        Private _DateStart As Date
        Private _DateEnd As Date

        Public Property ObjectId As Integer
            Get
                Return _ObjectId
            End Get
            Set(value As Integer)
                _ObjectId = value
            End Set
        End Property
        Public Property DateStart As Date
            Get
                Return _DateStart
            End Get
            Set(value As Date)
                _DateStart = value
            End Set
        End Property
        Public Property DateEnd As Date
            Get
                Return _DateEnd
            End Get
            Set(value As Date)
                _DateEnd = value
            End Set
        End Property
    End Structure

#End Region

#Region "Properties"

    ''' <summary>
    ''' Booking settings, created once per handler instance. They decide whether the booking
    ''' function is enabled and whether login is required. They also set how prices and currencies
    ''' are shown, which checkout fields are mandatory, and what contact data and addresses the
    ''' mails use.
    ''' </summary>
    Dim tSettings As New DataTypes.Booking.Settings(True)

    ''' <summary>
    ''' Shared page-level data. ShowControl, SearchForm and Resultset set flags on it, so it has to
    ''' be assigned through the write-only property before ShowControl is read. With Nothing here
    ''' the first flag assignment throws, and the exception is wrapped with the current step number.
    ''' </summary>
    Private _GlobalData As DataTypes.GlobalData = Nothing
    Public WriteOnly Property GlobalData As DataTypes.GlobalData
        Set(ByVal Value As DataTypes.GlobalData)
            _GlobalData = Value
        End Set
    End Property

    Private _LanguageId As Integer
    ''' <summary>
    ''' Language used for every text lookup: category, object and addon names, standard texts in
    ''' mails and warnings, and the name comparisons in both sort functions. PriceFeed overwrites it
    ''' from the posted "language" field.
    ''' </summary>
    Public Property LanguageId As Integer
        Get
            Return _LanguageId
        End Get
        Set(value As Integer)
            _LanguageId = value
        End Set
    End Property

    Private _IsMobile As Boolean = False
    ''' <summary>
    ''' Passed on to every loaded user control and to the login control. ImageControl also uses it
    ''' to prefer a "_mobile.jpg" image when such a file exists.
    ''' </summary>
    Public Property IsMobile As Boolean
        Get
            Return _IsMobile
        End Get
        Set(value As Boolean)
            _IsMobile = value
        End Set
    End Property

    ''' <summary>
    ''' Comma-separated category ids read by GetListFilter. A positive id includes that category and
    ''' a negative one excludes it: "2,3,-7" yields CategoryAdd 2, CategoryAdd 3 and CategoryRemove
    ''' 7. Empty means no category filter.
    ''' </summary>
    Private _CategoryFilter As String = ""
    Public Property CategoryFilter As String
        Get
            Return _CategoryFilter
        End Get
        Set(value As String)
            _CategoryFilter = value
        End Set
    End Property
    ''' <summary>
    ''' Same format as CategoryFilter, applied to sub-categories: positive ids become
    ''' CategorySubAdd, negative ones CategorySubRemove.
    ''' </summary>
    Private _CategorySubFilter As String = ""
    Public Property CategorySubFilter As String
        Get
            Return _CategorySubFilter
        End Get
        Set(value As String)
            _CategorySubFilter = value
        End Set
    End Property
    ''' <summary>
    ''' Same format as CategoryFilter, applied to single objects by ObjectId: positive ids become
    ''' ObjectAdd, negative ones ObjectRemove.
    ''' </summary>
    Private _ObjectFilter As String = ""
    Public Property ObjectFilter As String
        Get
            Return _ObjectFilter
        End Get
        Set(value As String)
            _ObjectFilter = value
        End Set
    End Property

    Private _ShowTime As Boolean = False
    Public Property ShowTime As Boolean
        Get
            Return _ShowTime
        End Get
        Set(value As Boolean)
            _ShowTime = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Decides which view the page shows. The function check runs first and returns a plain label
    ''' when booking objects is not allowed for the site. Then the lowercased "d" query value
    ''' selects the view: "otime" gives the availability list, "obook" the checkout and
    ''' "bookingcancel" the cancellation page. Any other or missing value falls through to the
    ''' search form. Depending on the settings type and the login state, each branch may return the
    ''' login control instead.
    ''' </summary>
    Protected Friend ReadOnly Property ShowControl As Control
        Get
            ' Step marker updated as the getter progresses. The catch block puts it in brackets in
            ' the wrapped message, so a failure can be traced to the stage that raised it.
            Dim iError As Integer = 0

            Try
                iError = 10

                ' Set before the function check, so the flag is raised even when only the
                ' "function missing" label is returned.
                _GlobalData.jQuery = True

                If Not tSettings.IsFunctionAllowed(DataTypes.Booking.Settings.tFunction.Objects) Then
                    Dim noFunctionControl As New Label()
                    noFunctionControl.CssClass = "obs"
                    noFunctionControl.Text = "Function missing for this site"
                    Return noFunctionControl
                End If

                iError = 20

                Dim Handler As New LoginHandler

                iError = 100

                Dim _func As String = ""

                ' When "d" is absent, _func stays empty, which matches no Case below and leads to
                ' the standard search form.
                If (Not System.Web.HttpContext.Current.Request.QueryString("d") = Nothing) Then
                    _func = System.Web.HttpContext.Current.Request.QueryString("d").ToLower
                End If

                '---------------------------------------------------------------------------------------------
                'Show controls after standard
                '---------------------------------------------------------------------------------------------
                Select Case _func
                    Case "otime"
                        ' For the list view, login is demanded only for member bookings whose
                        ' ShowForNotLoggedin setting is something other than None. In every other
                        ' combination the list is shown to anyone.
                        If tSettings.Type = DataTypes.Booking.Settings.tType.Member Then
                            If Not tSettings.ShowForNotLoggedin = DataTypes.Booking.Settings.eShowForNotLoggedin.None Then
                                If Not Handler.IsLogedIn( _
                                    DataTypes.SiteFunctions.PasswordProtection.tFromFunction.Booking, 0) Then

                                    Return ShowLogin()
                                End If
                            End If
                        End If

                        Return Resultset
                    Case "obook"
                        ' Checkout is stricter than the list: a member-type booking always
                        ' requires login here, whatever ShowForNotLoggedin says.
                        If tSettings.Type = DataTypes.Booking.Settings.tType.Member Then
                            If Not Handler.IsLogedIn( _
                                DataTypes.SiteFunctions.PasswordProtection.tFromFunction.Booking, 0) Then

                                Return ShowLogin()
                            End If
                        End If

                        Return Checkout
                    Case "bookingcancel"
                        ' The cancellation view has no login check. It finds the booking by the
                        ' "bg" GUID, which is the form of the link written into the confirmation
                        ' mail.
                        Return Cancellation()
                End Select

                '---------------------------------------------------------------------------------------------
                'Standard control
                '---------------------------------------------------------------------------------------------
                If tSettings.Type = DataTypes.Booking.Settings.tType.Member _
                    AndAlso tSettings.ShowForNotLoggedin = DataTypes.Booking.Settings.eShowForNotLoggedin.None Then

                    'Only for members who're logged in
                    If Not Handler.IsLogedIn( _
                        DataTypes.SiteFunctions.PasswordProtection.tFromFunction.Booking, 0) Then

                        ' Reached only for an empty or unrecognised "d" when the booking is
                        ' member-type, ShowForNotLoggedin is None and nobody is logged in.
                        Return ShowLogin()
                    End If
                End If

                ' The search form is also the fallback view: Checkout and Cancellation return it
                ' when their query input is incomplete or the booking is unknown.
                Return SearchForm

            Catch ex As Exception
                ' The original exception is kept as InnerException and its message is appended
                ' after the step number. Nested wrappers from SearchForm, Resultset or Checkout
                ' therefore show up as one chained message.
                Throw New Exception("Unable to create control (Handlers.Booking.Objects.Objects.ShowControl) " _
                                    & "[" & iError & "] " & ex.Message, ex)
            End Try
        End Get
    End Property

#Region "Login"

    ''' <summary>
    ''' Builds the site's password protection control for the booking function, passing on the
    ''' shared data, language and mobile flag, and returns its login control. ShowControl returns it
    ''' in place of the requested view.
    ''' </summary>
    Private Function ShowLogin() As Control
        Dim tError As New QuasaDex.Handlers.SiteFunctions.Controls.PasswordProtection

        tError.FromFunction = DataTypes.SiteFunctions.PasswordProtection.tFromFunction.Booking
        tError.GlobalData = _GlobalData
        tError.IsMobile = _IsMobile
        tError.LanguageId = _LanguageId

        Return tError.LoginSiteControl

    End Function

#End Region

#Region "Searchform"

    ''' <summary>
    ''' Parses CategoryFilter, CategorySubFilter and ObjectFilter into one list, in that order.
    ''' Items are trimmed, and empty or non-numeric items are skipped, so "4, ,x,-9" gives
    ''' CategoryAdd 4 and CategoryRemove 9. Zero counts as an Add with Id 0. A numeric item outside
    ''' the Integer range passes IsNumeric but makes CInt throw, reported with the current step. A
    ''' new list is built on every call, and SearchForm and GetObjectsList each call it separately.
    ''' </summary>
    Private Function GetListFilter() As List(Of ListFilter)
        Dim iError As Integer = 0
        Try
            iError = 100

            Dim _ReturnValue As New List(Of ListFilter)

            iError = 200

            If _CategoryFilter.Length > 0 Then
                For Each _item As String In _CategoryFilter.Split(",").ToList
                    If _item.Trim.Length > 0 AndAlso IsNumeric(_item.Trim) Then
                        ' The sign decides the type: "-12" becomes CategoryRemove with Id 12, and
                        ' "12" becomes CategoryAdd with Id 12.
                        If CInt(_item.Trim) < 0 Then
                            _ReturnValue.Add(New ListFilter With {.Type = ListFilter.eType.CategoryRemove,
                                .Id = CInt(_item.Trim) * -1})
                        Else
                            _ReturnValue.Add(New ListFilter With {.Type = ListFilter.eType.CategoryAdd, .Id = CInt(_item.Trim)})
                        End If

                    End If
                Next
            End If
            iError = 300

            If _CategorySubFilter.Length > 0 Then
                For Each _item As String In _CategorySubFilter.Split(",").ToList
                    If _item.Trim.Length > 0 AndAlso IsNumeric(_item.Trim) Then
                        If CInt(_item.Trim) < 0 Then
                            _ReturnValue.Add(New ListFilter With {.Type = ListFilter.eType.CategorySubRemove,
                                .Id = CInt(_item.Trim) * -1})
                        Else
                            _ReturnValue.Add(New ListFilter With {.Type = ListFilter.eType.CategorySubAdd, .Id = CInt(_item.Trim)})
                        End If

                    End If
                Next
            End If

            iError = 400

            If _ObjectFilter.Length > 0 Then
                For Each _item As String In _ObjectFilter.Split(",").ToList
                    If _item.Trim.Length > 0 AndAlso IsNumeric(_item.Trim) Then
                        If CInt(_item.Trim) < 0 Then
                            _ReturnValue.Add(New ListFilter With {.Type = ListFilter.eType.ObjectRemove, .Id = CInt(_item.Trim) * -1})
                        Else
                            _ReturnValue.Add(New ListFilter With {.Type = ListFilter.eType.ObjectAdd, .Id = CInt(_item.Trim)})
                        End If

                    End If
                Next
            End If

            Return _ReturnValue

        Catch ex As Exception
            Throw New Exception("Unable to read filters (Handlers.Booking.Objects.Objects.GetListFilter) " _
                                & "[" & iError & "] " & ex.Message, ex)
        End Try

    End Function

    ''' <summary>
    ''' Builds the category and sub-category lists for the search form, then loads the search user
    ''' control and fills it through reflection. Every property name set below has to exist on the
    ''' loaded control. GetProperty returns Nothing for a missing name, and the SetValue call on it
    ''' then throws, which surfaces as the wrapped searchcontrol error.
    ''' </summary>
    Private ReadOnly Property SearchForm As Control
        Get
            Dim iError As Integer = 0
            Try
                Dim _ListFilter As List(Of ListFilter)

                iError = 10

                _ListFilter = GetListFilter()

                iError = 100

                Dim _CategoryList As New List(Of DataTypes.Booking.Category)
                Dim _CategoryNew As New DataTypes.Booking.Category

                ' Inclusion rule: as soon as the filter holds one CategoryAdd, only the listed
                ' active categories of the Objects type are taken. With no CategoryAdd, every
                ' active Objects category is taken. Filter "2,5" gives categories 2 and 5 if they
                ' are active, while an empty filter gives all of them.
                If _ListFilter.Exists(Function(n) n.Type = ListFilter.eType.CategoryAdd) Then
                    'Add all categories added in filter
                    _CategoryList.AddRange(_CategoryNew.CategoriesList.FindAll(Function(n) _
                                                                                   n.Type = DataTypes.Booking.Category.eType.Objects _
                                                                                   And _ListFilter.Exists(Function(x) _
                                                                                                             x.Type = ListFilter.eType.CategoryAdd _
                                                                                                             And x.Id = n.CategoryId) _
                                                                                   And n.Active))
                Else
                    'Add all categories except those removed in filter
                    _CategoryList.AddRange(_CategoryNew.CategoriesList.FindAll(Function(n) _
                                                                                   n.Type = DataTypes.Booking.Category.eType.Objects _
                                                                                   And n.Active))
                End If
                'Remove categories from filter
                If _ListFilter.Exists(Function(n) n.Type = ListFilter.eType.CategoryRemove) Then
                    ' Removal runs after inclusion, so an id that is both added and removed is
                    ' dropped: "2,3,-3" leaves only category 2.
                    _CategoryList.RemoveAll(Function(n) _ListFilter.Exists(Function(x) _
                                                                              x.Type = ListFilter.eType.CategoryRemove _
                                                                              And x.Id = n.CategoryId))
                End If

                ' Same inclusion and removal rules as for categories, using CategorySubAdd and
                ' CategorySubRemove against categories of the ObjectsSub type.
                Dim _CategorySubList As New List(Of DataTypes.Booking.Category)

                If _ListFilter.Exists(Function(n) n.Type = ListFilter.eType.CategorySubAdd) Then
                    'Add all categories added in filter
                    _CategorySubList.AddRange(_CategoryNew.CategoriesList.FindAll(Function(n) _
                                                                                   n.Type = DataTypes.Booking.Category.eType.ObjectsSub _
                                                                                   And _ListFilter.Exists(Function(x) _
                                                                                                             x.Type = ListFilter.eType.CategorySubAdd _
                                                                                                             And x.Id = n.CategoryId) _
                                                                                   And n.Active))
                Else
                    'Add all categories except those removed in filter
                    _CategorySubList.AddRange(_CategoryNew.CategoriesList.FindAll(Function(n) _
                                                                                   n.Type = DataTypes.Booking.Category.eType.ObjectsSub _
                                                                                   And n.Active))
                End If
                'Remove categories from filter
                If _ListFilter.Exists(Function(n) n.Type = ListFilter.eType.CategorySubRemove) Then
                    _CategorySubList.RemoveAll(Function(n) _ListFilter.Exists(Function(x) _
                                                                              x.Type = ListFilter.eType.CategorySubRemove _
                                                                              And x.Id = n.CategoryId))
                End If

                _CategoryNew = Nothing

                'Remove categories that don't have texts set
                _CategoryList.RemoveAll(Function(n) Not n.TextsList.Exists(Function(x) x.LanguageId = _LanguageId))
                ' Categories without a text in the current language are dropped from both lists,
                ' so the form never receives an entry it has no name for. CategorySort therefore
                ' always finds names for the entries left.
                _CategorySubList.RemoveAll(Function(n) Not n.TextsList.Exists(Function(x) x.LanguageId = _LanguageId))

                'Sort categories
                _CategoryList.Sort(AddressOf CategorySort)
                ' Both lists are ordered by CategorySort: the Sort value first, then the name.
                _CategorySubList.Sort(AddressOf CategorySort)

                _GlobalData.jQuery = True
                _GlobalData.Datejs = True

                Dim myControl As New UserControl
                ' LoadControl is available because this class derives from Page. The UserControl
                ' created on the line above is replaced by the loaded instance.
                myControl = Me.LoadControl("~/UserControls/Booking/ObjectsSearch01/ObjectsSearch01.ascx")

                myControl.GetType.GetProperty("LanguageId").SetValue(myControl, _LanguageId, Nothing)
                myControl.GetType.GetProperty("IsMobile").SetValue(myControl, _IsMobile, Nothing)

                myControl.GetType.GetProperty("CategoryList").SetValue(myControl, _CategoryList, Nothing)
                myControl.GetType.GetProperty("CategorySubList").SetValue(myControl, _CategorySubList, Nothing)

                ' Hands this handler instance to the control, giving it access to the public and
                ' friend members of this class.
                myControl.GetType.GetProperty("MyHandler").SetValue(myControl, Me, Nothing)

                Return myControl

            Catch ex As Exception
                Throw New Exception("Unable to create searchcontrol (Handlers.Booking.Objects.Objects.SearchForm) " _
                                    & "[" & iError & "] " & ex.Message, ex)
            End Try
        End Get

    End Property

    ''' <summary>
    ''' Comparison for List.Sort. The category Sort value decides first, ascending. On a tie, the
    ''' names in the current language are compared, but only when both categories have such a text;
    ''' otherwise they count as equal. Two categories with Sort 1 named "Boats" and "Bikes" end up
    ''' as "Bikes", "Boats".
    ''' </summary>
    Private Function CategorySort(ByVal a As DataTypes.Booking.Category, ByVal b As DataTypes.Booking.Category) As Integer

        Dim tta As Integer = a.Sort.CompareTo(b.Sort)
        If tta = 0 Then
            If a.TextsList.Exists(Function(n) n.LanguageId = _LanguageId) _
                AndAlso b.TextsList.Exists(Function(n) n.LanguageId = _LanguageId) Then

                tta = a.TextsList.Find(Function(n) n.LanguageId = _LanguageId).Name.CompareTo(b.TextsList.Find(Function(n) n.LanguageId = _LanguageId).Name)
            End If
        End If
        Return tta
    End Function

#End Region

#Region "List"

    ''' <summary>
    ''' Builds the availability list. GetObjectsList fills both the objects that can be booked for
    ''' the requested period and the adjusted dates per object. Both lists are handed to the result
    ''' user control with the same reflection pattern as the search form.
    ''' </summary>
    Private ReadOnly Property Resultset As Control
        Get
            Dim iError As Integer = 0

            Try
                iError = 10

                Dim ObjectDates As New List(Of ObjectDates)
                Dim ObjectsList As New List(Of DataTypes.Booking.Objects.Objects)

                iError = 20

                GetObjectsList(ObjectsList, ObjectDates)

                iError = 30

                _GlobalData.jQuery = True
                _GlobalData.Datejs = True
                _GlobalData.FancyBox = True
                ' The gallery name matches the "objects_gallery" class and rel prefix that
                ' ImageControl writes on each image link.
                _GlobalData.FancyBoxGalleryName = "objects_gallery"

                iError = 40

                Dim myControl As New UserControl
                myControl = Me.LoadControl("~/UserControls/Booking/Objects01/Objects01.ascx")

                myControl.GetType.GetProperty("LanguageId").SetValue(myControl, _LanguageId, Nothing)
                myControl.GetType.GetProperty("IsMobile").SetValue(myControl, _IsMobile, Nothing)

                myControl.GetType.GetProperty("ObjectsList").SetValue(myControl, ObjectsList, Nothing)
                myControl.GetType.GetProperty("ObjectDates").SetValue(myControl, ObjectDates, Nothing)

                myControl.GetType.GetProperty("MyHandler").SetValue(myControl, Me, Nothing)

                '---------------------------------------------------------------------------------------------
                'Return
                '---------------------------------------------------------------------------------------------
                Return myControl

            Catch ex As Exception
                Throw New Exception("Unable to list objects (Handlers.Booking.Objects.Objects.Resultset) " _
                                    & "[" & iError & "] " & ex.Message, ex)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Produces the objects that are free for the period given in the query string. Both lists are
    ''' ByRef and only appended to, so callers pass empty lists. The filter strings are applied
    ''' first, then the "c"/"sc" category restriction and the start and end from the query. For each
    ''' remaining object, start and end are moved onto its schema. Schema exceptions, booking limits
    ''' and existing bookings are then tested, and the object is dropped if any test fails. The
    ''' result is sorted with ObjectsSort.
    ''' </summary>
    Private Sub GetObjectsList(ByRef MyObjectsList As List(Of DataTypes.Booking.Objects.Objects), ByRef MyObjectDates As List(Of ObjectDates))
        Dim iError As Integer = 0
        Try
            Dim _ListFilter As List(Of ListFilter)

            iError = 10

            _ListFilter = GetListFilter()

            iError = 100

            ' Objects follow the same add-then-remove rule as categories, but the three Add types
            ' form a union. With filter category "2" and object "9", the list holds the active
            ' objects of category 2 plus object 9. With no Add entry at all, every active object
            ' is taken.
            Dim _ObjectNew As New DataTypes.Booking.Objects.Objects
            'Build default list with all active objects
            'Add selected items from filter
            If _ListFilter.Exists(Function(n) n.Type = ListFilter.eType.CategoryAdd _
                                        Or n.Type = ListFilter.eType.CategorySubAdd _
                                        Or n.Type = ListFilter.eType.ObjectAdd) Then
                'Add all objects added in filter
                MyObjectsList.AddRange(_ObjectNew.ObjectsList.FindAll(Function(n) _
                                                                       (_ListFilter.Exists(Function(x) _
                                                                                                            x.Type = ListFilter.eType.CategoryAdd _
                                                                                                            And x.Id = n.CategoryId) _
                                                                       Or _ListFilter.Exists(Function(y) _
                                                                                                     y.Type = ListFilter.eType.CategorySubAdd _
                                                                                                     And y.Id = n.CategorySub) _
                                                                       Or _ListFilter.Exists(Function(z) _
                                                                                                     z.Type = ListFilter.eType.ObjectAdd _
                                                                                                     And z.Id = n.ObjectId)) _
                                                                       And n.Active))
            Else
                'Add all active objects except those removed in filter
                MyObjectsList.AddRange(_ObjectNew.ObjectsList.FindAll(Function(n) n.Active))
            End If
            'Remove objects from filter
            If _ListFilter.Exists(Function(n) n.Type = ListFilter.eType.CategoryRemove _
                                 Or n.Type = ListFilter.eType.CategorySubRemove _
                                 Or n.Type = ListFilter.eType.ObjectRemove) Then

                ' Any of the three Remove types drops an object: a removed category, a removed
                ' sub-category or a removed object id. Because this runs after inclusion, a
                ' removal always wins over an inclusion of the same object.
                MyObjectsList.RemoveAll(Function(n) _ListFilter.Exists(Function(x) _
                                                                          x.Type = ListFilter.eType.CategoryRemove _
                                                                          And x.Id = n.CategoryId) _
                                                Or _ListFilter.Exists(Function(y) _
                                                                          y.Type = ListFilter.eType.CategorySubRemove _
                                                                          And y.Id = n.CategorySub) _
                                                Or _ListFilter.Exists(Function(z) _
                                                                          z.Type = ListFilter.eType.ObjectRemove _
                                                                          And z.Id = n.ObjectId))
            End If
            _ObjectNew = Nothing

            iError = 200

            'Remove objects from not selected category
            Dim CategoryId As Integer = 0
            Dim CategorySub As Integer = 0
            ' "c" and "sc" are converted implicitly from the query string, so a non-numeric value
            ' throws and is reported with step 200. A missing value or zero leaves the list
            ' unrestricted.
            If Not System.Web.HttpContext.Current.Request.QueryString("c") = Nothing Then
                CategoryId = System.Web.HttpContext.Current.Request.QueryString("c")
            End If
            If Not System.Web.HttpContext.Current.Request.QueryString("sc") = Nothing Then
                CategorySub = System.Web.HttpContext.Current.Request.QueryString("sc")
            End If

            ' Keeps only objects in the requested category and, if one is given, the requested
            ' sub-category; both restrictions can apply together.
            If CategoryId > 0 Then MyObjectsList.RemoveAll(Function(n) Not n.CategoryId = CategoryId)
            If CategorySub > 0 Then MyObjectsList.RemoveAll(Function(n) Not n.CategorySub = CategorySub)

            'Possible to select start and enddate
            Dim dStart As Date = Date.Now
            ' Without "sd" and "ed", both ends keep the current time. The schema and limit checks
            ' below then run against a zero-length period at the present moment, including its
            ' current hour and minute.
            Dim dEnd As Date = Date.Now

            ' The start is built from the "sd" date plus hour "sth" and minute "stm", each
            ' defaulting to 0 when missing, empty or non-numeric. With sth=9 and stm=5 the text
            ' becomes the sd date followed by "09:05:00", because both parts are padded to two
            ' digits.
            If Not System.Web.HttpContext.Current.Request.QueryString("sd") = Nothing AndAlso
                IsDate(System.Web.HttpContext.Current.Request.QueryString("sd")) Then

                Dim tsth As Integer = 0
                Dim tstm As Integer = 0

                If Not System.Web.HttpContext.Current.Request.QueryString("sth") = Nothing AndAlso
                    System.Web.HttpContext.Current.Request.QueryString("sth").Length > 0 AndAlso
                    IsNumeric(System.Web.HttpContext.Current.Request.QueryString("sth")) Then

                    tsth = System.Web.HttpContext.Current.Request.QueryString("sth")
                End If
                If Not System.Web.HttpContext.Current.Request.QueryString("stm") = Nothing AndAlso
                    System.Web.HttpContext.Current.Request.QueryString("stm").Length > 0 AndAlso
                    IsNumeric(System.Web.HttpContext.Current.Request.QueryString("stm")) Then

                    tstm = System.Web.HttpContext.Current.Request.QueryString("stm")
                End If

                ' CDate parses the combined text. An hour or minute outside the valid clock range,
                ' such as sth=25, makes the conversion throw, reported with step 200.
                dStart = CDate(System.Web.HttpContext.Current.Request.QueryString("sd") & " " &
                                tsth.ToString("00") & ":" & tstm.ToString("00") & ":00")

            End If

            ' The end follows the same pattern, with "ed" for the date, "xeth" for the hour and
            ' "etm" for the minute.
            If Not System.Web.HttpContext.Current.Request.QueryString("ed") = Nothing AndAlso
                IsDate(System.Web.HttpContext.Current.Request.QueryString("ed")) Then

                Dim teth As Integer = 0
                Dim etm As Integer = 0

                If Not System.Web.HttpContext.Current.Request.QueryString("xeth") = Nothing AndAlso
                    System.Web.HttpContext.Current.Request.QueryString("xeth").Length > 0 AndAlso
                    IsNumeric(System.Web.HttpContext.Current.Request.QueryString("xeth")) Then

                    teth = System.Web.HttpContext.Current.Request.QueryString("xeth")
                End If
                If Not System.Web.HttpContext.Current.Request.QueryString("etm") = Nothing AndAlso
                    System.Web.HttpContext.Current.Request.QueryString("etm").Length > 0 AndAlso
                    IsNumeric(System.Web.HttpContext.Current.Request.QueryString("etm")) Then

                    etm = System.Web.HttpContext.Current.Request.QueryString("etm")
                End If

                dEnd = CDate(System.Web.HttpContext.Current.Request.QueryString("ed") & " " &
                                teth.ToString("00") & ":" & etm.ToString("00") & ":00")
            End If

            iError = 300

            'Make a list of avaiable times, first compare objects schema
            '---------------------------------------------------------------------------------------------
            'Get bookings from selected shoir period
            '---------------------------------------------------------------------------------------------
            Dim ObjectSchema As New DataTypes.Booking.Objects.Schema
            Dim _Object As New DataTypes.Booking.Objects.Objects
            Dim tBooking As New DataTypes.Booking.Objects.Booking

            ' The loop iterates over this copy because objects that fail a check are removed from
            ' MyObjectsList inside the loop. Removing from the list being enumerated would make
            ' the For Each throw.
            Dim ObjectListTmp As New List(Of DataTypes.Booking.Objects.Objects)
            ObjectListTmp.AddRange(MyObjectsList)

            iError = 400

            'Fetch schema
            For Each _item As DataTypes.Booking.Objects.Objects In ObjectListTmp
                iError = 410

                Dim DayIsTime As Boolean = True

                ' The schema for the current object replaces the previous value on each pass, and
                ' the next lookup runs on the SchemaList of that replaced value.
                ObjectSchema = ObjectSchema.SchemaList.Find(Function(n) n.SchemaId = _item.SchemaId)

                Dim ObjectDatesItem As New ObjectDates

                ' Every object starts from the same requested period. The steps below may move its
                ' start and end onto the object's own schema times.
                ObjectDatesItem.ObjectId = _item.ObjectId

                ObjectDatesItem.DateStart = dStart
                ObjectDatesItem.DateEnd = dEnd

                '---------------------------------------------------------------------------------------------
                'Check if day is in schema
                '---------------------------------------------------------------------------------------------

                'Start time
                iError = 420

                ' The start date is usable only when the object's schema has a time entry for its
                ' weekday (DayOfWeek, with Sunday as 0) and that entry's recurrence range covers
                ' the start. Otherwise the object is marked unavailable, and the end is not
                ' examined.
                If ObjectSchema.TimeList.Exists(Function(n) n.SchemaId = _item.SchemaId _
                                                And n.WeekDay = CInt(ObjectDatesItem.DateStart.DayOfWeek) _
                                                And CDate(n.RecurrentStart) <= ObjectDatesItem.DateStart _
                                                And CDate(n.RecurrentEnd) >= ObjectDatesItem.DateStart) Then

                    Dim MidnightException As Boolean = False
                    Dim StartTime As New DataTypes.Booking.Objects.Schema.SchemaTime

                    iError = 450

                    'Get fixed start time (weekly settings)
                    If ObjectSchema.TimeList.Exists(Function(n) n.SchemaId = _item.SchemaId _
                                                    And n.FixedTime _
                                                    And n.WeekDay = CInt(ObjectDatesItem.DateStart.DayOfWeek) _
                                                    And CDate(n.RecurrentStart) <= ObjectDatesItem.DateStart _
                                                    And CDate(n.RecurrentEnd) >= ObjectDatesItem.DateStart) Then

                        ' Start case one: a fixed-time entry exists for that weekday. The start is
                        ' moved to that entry's TimeFrom on the start date, and the requested
                        ' clock time is ignored.
                        iError = 460

                        StartTime = ObjectSchema.TimeList.Find(Function(n) n.SchemaId = _item.SchemaId _
                                                                       And n.FixedTime _
                                                                       And n.WeekDay = CInt(ObjectDatesItem.DateStart.DayOfWeek) _
                                                                       And CDate(n.RecurrentStart) <= ObjectDatesItem.DateStart _
                                                                       And CDate(n.RecurrentEnd) >= ObjectDatesItem.DateStart)

                        ObjectDatesItem.DateStart = New Date(ObjectDatesItem.DateStart.Year, ObjectDatesItem.DateStart.Month, ObjectDatesItem.DateStart.Day, StartTime.TimeFrom.Hour, StartTime.TimeFrom.Minute, 0)
                    ElseIf ObjectDatesItem.DateStart.Hour = 0 _
                        And ObjectDatesItem.DateStart.Minute = 0 Then

                        ' Start case two: a start at exactly 00:00 means no clock time was chosen.
                        ' The earliest TimeFrom of the matching entries becomes the start, and
                        ' MidnightException marks it as floating so ExceptionCheck may move it.
                        ' Entries 08:00-12:00 and 13:00-17:00 give a start of 08:00.
                        iError = 470

                        'Get first time of day (time related)
                        StartTime.TimeFrom = New Date(Date.Now.Year, Date.Now.Month, Date.Now.Day, 23, 59, 0)

                        ' The 23:59 seed is replaced by any entry that starts earlier. Times of
                        ' day are compared by placing both on today's date, so whatever date is
                        ' stored in TimeFrom does not matter.
                        For Each tt As DataTypes.Booking.Objects.Schema.SchemaTime In _
                            ObjectSchema.TimeList.FindAll(Function(n) n.SchemaId = _item.SchemaId _
                                                          And n.WeekDay = CInt(ObjectDatesItem.DateStart.DayOfWeek) _
                                                          And CDate(n.RecurrentStart) <= ObjectDatesItem.DateStart _
                                                          And CDate(n.RecurrentEnd) >= ObjectDatesItem.DateStart)

                            If New Date(Date.Now.Year, Date.Now.Month, Date.Now.Day, StartTime.TimeFrom.Hour, StartTime.TimeFrom.Minute, StartTime.TimeFrom.Second) _
                                > New Date(Date.Now.Year, Date.Now.Month, Date.Now.Day, tt.TimeFrom.Hour, tt.TimeFrom.Minute, tt.TimeFrom.Second) Then

                                StartTime = tt
                            End If
                        Next

                        MidnightException = True
                        ObjectDatesItem.DateStart = New Date(ObjectDatesItem.DateStart.Year, ObjectDatesItem.DateStart.Month, ObjectDatesItem.DateStart.Day, StartTime.TimeFrom.Hour, StartTime.TimeFrom.Minute, 0)
                    Else
                        ' Start case three: an explicit clock time must fall inside an entry for
                        ' that weekday, with both ends inclusive. The comparison is at minute
                        ' precision through ToShortTimeString. With an entry 08:00-17:00, a start
                        ' of 17:00 passes and 17:15 fails.
                        If Not ObjectSchema.TimeList.Exists(Function(n) n.WeekDay = CInt(ObjectDatesItem.DateStart.DayOfWeek) _
                                                            And CDate(n.RecurrentStart) <= ObjectDatesItem.DateStart _
                                                            And CDate(n.RecurrentEnd) >= ObjectDatesItem.DateStart _
                                                            And CDate(n.TimeFrom.ToShortTimeString) <= CDate(ObjectDatesItem.DateStart.ToShortTimeString) _
                                                            And CDate(n.TimeTo.ToShortTimeString) >= CDate(ObjectDatesItem.DateStart.ToShortTimeString)) Then
                            iError = 480
                            DayIsTime = False
                        End If
                    End If

                    iError = 500

                    If DayIsTime Then
                        'Check for exceptions
                        If Not ExceptionCheck(ObjectDatesItem.DateStart, MidnightException, True, _item, ObjectSchema) Then
                            DayIsTime = False
                        End If
                    End If

                Else
                    DayIsTime = False
                End If

                'End time
                iError = 600
                ' The end is examined only when the start succeeded. It uses three cases that
                ' mirror the start cases, keyed on the end date's weekday.
                If DayIsTime AndAlso ObjectSchema.TimeList.Exists(Function(n) n.SchemaId = _item.SchemaId _
                                                And n.WeekDay = CInt(ObjectDatesItem.DateEnd.DayOfWeek) _
                                                And CDate(n.RecurrentStart) <= ObjectDatesItem.DateEnd _
                                                And CDate(n.RecurrentEnd) >= ObjectDatesItem.DateEnd) Then

                    Dim MidnightException As Boolean = False
                    Dim EndTime As New DataTypes.Booking.Objects.Schema.SchemaTime

                    iError = 650

                    'Get fixed start time (weekly settings)
                    If ObjectSchema.TimeList.Exists(Function(n) n.FixedTime _
                                                    And n.WeekDay = CInt(ObjectDatesItem.DateEnd.DayOfWeek) _
                                                    And n.RecurrentStart <= ObjectDatesItem.DateEnd _
                                                    And n.RecurrentEnd >= ObjectDatesItem.DateEnd) Then

                        ' End case one: a fixed-time entry for the end weekday sets the clock time
                        ' of the end from that entry.
                        iError = 660

                        EndTime = ObjectSchema.TimeList.Find(Function(n) n.FixedTime _
                                                                       And n.WeekDay = CInt(ObjectDatesItem.DateEnd.DayOfWeek) _
                                                                       And CDate(n.RecurrentStart) <= ObjectDatesItem.DateEnd _
                                                                       And CDate(n.RecurrentEnd) >= ObjectDatesItem.DateEnd)

                        ObjectDatesItem.DateEnd = New Date(ObjectDatesItem.DateEnd.Year, ObjectDatesItem.DateEnd.Month, ObjectDatesItem.DateEnd.Day, EndTime.TimeFrom.Hour, EndTime.TimeFrom.Minute, 0)
                    ElseIf ObjectDatesItem.DateEnd.Hour = 0 _
                        And ObjectDatesItem.DateEnd.Minute = 0 Then

                        ' End case two: an end at 00:00 takes the latest TimeTo of the matching
                        ' entries, starting from a seed of 00:00, and is marked as floating.
                        ' Entries 08:00-12:00 and 13:00-17:00 give an end of 17:00.
                        iError = 670

                        'Get last time of day (time related)
                        EndTime.TimeTo = New Date(Date.Now.Year, Date.Now.Month, Date.Now.Day, 0, 0, 0)

                        For Each tt As DataTypes.Booking.Objects.Schema.SchemaTime _
                            In ObjectSchema.TimeList.FindAll(Function(n) n.SchemaId = _item.SchemaId _
                                                          And n.WeekDay = CInt(ObjectDatesItem.DateEnd.DayOfWeek) _
                                                          And CDate(n.RecurrentStart) <= ObjectDatesItem.DateEnd _
                                                          And CDate(n.RecurrentEnd) >= ObjectDatesItem.DateEnd)

                            If New Date(Date.Now.Year, Date.Now.Month, Date.Now.Day, EndTime.TimeTo.Hour, EndTime.TimeTo.Minute, EndTime.TimeTo.Second) _
                                < New Date(Date.Now.Year, Date.Now.Month, Date.Now.Day, tt.TimeTo.Hour, tt.TimeTo.Minute, tt.TimeTo.Second) Then

                                EndTime = tt
                            End If
                        Next

                        MidnightException = True
                        ObjectDatesItem.DateEnd = New Date(ObjectDatesItem.DateEnd.Year, ObjectDatesItem.DateEnd.Month, ObjectDatesItem.DateEnd.Day, EndTime.TimeTo.Hour, EndTime.TimeTo.Minute, 0)

                    ElseIf Not ObjectSchema.TimeList.Exists(Function(n) n.WeekDay = CInt(ObjectDatesItem.DateEnd.DayOfWeek) _
                                            And CDate(n.RecurrentStart) <= ObjectDatesItem.DateEnd _
                                            And CDate(n.RecurrentEnd) >= ObjectDatesItem.DateEnd _
                                            And CDate(n.TimeFrom.ToShortTimeString) <= CDate(ObjectDatesItem.DateEnd.ToShortTimeString) _
                                            And CDate(n.TimeTo.ToShortTimeString) >= CDate(ObjectDatesItem.DateEnd.ToShortTimeString)) Then
                        ' End case three: an explicit end time that lies outside every entry for
                        ' that weekday makes the object unavailable.
                        iError = 680
                        DayIsTime = False
                    End If

                    iError = 700

                    ' IsStartDate is False here, so a floating end that hits an exception is moved
                    ' backwards, towards earlier times. The result is copied back into DateEnd the
                    ' same way as for the start.
                    If DayIsTime Then
                        'Check for exceptions
                        If Not ExceptionCheck(ObjectDatesItem.DateEnd, MidnightException, False, _item, ObjectSchema) Then
                            DayIsTime = False
                        End If
                    End If
                Else
                    DayIsTime = False
                End If

                iError = 790

                '---------------------------------------------------------------------------------------------
                'Finally check if object has been already bookedd for selected time
                '---------------------------------------------------------------------------------------------

                MyObjectDates.Add(ObjectDatesItem)

                ' The dates entry has already been appended with the adjusted times, even if the
                ' object turns out unavailable below. Checkout looks it up by ObjectId.
                iError = 800

                If DayIsTime Then
                    ' Booking limits, all in minutes. The start must be at least BookMin plus five
                    ' minutes from now. A BookMax above zero caps how far ahead the start may lie.
                    ' The duration must be at least TimeMin and, when TimeMax is above zero, at
                    ' most TimeMax. BookMin 60 rejects any start less than 65 minutes ahead. A
                    ' 09:00-10:30 period (90 minutes) passes TimeMin 60 and TimeMax 120.
                    If ObjectDatesItem.DateStart < Date.Now.AddMinutes(_item.BookMin + 5) _
                        Or (_item.BookMax > 0 And ObjectDatesItem.DateStart > Date.Now.AddMinutes(_item.BookMax)) _
                        Or DateDiff(DateInterval.Minute, ObjectDatesItem.DateStart, ObjectDatesItem.DateEnd) < _item.TimeMin _
                        Or (_item.TimeMax > 0 And DateDiff(DateInterval.Minute, ObjectDatesItem.DateStart, ObjectDatesItem.DateEnd) > _item.TimeMax) Then

                        iError = 850

                        DayIsTime = False
                    End If
                End If

                iError = 900

                If DayIsTime Then
                    ' Overlap with an existing booking of the same object is found in three ways:
                    ' the start lies in [TimeFrom, TimeTo), the end lies in (TimeFrom, TimeTo], or
                    ' the period starts at or before the booking and ends after its start.
                    ' Touching periods do not clash: with a booking 10:00-11:00, a request
                    ' 11:00-12:00 fails all three tests and stays available.
                    If tBooking(False).Exists(Function(n) n.ObjectId = _item.ObjectId _
                                       And ((ObjectDatesItem.DateStart >= n.TimeFrom And ObjectDatesItem.DateStart < n.TimeTo) _
                                        Or (ObjectDatesItem.DateEnd > n.TimeFrom And ObjectDatesItem.DateEnd <= n.TimeTo) _
                                        Or (ObjectDatesItem.DateStart <= n.TimeFrom And ObjectDatesItem.DateEnd > n.TimeFrom))) Then

                        iError = 950

                        DayIsTime = False
                    End If
                End If

                iError = 1000

                If Not DayIsTime Then
                    'No availabe times for this object. Therefore, remove it from list.

                    iError = 1050

                    ' Removes the object from the output only. The copy being iterated and the
                    ' dates entry already added are unaffected.
                    MyObjectsList.RemoveAll(Function(n) n.ObjectId = _item.ObjectId)

                End If

            Next

            iError = 2000

            'Cleanup
            ObjectListTmp = Nothing
            ObjectSchema = Nothing
            tBooking = Nothing

            iError = 10000

            ' Final order is category, then sub-category, then object name, as defined in
            ' ObjectsSort.
            MyObjectsList.Sort(AddressOf ObjectsSort)

        Catch ex As Exception
            Throw New Exception("Unable to retrieve list of objects (Handlers.Booking.Objects.Objects.GetObjectsList) " _
                                & "[" & iError & "] " & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Tests whether CheckDate collides with a schema exception and, when allowed, moves it to a
    ''' free time. ExceptionsTmp holds the schema time entries for the weekday. ExceptionsTmp2 holds
    ''' the exceptions for this object or for all objects (ObjectsId 0) that either fall on that
    ''' exact date (WeekDay -1) or recur on that weekday. A non-floating time that collides returns
    ''' False at once. A floating one is moved forward for a start or backward for an end, then
    ''' checked again.
    ''' </summary>
    Private Function ExceptionCheck(ByRef CheckDate As Date, ByVal FloatingTime As Boolean, ByVal IsStartDate As Boolean, ByVal MyObject As DataTypes.Booking.Objects.Objects, ByVal tSchema As DataTypes.Booking.Objects.Schema) As Boolean
        Dim iError As Integer = 0
        Try
            iError = 10
            ' Working copy: the loop below moves _TimeCheck, and CheckDate is written only at the
            ' end of the floating path.
            Dim _TimeCheck As Date = CheckDate

            iError = 20
            Dim ExceptionsTmp As New List(Of DataTypes.Booking.Objects.Schema.SchemaTime)
            ExceptionsTmp.AddRange(tSchema.TimeList.FindAll(Function(n) n.WeekDay = CInt(_TimeCheck.DayOfWeek)))

            iError = 30
            Dim ExceptionsTmp2 As New List(Of DataTypes.Booking.Objects.Schema.Exceptions)
            ' And binds tighter than Or in Visual Basic, so the date test belongs to the WeekDay
            ' -1 branch. A one-off exception matches when its TimeFrom falls on the same date; a
            ' recurring one matches when its weekday matches.
            ExceptionsTmp2.AddRange(tSchema.ExceptionsList.FindAll(Function(n) (n.ObjectsId = MyObject.ObjectId Or n.ObjectsId = 0) _
                                                                   And (n.WeekDay = -1 _
                                                                        And CDate(_TimeCheck.ToShortDateString) = CDate(n.TimeFrom.ToShortDateString) _
                                                                        Or n.WeekDay = CInt(_TimeCheck.DayOfWeek))))
            iError = 40
            ' Collision rule, compared as times of day at minute precision. A time collides when
            ' it lies strictly inside an exception, or equals an exception's start while some
            ' schema entry also starts then. It also collides when it equals an exception's end
            ' while some entry also ends then, or when one exception starts exactly where another
            ' ends. With an exception 12:00-13:00, 12:30 collides, while 12:00 collides only if a
            ' schema entry also starts at 12:00.
            If ExceptionsTmp2.Exists(Function(n) (CDate(_TimeCheck.ToShortTimeString) > CDate(n.TimeFrom.ToShortTimeString) _
                                And CDate(_TimeCheck.ToShortTimeString) < CDate(n.TimeTo.ToShortTimeString)) _
                                Or (CDate(_TimeCheck.ToShortTimeString) = CDate(n.TimeFrom.ToShortTimeString) _
                                    And ExceptionsTmp.Exists(Function(x) CDate(x.TimeFrom.ToShortTimeString) = CDate(n.TimeFrom.ToShortTimeString))) _
                                Or (CDate(_TimeCheck.ToShortTimeString) = CDate(n.TimeTo.ToShortTimeString) _
                                    And ExceptionsTmp.Exists(Function(x) CDate(x.TimeTo.ToShortTimeString) = CDate(n.TimeTo.ToShortTimeString)))) _
                OrElse ExceptionsTmp2.Exists(Function(n) CDate(n.TimeFrom.ToShortTimeString) = CDate(_TimeCheck.ToShortTimeString) _
                                AndAlso ExceptionsTmp2.Exists(Function(x) Not x.ExceptionsId = n.ExceptionsId _
                                    And CDate(x.TimeTo.ToShortTimeString) = CDate(_TimeCheck.ToShortTimeString))) Then
                iError = 100
                'We've an exception, check if we can change time to fit available time
                If FloatingTime Then
                    iError = 200

                    ' Sorting sets the search direction: ascending by TimeFrom for a start and
                    ' descending for an end. The loop therefore visits the nearest exceptions and
                    ' entries in the direction the time is allowed to move.
                    If IsStartDate Then
                        ExceptionsTmp.Sort(Function(a, b) a.TimeFrom.CompareTo(b.TimeFrom))
                        ExceptionsTmp2.Sort(Function(a, b) a.TimeFrom.CompareTo(b.TimeFrom))
                    Else
                        ExceptionsTmp.Sort(Function(a, b) b.TimeFrom.CompareTo(a.TimeFrom))
                        ExceptionsTmp2.Sort(Function(a, b) b.TimeFrom.CompareTo(a.TimeFrom))
                    End If

                    iError = 300
                    Dim X As Integer = 0
                    Dim _iLoop As Integer = 0
                    ' The loop runs while the time still collides and there is room to move: an
                    ' entry ending later than the current time for a start, or one starting
                    ' earlier for an end. _iLoop caps it at 100 passes and X allows one pass per
                    ' exception, so it always terminates.
                    Do While _iLoop < 100 AndAlso X < ExceptionsTmp2.Count _
                        AndAlso (ExceptionsTmp2.Exists(Function(n) (CDate(_TimeCheck.ToShortTimeString) > CDate(n.TimeFrom.ToShortTimeString) _
                                        And CDate(_TimeCheck.ToShortTimeString) < CDate(n.TimeTo.ToShortTimeString)) _
                                        Or (CDate(_TimeCheck.ToShortTimeString) = CDate(n.TimeFrom.ToShortTimeString) _
                                            And ExceptionsTmp.Exists(Function(y) CDate(y.TimeFrom.ToShortTimeString) = CDate(n.TimeFrom.ToShortTimeString))) _
                                        Or (CDate(_TimeCheck.ToShortTimeString) = CDate(n.TimeTo.ToShortTimeString) _
                                            And ExceptionsTmp.Exists(Function(y) CDate(y.TimeTo.ToShortTimeString) = CDate(n.TimeTo.ToShortTimeString)))) _
                            OrElse ExceptionsTmp2.Exists(Function(n) CDate(n.TimeFrom.ToShortTimeString) = CDate(_TimeCheck.ToShortTimeString) _
                                        AndAlso ExceptionsTmp2.Exists(Function(y) Not y.ExceptionsId = n.ExceptionsId _
                                            And CDate(y.TimeTo.ToShortTimeString) = CDate(_TimeCheck.ToShortTimeString)))) _
                        AndAlso ((IsStartDate AndAlso ExceptionsTmp.Exists(Function(n) CDate(n.TimeTo.ToShortTimeString) > CDate(_TimeCheck.ToShortTimeString))) _
                            OrElse (Not IsStartDate AndAlso ExceptionsTmp.Exists(Function(n) CDate(n.TimeFrom.ToShortTimeString) < CDate(_TimeCheck.ToShortTimeString))))

                        iError = 400
                        _iLoop += 1

                        'First, try to to change to timeto/from in exceptions
                        If IsStartDate Then
                            ' Each pass first jumps past the next exception in sorted order: a
                            ' start moves to that exception's TimeTo, an end to its TimeFrom. The
                            ' date part is kept; only the clock time is replaced, with seconds set
                            ' to 00.
                            _TimeCheck = CDate(_TimeCheck.ToShortDateString & " " & ExceptionsTmp2(X).TimeTo.ToShortTimeString & ":00")
                        Else
                            _TimeCheck = CDate(_TimeCheck.ToShortDateString & " " & ExceptionsTmp2(X).TimeFrom.ToShortTimeString & ":00")
                        End If
                        X += 1

                        iError = 450
                        ' If the new time lies strictly inside a schema entry, and not on an
                        ' entry's end (for a start) or an entry's beginning (for an end), it is
                        ' left for the loop condition to test again.
                        If ExceptionsTmp.Exists(Function(n) CDate(n.TimeFrom.ToShortTimeString) < CDate(_TimeCheck.ToShortTimeString) _
                                                        And CDate(n.TimeTo.ToShortTimeString) > CDate(_TimeCheck.ToShortTimeString)) _
                            AndAlso Not ((IsStartDate AndAlso ExceptionsTmp.Exists(Function(n) CDate(n.TimeTo.ToShortTimeString) = CDate(_TimeCheck.ToShortTimeString))) _
                                         Or (Not IsStartDate AndAlso ExceptionsTmp.Exists(Function(n) CDate(n.TimeFrom.ToShortTimeString) = CDate(_TimeCheck.ToShortTimeString)))) Then

                            'Stay in loop, time had to be changed
                        ElseIf (IsStartDate AndAlso ExceptionsTmp.Exists(Function(n) CDate(n.TimeTo.ToShortTimeString) > CDate(_TimeCheck.ToShortTimeString))) _
                            OrElse (Not IsStartDate AndAlso ExceptionsTmp.Exists(Function(n) CDate(n.TimeFrom.ToShortTimeString) < CDate(_TimeCheck.ToShortTimeString))) Then

                            ' Otherwise the time is moved into the next schema entry in the search
                            ' direction. A start goes to the TimeFrom of the first entry ending
                            ' after it; an end goes to the TimeTo of the first entry starting
                            ' before it. First cannot fail here because the ElseIf has just
                            ' confirmed that such an entry exists.
                            If IsStartDate Then
                                _TimeCheck = CDate(_TimeCheck.ToShortDateString & " " & ExceptionsTmp.First(Function(n) CDate(n.TimeTo.ToShortTimeString) > CDate(_TimeCheck.ToShortTimeString)).TimeFrom.ToShortTimeString & ":00")
                            Else
                                _TimeCheck = CDate(_TimeCheck.ToShortDateString & " " & ExceptionsTmp.First(Function(n) CDate(n.TimeFrom.ToShortTimeString) < CDate(_TimeCheck.ToShortTimeString)).TimeTo.ToShortTimeString & ":00")
                            End If
                        End If

                    Loop

                    ' The moved time is handed back through CheckDate even when the function then
                    ' returns False.
                    CheckDate = _TimeCheck

                    ' The moved time must lie inside some schema entry, ends included, and pass a
                    ' second, non-floating ExceptionCheck that cannot move it again, so recursion
                    ' is at most one level deep. Example: entry 08:00-17:00, exception
                    ' 08:00-09:00, floating start at 08:00. The start collides because an entry
                    ' also starts at 08:00, jumps to 09:00 and no longer collides. It lies inside
                    ' the entry and passes the nested check, so the result is True with CheckDate
                    ' at 09:00.
                    If ExceptionsTmp.Exists(Function(n) CDate(n.TimeFrom.ToShortTimeString) <= CDate(_TimeCheck.ToShortTimeString) _
                                                And CDate(n.TimeTo.ToShortTimeString) >= CDate(_TimeCheck.ToShortTimeString)) _
                    AndAlso ExceptionCheck(_TimeCheck, False, IsStartDate, MyObject, tSchema) Then
                        Return True
                    Else
                        'Object not available for this time 
                        Return False
                    End If
                Else
                    'Object not available for this time 

                    Return False
                End If
            End If

            'Object available for set time
            Return True

        Catch ex As Exception
            Throw New Exception("Unable to check exception (Handlers.Booking.Objects.Objects.ExceptionCheck) " _
                                & "[" & iError & "] " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Comparison for the object list: category Sort, then category name, then the object's own
    ''' name. When both objects have a sub-category above zero, sub-category Sort and name are
    ''' compared before the object name. A name step is used only when both sides have a text in the
    ''' current language; otherwise that step counts as a tie.
    ''' </summary>
    Private Function ObjectsSort(ByVal a As DataTypes.Booking.Objects.Objects, ByVal b As DataTypes.Booking.Objects.Objects) As Integer

        Dim tta As Integer = a.CategoryData.Sort.CompareTo(b.CategoryData.Sort)
        If tta = 0 Then
            If a.CategoryData.TextsList.Exists(Function(n) n.LanguageId = _LanguageId) _
                AndAlso b.CategoryData.TextsList.Exists(Function(n) n.LanguageId = _LanguageId) Then

                tta = a.CategoryData.TextsList.Find(Function(n) n.LanguageId = _LanguageId).Name.CompareTo(b.CategoryData.TextsList.Find(Function(n) n.LanguageId = _LanguageId).Name)
            End If
        End If
        If tta = 0 _
            AndAlso a.CategorySub > 0 AndAlso b.CategorySub > 0 Then

            tta = a.CategorySubData.Sort.CompareTo(b.CategorySubData.Sort)
            If tta = 0 Then
                If a.CategorySubData.TextsList.Exists(Function(n) n.LanguageId = _LanguageId) _
                    AndAlso b.CategorySubData.TextsList.Exists(Function(n) n.LanguageId = _LanguageId) Then

                    tta = a.CategorySubData.TextsList.Find(Function(n) n.LanguageId = _LanguageId).Name.CompareTo(b.CategorySubData.TextsList.Find(Function(n) n.LanguageId = _LanguageId).Name)
                End If
            End If
        End If
        If tta = 0 Then
            If a.TextsList.Exists(Function(n) n.LanguageId = _LanguageId) _
                AndAlso b.TextsList.Exists(Function(n) n.LanguageId = _LanguageId) Then

                tta = a.TextsList.Find(Function(n) n.LanguageId = _LanguageId).Name.CompareTo(b.TextsList.Find(Function(n) n.LanguageId = _LanguageId).Name)
            End If
        End If

        Return tta
    End Function

#End Region

#Region "Addons"

    ''' <summary>
    ''' Default property, so it can be read as handler(objectId). Builds an HTML fragment with a
    ''' header label and one checkbox per addon of the object. Each checkbox id joins "chbAddon",
    ''' the object id and the addon id, so object 12 with addon 3 gives "chbAddon123". Each click
    ''' calls the client function SetPrice with the object id.
    ''' </summary>
    Default Public ReadOnly Property GetAddons(ByVal ObjectId As Integer) As Control
        Get
            Dim iError As Integer = 0

            Try
                iError = 10

                Dim addonControl As New Control
                Dim hasAddons As Boolean = False

                iError = 20

                Dim tContent As New DataTypes.TextsStandard
                tContent.LanguageId = _LanguageId

                ' The wrapper div opened after this header is closed after the loop. When no addon
                ' was added, the whole fragment, header included, is replaced by an empty Control.
                addonControl.Controls.Add(New Label With {.ID = "lblAddonHead", .CssClass = "bookingSubheader", .Text = tContent.Text(258, 0)})
                addonControl.Controls.Add(New Literal With {.Text = " <div class=""bookingData"">"})

                iError = 100

                For Each _item As DataTypes.Booking.Objects.Objects.Addon In _
                    New DataTypes.Booking.Objects.Objects.Addon().AddonsList.FindAll(Function(n) n.ObjectId = ObjectId)

                    iError = 110

                    hasAddons = True
                    addonControl.Controls.Add(New Literal With {.Text = "<div class=""bookingAddonSelection"">" & _
                                              "<input type=""checkbox"" id=""chbAddon" & ObjectId & _item.AddonId & """ onclick=""SetPrice(" & ObjectId & ");"" /> " & _
                                              "<label for=""chbAddon" & ObjectId & _item.AddonId & """>" & _item.AddonData.TextsList.Find(Function(n) n.LanguageId = _LanguageId).Name & "</label> " & _
                                              "<div class=""bookingAddonDescription"">" & _item.AddonData.TextsList.Find(Function(n) n.LanguageId = _LanguageId).Description & "</div></div>"})
                Next

                iError = 200

                addonControl.Controls.Add(New Literal With {.Text = "</div>"})

                tContent = Nothing

                If hasAddons Then
                    Return addonControl
                Else
                    Return New Control
                End If

            Catch ex As Exception
                Throw New Exception("Unable to list addons (Handlers.Booking.Objects.Objects.GetAddons) " _
                                    & "[" & iError & "] " & ex.Message, ex)
            End Try
        End Get
    End Property

#End Region

#Region "Image"

    ''' <summary>
    ''' Renders one HTML literal with a thumbnail link per image. Links carry the class
    ''' "objects_gallery" and a rel of "objects_gallery" plus the object id, so images of one object
    ''' share a gallery group. The title is the image description in the current language, or empty
    ''' when there is none.
    ''' </summary>
    Public Function ImageControl(ByVal ImagesList As List(Of DataTypes.Booking.Objects.Objects.Images)) As Control
        Dim ImageURL As String = "/" & Files.BaseFolderName & "/" & Files.BookingFolderName & "/"
        ' The physical folder is needed only for the File.Exists check on the mobile variant; the
        ' HTML itself uses the site-relative URL.
        Dim ImageFolder As String = System.Web.HttpContext.Current.Server.MapPath(ImageURL)

        Dim xCon As New Literal

        For Each Img As DataTypes.Booking.Objects.Objects.Images In ImagesList
            xCon.Text &= "<div class=""ObjectsImage"">" _
                            & "<a class=""objects_gallery"" rel=""objects_gallery" & Img.ObjectId & """ title="""

            If Img.TextsList.Exists(Function(n) n.LanguageId = _LanguageId) Then
                xCon.Text &= Img.TextsList.Find(Function(n) n.LanguageId = _LanguageId).Description
            End If

            xCon.Text &= """ href=""" & ImageURL

            ' On mobile, the large image link points to "<name>_mobile.jpg" when that file exists
            ' on disk, and otherwise to "<name>.jpg". The thumbnail is always "<name>_tn.jpg".
            If _IsMobile AndAlso IO.File.Exists(ImageFolder & Img.Image & "_mobile.jpg") Then
                xCon.Text &= Img.Image & "_mobile.jpg"
            Else
                xCon.Text &= Img.Image & ".jpg"
            End If

            xCon.Text &= """>" _
                            & "<img src=""" & ImageURL & Img.Image & "_tn.jpg"" border=""0"" />" _
                            & "</a></div>"
        Next

        Return xCon

    End Function

#End Region

#Region "Price & Currency"

    ''' <summary>
    ''' Formats a base price according to the ShowPrice setting: excluding VAT, both values side by
    ''' side, or including VAT for any other setting. In the combined form each amount is followed
    ''' by a lowercased standard text. With prices stored including VAT and a base of 125, ExclVat
    ''' shows 100, the default shows 125, and InclAndExclVat shows both.
    ''' </summary>
    Private Function PriceString(ByVal BasePrice As Double) As String
        Select Case tSettings.ShowPrice
            Case DataTypes.Booking.Settings.eShowPrice.ExclVat
                Return CurrencyCalculate(PriceVat(BasePrice, False))
            Case DataTypes.Booking.Settings.eShowPrice.InclAndExclVat
                Dim xTexts As New DataTypes.TextsStandard
                xTexts.LanguageId = _LanguageId

                Return CurrencyCalculate(PriceVat(BasePrice, True)) & " " & LCase(xTexts.Text(0, 62)) & ", " & CurrencyCalculate(PriceVat(BasePrice, False)) & " " & LCase(xTexts.Text(0, 63))
            Case Else
                Return CurrencyCalculate(PriceVat(BasePrice, True))
        End Select
    End Function

    ''' <summary>
    ''' Converts and formats an amount. The standard currency is used unless Currency_Types is set
    ''' and differs from it. In that case the currency picked in the currency selector is used, and
    ''' the amount is exchanged from the standard currency. The amount is rounded to two decimals
    ''' with midpoints away from zero, so 10.125 becomes 10.13.
    ''' </summary>
    Private Function CurrencyCalculate(ByVal BasePrice As Double) As String
        Dim tCurrency As String = tSettings.Currency_Standard

        If tSettings.Currency_Types.Length > 0 Then
            If Not tSettings.Currency_Types = tSettings.Currency_Standard Then
                Dim tCurr As New Webshop.Controls.CurrencySelector
                tCurrency = tCurr.GetSelected
            End If
        End If

        Dim Currency As New DataTypes.Webshop.Currency

        If Not tCurrency = tSettings.Currency_Standard Then
            Dim CurrencyRate As New DataTypes.Webshop.CurrencyRate
            BasePrice = CurrencyRate.ExchangeCalculation(BasePrice, tSettings.Currency_Standard, tCurrency)
        End If

        BasePrice = System.Math.Round(BasePrice, 2, MidpointRounding.AwayFromZero)

        Dim tC As DataTypes.Webshop.Currency = _
            Currency.CurrencyList.Find(Function(n) n.CurrencyShort = tCurrency)

        ' The sign goes before or after the number according to SignIsPrefix. Double.ToString uses
        ' the current culture, so the decimal separator follows the thread's culture.
        If tC.SignIsPrefix = False Then
            CurrencyCalculate = BasePrice.ToString & " " & tC.CurrencySign
        Else
            CurrencyCalculate = tC.CurrencySign & " " & BasePrice.ToString
        End If

    End Function

    ''' <summary>
    ''' Converts between stored and shown prices. Stored with VAT, 250 stays 250 with VAT and
    ''' becomes 250 / 125 * 100 = 200 without. Stored without VAT, 200 becomes 200 * 1.25 = 250 with
    ''' VAT and stays 200 without.
    ''' </summary>
    Private Function PriceVat(ByVal _Price As Double, ByVal IncludeVAT As Boolean) As Double
        If tSettings.PriceIncludeVAT_DB Then
            'Price stored with vat, 25%
            If IncludeVAT Then
                PriceVat = _Price
            Else
                PriceVat = (_Price / 125) * 100
            End If
        Else
            'Price stored without vat
            If IncludeVAT Then
                PriceVat = _Price * 1.25
            Else
                PriceVat = _Price
            End If
        End If
    End Function

#End Region

#Region "Checkout"

    ''' <summary>
    ''' Builds the checkout view for object "oid". All ten query values must be present, though they
    ''' may be empty; if one is missing, the search form is shown. Availability is recomputed with
    ''' GetObjectsList from the same query, so an object taken meanwhile yields the
    ''' TimeNoLongerAvailable warning. The getter then prices the period, resolves addons and lists
    ''' countries and payment types before loading the checkout control.
    ''' </summary>
    Private ReadOnly Property Checkout() As Control
        Get
            Dim iError As Integer = 0

            Try
                iError = 10

                If System.Web.HttpContext.Current.Request.QueryString("sd") Is Nothing _
                    Or System.Web.HttpContext.Current.Request.QueryString("sth") Is Nothing _
                    Or System.Web.HttpContext.Current.Request.QueryString("stm") Is Nothing _
                    Or System.Web.HttpContext.Current.Request.QueryString("ed") Is Nothing _
                    Or System.Web.HttpContext.Current.Request.QueryString("xeth") Is Nothing _
                    Or System.Web.HttpContext.Current.Request.QueryString("etm") Is Nothing _
                    Or System.Web.HttpContext.Current.Request.QueryString("c") Is Nothing _
                    Or System.Web.HttpContext.Current.Request.QueryString("sc") Is Nothing _
                    Or System.Web.HttpContext.Current.Request.QueryString("oid") Is Nothing _
                    Or System.Web.HttpContext.Current.Request.QueryString("a") Is Nothing Then

                    Return SearchForm

                End If

                iError = 20

                Dim ObjectDates As New List(Of ObjectDates)
                Dim ObjectsList As New List(Of DataTypes.Booking.Objects.Objects)

                iError = 30

                GetObjectsList(ObjectsList, ObjectDates)

                iError = 40

                Dim CommentWarning As WarningMessage = WarningMessage.None

                Dim dStart As Date = Date.Now
                Dim dEnd As Date = Date.Now
                ' A non-numeric "oid" makes CInt throw, reported with step 40.
                Dim objectId As Integer = CInt(System.Web.HttpContext.Current.Request.QueryString("oid"))

                'Get object valued
                Dim MyObject As New DataTypes.Booking.Objects.Objects
                Dim qAddons As String = System.Web.HttpContext.Current.Request.QueryString("a").ToString

                iError = 50

                ' When the object is no longer among the available ones, MyObject stays a newly
                ' constructed object, and only the warning tells the control why.
                If ObjectsList.Exists(Function(n) n.ObjectId = objectId) Then
                    MyObject = ObjectsList.Find(Function(n) n.ObjectId = objectId)
                Else
                    CommentWarning = WarningMessage.TimeNoLongerAvailable
                End If

                iError = 60

                ' A dates entry exists for every object that reached the availability loop, even
                ' one found unavailable, so the adjusted times are used when present. Otherwise
                ' both ends stay at the current time.
                If ObjectDates.Exists(Function(n) n.ObjectId = objectId) Then
                    dStart = ObjectDates.Find(Function(n) n.ObjectId = objectId).DateStart
                    dEnd = ObjectDates.Find(Function(n) n.ObjectId = objectId).DateEnd
                End If

                iError = 70

                Dim iPrice As Double = 0

                ' The price comes from PriceCalculate, given the adjusted period, the object id
                ' and the raw "a" addon string. PriceString later formats the same value for
                ' display.
                iPrice = CType(New DataTypes.Booking.Objects.Booking.PriceCalculate _
                               With {.TimeFrom = dStart, .TimeTo = dEnd, .ObjectId = objectId, .Addons = qAddons},  _
                                DataTypes.Booking.Objects.Booking.PriceCalculate).Price

                '---------------------------------------------------------------------------------------------
                'Addons
                '---------------------------------------------------------------------------------------------
                iError = 80

                Dim AddonsList As New List(Of DataTypes.Booking.Objects.Objects.Addon)

                ' "a" holds addon ids separated by semicolons, such as "4;7". Each part goes
                ' through CInt, so an empty part, such as one left by a trailing semicolon, throws
                ' and is reported with step 80.
                If qAddons.Length > 0 Then
                    Dim _AddonsNew As New DataTypes.Booking.Objects.Objects.Addon

                    For Each _addon As String In qAddons.Split(";").ToList
                        Dim AddonId As Integer = CInt(_addon)

                        ' Only addons that belong to the object being booked are kept; an id
                        ' belonging to another object's addon is skipped.
                        If _AddonsNew.AddonsList.Exists(Function(n) _
                                                        n.ObjectId = objectId And n.AddonId = AddonId) Then

                            AddonsList.Add(_AddonsNew.AddonsList.Find(Function(n) _
                                                        n.ObjectId = objectId And n.AddonId = AddonId))

                        End If
                    Next

                    _AddonsNew = Nothing
                End If

                'Get last time for unit to be able to cancel booking
                Dim dCancel As Date = dStart.AddMinutes(0 - MyObject.CancelMin)

                '---------------------------------------------------------------------------------------------
                'Available countries
                '---------------------------------------------------------------------------------------------
                iError = 300
                Dim CountriesList As New List(Of DataTypes.Country)

                Dim _CountryNew As New DataTypes.Country

                ' The Sweden setting limits the list to the one active country with id 43.
                ' Otherwise the active countries of every continent enabled in the settings are
                ' added. With no continent enabled, the list stays empty.
                If tSettings(DataTypes.Booking.Settings.tContinent.Sweden) Then
                    iError = 310

                    CountriesList.AddRange(_CountryNew.Countries.FindAll(Function(n) _
                                                          n.Active _
                                                          And n.CountryId = 43))

                Else
                    iError = 320
                    If tSettings(DataTypes.Booking.Settings.tContinent.Europe) Then
                        CountriesList.AddRange(_CountryNew.Countries.FindAll(Function(n) _
                                                              n.Active _
                                                              And n.ContinentId = DataTypes.Country.tContinent.Europe))
                    End If
                    If tSettings(DataTypes.Booking.Settings.tContinent.Africa) Then
                        CountriesList.AddRange(_CountryNew.Countries.FindAll(Function(n) _
                                                              n.Active _
                                                              And n.ContinentId = DataTypes.Country.tContinent.Africa))
                    End If
                    If tSettings(DataTypes.Booking.Settings.tContinent.Asia) Then
                        CountriesList.AddRange(_CountryNew.Countries.FindAll(Function(n) _
                                                              n.Active _
                                                              And n.ContinentId = DataTypes.Country.tContinent.Asia))
                    End If
                    If tSettings(DataTypes.Booking.Settings.tContinent.NorthAmerica) Then
                        CountriesList.AddRange(_CountryNew.Countries.FindAll(Function(n) _
                                                              n.Active _
                                                              And n.ContinentId = DataTypes.Country.tContinent.NorthAmerica))
                    End If
                    If tSettings(DataTypes.Booking.Settings.tContinent.SouthAmerica) Then
                        CountriesList.AddRange(_CountryNew.Countries.FindAll(Function(n) _
                                                              n.Active _
                                                              And n.ContinentId = DataTypes.Country.tContinent.SouthAmerica))
                    End If
                    If tSettings(DataTypes.Booking.Settings.tContinent.Oceania) Then
                        CountriesList.AddRange(_CountryNew.Countries.FindAll(Function(n) _
                                                              n.Active _
                                                              And n.ContinentId = DataTypes.Country.tContinent.Oceania))
                    End If
                End If

                iError = 400

                Dim tUser As New DataTypes.SiteFunctions.PasswordProtection
                ' The user record is looked up only for Mix or Member bookings with a logged-in
                ' user, by matching the login GUID. In all other cases tUser stays a new empty
                ' instance.
                If tSettings.Type = DataTypes.Booking.Settings.tType.Mix _
                Or tSettings.Type = DataTypes.Booking.Settings.tType.Member Then
                    'Booking is set as members only
                    Dim Handler As New LoginHandler

                    If Handler.IsLogedIn(DataTypes.SiteFunctions.PasswordProtection.tFromFunction.Booking, 0) Then
                        tUser = tUser.Users.Find(Function(n) _
                                                 n.LoginGUID = Handler.GetUserGUID)

                    End If

                    Handler = Nothing
                End If

                '---------------------------------------------------------------------------------------------
                'Payment types
                '---------------------------------------------------------------------------------------------
                iError = 500

                Dim PaymentTypesControl As Control = Nothing
                Dim PaymentTypesList As List(Of PaymentTypesHandler)
                ' Payment types are requested for the computed booking price, so the offered types
                ' and their shown fees depend on that amount.
                PaymentTypesList = New PaymentTypesHandler(_LanguageId, _IsMobile).PaymentTypes(iPrice)

                If PaymentTypesList.Count > 0 Then
                    PaymentTypesControl = New Control

                    Dim tablePaymentType As New HtmlControls.HtmlTable
                    tablePaymentType.Border = 0
                    tablePaymentType.Attributes.Add("class", "PaymentTypeList")
                    For Each _item As PaymentTypesHandler In PaymentTypesList

                        Dim CellRow As New HtmlControls.HtmlTableRow
                        Dim CellContent As New HtmlControls.HtmlTableCell
                        Dim ControlItem As New HtmlControls.HtmlGenericControl("div")
                        ControlItem.Attributes.Clear()
                        ControlItem.Attributes.Add("id", "PaymentTypeItem" & _item.PaymentId)
                        ControlItem.Attributes.Add("class", "PaymentTypeItem")

                        Dim contentDiv1 As New HtmlControls.HtmlGenericControl("div")
                        contentDiv1.Attributes.Add("class", "PaymentTypeItemD1")
                        Dim contentRadio As New Web.UI.WebControls.RadioButton
                        contentRadio.GroupName = "optPaymentTypeItems"
                        ' Each radio button carries the payment id as its value. The onclick
                        ' copies it into the hidden input inside the element with class
                        ' "BookingPayment". The shared GroupName keeps one option selected at a
                        ' time.
                        contentRadio.Attributes.Item("value") = _item.PaymentId
                        contentRadio.Text = "<span class=""PaymentTypeName"">" & _item.Name & "</span>"
                        contentRadio.Attributes.Add("onclick", "$('.BookingPayment input[type=hidden]').val($(this).val())")
                        contentDiv1.Controls.Add(contentRadio)
                        contentDiv1.Controls.Add(New Literal With {.Text = "<span class=""PaymentTypeImage"">" _
                                                    & If(_item.Image.Length > 0,
                                                            "<img src=""" & _item.Image & """ alt=""" & _item.Name & """ />",
                                                            "") _
                                                    & "</span>"})

                        ControlItem.Controls.Add(contentDiv1)

                        Dim contentDiv2 As New HtmlControls.HtmlGenericControl("div")
                        contentDiv2.Attributes.Add("class", "PaymentTypeItemD2")
                        contentDiv2.Controls.Add(New Literal With {.Text = "<span class=""PaymentTypeExtrainfo"">" _
                                                    & _item.ExtraInfo _
                                                    & "</span><span class=""PaymentTypePrice"">" _
                                                    & _item.PriceShow _
                                                    & "</span>"})

                        ControlItem.Controls.Add(contentDiv2)

                        'Payment handler extras
                        If Not _item.AdditionalHTML Is Nothing Then
                            ' Extra markup from the payment handler is added only when it is not
                            ' Nothing. Its ID includes the payment id, so each option's literal is
                            ' distinct.
                            ControlItem.Controls.Add(New Literal With {.ID = "MyExtra" & _item.PaymentId, .Text = _item.AdditionalHTML})
                        End If

                        CellContent.Controls.Add(ControlItem)
                        CellRow.Controls.Add(CellContent)

                        tablePaymentType.Controls.Add(CellRow)
                    Next

                    PaymentTypesControl.Controls.Add(tablePaymentType)
                End If
                PaymentTypesList = Nothing

                '---------------------------------------------------------------------------------------------
                'Control
                '---------------------------------------------------------------------------------------------
                iError = 1000

                Dim myControl As New UserControl
                myControl = Me.LoadControl("~/UserControls/Booking/ObjectsCheckout01/ObjectsCheckout01.ascx")

                myControl.GetType.GetProperty("LanguageId").SetValue(myControl, _LanguageId, Nothing)
                myControl.GetType.GetProperty("IsMobile").SetValue(myControl, _IsMobile, Nothing)
                myControl.GetType.GetProperty("MyObject").SetValue(myControl, MyObject, Nothing)
                myControl.GetType.GetProperty("AddonsList").SetValue(myControl, AddonsList, Nothing)
                ' BookingPrice carries the text formatted by PriceString. Price carries the
                ' unformatted amount, which is the form BookTime takes.
                myControl.GetType.GetProperty("BookingPrice").SetValue(myControl, PriceString(iPrice), Nothing)
                myControl.GetType.GetProperty("Price").SetValue(myControl, iPrice, Nothing)
                myControl.GetType.GetProperty("TimeFrom").SetValue(myControl, dStart, Nothing)
                myControl.GetType.GetProperty("TimeTo").SetValue(myControl, dEnd, Nothing)
                ' TimeCancelMin is the start minus the object's CancelMin minutes; with CancelMin
                ' 1440, the deadline is one day before the start.
                myControl.GetType.GetProperty("TimeCancelMin").SetValue(myControl, dCancel, Nothing)
                myControl.GetType.GetProperty("MyWarning").SetValue(myControl, CommentWarning, Nothing)

                myControl.GetType.GetProperty("MyHandler").SetValue(myControl, Me, Nothing)

                myControl.GetType.GetProperty("PhoneMandatory").SetValue(myControl, tSettings.PhoneMandatory, Nothing)
                myControl.GetType.GetProperty("ValidatePno").SetValue(myControl, tSettings.ValidatePno, Nothing)
                myControl.GetType.GetProperty("NewsletteraddAtCheckout").SetValue(myControl, tSettings.NewsletteraddAtCheckout, Nothing)
                myControl.GetType.GetProperty("CountriesList").SetValue(myControl, CountriesList, Nothing)
                myControl.GetType.GetProperty("tUser").SetValue(myControl, tUser, Nothing)

                If Not PaymentTypesControl Is Nothing Then
                    ' Set only when at least one payment type exists; otherwise the control keeps
                    ' its own value for PaymentControl.
                    myControl.GetType.GetProperty("PaymentControl").SetValue(myControl, PaymentTypesControl, Nothing)
                End If

                '---------------------------------------------------------------------------------------------
                'Cleanup
                '---------------------------------------------------------------------------------------------
                ObjectsList = Nothing
                ObjectDates = Nothing

                MyObject = Nothing

                AddonsList = Nothing

                CountriesList = Nothing

                tUser = Nothing

                Return myControl

            Catch ex As Exception
                Throw New Exception("Unable to list services (Handlers.Booking.Objects.Objects.Checkout) " _
                                    & "[" & iError & "] " & ex.Message, ex)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Validates and stores a booking, then handles the newsletter, payment and confirmation mail.
    ''' On success it returns True and sets BookingId. On any failure it returns False with
    ''' ErrorString holding the step number and message, and nothing is thrown to the caller. The
    ''' booking is saved before the later steps, so a failure there still leaves a stored booking.
    ''' </summary>
    Public Function BookTime(ByVal FirstName As String, ByVal LastName As String, ByVal Company As String, ByVal OrgNo As String _
                             , ByVal Address1 As String, ByVal Address2 As String, ByVal Zipcode As String, ByVal City As String _
                             , ByVal Country As Integer _
                             , ByVal Phone As String, ByVal Mobile As String, ByVal Fax As String, ByVal Mail As String _
                             , ByVal Comment As String, ByVal NewsletterAdd As Boolean, ByVal MyObject As DataTypes.Booking.Objects.Objects _
                             , ByVal TimeFrom As Date, ByVal TimeTo As Date, ByVal TimeCancelMin As Date, ByVal AddonsList As List(Of DataTypes.Booking.Objects.Objects.Addon) _
                             , ByVal Price As Double, ByRef ErrorString As String, ByRef BookingId As Integer, ByVal PaymentId As Integer _
                             ) As Boolean
        Dim iError As Integer = 0

        Try
            iError = 10

            If FirstName.Length = 0 _
                Or LastName.Length = 0 _
                Or Address1.Length = 0 _
                Or Zipcode.Length = 0 _
                Or City.Length = 0 _
                Or (tSettings.PhoneMandatory _
                    And Phone.Length = 0 _
                    And Mobile.Length = 0) Then

                Throw New Exception(New ErrorHandler().FieldDataMissing)
            End If

            ' The mail address is validated separately, so the error message can name the rejected
            ' address.
            If Not Functions3DG.Mail.SharedFunctions.IsEmail(Mail) Then
                Throw New Exception(New ErrorHandler().MailInvalid(Mail))
            End If

            iError = 20

            Dim _Booking As New DataTypes.Booking.Objects.Booking
            _Booking.ObjectId = MyObject.ObjectId
            _Booking.TimeFrom = TimeFrom
            _Booking.TimeTo = TimeTo

            iError = 30

            For Each _item As DataTypes.Booking.Objects.Objects.Addon In AddonsList
                ' Addon ids are joined with semicolons, so addons 4 and 7 give "4;7", the same
                ' format Checkout reads from "a".
                If _Booking.Addons.Length > 0 Then
                    _Booking.Addons &= ";"
                End If

                _Booking.Addons &= _item.AddonId.ToString
            Next

            iError = 40

            _Booking.Price = Price
            iError = 50

            Dim Handler As New LoginHandler

            _Booking.LoginGUID = Handler.GetUserGUID

            iError = 55

            _Booking.FirstName = FirstName
            _Booking.LastName = LastName
            _Booking.Company = Company
            _Booking.OrgNo = OrgNo
            _Booking.PostAdress1 = Address1
            _Booking.PostAdress2 = Address2
            _Booking.PostZip = Zipcode
            _Booking.PostCity = City
            _Booking.Country = Country
            _Booking.PhoneNo = Phone
            _Booking.MobileNo = Mobile
            _Booking.FaxNo = Fax
            _Booking.Mail = Mail
            _Booking.Comment = Comment

            iError = 100

            ' BookingId is read right after this save. The payment record, the redirect and the
            ' confirmation below all use the booking's GUID.
            _Booking.Save(False)

            iError = 110

            BookingId = _Booking.BookingId

            iError = 200

            ' A newsletter subscription needs both the site setting and the customer's choice. Any
            ' error while saving it is ignored, so the booking continues.
            If tSettings.NewsletteraddAtCheckout And NewsletterAdd Then
                Try
                    Dim xNewsletter As New DataTypes.SiteFunctions.Newsletter.Address

                    xNewsletter.Name = _Booking.FirstName & " " & _Booking.LastName
                    xNewsletter.Mail = _Booking.Mail
                    xNewsletter.Save()
                Catch ex As Exception

                End Try
            End If

            iError = 300

            If PaymentId > 0 Then
                Dim _PaymentNew As List(Of PaymentTypesHandler)

                _PaymentNew = New PaymentTypesHandler(_LanguageId, _IsMobile).PaymentTypes(_Booking.Price)
                ' A payment is recorded only when PaymentId is one of the types offered for the
                ' booking's price. An unknown id leaves the booking without a payment record and
                ' skips any redirect.
                If _PaymentNew.Exists(Function(n) n.PaymentId = PaymentId) Then
                    Dim _Payment As PaymentTypesHandler = _PaymentNew.Find(Function(n) n.PaymentId = PaymentId)

                    ' A payment fee is added to the booking price and the booking is saved again,
                    ' so the stored price and the payment amount both include it: 500 plus a fee
                    ' of 25 stores 525.
                    If _Payment.Price > 0 Then
                        _Booking.Price += _Payment.Price

                        _Booking.Save(False)
                    End If

                    Dim _newPayment As New DataTypes.Booking.Payment
                    _newPayment.BookingGUID = _Booking.BookingGUID
                    _newPayment.PaymentType = PaymentId
                    _newPayment.PaymentAmount = _Booking.Price
                    _newPayment.Save()

                    ' Only one payment type leads to a redirect, to a start page on the site's own
                    ' host carrying language, mobile flag and booking GUID. Response.Redirect with
                    ' a single argument ends the response, so on that path execution does not
                    ' continue to the confirmation mail below.
                    Select Case _newPayment.PaymentType
                        Case DataTypes.Webshop.PaymenttypesCustomer.Settings.tPaymentType.Dibs
                            System.Web.HttpContext.Current.Response.Redirect(Functions3DG.URL.GetFullHost(True, True) _
                                                                             & "/obstartdibs.system.htm?" _
                                                                             & "lang=" & _LanguageId _
                                                                             & "&ismobile=" & _IsMobile.ToString.ToLower _
                                                                             & "&bg=" & _Booking.BookingGUID)
                    End Select
                End If
            End If


            iError = 400

            ' The return value is not checked, and SendConfirmation catches its own errors, so the
            ' result of this method does not depend on the mail.
            SendConfirmation(_Booking.BookingGUID)

            Return True
        Catch ex As Exception
            ErrorString = "Error! Unable to book time (Handlers.Booking.Objects.Objects.BookTime) " _
                           & "[" & iError & "] " & ex.Message
            Return False
        End Try

    End Function

#End Region

#Region "Mail: Confirmation, cancellation"

    ''' <summary>
    ''' Builds and sends the confirmation mail for the booking with the given GUID. It holds a
    ''' heading, optional extra info, the booking number, a details table and, while the deadline
    ''' lies ahead, the cancellation details. The site's contact block closes it. It goes first to
    ''' the customer, then to the settings address and the object's address. Every exception is
    ''' caught and discarded.
    ''' </summary>
    Protected Friend Function SendConfirmation(ByVal BookingGUID As String) As Boolean
        Try
            Dim tBooking As New DataTypes.Booking.Objects.Booking

            tBooking = tBooking.BookingList(False).Find(Function(n) _
                                                    n.BookingGUID = BookingGUID)

            Dim tObject As New DataTypes.Booking.Objects.Objects
            tObject = tObject.ObjectsList.Find(Function(n) _
                                                   n.ObjectId = tBooking.ObjectId)

            Dim txt As New DataTypes.TextsStandard
            txt.LanguageId = _LanguageId

            Dim myMail As String = ""

            myMail = "<div>" & vbNewLine _
                & "<h1>" & txt.Text(268, 0) & "</h1>" & vbNewLine

            ' The extra paragraph appears only when the settings hold a non-empty
            ' ConfirmationExtraInfo for the current language.
            If tSettings.TextsList.Exists(Function(n) _
                n.LanguageId = _LanguageId _
                And n.ConfirmationExtraInfo.Length > 0) Then

                myMail &= "<div>" _
                    & tSettings.TextsList.Find(Function(n) _
                                               n.LanguageId = _LanguageId _
                                               ).ConfirmationExtraInfo _
                    & "</div><br />" & vbNewLine

            End If

            myMail &= "<div><strong>" & txt.Text(267, 0) & ":</strong> " & tBooking.BookingId & "</div><br />" & vbNewLine

            'Booking-information
            myMail &= "<div>" & vbNewLine

            'Table
            myMail &= "<table>" & vbNewLine

            'Name
            myMail &= "<tr>" _
                   & "<th align=""left"">" & txt.Text(281, 0) & "</th><td>" _
                   & tObject.TextsList.Find(Function(n) n.LanguageId = _LanguageId).Name
            'Get addons
            Dim _Addon As String = ""
            Dim _AddonsList As New List(Of DataTypes.Booking.Objects.Objects.Addon)
            Dim _AddonNew As DataTypes.Booking.Objects.Objects.Addon

            If tBooking.Addons.Length > 0 Then
                _AddonNew = New DataTypes.Booking.Objects.Objects.Addon

                ' Addon ids stored on the booking are looked up by AddonId alone. Their names are
                ' joined with commas in parentheses after the object name, as in "Room (Breakfast,
                ' Parking)".
                For Each _item As String In tBooking.AddonsList
                    Dim AddonId As Integer = CInt(_item)
                    _AddonsList.Add( _
                        _AddonNew.AddonsList.Find(Function(n) n.AddonId = AddonId))
                Next

                _AddonNew = Nothing
            End If

            For Each _item As DataTypes.Booking.Objects.Objects.Addon In _AddonsList
                If _Addon.Length > 0 Then
                    _Addon &= ", "
                End If
                _Addon &= _item.AddonData.TextsList.Find( _
                    Function(n) n.LanguageId = _LanguageId).Name
            Next

            If _Addon.Length > 0 Then
                myMail &= " (" & _Addon & ")"
            End If

            myMail &= "</td></tr>" & vbNewLine
            'Time
            myMail &= "<tr>" _
                   & "<th align=""left"">" & txt.Text(119, 0) & "</th><td>" _
                   & Dates.DateDisplay(tBooking.TimeFrom, Functions3DG.Dates.tDisplayType.DateTime, txt.Text(226, 0), Nothing) _
                   & " - " _
                   & Dates.DateDisplay(tBooking.TimeTo, Functions3DG.Dates.tDisplayType.DateTime, txt.Text(226, 0), Nothing) _
                   & "</td></tr>" & vbNewLine
            'Price
            myMail &= "<tr>" _
                   & "<th align=""left"">" & txt.Text(0, 10) & "</th><td>" _
                   & PriceString(tBooking.Price)
            ' A paid note follows the price when the booking is marked as paid online or as paid.
            Select Case tBooking.PaymentStatus
                Case DataTypes.Booking.Objects.Booking.ePaymentstatus.PayedOnline, DataTypes.Booking.Objects.Booking.ePaymentstatus.Payed
                    myMail &= " (" & txt.Text(0, 129) & ")"
            End Select
            myMail &= "</td></tr>" & vbNewLine

            myMail &= "<tr>" _
                   & "<th align=""left"">" & txt.Text(103, 0) & "</th><td>" _
                   & tBooking.FirstName & " " & tBooking.LastName _
                   & "</td></tr>" & vbNewLine
            ' Optional customer fields get a row only when they are not empty; zip code, city,
            ' country and mail are always listed.
            If tBooking.Company.Length > 0 Then
                myMail &= "<tr>" _
                       & "<th align=""left"">" & txt.Text(104, 0) & "</th><td>" _
                       & tBooking.Company _
                       & "</td></tr>" & vbNewLine
            End If
            If tBooking.OrgNo.Length > 0 Then
                myMail &= "<tr>" _
                       & "<th align=""left"">" & txt.Text(105, 0) & "</th><td>" _
                       & tBooking.OrgNo _
                       & "</td></tr>" & vbNewLine
            End If
            If tBooking.PostAdress1.Length > 0 Then
                myMail &= "<tr>" _
                       & "<th align=""left"">" & txt.Text(106, 0) & " 1</th><td>" _
                       & tBooking.PostAdress1 _
                       & "</td></tr>" & vbNewLine
            End If
            If tBooking.PostAdress2.Length > 0 Then
                myMail &= "<tr>" _
                       & "<th align=""left"">" & txt.Text(106, 0) & " 2</th><td>" _
                       & tBooking.PostAdress2 _
                       & "</td></tr>" & vbNewLine
            End If
            myMail &= "<tr>" _
                   & "<th align=""left"">" & txt.Text(107, 0) & "</th><td>" _
                   & tBooking.PostZip _
                   & "</td></tr>" & vbNewLine
            myMail &= "<tr>" _
                   & "<th align=""left"">" & txt.Text(108, 0) & "</th><td>" _
                   & tBooking.PostCity _
                   & "</td></tr>" & vbNewLine
            myMail &= "<tr>" _
                   & "<th align=""left"">" & txt.Text(109, 0) & "</th><td>" _
                   & New DataTypes.Country().Countries.Find(Function(n) n.CountryId = tBooking.Country).Name _
                   & "</td></tr>" & vbNewLine
            If tBooking.PhoneNo.Length > 0 Then
                myMail &= "<tr>" _
                       & "<th align=""left"">" & txt.Text(111, 0) & "</th><td>" _
                       & tBooking.PhoneNo _
                       & "</td></tr>" & vbNewLine
            End If
            If tBooking.MobileNo.Length > 0 Then
                myMail &= "<tr>" _
                       & "<th align=""left"">" & txt.Text(191, 0) & "</th><td>" _
                       & tBooking.MobileNo _
                       & "</td></tr>" & vbNewLine
            End If
            If tBooking.FaxNo.Length > 0 Then
                myMail &= "<tr>" _
                       & "<th align=""left"">" & txt.Text(112, 0) & "</th><td>" _
                       & tBooking.FaxNo _
                       & "</td></tr>" & vbNewLine
            End If
            myMail &= "<tr>" _
                   & "<th align=""left"">" & txt.Text(110, 0) & "</th><td>" _
                   & tBooking.Mail _
                   & "</td></tr>" & vbNewLine
            If tBooking.Comment.Length > 0 Then
                myMail &= "<tr>" _
                       & "<th align=""left"">" & txt.Text(138, 0) & "</th><td>" _
                       & tBooking.Comment _
                       & "</td></tr>" & vbNewLine
            End If

            myMail &= "</table>" & vbNewLine
            myMail &= "</div>" & vbNewLine

            ' The cancellation block is included only while the deadline, the start minus
            ' CancelMin minutes, still lies ahead.
            Dim dCancel As Date = tBooking.TimeFrom.AddMinutes(0 - tObject.CancelMin)

            If dCancel > Date.Now Then
                myMail &= "<br /><br />" & vbNewLine
                myMail &= "<div>" & vbNewLine
                ' Online-paid bookings get the deadline but no cancel link. The link points to the
                ' current URL with d=bookingcancel and the GUID, which ShowControl routes to
                ' Cancellation.
                If Not tBooking.PaymentStatus = DataTypes.Booking.Objects.Booking.ePaymentstatus.PayedOnline Then
                    myMail &= "<div><strong>" & txt.Text(269, 0) & ":</strong> " & vbNewLine
                    Dim _CancelLink As String = Functions3DG.URL.GetFullRawURL(False, True) & "?d=bookingcancel&bg=" & tBooking.BookingGUID
                    myMail &= "<span><a href=""" & _CancelLink & """>" & _CancelLink & "</a></span></div>" & vbNewLine
                End If
                myMail &= "<div><strong>" & txt.Text(265, 0) & ":</strong> " & vbNewLine
                myMail &= "<span>" & Dates.DateDisplay(dCancel, Functions3DG.Dates.tDisplayType.DateTime, txt.Text(226, 0), Nothing) & "</span></div>" & vbNewLine
                myMail &= "</div>" & vbNewLine

            End If

            ' The contact block appears when any of the seven contact settings is set. A line
            ' break separates the address part from phone, mail and homepage only when both parts
            ' have content.
            If tSettings.Mail.Length > 0 _
                Or tSettings.Phone.Length > 0 _
                Or tSettings.Homepage.Length > 0 _
                Or tSettings.Company.Length > 0 _
                Or tSettings.Address.Length > 0 _
                Or tSettings.ZipCode.Length > 0 _
                Or tSettings.City.Length > 0 Then

                myMail &= "<br /><br />" & vbNewLine
                myMail &= "<div>" & vbNewLine

                Dim _fullAddress As String = ""
                If tSettings.Company.Length > 0 Then
                    _fullAddress &= "<div><strong>" & tSettings.Company & "</strong></div>"
                End If
                If tSettings.Address.Length > 0 Then
                    _fullAddress &= "<div>" & tSettings.Address & "</div>"
                End If
                If tSettings.ZipCode.Length > 0 _
                    Or tSettings.City.Length > 0 Then

                    _fullAddress &= "<div>" & tSettings.ZipCode & " " & tSettings.City & "</div>"
                End If
                If _fullAddress.Length > 0 _
                    And (tSettings.Phone.Length > 0 _
                         Or tSettings.Mail.Length > 0 _
                         Or tSettings.Homepage.Length > 0) Then

                    _fullAddress &= "<br />"
                End If
                If tSettings.Phone.Length > 0 Then
                    _fullAddress &= "<div>" & tSettings.Phone & "</div>"
                End If
                If tSettings.Mail.Length > 0 Then
                    _fullAddress &= "<div>" & tSettings.Mail & "</div>"
                End If
                If tSettings.Homepage.Length > 0 Then
                    _fullAddress &= "<div>" & tSettings.Homepage & "</div>"
                End If

                If _fullAddress.Length > 0 Then
                    myMail &= _fullAddress
                End If

                myMail &= "</div>" & vbNewLine

            End If

            myMail &= "</div>"

            '--------------------------------------------------------------------------
            'Validate sender
            '--------------------------------------------------------------------------

            Dim xMail As New Functions3DG.Mail.Sender

            ' The customer's address is checked again before sending. An invalid address throws
            ' and is swallowed by the outer catch, so no mail goes out.
            If Not xMail.IsEmail(tBooking.Mail) Then
                Throw New Exception(New ErrorHandler().MailInvalid(tBooking.Mail))
            End If

            xMail.UseSystemAddress = False

            xMail.IsHTML = True

            xMail.Priority = Net.Mail.MailPriority.Normal

            xMail.FromName = tSettings.Company

            'Send receipt
            xMail.AddAddress _
                (tBooking.Mail _
                 , Trim(tBooking.FirstName & " " & tBooking.LastName) _
                 , Functions3DG.Mail.Sender.tAddressType.SendTo)
            xMail.Subject = txt.Text(268, 0)
            xMail.Message = myMail

            Dim xSystemMail As New QuasaDex.Functions.Mail

            ' Header, style, footer and SMTP account come from the site's system mail settings.
            xMail.AddHTML = xSystemMail.HasMailextras
            xMail.Header = xSystemMail.MailHeader
            xMail.CSS = xSystemMail.MailCSS
            xMail.Footer = xSystemMail.MailFooter
            xMail.SMTP_Account = xSystemMail.MailSettings

            xSystemMail = Nothing

            ' A failed send to the customer throws, so the copy for the site and the object is not
            ' sent either.
            If Not xMail.SendMail Then
                Throw New Exception("An error occured when message was beeing sent.")
            End If

            'Send to objects mail, and settings mail if exists
            If tSettings.Mail.Length > 0 _
                Or tObject.Mail.Length > 0 Then

                ' The customer's address is cleared, and the same message is sent again to
                ' whichever of the settings and object addresses pass IsEmail. If neither passes,
                ' nothing more is sent.
                xMail.ToMail.Clear()

                If tSettings.Mail.Length > 0 Then
                    If xMail.IsEmail(tSettings.Mail) Then
                        xMail.AddAddress(tSettings.Mail, "", Functions3DG.Mail.Sender.tAddressType.SendTo)
                    End If
                End If

                If tObject.Mail.Length > 0 Then
                    If xMail.IsEmail(tObject.Mail) Then
                        xMail.AddAddress(tObject.Mail, "", Functions3DG.Mail.Sender.tAddressType.SendTo)
                    End If
                End If

                If xMail.ToMail.Count > 0 Then
                    xMail.SendMail()
                End If

            End If

        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Cancel booking
    ''' </summary>
    Protected Friend ReadOnly Property Cancellation(Optional ByVal BookingGUID As String = "", Optional ByVal OverrideStopError As Boolean = False) As Control
        Get
            Dim iError As Integer = 0

            Try
                iError = 10

                ' The GUID comes from the argument when one is given, otherwise from the "bg"
                ' query value. With neither, the search form is shown instead.
                If BookingGUID.Length = 0 Then
                    If System.Web.HttpContext.Current.Request.QueryString("bg") Is Nothing Then
                        'Show searchform
                        Return SearchForm
                    End If
                End If

                If BookingGUID.Length = 0 Then
                    BookingGUID = System.Web.HttpContext.Current.Request.QueryString("bg")
                End If

                iError = 20

                Dim tBooking As New DataTypes.Booking.Objects.Booking
                ' An unknown GUID also leads to the search form.
                If Not tBooking.BookingList(False).Exists(Function(n) n.BookingGUID = BookingGUID) Then
                    'Show searchform
                    Return SearchForm
                End If
                tBooking = tBooking.BookingList(False).Find(Function(n) n.BookingGUID = BookingGUID)

                iError = 30

                Dim tObject As New DataTypes.Booking.Objects.Objects
                tObject = tObject.ObjectsList.Find(Function(n) n.ObjectId = tBooking.ObjectId)

                ' Cancellation deadline: the start minus the object's CancelMin minutes, the same
                ' value the confirmation mail shows.
                Dim dCancel As Date = tBooking.TimeFrom.AddMinutes(0 - tObject.CancelMin)

                iError = 100

                Dim AddonsList As New List(Of DataTypes.Booking.Objects.Objects.Addon)

                ' Addon ids are resolved by AddonId alone, as in the confirmation mail.
                If tBooking.Addons.Length > 0 Then
                    Dim _AddonsNew As New DataTypes.Booking.Objects.Objects.Addon

                    For Each _addon As String In tBooking.AddonsList
                        Dim AddonId As Integer = CInt(_addon)
                        AddonsList.Add(_AddonsNew.AddonsList.Find(Function(n) _
                                                                 n.AddonId = AddonId))

                    Next

                    _AddonsNew = Nothing
                End If

                iError = 150

                'Check if time is passed
                Dim CommentWarning As String = ""
                ' After the deadline, the warning is a standard text. A second text and the site
                ' phone number follow when a phone is set. CancelMin 120 with a start at 14:00
                ' gives a 12:00 deadline, so opening the page at 12:30 shows the warning.
                If dCancel < Date.Now Then
                    Dim xTexts As New DataTypes.TextsStandard
                    xTexts.LanguageId = _LanguageId

                    CommentWarning = xTexts.Text(270, 0)
                    If tSettings.Phone.Length > 0 Then
                        CommentWarning &= " " & xTexts.Text(271, 0) & " " & tSettings.Phone
                    End If
                End If

                iError = 170

                ' Online-paid bookings replace any deadline warning with a fixed text and force
                ' OverrideStopError to True, regardless of the argument.
                If tBooking.PaymentStatus = DataTypes.Booking.Objects.Booking.ePaymentstatus.PayedOnline Then
                    'Unable to cancel paid objects
                    CommentWarning = "Payed online"

                    OverrideStopError = True
                End If

                iError = 200

                Dim myControl As New UserControl
                myControl = Me.LoadControl("~/UserControls/Booking/ObjectsCancel01/ObjectsCancel01.ascx")

                myControl.GetType.GetProperty("LanguageId").SetValue(myControl, _LanguageId, Nothing)
                myControl.GetType.GetProperty("IsMobile").SetValue(myControl, _IsMobile, Nothing)
                myControl.GetType.GetProperty("MyObject").SetValue(myControl, tObject, Nothing)
                myControl.GetType.GetProperty("tBooking").SetValue(myControl, tBooking, Nothing)
                myControl.GetType.GetProperty("AddonsList").SetValue(myControl, AddonsList, Nothing)
                myControl.GetType.GetProperty("BookingPrice").SetValue(myControl, PriceString(tBooking.Price), Nothing)
                myControl.GetType.GetProperty("TimeCancelMin").SetValue(myControl, dCancel, Nothing)
                myControl.GetType.GetProperty("MyWarning").SetValue(myControl, CommentWarning, Nothing)
                myControl.GetType.GetProperty("MyHandler").SetValue(myControl, Me, Nothing)
                myControl.GetType.GetProperty("OverrideStopError").SetValue(myControl, OverrideStopError, Nothing)

                tObject = Nothing
                tBooking = Nothing
                AddonsList = Nothing

                Return myControl

            Catch ex As Exception
                Throw New Exception("Unable to open cancellation (Handlers.Booking.Objects.Objects.Cancellation) " _
                                    & "[" & iError & "] " & ex.Message, ex)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Canceling booking according to id
    ''' </summary>
    Public Function CancelBooking(ByVal BookingId As Integer) As Boolean
        Dim iError As Integer = 0

        Try
            iError = 10
            Dim xBooking As New DataTypes.Booking.Objects.Booking
            ' Bookings are read through the default indexed property. An unknown id returns False
            ' before anything is deleted or mailed.
            If Not xBooking(False).Exists(Function(n) n.BookingId = BookingId) Then
                Return False
            End If
            xBooking = xBooking(False).Find(Function(n) n.BookingId = BookingId)

            iError = 20

            ' The booking is deleted before the mail is built; the mail uses the values already
            ' loaded into xBooking.
            xBooking.Delete()

            iError = 30

            'Mail cancellation
            Try
                ' The mail part has its own Try whose errors are discarded. Once the delete has
                ' succeeded, the method returns True even when no mail could be sent.
                Dim xTexts As New DataTypes.TextsStandard
                xTexts.LanguageId = _LanguageId
                Dim myMail As String = ""

                myMail = "<div>" & vbNewLine _
                    & "<h1>" & xTexts.Text(269, 0) & "</h1>" & vbNewLine

                myMail &= "<div>" & xTexts.Text(273, 0) & "</div><br />" & vbNewLine

                myMail &= "<div><strong>" & xTexts.Text(267, 0) & ":</strong> " & xBooking.BookingId & "</div><br />" & vbNewLine

                'Booking-information
                myMail &= "<div>" & vbNewLine

                'Table
                myMail &= "<table>" & vbNewLine

                'Name
                myMail &= "<tr>" _
                       & "<th align=""left"">" & xTexts.Text(281, 0) & "</th><td>" _
                       & xBooking.ObjectData.TextsList.Find(Function(n) n.LanguageId = _LanguageId).Name
                'Get addons
                Dim _Addon As String = ""
                ' Addon names are resolved through a separate addon list by AddonId and joined
                ' with commas, as in the confirmation.
                If xBooking.Addons.Length > 0 Then
                    Dim _AddonNew As New DataTypes.Booking.Addon

                    For Each _item As String In xBooking.AddonsList
                        Dim AddonId As Integer = CInt(_item)
                        If _Addon.Length > 0 Then
                            _Addon &= ", "
                        End If
                        _Addon &= _AddonNew.AddonList.Find(Function(n) n.AddonId = AddonId).TextsList.Find(Function(n) n.LanguageId = _LanguageId).Name
                    Next

                    _AddonNew = Nothing
                End If
                If _Addon.Length > 0 Then
                    myMail &= " (" & _Addon & ")"
                End If
                myMail &= "</td></tr>" & vbNewLine
                'Time
                myMail &= "<tr>" _
                       & "<th align=""left"">" & xTexts.Text(119, 0) & "</th><td>" _
                       & Dates.DateDisplay(xBooking.TimeFrom, Functions3DG.Dates.tDisplayType.DateTime, xTexts.Text(226, 0), Nothing) _
                       & " - " _
                       & Dates.DateDisplay(xBooking.TimeTo, Functions3DG.Dates.tDisplayType.DateTime, xTexts.Text(226, 0), Nothing) _
                       & "</td></tr>" & vbNewLine
                'Price
                myMail &= "<tr>" _
                       & "<th align=""left"">" & xTexts.Text(0, 10) & "</th><td>" _
                       & PriceString(xBooking.Price) & "</td></tr>" & vbNewLine

                myMail &= "<tr>" _
                       & "<th align=""left"">" & xTexts.Text(103, 0) & "</th><td>" _
                       & xBooking.FirstName & " " & xBooking.LastName _
                       & "</td></tr>" & vbNewLine
                ' Unlike in the confirmation mail, the phone and mobile rows appear even when
                ' those fields are empty.
                myMail &= "<tr>" _
                       & "<th align=""left"">" & xTexts.Text(111, 0) & "</th><td>" _
                       & xBooking.PhoneNo _
                       & "</td></tr>" & vbNewLine
                myMail &= "<tr>" _
                       & "<th align=""left"">" & xTexts.Text(191, 0) & "</th><td>" _
                       & xBooking.MobileNo _
                       & "</td></tr>" & vbNewLine
                myMail &= "<tr>" _
                       & "<th align=""left"">" & xTexts.Text(110, 0) & "</th><td>" _
                       & xBooking.Mail _
                       & "</td></tr>" & vbNewLine

                myMail &= "</table>" & vbNewLine
                myMail &= "</div>" & vbNewLine


                ' Same contact block as in the confirmation mail: it appears when any contact
                ' setting is set, with a break between the address and contact parts.
                If tSettings.Mail.Length > 0 _
                    Or tSettings.Phone.Length > 0 _
                    Or tSettings.Homepage.Length > 0 _
                    Or tSettings.Company.Length > 0 _
                    Or tSettings.Address.Length > 0 _
                    Or tSettings.ZipCode.Length > 0 _
                    Or tSettings.City.Length > 0 Then

                    myMail &= "<br /><br />" & vbNewLine
                    myMail &= "<div>" & vbNewLine

                    Dim _fullAddress As String = ""
                    If tSettings.Company.Length > 0 Then
                        _fullAddress &= "<div><strong>" & tSettings.Company & "</strong></div>"
                    End If
                    If tSettings.Address.Length > 0 Then
                        _fullAddress &= "<div>" & tSettings.Address & "</div>"
                    End If
                    If tSettings.ZipCode.Length > 0 _
                        Or tSettings.City.Length > 0 Then

                        _fullAddress &= "<div>" & tSettings.ZipCode & " " & tSettings.City & "</div>"
                    End If
                    If _fullAddress.Length > 0 _
                        And (tSettings.Phone.Length > 0 _
                             Or tSettings.Mail.Length > 0 _
                             Or tSettings.Homepage.Length > 0) Then

                        _fullAddress &= "<br />"
                    End If
                    If tSettings.Phone.Length > 0 Then
                        _fullAddress &= "<div>" & tSettings.Phone & "</div>"
                    End If
                    If tSettings.Mail.Length > 0 Then
                        _fullAddress &= "<div>" & tSettings.Mail & "</div>"
                    End If
                    If tSettings.Homepage.Length > 0 Then
                        _fullAddress &= "<div>" & tSettings.Homepage & "</div>"
                    End If

                    If _fullAddress.Length > 0 Then
                        myMail &= _fullAddress
                    End If

                    myMail &= "</div>" & vbNewLine

                End If

                myMail &= "</div>"


                '--------------------------------------------------------------------------
                'Validate sender
                '--------------------------------------------------------------------------

                Dim xMail As New Functions3DG.Mail.Sender

                ' An invalid customer address throws here and is swallowed by the inner catch; the
                ' booking stays deleted.
                If Not xMail.IsEmail(xBooking.Mail) Then
                    Throw New Exception(New ErrorHandler().MailInvalid(xBooking.Mail))
                End If

                xMail.UseSystemAddress = False

                xMail.IsHTML = True

                xMail.Priority = Net.Mail.MailPriority.Normal

                xMail.FromName = tSettings.Company

                'Send cancellation to booking mail
                xMail.AddAddress _
                    (xBooking.Mail _
                     , Trim(xBooking.FirstName & " " & xBooking.LastName) _
                     , Functions3DG.Mail.Sender.tAddressType.SendTo)
                xMail.Subject = xTexts.Text(269, 0)
                xMail.Message = myMail

                Dim xSystemMail As New QuasaDex.Functions.Mail

                xMail.AddHTML = xSystemMail.HasMailextras
                xMail.Header = xSystemMail.MailHeader
                xMail.CSS = xSystemMail.MailCSS
                xMail.Footer = xSystemMail.MailFooter
                xMail.SMTP_Account = xSystemMail.MailSettings

                xSystemMail = Nothing

                ' If the customer mail fails, the copy to the site and object addresses is
                ' skipped.
                If Not xMail.SendMail Then
                    Throw New Exception("An error occured when message was beeing sent.")
                End If

                'Send to objects mail, and settings mail if exists
                If tSettings.Mail.Length > 0 _
                    Or xBooking.ObjectData.Mail.Length > 0 Then

                    ' Second send, to the settings address and the object's address, each added
                    ' only when it passes IsEmail.
                    xMail.ToMail.Clear()

                    If tSettings.Mail.Length > 0 Then
                        If xMail.IsEmail(tSettings.Mail) Then
                            xMail.AddAddress(tSettings.Mail, "", Functions3DG.Mail.Sender.tAddressType.SendTo)
                        End If
                    End If

                    If xBooking.ObjectData.Mail.Length > 0 Then
                        If xMail.IsEmail(xBooking.ObjectData.Mail) Then
                            xMail.AddAddress(xBooking.ObjectData.Mail, "", Functions3DG.Mail.Sender.tAddressType.SendTo)
                        End If
                    End If

                    If xMail.ToMail.Count > 0 Then
                        xMail.SendMail()
                    End If

                End If


            Catch ex As Exception

            End Try

            Return True
        Catch ex As Exception
            Return False
        End Try


    End Function

#End Region

#Region "dynamic price feed"

    ''' <summary>
    ''' Returns a price as a small XML document for a client-side request. start, end, objectid,
    ''' addons and language must all be posted, and start and end must parse as dates; otherwise it
    ''' throws before writing anything. The posted language replaces LanguageId, so the standard
    ''' texts used by PriceString come in that language. PriceCalculate computes the price and
    ''' PriceString formats it, so the VAT display and currency settings apply.
    ''' </summary>
    Protected Friend Sub PriceFeed(ByRef context As HttpContext)
        Dim TimeFrom As Date = Date.Now
        Dim TimeTo As Date = Date.Now

        Dim ObjectId As Integer = 0
        Dim Addons As String = ""

        If Not context.Request.Form("start") Is Nothing _
            AndAlso IsDate(context.Request.Form("start").ToString) _
            AndAlso Not context.Request.Form("end") Is Nothing _
            AndAlso IsDate(context.Request.Form("end").ToString) _
            AndAlso Not context.Request.Form("objectid") Is Nothing _
            AndAlso Not context.Request.Form("addons") Is Nothing _
            AndAlso Not context.Request.Form("language") Is Nothing Then

            TimeFrom = CDate(context.Request.Form("start").ToString)
            TimeTo = CDate(context.Request.Form("end").ToString)
            ' CInt on a non-numeric objectid or language throws; unlike start and end, these
            ' values are not checked beforehand.
            ObjectId = CInt(context.Request.Form("objectid"))
            Addons = CStr(context.Request.Form("addons"))

            LanguageId = CInt(context.Request.Form("language"))
        Else
            Throw New Exception("Input data missing or corrupt.")
        End If

        '---------------------------------------------------------------------------------------------
        'Do the calculations
        '---------------------------------------------------------------------------------------------

        context.Response.Clear()
        ' The response is cleared and marked as not cacheable in several ways, so a price computed
        ' for one input is not served from a cache for another request.
        context.Response.AddHeader("Cache-Control", "no-cache")
        context.Response.Expires = 0
        context.Response.Cache.SetNoStore()
        context.Response.AddHeader("Pragma", "no-cache")
        context.Response.ContentType = "application/xml"

        Dim XmlWriter As New System.Xml.XmlTextWriter(context.Response.OutputStream, System.Text.Encoding.UTF8)
        XmlWriter.WriteStartDocument()

        Dim xPrice As New DataTypes.Booking.Objects.Booking.PriceCalculate
        xPrice.TimeFrom = TimeFrom
        xPrice.TimeTo = TimeTo
        xPrice.ObjectId = ObjectId
        xPrice.Addons = Addons

        ' Only one element is written, so the price element is the document's root.
        XmlWriter.WriteElementString("price", PriceString(xPrice.Price))

        xPrice = Nothing

        XmlWriter.WriteEndDocument()
        XmlWriter.Close()

    End Sub

#End Region

#Region "Misc. enums"

    ''' <summary>
    ''' Warning values handed to the checkout control as MyWarning. Checkout sets
    ''' TimeNoLongerAvailable when the chosen object fails the repeated availability check, and None
    ''' means no warning.
    ''' </summary>
    Enum WarningMessage
        None = 0
        TimeNoLongerAvailable = 263
    End Enum

#End Region

End Class
End Namespace
