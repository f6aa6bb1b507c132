Imports System.Web

Namespace Handlers.Booking.Person
    ''' <summary>
    ''' Page class that acts as the handler for person bookings. ShowControl picks a view from the
    ''' query string: a filtered list of persons and services, a time search for one service, a
    ''' checkout, or a cancellation. Each view loads a user control and sets its properties by
    ''' reflection. BookTime and CancelBooking write or delete a booking and send mails.
    ''' CalendarFeed writes one week of free slots as XML. Every view reads the same tSettings
    ''' instance, and the filter properties and LanguageId must be set before ShowControl is read.
    ''' </summary>
    Public Class Person
        Inherits System.Web.UI.Page

        ''' <summary>
        ''' Values handed to the checkout control as MyWarning. Checkout starts at None and switches
        ''' to TimeNoLongerAvailable when the booking window, worktime, exception or overlap checks
        ''' fail. The numeric value is passed through unchanged.
        ''' </summary>
        Enum WarningMessage
            None = 0
            TimeNoLongerAvailable = 263
        End Enum

        ''' <summary>
        ''' One parsed entry of the category, service or person filter strings. A negative id in a
        ''' filter string becomes a Remove type with the positive id, and a non-negative id becomes
        ''' an Add type. GetListFilter builds these, and ShowService and SearchTime match them
        ''' against person and service fields.
        ''' </summary>
        Private Structure ListFilter
            ''' <summary>
            ''' Add and Remove pairs per target. Category types are chosen from the category's own
            ''' Type, so one id in CategoryFilter can act on persons or on services.
            ''' </summary>
            Enum eType
                CategoryPersonAdd = 0
                CategoryPersonRemove = 1
                CategoryServiceAdd = 2
                CategoryServiceRemove = 3
                PersonAdd = 4
                PersonRemove = 5
                ServiceAdd = 6
                ServiceRemove = 7
            End Enum

            Public Property Type As eType
            Public Property Id As Integer
        End Structure

        ''' <summary>
        ''' One free interval for one person, used only by CalendarFeed. Because it is a structure,
        ''' assigning it or adding it to a list stores a copy. List.Remove therefore matches entries
        ''' by equal PersonId, TimeFrom and TimeTo, not by reference.
        ''' </summary>
        Private Structure AvailableTime
            Public Property PersonId As Integer
            Public Property TimeFrom As Date
            Public Property TimeTo As Date
        End Structure


        ''' <summary>
        ''' Booking settings created once per handler instance. Function access, login type, price
        ''' display, currency, countries, contact details and mail options are all read from this
        ''' one object.
        ''' </summary>
        Dim tSettings As New DataTypes.Booking.Settings(True)

        ''' <summary>
        ''' Page-wide data object that the views change. ShowService and SearchTime set flags on it,
        ''' so it must be assigned through GlobalData before those views run. If it is still
        ''' Nothing, setting a flag throws NullReferenceException.
        ''' </summary>
        Private _GlobalData As DataTypes.GlobalData = Nothing

        ''' <summary>
        ''' Makes GlobalData object available to the class
        ''' </summary>
        ''' <value>GlobalData object of the page</value>
        ''' <remarks>Used to make change GlobalData properties</remarks>
        Public WriteOnly Property GlobalData As DataTypes.GlobalData
            Set(value As DataTypes.GlobalData)
                ' Only stores the reference. The object stays owned by the caller, and flag
                ' changes made here are visible to it.
                _GlobalData = value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets LanguageId currently visible for customer
        ''' </summary>
        ''' <value>LanguageId currently visible for customer</value>
        ''' <returns>LanguageId currently visible for customer</returns>
        ''' <remarks>Used to show correct texts etc. on page</remarks>
        Public Property LanguageId As Integer

        ''' <summary>
        ''' Gets or sets if mobile mode is activated
        ''' </summary>
        ''' <value>If mobile mode is activated</value>
        ''' <returns>If mobile mode is activated</returns>
        ''' <remarks>Used to show page in different mode</remarks>
        Public Property IsMobile As Boolean = False


        ''' <summary>
        ''' Comma separated category ids, for example "3,-5". Negative ids exclude and positive ids
        ''' include. GetListFilter turns this string into ListFilter entries.
        ''' </summary>
        Public Property CategoryFilter As String = ""
        ''' <summary>
        ''' Comma separated service ids with the same sign rule as CategoryFilter. Ids are taken as
        ''' given and are not checked against the service list.
        ''' </summary>
        Public Property ServiceFilter As String = ""
        ''' <summary>
        ''' Comma separated person ids with the same sign rule. Person filters only narrow or widen
        ''' which persons are listed. They do not change service prices or times.
        ''' </summary>
        Public Property PersonFilter As String = ""
        ''' <summary>
        ''' Passed to the time search control. CalendarFeed can overwrite it from the hidedup query
        ''' value before the duplicate grouping runs.
        ''' </summary>
        Public Property HideDuplicateTimes As Boolean = False

        ''' <summary>
        ''' Shows sidecontrol
        ''' </summary>
        ''' <value>Sidecontrol</value>
        ''' <returns>Sidecontrol</returns>
        Protected Friend ReadOnly Property ShowControl As Web.UI.Control
            Get
                ' MyPoint records the last checkpoint reached. The Catch adds it to the new
                ' exception message, so a failure can be placed within the property.
                Dim MyPoint As Integer = 0
                Try
                    MyPoint = 10
                    ' When the site lacks the person time function, a plain label is returned and
                    ' no query values or login state are read.
                    If Not tSettings.IsFunctionAllowed(DataTypes.Booking.Settings.tFunction.PersonTime) Then Return New Web.UI.WebControls.Label With {.CssClass = "obs", .Text = "Function missing for this site"}

                    MyPoint = 20
                    Dim MyLogin As New LoginHandler

                    MyPoint = 100
                    ' Query value "d" picks the view. It is lower-cased so the case labels match
                    ' regardless of case. A missing value becomes an empty string and falls
                    ' through to Case Else, the service list.
                    Dim FunctionString As String = "" & If(HttpContext.Current.Request.QueryString("d") = Nothing, "", HttpContext.Current.Request.QueryString("d").ToLower)
                    Select Case FunctionString
                        Case "bookingsearch" 'Search time
                            ' On member sites the search view asks for login only when
                            ' ShowForNotLoggedin is not None. The Case Else branch below asks for
                            ' login only when it is None. So for a member site exactly one of the
                            ' list or the search is gated for a visitor who is not logged in.
                            If tSettings.Type = DataTypes.Booking.Settings.tType.Member _
                                    AndAlso tSettings.ShowForNotLoggedin <> DataTypes.Booking.Settings.eShowForNotLoggedin.None _
                                    AndAlso Not MyLogin.Item(DataTypes.SiteFunctions.PasswordProtection.tFromFunction.Booking) _
                                Then Return ShowLogin()
                            Return SearchTime

                        ' Checkout requires login on every member site. Mix sites are handled
                        ' inside Checkout, which shows a login panel above the form instead of
                        ' replacing it.
                        Case "bookingfinal" 'Checkout
                            If tSettings.Type = DataTypes.Booking.Settings.tType.Member _
                                    AndAlso Not MyLogin.Item(DataTypes.SiteFunctions.PasswordProtection.tFromFunction.Booking) _
                                Then Return ShowLogin()
                            Return Checkout

                        ' Cancellation needs no login check here, because it is reached by the
                        ' GUID link sent in the confirmation mail.
                        Case "bookingcancel"
                            Return Cancellation()
                        Case Else
                            If tSettings.Type = DataTypes.Booking.Settings.tType.Member _
                                    AndAlso tSettings.ShowForNotLoggedin = DataTypes.Booking.Settings.eShowForNotLoggedin.None _
                                    AndAlso Not MyLogin.Item(DataTypes.SiteFunctions.PasswordProtection.tFromFunction.Booking) _
                                Then Return ShowLogin()

                            Return ShowService
                    End Select
                Catch ex As Exception
                    ' Rethrows with the checkpoint and the inner message, keeping the original
                    ' exception as InnerException.
                    Throw New Exception("Unable to create control (Handlers.Booking.Person.Person.ShowControl) [" & MyPoint & "] " & ex.Message, ex)
                End Try
            End Get
        End Property

        Private Function ShowLogin() As Web.UI.Control
            ' Builds the site's password protection control for the booking function and returns
            ' its login control, passing on the language, mobile mode and GlobalData of this
            ' handler.
            Return New SiteFunctions.Controls.PasswordProtection With {.FromFunction = DataTypes.SiteFunctions.PasswordProtection.tFromFunction.Booking, .GlobalData = _GlobalData, .IsMobile = _IsMobile, .LanguageId = _LanguageId}.LoginSiteControl
        End Function

        ''' <summary>
        ''' Parses the three filter strings into one list, with category entries first, then
        ''' services, then persons. Blank and non-numeric parts are skipped. For example,
        ''' CategoryFilter "3,-5", where category 3 is of type Person and 5 of type PersonService,
        ''' gives CategoryPersonAdd 3 and CategoryServiceRemove 5. Category ids that are not in
        ''' CategoriesList, or whose type is neither of the two, are dropped.
        ''' </summary>
        Private Function GetListFilter() As List(Of ListFilter)
            Dim MyPoint As Integer = 0
            Try
                MyPoint = 100
                Dim tListFilter As New List(Of ListFilter)
                If _CategoryFilter.Length > 0 Then
                    Dim tCategory As New DataTypes.Booking.Category
                    ' Split(",") yields one entry per comma. Empty parts from doubled or trailing
                    ' commas are removed by the Length check below.
                    For Each CategoryId As String In _CategoryFilter.Split(",").ToList
                        If CategoryId.Trim.Length > 0 AndAlso IsNumeric(CategoryId.Trim) Then
                            ' The minus sign is stripped only to look the category up by its
                            ' positive id. The original signed text is read again below to choose
                            ' between the Add and Remove types.
                            Dim tCategoryId As Integer = CInt(CategoryId.Trim.Replace("-", "").Trim)
                            If tCategory.CategoriesList.Exists(Function(n) n.CategoryId = tCategoryId) Then
                                Select Case tCategory.CategoriesList.Find(Function(n) n.CategoryId = tCategoryId).Type
                                    Case DataTypes.Booking.Category.eType.Person
                                        ' Example: "-5" gives CInt -5, which is below 0, so the
                                        ' Remove type is stored with Id 5.
                                        If CInt(CategoryId.Trim) < 0 Then
                                            tListFilter.Add(New ListFilter() With {.Type = ListFilter.eType.CategoryPersonRemove, .Id = CInt(CategoryId.Trim) * -1})
                                        Else
                                            tListFilter.Add(New ListFilter() With {.Type = ListFilter.eType.CategoryPersonAdd, .Id = CInt(CategoryId.Trim)})
                                        End If
                                    Case DataTypes.Booking.Category.eType.PersonService
                                        If CInt(CategoryId.Trim) < 0 Then
                                            tListFilter.Add(New ListFilter() With {.Type = ListFilter.eType.CategoryServiceRemove, .Id = CInt(CategoryId.Trim) * -1})
                                        Else
                                            tListFilter.Add(New ListFilter() With {.Type = ListFilter.eType.CategoryServiceAdd, .Id = CInt(CategoryId.Trim)})
                                        End If
                                End Select
                            End If
                        End If
                    Next
                End If

                MyPoint = 200
                ' Service ids are added without a lookup. A negative number such as "-7" becomes
                ' ServiceRemove 7.
                If _ServiceFilter.Length > 0 Then
                    For Each ServiceId As String In _ServiceFilter.Split(",").ToList
                        If ServiceId.Trim.Length > 0 AndAlso IsNumeric(ServiceId.Trim) Then
                            If CInt(ServiceId.Trim) < 0 Then
                                tListFilter.Add(New ListFilter() With {.Type = ListFilter.eType.ServiceRemove, .Id = CInt(ServiceId.Trim) * -1})
                            Else
                                tListFilter.Add(New ListFilter() With {.Type = ListFilter.eType.ServiceAdd, .Id = CInt(ServiceId.Trim)})
                            End If
                        End If
                    Next
                End If

                MyPoint = 300
                ' Person ids follow the same pattern. For example, "-12" excludes person 12 and
                ' "4" limits the list to person 4 plus any CategoryPersonAdd matches.
                If _PersonFilter.Length > 0 Then
                    For Each PersonId As String In _PersonFilter.Split(",").ToList
                        If PersonId.Trim.Length > 0 AndAlso IsNumeric(PersonId.Trim) Then
                            If CInt(PersonId.Trim) < 0 Then
                                tListFilter.Add(New ListFilter() With {.Type = ListFilter.eType.PersonRemove, .Id = CInt(PersonId.Trim) * -1})
                            Else
                                tListFilter.Add(New ListFilter() With {.Type = ListFilter.eType.PersonAdd, .Id = CInt(PersonId.Trim)})
                            End If
                        End If
                    Next
                End If

                Return tListFilter
            Catch ex As Exception
                ' Any parse failure is rethrown with the checkpoint, so a bad filter stops the
                ' whole view rather than being ignored.
                Throw New Exception("Unable to read filters (Handlers.Booking.Person.Person.GetListFilter) [" & MyPoint & "] " & ex.Message, ex)
            End Try
        End Function

        ''' <summary>
        ''' Gets price string based on Price_IncludeVAT and Price_Show
        ''' </summary>
        ''' <param name="BasePrice">Price including VAT</param>
        ''' <returns>A string which represents BasePrice after calculations</returns>
        Public Function PriceString(ByVal BasePrice As Double) As String
            ' A zero price is shown as an empty string, so free services and addons display no
            ' amount at all.
            If BasePrice = 0 Then Return ""
            ' ShowPrice chooses between the VAT-included amount, the VAT-excluded amount, or both.
            ' Each amount is formatted through CurrencyCalculate.
            Select Case tSettings.ShowPrice
                Case DataTypes.Booking.Settings.eShowPrice.InclVat
                    Return CurrencyCalculate(PriceVat(BasePrice, True))
                Case DataTypes.Booking.Settings.eShowPrice.ExclVat
                    Return CurrencyCalculate(PriceVat(BasePrice, False))
                Case DataTypes.Booking.Settings.eShowPrice.InclAndExclVat
                    Dim tStandardText As New DataTypes.TextsStandard With {.LanguageId = _LanguageId}
                    ' Both amounts are joined with two lower-cased standard texts in the current
                    ' language. The result has the form "<incl amount> <text 62>, <excl amount>
                    ' <text 63>".
                    Return CurrencyCalculate(PriceVat(BasePrice, True)) & " " & LCase(tStandardText.Text(0, 62)) & ", " & CurrencyCalculate(PriceVat(BasePrice, False)) & " " & LCase(tStandardText.Text(0, 63))
            End Select

            ' Any other ShowPrice value falls back to the VAT-included amount.
            Return CurrencyCalculate(PriceVat(BasePrice, True))
        End Function

        ''' <summary>
        ''' Calculates price based on settings
        ''' </summary>
        ''' <param name="BasePrice">Price that should be calculated</param>
        ''' <returns>Calculated price</returns>
        Private Function CurrencyCalculate(ByVal BasePrice As Double) As String
            ' The standard currency is used unless more currency types are configured than the
            ' standard one. In that case the visitor's selection from the webshop currency
            ' selector is used.
            Dim tCurrency_Selected As String = tSettings.Currency_Standard
            If tSettings.Currency_Types.Length > 0 AndAlso tSettings.Currency_Types <> tSettings.Currency_Standard Then tCurrency_Selected = New Webshop.Controls.CurrencySelector().GetSelected

            Dim tCurrency As New DataTypes.Webshop.Currency
            If tCurrency_Selected <> tSettings.Currency_Standard Then
                'Need a new price
                Dim tCurrencyRate As New DataTypes.Webshop.CurrencyRate
                ' Converts only when the selected currency differs from the standard one. Prices
                ' are stored in the standard currency.
                BasePrice = tCurrencyRate.ExchangeCalculation(BasePrice, tSettings.Currency_Standard, tCurrency_Selected)
            End If

            ' AwayFromZero rounds a half cent up in magnitude. For example, 2.125 becomes 2.13
            ' instead of the banker's 2.12.
            BasePrice = Math.Round(BasePrice, 2, MidpointRounding.AwayFromZero)

            'Check position of currencysign
            Dim tCurrencySign As DataTypes.Webshop.Currency = tCurrency.CurrencyList.Find(Function(n) n.CurrencyShort = tCurrency_Selected)
            ' Exactly one of the two next lines assigns the string. SignIsPrefix decides whether
            ' the sign goes before the amount ("<sign> 100") or after it ("100 <sign>").
            Dim PriceString As String
            If tCurrencySign.SignIsPrefix Then PriceString = tCurrencySign.CurrencySign & " " & BasePrice.ToString
            If Not tCurrencySign.SignIsPrefix Then PriceString = BasePrice.ToString & " " & tCurrencySign.CurrencySign

            Return PriceString
        End Function

        ''' <summary>
        ''' Calculates price based on settings
        ''' </summary>
        ''' <param name="_Price">Price that should be calculated</param>
        ''' <returns>Calculated price based on settings</returns>
        Private Function PriceVat(ByVal _Price As Double, ByVal IncludeVAT As Boolean) As Double

            ' PriceIncludeVAT_DB tells whether stored prices already contain VAT. Converting
            ' between the two forms uses a factor of 1.25. For example, a stored 125 with VAT
            ' asked without VAT gives 125 / 125 * 100 = 100. A stored 100 without VAT asked with
            ' VAT gives 100 * 1.25 = 125.
            If tSettings.PriceIncludeVAT_DB Then
                If IncludeVAT Then Return _Price
                Return (_Price / 125 * 100)
            Else
                If IncludeVAT Then Return (_Price * 1.25)
                Return _Price
            End If

        End Function

        ''' <summary>
        ''' Builds the start view. It selects persons, then services that those persons offer,
        ''' applies the filters, sorts the services, and hands both lists to the Person01 user
        ''' control.
        ''' </summary>
        Private ReadOnly Property ShowService As Web.UI.Control
            Get
                Dim MyPoint As Integer = 0
                Try

                    MyPoint = 10
                    ' Filters are parsed once and reused by every lambda below.
                    Dim tListFilter As List(Of ListFilter) = GetListFilter()

                    'Add active persons
                    MyPoint = 100
                    Dim tPersonList As New List(Of DataTypes.Booking.Person.Person)
                    Dim tPerson As New DataTypes.Booking.Person.Person
                    ' When any person add filter exists, only active persons matching a
                    ' CategoryPersonAdd on their CategoryId or a PersonAdd on their PersonId are
                    ' taken. Without add filters, every active person is taken.
                    tPersonList.AddRange(
                        If(tListFilter.Exists(Function(n) n.Type = ListFilter.eType.CategoryPersonAdd _
                                                        Or n.Type = ListFilter.eType.PersonAdd) _
                            , tPerson.PersonList.FindAll(Function(n)
                                                             Return ((tListFilter.Exists(Function(x) x.Type = ListFilter.eType.CategoryPersonAdd And x.Id = n.CategoryId) _
                                                                Or tListFilter.Exists(Function(y) y.Type = ListFilter.eType.PersonAdd And y.Id = n.PersonId)) _
                                                                And n.Active)
                                                         End Function) _
                            , tPerson.PersonList.FindAll(Function(n) n.Active)))

                    'Remove inactive persons controlled by filter
                    If tListFilter.Exists(Function(n) n.Type = ListFilter.eType.CategoryPersonRemove Or n.Type = ListFilter.eType.PersonRemove) Then
                        ' Remove filters run after the adds, so an exclusion wins. With
                        ' PersonFilter "4,-4", person 4 is first added and then removed.
                        tPersonList.RemoveAll(Function(n)
                                                  Return (tListFilter.Exists(Function(x) x.Type = ListFilter.eType.CategoryPersonRemove And x.Id = n.CategoryId) _
                                                     Or tListFilter.Exists(Function(y) y.Type = ListFilter.eType.PersonRemove And y.Id = n.PersonId))
                                              End Function)
                    End If
                    ' Only the working list is kept. The lookup object is released.
                    tPerson = Nothing

                    MyPoint = 200
                    'Add services controlled by filter
                    Dim tServiceList As New List(Of DataTypes.Booking.Person.Service)
                    Dim tService As New DataTypes.Booking.Person.Service
                    ' A service is kept only if it is active and at least one selected person
                    ' lists its id in ServiceList. When service add filters exist, it must also
                    ' match a CategoryServiceAdd or ServiceAdd. Persons with an empty ServiceId
                    ' string are skipped before their list is parsed.
                    tServiceList.AddRange(If(tListFilter.Exists(Function(n) n.Type = ListFilter.eType.CategoryServiceAdd Or n.Type = ListFilter.eType.ServiceAdd) _
                                             , tService.ServiceList.FindAll(Function(n)
                                                                                Return n.Active _
                                                                                    And tPersonList.Exists(Function(x) x.ServiceId.Length > 0 AndAlso x.ServiceList.Exists(Function(y) CInt(y) = n.ServiceId)) _
                                                                                    And (tListFilter.Exists(Function(x) x.Type = ListFilter.eType.CategoryServiceAdd And x.Id = n.CategoryId) _
                                                                                    Or tListFilter.Exists(Function(y) y.Type = ListFilter.eType.ServiceAdd And y.Id = n.ServiceId))
                                                                            End Function) _
                                             , tService.ServiceList.FindAll(Function(n)
                                                                                Return n.Active _
                                                                                    And tPersonList.Exists(Function(x) x.ServiceId.Length > 0 AndAlso x.ServiceList.Exists(Function(y) CInt(y) = n.ServiceId))
                                                                            End Function)))


                    'Remove services controlled by filter
                    If tListFilter.Exists(Function(n) n.Type = ListFilter.eType.CategoryServiceRemove Or n.Type = ListFilter.eType.ServiceRemove) Then
                        ' Service exclusions run after the additions, mirroring the person
                        ' handling above.
                        tServiceList.RemoveAll(Function(n)
                                                   Return (tListFilter.Exists(Function(x) x.Type = ListFilter.eType.CategoryServiceRemove And x.Id = n.CategoryId) _
                                                      Or tListFilter.Exists(Function(y) y.Type = ListFilter.eType.ServiceRemove And y.Id = n.ServiceId))
                                               End Function)
                    End If
                    tService = Nothing

                    MyPoint = 300
                    ' Orders services by category and then by service, using ServiceSort in the
                    ' current language.
                    tServiceList.Sort(AddressOf ServiceSort)

                    ' Requests jQuery for the page before the control is created.
                    _GlobalData.jQuery = True

                    Dim tControl As New Web.UI.UserControl

                    ' The control is loaded by path and configured by reflection. Every property
                    ' name must exist on the control, otherwise GetProperty returns Nothing,
                    ' SetValue throws, and the Catch reports checkpoint 300.
                    tControl = LoadControl("~/UserControls/Booking/Person01/Person01.ascx")
                    tControl.GetType().GetProperty("LanguageId").SetValue(tControl, _LanguageId, Nothing)
                    tControl.GetType().GetProperty("IsMobile").SetValue(tControl, _IsMobile, Nothing)
                    tControl.GetType().GetProperty("PersonList").SetValue(tControl, tPersonList, Nothing)
                    tControl.GetType().GetProperty("ServiceList").SetValue(tControl, tServiceList, Nothing)
                    ' MyHandler hands the control this same handler instance, with its settings,
                    ' filters and language.
                    tControl.GetType().GetProperty("MyHandler").SetValue(tControl, Me, Nothing)

                    Return tControl

                Catch ex As Exception
                    Throw New Exception("Unable to list services (Handlers.Booking.Person.Person.ShowService) [" & MyPoint & "] " & ex.Message, ex)
                End Try
            End Get
        End Property

        ''' <summary>
        ''' Comparison for List.Sort. It orders by category Sort value, then by category name in the
        ''' current language, then by service Sort value, then by service name. Each name step is
        ''' used only when both sides have a text in LanguageId, otherwise that step leaves 0. For
        ''' example, two services in categories with equal Sort 1, named "A" and "B", order A before
        ''' B.
        ''' </summary>
        Private Function ServiceSort(ByVal a As DataTypes.Booking.Person.Service, ByVal b As DataTypes.Booking.Person.Service) As Integer
            Dim tValue As Integer = a.CategoryData.Sort.CompareTo(b.CategoryData.Sort)
            If tValue = 0 Then
                If a.CategoryData.TextsList.Exists(Function(n) n.LanguageId = _LanguageId) And b.CategoryData.TextsList.Exists(Function(n) n.LanguageId = _LanguageId) Then
                    tValue = a.CategoryData.TextsList.Find(Function(n) n.LanguageId = _LanguageId).Name.CompareTo(b.CategoryData.TextsList.Find(Function(n) n.LanguageId = _LanguageId).Name)
                End If
                If tValue = 0 Then
                    tValue = a.Sort.CompareTo(b.Sort)
                    If tValue = 0 Then
                        If a.TextsList.Exists(Function(n) n.LanguageId = _LanguageId) And b.TextsList.Exists(Function(n) n.LanguageId = _LanguageId) Then
                            tValue = a.TextsList.Find(Function(n) n.LanguageId = _LanguageId).Name.CompareTo(b.TextsList.Find(Function(n) n.LanguageId = _LanguageId).Name)
                        End If
                    End If
                End If
            End If

            Return tValue
        End Function

        ''' <summary>
        ''' Time search for one service. Query value "s" is the service id. Persons offering it are
        ''' selected and filtered, connected services are appended after the main service, and the
        ''' main service's addons are collected before the PersonTime01 control is loaded.
        ''' </summary>
        Private ReadOnly Property SearchTime As Web.UI.Control
            Get
                Dim MyPoint As Integer = 0
                Try
                    Dim tServiceId As Integer = 0
                    MyPoint = 10
                    ' A missing "s" becomes 0. A non-numeric value makes CInt throw, which is
                    ' reported with checkpoint 10.
                    tServiceId = If(HttpContext.Current.Request.QueryString("s") = Nothing, 0, CInt(HttpContext.Current.Request.QueryString("s")))
                    Dim tPersonId As Integer = If(HttpContext.Current.Request.QueryString("p") = Nothing, 0, CInt(HttpContext.Current.Request.QueryString("p")))


                    ' Without a service id the search falls back to the service list.
                    If tServiceId = 0 Then Return ShowService

                    Dim tPersonList As New List(Of DataTypes.Booking.Person.Person)
                    Dim tService As DataTypes.Booking.Person.Service
                    Dim tServiceList As List(Of DataTypes.Booking.Person.Service)
                    Dim tListFilter As List(Of ListFilter)

                    MyPoint = 50
                    tListFilter = GetListFilter()

                    MyPoint = 100
                    'Add active persons
                    tPersonList.AddRange(If(tListFilter.Exists(Function(n) n.Type = ListFilter.eType.CategoryPersonAdd Or n.Type = ListFilter.eType.PersonAdd) _
                                            , New DataTypes.Booking.Person.Person().PersonList.FindAll(Function(n)
                                                                                                           Return ((tListFilter.Exists(Function(x) x.Type = ListFilter.eType.CategoryPersonAdd And x.Id = n.CategoryId) _
                                                                                                                        Or tListFilter.Exists(Function(y) y.Type = ListFilter.eType.PersonAdd And y.Id = n.PersonId)) _
                                                                                                                     And n.Active _
                                                                                                                     And (n.ServiceId.Length > 0 AndAlso n.ServiceList.Exists(Function(z) CInt(z) = tServiceId)))
                                                                                                       End Function) _
                                            , New DataTypes.Booking.Person.Person().PersonList.FindAll(Function(n)
                                                                                                           Return (n.Active _
                                                                                                                     And (n.ServiceId.Length > 0 AndAlso n.ServiceList.Exists(Function(z) CInt(z) = tServiceId)))
                                                                                                       End Function)))

                    'Remove inactive persons controlled by filter
                    If tListFilter.Exists(Function(n) n.Type = ListFilter.eType.CategoryPersonRemove Or n.Type = ListFilter.eType.PersonRemove) Then
                        tPersonList.RemoveAll(Function(n)
                                                  Return ((tListFilter.Exists(Function(x) x.Type = ListFilter.eType.CategoryPersonRemove And x.Id = n.CategoryId) _
                                                      Or tListFilter.Exists(Function(y) y.Type = ListFilter.eType.PersonRemove And y.Id = n.PersonId)))
                                              End Function)
                    End If

                    MyPoint = 190
                    ' If nobody offers the service after filtering, the service list is shown
                    ' instead of an empty search.
                    If tPersonList.Count = 0 Then Return ShowService

                    MyPoint = 200
                    tServiceList = New List(Of DataTypes.Booking.Person.Service)
                    tService = New DataTypes.Booking.Person.Service
                    ' The requested service must exist and be active. Otherwise the view falls
                    ' back to the list.
                    If Not tService.ServiceList.Exists(Function(n) n.ServiceId = tServiceId And n.Active) Then Return ShowService

                    tService = tService.ServiceList.Find(Function(n) n.ServiceId = tServiceId And n.Active)
                    ' ServiceConnect holds ids of services offered together with the main one.
                    ' Only active connected services that some selected person offers are added.
                    If tService.ServiceConnect.Length > 0 Then
                        tServiceList.AddRange(tService.ServiceList.FindAll(Function(n)
                                                                               Return n.Active _
                                                                                   And tPersonList.Exists(Function(x) x.ServiceId.Length > 0 AndAlso x.ServiceList.Exists(Function(y) CInt(y) = n.ServiceId)) _
                                                                                   And tService.ServiceConnectList.Exists(Function(y) CInt(y) = n.ServiceId)
                                                                           End Function))
                    End If

                    MyPoint = 290
                    ' Only the connected services are sorted. The main service is then inserted at
                    ' index 0, so it always comes first, and the addon lookup below reads index 0.
                    tServiceList.Sort(AddressOf ServiceSort)
                    tServiceList.Insert(0, tService)
                    tService = Nothing

                    MyPoint = 300
                    Dim tAddonsList As New List(Of DataTypes.Booking.Addon)
                    ' Addons are taken from the main service's Addons string, keeping only active
                    ' addons whose id appears in that list. An empty Addons string yields no
                    ' addons.
                    tAddonsList.AddRange(New DataTypes.Booking.Addon().AddonList.FindAll(Function(n) n.Active And (tServiceList(0).Addons.Length > 0 AndAlso tServiceList(0).AddonsList.Exists(Function(y) CInt(y) = n.AddonId))))

                    ' The time search needs both jQuery and the date script on the page.
                    _GlobalData.jQuery = True
                    _GlobalData.Datejs = True

                    Dim tControl As New Web.UI.UserControl

                    tControl = LoadControl("~/UserControls/Booking/PersonTime01/PersonTime01.ascx")
                    tControl.GetType().GetProperty("LanguageId").SetValue(tControl, _LanguageId, Nothing)
                    tControl.GetType().GetProperty("IsMobile").SetValue(tControl, _IsMobile, Nothing)
                    tControl.GetType().GetProperty("PersonList").SetValue(tControl, tPersonList, Nothing)
                    tControl.GetType().GetProperty("ServiceList").SetValue(tControl, tServiceList, Nothing)
                    tControl.GetType().GetProperty("AddonsList").SetValue(tControl, tAddonsList, Nothing)
                    tControl.GetType().GetProperty("MyHandler").SetValue(tControl, Me, Nothing)
                    ' Passes HideDuplicateTimes through to the control as set on this handler.
                    tControl.GetType().GetProperty("HideDuplicateTimes").SetValue(tControl, _HideDuplicateTimes, Nothing)

                    Return tControl

                Catch ex As Exception
                    Throw New Exception("Unable to create control for available times (Handlers.Booking.Person.Person.SearchTime) [" & MyPoint & "] " & ex.Message, ex)
                End Try
            End Get
        End Property


        ''' <summary>
        ''' Month names 1 to 12 from the DateNames helper, in calendar order.
        ''' </summary>
        Public ReadOnly Property MonthNames As List(Of String)
            Get
                Dim tDateNames As New Functions3DG.Dates.DateNames
                Dim Result As New List(Of String)
                For Nose As Integer = 1 To 12
                    Result.Add(tDateNames.GetMonthName(Nose))
                Next
                tDateNames = Nothing

                Return Result
            End Get
        End Property

        ''' <summary>
        ''' Adds day names for values 1 to 6 and then DayOfWeek.Sunday (value 0). The result has
        ''' seven entries with Sunday last.
        ''' </summary>
        Public ReadOnly Property WeekdayNames As List(Of String)
            Get
                Dim tDateNames As New Functions3DG.Dates.DateNames
                Dim Result As New List(Of String)
                For Nose As Integer = 1 To 6
                    Result.Add(tDateNames.GetDayName(Nose))
                Next
                Result.Add(tDateNames.GetDayName(DayOfWeek.Sunday))
                tDateNames = Nothing

                Return Result
            End Get
        End Property

        ''' <summary>
        ''' Checkout view. It validates person, time, services and addons from the query string and
        ''' sums their values. It then checks that the time is still free and loads the checkout
        ''' control with the totals and any warning. Invalid input falls back to the service list
        ''' instead of throwing.
        ''' </summary>
        Private ReadOnly Property Checkout As Web.UI.Control
            Get
                Dim MyPoint As Integer = 0
                Try

                    'Checking for valid values
                    MyPoint = 10
                    ' All four query values "p", "t", "s" and "a" must be present, though "a" may
                    ' be empty. If any is missing, the list is shown.
                    If HttpContext.Current.Request.QueryString("p") Is Nothing Or HttpContext.Current.Request.QueryString("t") Is Nothing Or HttpContext.Current.Request.QueryString("s") Is Nothing Or HttpContext.Current.Request.QueryString("a") Is Nothing Then Return ShowService
                    MyPoint = 20
                    Dim tFinal As New Web.UI.Control
                    'Check to see if user need to be logged in
                    If tSettings.Type = DataTypes.Booking.Settings.tType.Mix Then
                        If Not New LoginHandler().Item(DataTypes.SiteFunctions.PasswordProtection.tFromFunction.Booking) Then
                            'Show for all, not logged inn
                            tFinal.Controls.Add(New Web.UI.WebControls.Literal() With {.Text = "<div id=""BookingPersonCheckoutLogin"">"})
                            tFinal.Controls.Add(New SiteFunctions.Controls.PasswordProtection() With {.FromFunction = DataTypes.SiteFunctions.PasswordProtection.tFromFunction.Booking, .LanguageId = _LanguageId, .GlobalData = _GlobalData, .IsMobile = _IsMobile}.LoginControl(True))
                            tFinal.Controls.Add(New Web.UI.WebControls.Literal With {.Text = "</div>"})
                        End If
                    End If

                    MyPoint = 25
                    Dim tPersonId As Integer = CInt(HttpContext.Current.Request.QueryString("p"))
                    Dim tPerson As New DataTypes.Booking.Person.Person

                    ' The person must be active. An id of 0 is rejected before the list lookup.
                    If tPersonId = 0 OrElse Not tPerson.PersonList.Exists(Function(n) n.PersonId = tPersonId And n.Active) Then Return ShowService
                    tPerson = tPerson.PersonList.Find(Function(n) n.PersonId = tPersonId And n.Active)

                    ' A person with no services cannot be booked.
                    If tPerson.ServiceId.Length = 0 Then Return ShowService

                    MyPoint = 30
                    ' "t" is URL-decoded and must parse as a date in the current culture, for
                    ' example a start time for the chosen day.
                    If Not IsDate(HttpContext.Current.Server.UrlDecode(HttpContext.Current.Request.QueryString("t"))) Then Return ShowService
                    Dim tTimeFrom As Date = CDate(HttpContext.Current.Server.UrlDecode(HttpContext.Current.Request.QueryString("t")))

                    MyPoint = 40
                    'List of services
                    Dim tServiceString As String = HttpContext.Current.Request.QueryString("s")
                    ' An empty service list is rejected. The later Length check is therefore
                    ' always true.
                    If tServiceString.Length = 0 Then Return ShowService

                    MyPoint = 50
                    'List of addons
                    Dim tAddonString As String = HttpContext.Current.Request.QueryString("a")

                    MyPoint = 60
                    Dim tServiceTime As Integer = 0
                    Dim tBookMin As Long = 0
                    Dim tBookMax As Long = 0
                    Dim tCancelMin As Long = 0
                    Dim tPrice As Double = 0
                    Dim tReservationBefore As Integer = 0
                    Dim tReservationAfter As Integer = 0
                    Dim tServiceList As New List(Of DataTypes.Booking.Person.Service)
                    ' "s" is split on ";". Every id must be in the person's ServiceList, otherwise
                    ' the whole checkout falls back to the list. Inactive or unknown ids are
                    ' skipped. Time, buffers and price are summed. BookMin and CancelMin take the
                    ' largest value, and BookMax the smallest positive value. Example: A(Time 30,
                    ' BookMin 60, BookMax 0, CancelMin 120) plus B(Time 45, BookMin 30, BookMax
                    ' 10080, CancelMin 60) gives Time 75, BookMin 60, BookMax 10080, CancelMin
                    ' 120.
                    If tServiceString.Length > 0 Then
                        Dim tService As New DataTypes.Booking.Person.Service
                        For Each ServiceId As String In tServiceString.Split(";").ToList
                            ' A non-numeric part makes CInt throw, which is reported with
                            ' checkpoint 60.
                            Dim tServiceId As Integer = CInt(ServiceId)
                            If Not tPerson.ServiceList.Exists(Function(y) CInt(y) = tServiceId) Then Return ShowService
                            If tService.ServiceList.Exists(Function(n) n.Active And n.ServiceId = tServiceId) Then
                                With tService.ServiceList.Find(Function(n) n.Active And n.ServiceId = tServiceId)
                                    tServiceList.Add(tService.ServiceList.Find(Function(n) n.Active And n.ServiceId = tServiceId))
                                    tServiceTime += .Time
                                    tReservationBefore += .ReservationBefore
                                    tReservationAfter += .ReservationAfter
                                    tPrice += .Price
                                    If .BookMin > tBookMin Then tBookMin = .BookMin
                                    ' BookMax 0 means no upper limit, so it only replaces the
                                    ' running value when positive and when the running value is
                                    ' unset or larger.
                                    If .BookMax > 0 And (tBookMax = 0 Or tBookMax > .BookMax) Then tBookMax = .BookMax
                                    If .CancelMin > tCancelMin Then tCancelMin = .CancelMin
                                End With
                            End If
                        Next
                    End If

                    MyPoint = 100
                    Dim tAddonList As New List(Of DataTypes.Booking.Addon)
                    ' "a" is split on ";". Only active addons are kept, and each addon's price is
                    ' added to the total.
                    If tAddonString.Length > 0 Then
                        Dim tAddons As New DataTypes.Booking.Addon
                        For Each AddonId As String In tAddonString.Split(";").ToList
                            Dim tAddonId As Integer = CInt(AddonId)
                            If tAddons.AddonList.Exists(Function(y) y.Active And y.AddonId = tAddonId) Then
                                Dim tAddon As DataTypes.Booking.Addon = tAddons.AddonList.Find(Function(y) y.Active And y.AddonId = tAddonId)
                                tAddonList.Add(tAddon)
                                tPrice += tAddon.Price
                                tAddon = Nothing
                            End If
                        Next
                    End If

                    ' The end time covers only the summed service minutes. For example, 10:00 plus
                    ' 75 gives 11:15. The reservation buffers are applied separately in the
                    ' overlap check below.
                    Dim tTimeTo As Date = tTimeFrom.AddMinutes(tServiceTime)
                    ' The cancel deadline lies CancelMin minutes before the start. For example,
                    ' 10:00 with 120 gives 08:00.
                    Dim tTimeCancelMin As Date = tTimeFrom.AddMinutes(tCancelMin * -1)

                    MyPoint = 200

                    'Validate times
                    Dim tWarningMessage As WarningMessage = WarningMessage.None

                    ' The start must be at least BookMin minutes from now, and at most BookMax
                    ' minutes from now when BookMax is positive. With BookMin 60 at 09:30, a 10:00
                    ' start fails because 10:30 is later than 10:00. The three schedule checks
                    ' then run only inside the window.
                    If Not (Date.Now.AddMinutes(tBookMin) <= tTimeFrom AndAlso (tBookMax = 0 OrElse Date.Now.AddMinutes(tBookMax) >= tTimeFrom)) Then
                        MyPoint = 250
                        tWarningMessage = WarningMessage.TimeNoLongerAvailable
                    Else
                        MyPoint = 300
                        Dim tWorktime As New DataTypes.Booking.Person.Schema.Worktime
                        Dim tException As New DataTypes.Booking.Person.Schema.Exceptions
                        Dim tBooking As New DataTypes.Booking.Person.Booking

                        ' Requires a worktime entry from one of the person's schemas that covers
                        ' the booking. Either its WeekDay equals the weekday of both start and
                        ' end, or it is a dated entry (WeekDay -1) on the same dates. Its times of
                        ' day must enclose start and end. Times are compared through short time
                        ' strings parsed back, so the date part is ignored.
                        If Not tWorktime.WorktimeList.Exists(Function(n)
                                                                 Return tPerson.SchemaList.Exists(Function(x) CInt(x) = n.SchemaId) _
                                                                     And ((n.WeekDay = tTimeFrom.DayOfWeek And n.WeekDay = tTimeTo.DayOfWeek) _
                                                                          Or (n.WeekDay = -1 And CDate(n.TimeFrom.ToShortDateString) = CDate(tTimeFrom.ToShortDateString) And CDate(n.TimeTo.ToShortDateString) = CDate(tTimeTo.ToShortDateString))) _
                                                                     And CDate(n.TimeFrom.ToShortTimeString) <= CDate(tTimeFrom.ToShortTimeString) _
                                                                     And CDate(n.TimeTo.ToShortTimeString) >= CDate(tTimeTo.ToShortTimeString)
                                                             End Function) Then
                            tWarningMessage = WarningMessage.TimeNoLongerAvailable
                        End If

                        ' Rejects the time when an exception applies to this person, or to one of
                        ' the person's schemas with PersonId 0, and overlaps the booking. Overlap
                        ' means the start lies inside, the end lies inside, or the booking
                        ' encloses the exception's start. Dated exceptions (-1) compare full
                        ' date-times, and weekday exceptions compare times of day.
                        If tException.ExceptionsList.Exists(Function(n)
                                                                Return (n.PersonId = tPerson.PersonId Or (n.PersonId = 0 And tPerson.SchemaList.Exists(Function(x) CInt(x) = n.SchemaId))) _
                                                                    And ((n.WeekDay = -1 And ((tTimeFrom >= n.TimeFrom And tTimeFrom < n.TimeTo) _
                                                                                              Or (tTimeTo > n.TimeFrom And tTimeTo <= n.TimeTo) _
                                                                                              Or (tTimeFrom <= n.TimeFrom And tTimeTo > n.TimeFrom))) _
                                                                         Or (n.WeekDay = tTimeFrom.DayOfWeek And ((CDate(tTimeFrom.ToShortTimeString) >= CDate(n.TimeFrom.ToShortTimeString) And CDate(tTimeFrom.ToShortTimeString) < CDate(n.TimeTo.ToShortTimeString)) _
                                                                                                                  Or (CDate(tTimeTo.ToShortTimeString) > CDate(n.TimeFrom.ToShortTimeString) And CDate(tTimeTo.ToShortTimeString) <= CDate(n.TimeTo.ToShortTimeString)) _
                                                                                                                  Or (CDate(tTimeFrom.ToShortTimeString) <= CDate(n.TimeFrom.ToShortTimeString) And CDate(tTimeTo.ToShortTimeString) > CDate(n.TimeFrom.ToShortTimeString)))))
                                                            End Function) Then
                            tWarningMessage = WarningMessage.TimeNoLongerAvailable
                        End If

                        ' Compares against existing bookings of the person, with the booking
                        ' widened by its buffers. For example, 10:00 to 11:15 with
                        ' ReservationBefore 10 and ReservationAfter 5 is tested as 09:50 to 11:20
                        ' against each booking's reserved times, using the same three overlap
                        ' cases.
                        If tBooking(False).Exists(Function(n)
                                                      Return n.PersonId = tPerson.PersonId _
                                                          And ((tTimeFrom.AddMinutes(tReservationBefore * -1) >= n.ReservedTimeFrom And tTimeFrom.AddMinutes(tReservationBefore * -1) < n.ReservedTimeTo) _
                                                               Or (tTimeTo.AddMinutes(tReservationAfter) > n.ReservedTimeFrom And tTimeTo.AddMinutes(tReservationAfter) <= n.ReservedTimeTo) _
                                                               Or (tTimeFrom.AddMinutes(tReservationBefore * -1) <= n.ReservedTimeFrom And tTimeTo.AddMinutes(tReservationAfter) > n.ReservedTimeFrom))
                                                  End Function) Then
                            ' Each failing check sets the same warning. The checkout is still
                            ' built, and the control receives the warning instead of an error.
                            tWarningMessage = WarningMessage.TimeNoLongerAvailable
                        End If

                        tWorktime = Nothing
                        tException = Nothing
                    End If

                    MyPoint = 300
                    Dim tCountryList As New List(Of DataTypes.Country)
                    Dim tTempCountry As New DataTypes.Country

                    ' The settings indexer is read per continent flag. When the Sweden flag is
                    ' set, only the active country with the fixed id is offered. Otherwise active
                    ' countries of each enabled continent are appended in the order Europe,
                    ' Africa, Asia, North America, South America, Oceania.
                    If tSettings(DataTypes.Booking.Settings.tContinent.Sweden) Then
                        MyPoint = 310
                        tCountryList.AddRange(tTempCountry.Countries.FindAll(Function(n) n.Active And n.CountryId = 43))
                    Else
                        MyPoint = 320
                        If tSettings(DataTypes.Booking.Settings.tContinent.Europe) Then
                            tCountryList.AddRange(tTempCountry.Countries.FindAll(Function(n) n.Active And n.ContinentId = DataTypes.Country.tContinent.Europe))
                        End If
                        If tSettings(DataTypes.Booking.Settings.tContinent.Africa) Then
                            tCountryList.AddRange(tTempCountry.Countries.FindAll(Function(n) n.Active And n.ContinentId = DataTypes.Country.tContinent.Africa))
                        End If
                        If tSettings(DataTypes.Booking.Settings.tContinent.Asia) Then
                            tCountryList.AddRange(tTempCountry.Countries.FindAll(Function(n) n.Active And n.ContinentId = DataTypes.Country.tContinent.Asia))
                        End If
                        If tSettings(DataTypes.Booking.Settings.tContinent.NorthAmerica) Then
                            tCountryList.AddRange(tTempCountry.Countries.FindAll(Function(n) n.Active And n.ContinentId = DataTypes.Country.tContinent.NorthAmerica))
                        End If
                        If tSettings(DataTypes.Booking.Settings.tContinent.SouthAmerica) Then
                            tCountryList.AddRange(tTempCountry.Countries.FindAll(Function(n) n.Active And n.ContinentId = DataTypes.Country.tContinent.SouthAmerica))
                        End If
                        If tSettings(DataTypes.Booking.Settings.tContinent.Oceania) Then
                            tCountryList.AddRange(tTempCountry.Countries.FindAll(Function(n) n.Active And n.ContinentId = DataTypes.Country.tContinent.Oceania))
                        End If
                    End If

                    MyPoint = 400
                    Dim tUser As New DataTypes.SiteFunctions.PasswordProtection
                    ' For Mix and Member sites with a logged-in visitor, the user record matching
                    ' the login GUID is passed so the form can be prefilled. If no record matches,
                    ' List.Find returns Nothing and that is passed on. Otherwise an empty user
                    ' object is passed.
                    If tSettings.Type = DataTypes.Booking.Settings.tType.Mix Or tSettings.Type = DataTypes.Booking.Settings.tType.Member Then
                        Dim MyLogin As New LoginHandler
                        If MyLogin.Item(DataTypes.SiteFunctions.PasswordProtection.tFromFunction.Booking) Then
                            tUser = tUser.Users.Find(Function(n) n.LoginGUID = MyLogin.GetUserGUID)
                        End If
                        MyLogin = Nothing
                    End If

                    MyPoint = 500
                    Dim tControl As New Web.UI.UserControl
                    tControl = LoadControl("~/UserControls/Booking/PersonCheckout01/PersonCheckout01.ascx")
                    tControl.GetType().GetProperty("LanguageId").SetValue(tControl, _LanguageId, Nothing)
                    tControl.GetType().GetProperty("IsMobile").SetValue(tControl, _IsMobile, Nothing)
                    tControl.GetType().GetProperty("tPerson").SetValue(tControl, tPerson, Nothing)
                    tControl.GetType().GetProperty("ServiceList").SetValue(tControl, tServiceList, Nothing)
                    tControl.GetType().GetProperty("AddonsList").SetValue(tControl, tAddonList, Nothing)
                    ' BookingPrice is the display string from PriceString, while Price stays the
                    ' raw summed amount that is later handed to BookTime.
                    tControl.GetType().GetProperty("BookingPrice").SetValue(tControl, PriceString(tPrice), Nothing)
                    tControl.GetType().GetProperty("Price").SetValue(tControl, tPrice, Nothing)
                    tControl.GetType().GetProperty("TimeFrom").SetValue(tControl, tTimeFrom, Nothing)
                    tControl.GetType().GetProperty("TimeTo").SetValue(tControl, tTimeTo, Nothing)
                    tControl.GetType().GetProperty("TimeCancelMin").SetValue(tControl, tTimeCancelMin, Nothing)
                    ' MyWarning carries the result of the availability checks above, None when
                    ' every check passed.
                    tControl.GetType().GetProperty("MyWarning").SetValue(tControl, tWarningMessage, Nothing)
                    tControl.GetType().GetProperty("MyHandler").SetValue(tControl, Me, Nothing)
                    'ExtraOptions
                    tControl.GetType().GetProperty("PhoneMandatory").SetValue(tControl, tSettings.PhoneMandatory, Nothing)
                    tControl.GetType().GetProperty("ValidatePno").SetValue(tControl, tSettings.ValidatePno, Nothing)
                    tControl.GetType().GetProperty("NewsletteraddAtCheckout").SetValue(tControl, tSettings.NewsletteraddAtCheckout, Nothing)
                    tControl.GetType().GetProperty("CountriesList").SetValue(tControl, tCountryList, Nothing)
                    tControl.GetType().GetProperty("tUser").SetValue(tControl, tUser, Nothing)

                    'Clear
                    tPerson = Nothing
                    tServiceList = Nothing
                    tAddonList = Nothing
                    tCountryList = Nothing
                    tUser = Nothing

                    ' Appending last keeps any Mix login panel above the checkout control in
                    ' tFinal.
                    tFinal.Controls.Add(tControl)

                    Return tFinal

                Catch ex As Exception
                    Throw New Exception("Unable to list services (Handlers.Booking.Person.Person.Checkout) [" & MyPoint & "] " & ex.Message, ex)
                End Try
            End Get
        End Property

        ''' <summary>
        ''' Books a time: validates the customer fields, rejects overlaps, saves the booking, and
        ''' sends a confirmation plus a copy. It can also add the customer to the newsletter. It
        ''' returns True once the booking is saved, even if mailing fails, in which case ErrorString
        ''' is appended. On validation or save errors it returns False with ErrorString replaced.
        ''' BookingId is set only after a successful save.
        ''' </summary>
        Public Function BookTime(ByVal FirstName As String, ByVal LastName As String, ByVal Company As String, ByVal OrgNo As String, ByVal Address1 As String, ByVal Address2 As String, ByVal Zipcode As String, ByVal City As String, ByVal Country As Integer, ByVal Phone As String, ByVal Mobile As String, ByVal Fax As String, ByVal Mail As String, ByVal Comment As String, ByVal NewsletterAdd As Boolean, ByVal tPerson As DataTypes.Booking.Person.Person, ByVal TimeFrom As Date, ByVal TimeTo As Date, ByVal TimeCancelMin As Date, ByVal ServiceList As List(Of DataTypes.Booking.Person.Service), ByVal AddonsList As List(Of DataTypes.Booking.Addon), ByVal Price As Double, ByRef ErrorString As String, ByRef BookingId As Integer) As Boolean

            Dim MyPoint As Integer = 0
            Try
                MyPoint = 10
                If FirstName.Length = 0 Or LastName.Length = 0 Or Address1.Length = 0 Or Zipcode.Length = 0 Or City.Length = 0 Or (tSettings.PhoneMandatory And Phone.Length = 0 And Mobile.Length = 0) Then
                    Throw New Exception(New ErrorHandler().FieldDataMissing)
                End If

                If Not Functions3DG.Mail.SharedFunctions.IsEmail(Mail) Then
                    Throw New Exception(New ErrorHandler().MailInvalid(Mail))
                End If

                MyPoint = 20
                Dim tBooking As New DataTypes.Booking.Person.Booking()
                Dim tStandardText As New DataTypes.TextsStandard With {.LanguageId = _LanguageId}

                MyPoint = 22
                ' Re-checks at booking time that no existing booking of the person overlaps the
                ' passed TimeFrom and TimeTo. On overlap the standard overlapping-time text is
                ' returned instead of an exception.
                If tBooking(False).Exists(Function(n) n.PersonId = tPerson.PersonId And ((TimeFrom >= n.ReservedTimeFrom And TimeFrom < n.ReservedTimeTo) Or (TimeTo > n.ReservedTimeFrom And TimeTo <= n.ReservedTimeTo) Or (TimeFrom <= n.ReservedTimeFrom And TimeTo > n.ReservedTimeFrom))) Then
                    ErrorString = tStandardText.Text(Functions3DG.TextsStandardEnum.Standard.BookPerson_OverlappingTime)
                    Return False
                End If

                MyPoint = 25
                tBooking.PersonId = tPerson.PersonId
                tBooking.TimeFrom = TimeFrom
                tBooking.TimeTo = TimeTo

                MyPoint = 30
                'Add services
                For Each tService In ServiceList
                    ' Service ids are stored as a ";" separated string, for example "3;7". This is
                    ' the form that Checkout parses and that Cancellation and CancelBooking read
                    ' back through ServicesList.
                    If tBooking.Services.Length > 0 Then tBooking.Services &= ";"
                    tBooking.Services &= tService.ServiceId.ToString
                Next

                MyPoint = 40
                'Add addons
                For Each tAddon In AddonsList
                    ' Addon ids are stored in the same ";" separated form.
                    If tBooking.Addons.Length > 0 Then tBooking.Addons &= ";"
                    tBooking.Addons &= tAddon.AddonId.ToString
                Next

                MyPoint = 50
                tBooking.Price = Price

                MyPoint = 51
                ' Stores the login GUID of the current visitor as given by LoginHandler.
                tBooking.LoginGUID = New LoginHandler().GetUserGUID

                MyPoint = 52
                tBooking.FirstName = FirstName
                tBooking.LastName = LastName
                tBooking.Company = Company
                tBooking.OrgNo = OrgNo
                tBooking.PostAdress1 = Address1
                tBooking.PostAdress2 = Address2
                tBooking.PostZip = Zipcode
                tBooking.PostCity = City
                tBooking.Country = Country
                tBooking.PhoneNo = Phone
                tBooking.MobileNo = Mobile
                tBooking.FaxNo = Fax
                tBooking.Mail = Mail
                tBooking.Comment = Comment

                MyPoint = 100
                ' Saving must come before the mail, because the mail uses the BookingId and
                ' BookingGUID set on the object after the save.
                tBooking.Save(False)

                MyPoint = 110
                BookingId = tBooking.BookingId

                MyPoint = 200
                ' Mail errors are caught here so the saved booking stays. They are appended to
                ' ErrorString with checkpoint 200, and the method still returns True.
                Try
                    Dim tConfirmationText As String = "<div>" & vbNewLine _
                                                        & "<h1>" & tStandardText.Text(Functions3DG.TextsStandardEnum.Standard.BookConfirmation_Header) & "</h1>" & vbNewLine

                    ' Extra confirmation info is shown only when the text for the current language
                    ' is non-empty.
                    If tSettings.TextsList.Exists(Function(n) n.LanguageId = _LanguageId And n.ConfirmationExtraInfo.Length > 0) Then
                        tConfirmationText &= "<div>" & tSettings.TextsList.Find(Function(n) n.LanguageId = _LanguageId).ConfirmationExtraInfo & "</div><br />" & vbNewLine
                    End If

                    ' The booking number shown to the customer is the id set by Save.
                    tConfirmationText &= "<div><strong>" & tStandardText.Text(Functions3DG.TextsStandardEnum.Standard.Booking) & ":</strong> " & tBooking.BookingId & "</div><br />" & vbNewLine
                    tConfirmationText &= "<div>" & vbNewLine
                    tConfirmationText &= "<table>" & vbNewLine

                    tConfirmationText &= "<tr><th align=""left"">" & tStandardText.Text(Functions3DG.TextsStandardEnum.Standard.Service) & "</th><td>"
                    Dim tServiceString As String = ""
                    For Each tService In ServiceList
                        If tServiceString.Length > 0 Then tServiceString &= ", "
                        ' Service names are joined with ", " in the current language, followed by
                        ' addon names in parentheses when there are any.
                        tServiceString &= tService.TextsList.Find(Function(n) n.LanguageId = _LanguageId).Name
                    Next
                    tConfirmationText &= tServiceString

                    Dim tAddonsString As String = ""
                    For Each tAddons In AddonsList
                        If tAddonsString.Length > 0 Then tAddonsString &= ", "
                        tAddonsString &= tAddons.TextsList.Find(Function(n) n.LanguageId = _LanguageId).Name
                    Next
                    If tAddonsString.Length > 0 Then tConfirmationText &= " (" & tAddonsString & ")"
                    tConfirmationText &= "</td></tr>" & vbNewLine

                    tConfirmationText &= "<tr><th align=""left"">" & tStandardText.Text(Functions3DG.TextsStandardEnum.Standard.Person) & "</th><td>" & tPerson.Name & "</td></tr>" & vbNewLine
                    tConfirmationText &= "<tr><th align=""left"">" & tStandardText.Text(Functions3DG.TextsStandardEnum.Standard.Day) & "</th><td>" & TimeFrom.ToShortDateString & " (" & New Functions3DG.Dates.DateNames().GetDayName(TimeFrom.DayOfWeek) & ")</td></tr>" & vbNewLine
                    tConfirmationText &= "<tr><th align=""left"">" & tStandardText.Text(Functions3DG.TextsStandardEnum.Standard.Time) & "</th><td>" & Functions3DG.Dates.GetTimeString(TimeFrom) & " - " & Functions3DG.Dates.GetTimeString(TimeTo) & "</td></tr>" & vbNewLine
                    ' The amount row is formatted by PriceString, so it follows the same VAT and
                    ' currency display as the pages.
                    tConfirmationText &= "<tr><th align=""left"">" & tStandardText.Text(0, 10) & "</th><td>" & PriceString(Price) & "</td></tr>" & vbNewLine
                    ' Customer-entered values are HTML-encoded before being put into the mail
                    ' body. Person name, country name and settings values are inserted as stored.
                    tConfirmationText &= "<tr><th align=""left"">" & tStandardText.Text(Functions3DG.TextsStandardEnum.Standard.UserName) & "</th><td>" & HttpUtility.HtmlEncode(FirstName) & " " & HttpUtility.HtmlEncode(LastName) & "</td></tr>" & vbNewLine
                    If Company.Length > 0 Then tConfirmationText &= "<tr><th align=""left"">" & tStandardText.Text(Functions3DG.TextsStandardEnum.Standard.Company) & "</th><td>" & HttpUtility.HtmlEncode(Company) & "</td></tr>" & vbNewLine
                    If OrgNo.Length > 0 Then tConfirmationText &= "<tr><th align=""left"">" & tStandardText.Text(Functions3DG.TextsStandardEnum.Standard.OrgNo) & "</th><td>" & HttpUtility.HtmlEncode(OrgNo) & "</td></tr>" & vbNewLine
                    If Address1.Length > 0 Then tConfirmationText &= "<tr><th align=""left"">" & tStandardText.Text(Functions3DG.TextsStandardEnum.Standard.Adress) & " 1</th><td>" & HttpUtility.HtmlEncode(Address1) & "</td></tr>" & vbNewLine
                    If Address2.Length > 0 Then tConfirmationText &= "<tr><th align=""left"">" & tStandardText.Text(Functions3DG.TextsStandardEnum.Standard.Adress) & " 2</th><td>" & HttpUtility.HtmlEncode(Address2) & "</td></tr>" & vbNewLine
                    tConfirmationText &= "<tr><th align=""left"">" & tStandardText.Text(Functions3DG.TextsStandardEnum.Standard.ZipCode) & "</th><td>" & HttpUtility.HtmlEncode(Zipcode) & "</td></tr>" & vbNewLine
                    tConfirmationText &= "<tr><th align=""left"">" & tStandardText.Text(Functions3DG.TextsStandardEnum.Standard.City) & "</th><td>" & HttpUtility.HtmlEncode(City) & "</td></tr>" & vbNewLine
                    tConfirmationText &= "<tr><th align=""left"">" & tStandardText.Text(Functions3DG.TextsStandardEnum.Standard.Country) & "</th><td>" & New DataTypes.Country().Countries.Find(Function(n) n.CountryId = Country).Name & "</td></tr>" & vbNewLine
                    If Phone.Length > 0 Then tConfirmationText &= "<tr><th align=""left"">" & tStandardText.Text(Functions3DG.TextsStandardEnum.Standard.Phone) & "</th><td>" & HttpUtility.HtmlEncode(Phone) & "</td></tr>" & vbNewLine
                    If Mobile.Length > 0 Then tConfirmationText &= "<tr><th align=""left"">" & tStandardText.Text(Functions3DG.TextsStandardEnum.Standard.MobilePhone) & "</th><td>" & HttpUtility.HtmlEncode(Mobile) & "</td></tr>" & vbNewLine
                    If Fax.Length > 0 Then tConfirmationText &= "<tr><th align=""left"">" & tStandardText.Text(Functions3DG.TextsStandardEnum.Standard.Fax) & "</th><td>" & HttpUtility.HtmlEncode(Fax) & "</td></tr>" & vbNewLine
                    tConfirmationText &= "<tr><th align=""left"">" & tStandardText.Text(Functions3DG.TextsStandardEnum.Standard.Mail) & "</th><td>" & HttpUtility.HtmlEncode(Mail) & "</td></tr>" & vbNewLine
                    If Comment.Length > 0 Then tConfirmationText &= "<tr><th align=""left"">" & tStandardText.Text(Functions3DG.TextsStandardEnum.Standard.Comment) & "</th><td>" & HttpUtility.HtmlEncode(Comment) & "</td></tr>" & vbNewLine
                    tConfirmationText &= "</table>" & vbNewLine
                    tConfirmationText &= "</div>" & vbNewLine
                    ' The cancel link is shown only while the cancel deadline is still in the
                    ' future. The link targets the current page with d=bookingcancel and bg set to
                    ' the booking GUID, which ShowControl routes to Cancellation.
                    If TimeCancelMin > Date.Now Then
                        tConfirmationText &= "<br /><br />" & vbNewLine
                        tConfirmationText &= "<div>" & vbNewLine
                        tConfirmationText &= "<div><strong>" & tStandardText.Text(Functions3DG.TextsStandardEnum.Standard.BookCancel_Header) & ":</strong> " & vbNewLine
                        Dim tLink As String = Functions3DG.URL.GetFullRawURL(False, True) & "?d=bookingcancel&bg=" & tBooking.BookingGUID
                        tConfirmationText &= "<span><a href=""" & tLink & """>" & tLink & "</a></span></div>" & vbNewLine
                        tConfirmationText &= "<div><strong>" & tStandardText.Text(Functions3DG.TextsStandardEnum.Standard.BookConfirmation_MaxCancel) & ":</strong> " & vbNewLine
                        tConfirmationText &= "<span>" & Functions3DG.Dates.DateDisplay(TimeCancelMin, Functions3DG.Dates.tDisplayType.WeekdayWithDateAndYear, tStandardText.Text(Functions3DG.TextsStandardEnum.Standard.At)) & "</span></div>" & vbNewLine
                        tConfirmationText &= "</div>" & vbNewLine
                    End If

                    ' The company block is added when any contact field is set. Address lines come
                    ' first, then a break, then phone, mail and homepage.
                    If tSettings.Mail.Length > 0 Or tSettings.Phone.Length > 0 Or tSettings.Homepage.Length > 0 Or tSettings.Company.Length > 0 Or tSettings.Address.Length > 0 Or tSettings.ZipCode.Length > 0 Or tSettings.City.Length > 0 Then
                        tConfirmationText &= "<br /><br />" & vbNewLine
                        tConfirmationText &= "<div>" & vbNewLine
                        Dim tCompanyInfo As String = ""
                        If tSettings.Company.Length > 0 Then tCompanyInfo &= "<div><strong>" & tSettings.Company & "</strong></div>"
                        If tSettings.Address.Length > 0 Then tCompanyInfo &= "<div>" & tSettings.Address & "</div>"
                        If tSettings.ZipCode.Length > 0 Or tSettings.City.Length > 0 Then tCompanyInfo &= "<div>" & tSettings.ZipCode & " " & tSettings.City & "</div>"
                        If tCompanyInfo.Length > 0 And (tSettings.Phone.Length > 0 Or tSettings.Mail.Length > 0 Or tSettings.Homepage.Length) Then tCompanyInfo &= "<br />"
                        If tSettings.Phone.Length > 0 Then tCompanyInfo &= "<div>" & tSettings.Phone & "</div>"
                        If tSettings.Mail.Length > 0 Then tCompanyInfo &= "<div>" & tSettings.Mail & "</div>"
                        If tSettings.Homepage.Length > 0 Then tCompanyInfo &= "<div>" & tSettings.Homepage & "</div>"
                        If tCompanyInfo.Length > 0 Then tConfirmationText &= tCompanyInfo
                        tConfirmationText &= "</div>" & vbNewLine
                    End If

                    tConfirmationText &= "</div>"

                    ' The customer mail is sent from the company name as HTML. The header, CSS,
                    ' footer and SMTP account come from the site mail settings.
                    Dim tMail As New Functions3DG.Mail.Sender
                    If Not tMail.IsEmail(tBooking.Mail) Then Throw New Exception(New ErrorHandler().MailInvalid(tBooking.Mail))
                    tMail.UseSystemAddress = False
                    tMail.IsHTML = True
                    tMail.Priority = System.Net.Mail.MailPriority.Normal
                    tMail.FromName = tSettings.Company
                    tMail.AddAddress(tBooking.Mail, Trim(tBooking.FirstName & " " & tBooking.LastName))
                    tMail.Subject = tStandardText.Text(Functions3DG.TextsStandardEnum.Standard.BookConfirmation_Header)
                    tMail.Message = tConfirmationText
                    Dim tTempMail As New QuasaDex.Functions.Mail
                    tMail.AddHTML = tTempMail.HasMailextras
                    tMail.Header = tTempMail.MailHeader
                    tMail.CSS = tTempMail.MailCSS
                    tMail.Footer = tTempMail.MailFooter
                    tMail.SMTP_Account = tTempMail.MailSettings
                    tTempMail = Nothing
                    ' A failed send throws, so the copy below is skipped and the error text is
                    ' appended to ErrorString.
                    If Not tMail.SendMail() Then Throw New Exception("An error occured when message was beeing sent.")

                    ' The copy reuses the same message. Recipients are cleared and replaced by the
                    ' site mail and the person's mail, each added only if it is a valid address.
                    ' The result of this send is not checked.
                    If tSettings.Mail.Length > 0 Or tPerson.Mail.Length > 0 Then
                        tMail.ToMail.Clear()
                        If tSettings.Mail.Length > 0 AndAlso tMail.IsEmail(tSettings.Mail) Then tMail.AddAddress(tSettings.Mail)
                        If tPerson.Mail.Length > 0 AndAlso tMail.IsEmail(tPerson.Mail) Then tMail.AddAddress(tPerson.Mail)
                        If tMail.ToMail.Count > 0 Then tMail.SendMail()
                    End If

                Catch ex As Exception
                    ErrorString &= New ErrorHandler().MailSendError & " [" & MyPoint & "] " & ex.Message
                End Try
                tStandardText = Nothing

                MyPoint = 500
                ' Newsletter signup needs both the site setting and the customer's choice. Any
                ' failure is ignored, so it never affects the result.
                If tSettings.NewsletteraddAtCheckout And NewsletterAdd Then
                    Try
                        Dim tMailadd As New DataTypes.SiteFunctions.Newsletter.Address()
                        tMailadd.Name = tBooking.FirstName & " " & tBooking.LastName
                        tMailadd.Mail = tBooking.Mail
                        tMailadd.Save()
                    Catch ex As Exception

                    End Try
                End If

                Return True
            Catch ex As Exception
                ' The outer Catch replaces any earlier ErrorString with the failing checkpoint and
                ' message.
                ErrorString = "Error! Unable to book time (Handlers.Booking.Person.Person.BookTime) [" & MyPoint & "] " & ex.Message
                Return False
            End Try
        End Function


        ''' <summary>
        ''' Cancellation view for one booking. The GUID comes from the parameter or from query value
        ''' "bg". It collects the booking's person, services and addons, works out the cancel
        ''' deadline, and loads the PersonCancel01 control. An unknown GUID shows the service list.
        ''' </summary>
        Protected Friend ReadOnly Property Cancellation(Optional ByVal BookingGUID As String = "", Optional ByVal OverrideStopError As Boolean = False) As Web.UI.Control
            Get
                Dim MyPoint As Integer = 0
                Try
                    MyPoint = 10
                    If BookingGUID.Length = 0 AndAlso HttpContext.Current.Request.QueryString("bg") Is Nothing Then
                        Return ShowService
                    Else
                        ' A GUID passed as a parameter takes priority over the query string.
                        If BookingGUID.Length = 0 Then BookingGUID = HttpContext.Current.Request.QueryString("bg")
                    End If

                    MyPoint = 20
                    Dim tBooking As New DataTypes.Booking.Person.Booking
                    If Not tBooking(False).Exists(Function(n) n.BookingGUID = BookingGUID) Then
                        Return ShowService
                    End If
                    ' The booking is looked up among the records returned by the indexer with
                    ' False, the same call that the overlap checks use.
                    tBooking = tBooking(False).Find(Function(n) n.BookingGUID = BookingGUID)

                    MyPoint = 30
                    Dim tPerson As New DataTypes.Booking.Person.Person
                    ' Only an active person is found. For an inactive person tPerson becomes
                    ' Nothing and is passed on as such.
                    tPerson = tPerson.PersonList.Find(Function(n) n.PersonId = tBooking.PersonId And n.Active)

                    MyPoint = 40
                    Dim tCancelMin As Long = 0
                    Dim tServiceList As New List(Of DataTypes.Booking.Person.Service)
                    If tBooking.Services.Length > 0 Then
                        Dim tService As New DataTypes.Booking.Person.Service
                        ' The deadline uses the largest CancelMin among the booked services, as in
                        ' Checkout.
                        For Each ServiceId As String In tBooking.ServicesList
                            Dim tServiceId As Integer = CInt(ServiceId)
                            Dim tFoundService As DataTypes.Booking.Person.Service = tService.ServiceList.Find(Function(n) n.ServiceId = tServiceId)
                            tServiceList.Add(tFoundService)
                            If tFoundService.CancelMin > tCancelMin Then tCancelMin = tFoundService.CancelMin
                            tFoundService = Nothing
                        Next
                    End If

                    MyPoint = 100
                    Dim tAddonList As New List(Of DataTypes.Booking.Addon)
                    If tBooking.Addons.Length > 0 Then
                        Dim tAddons As New DataTypes.Booking.Addon
                        For Each AddonId As String In tBooking.AddonsList
                            Dim tAddonId As Integer = CInt(AddonId)
                            tAddonList.Add(tAddons.AddonList.Find(Function(n) n.AddonId = tAddonId))
                        Next
                    End If

                    MyPoint = 150
                    ' For example, a 10:00 start with a largest CancelMin of 120 gives a deadline
                    ' of 08:00.
                    Dim tTimeCancelMin As Date = tBooking.TimeFrom.AddMinutes(tCancelMin * -1)

                    Dim tWarning As String = ""
                    ' After the deadline a late-cancel text is built, with the site phone appended
                    ' when one is set. The control is still returned, with the text in MyWarning.
                    If tTimeCancelMin < Date.Now Then
                        'Show warning message
                        Dim tStandardText As New DataTypes.TextsStandard With {.LanguageId = _LanguageId}
                        tWarning = tStandardText.Text(Functions3DG.TextsStandardEnum.Standard.BookCancel_Error_LateCancelTraceMe)
                        If tSettings.Phone.Length > 0 Then tWarning &= " " & tStandardText.Text(Functions3DG.TextsStandardEnum.Standard.WebshopCheckout_AssistanceFirst) & " " & tSettings.Phone
                    End If


                    MyPoint = 200
                    Dim tControl As New Web.UI.UserControl
                    tControl = LoadControl("~/UserControls/Booking/PersonCancel01/PersonCancel01.ascx")
                    tControl.GetType().GetProperty("LanguageId").SetValue(tControl, _LanguageId, Nothing)
                    tControl.GetType().GetProperty("IsMobile").SetValue(tControl, _IsMobile, Nothing)
                    tControl.GetType().GetProperty("tPerson").SetValue(tControl, tPerson, Nothing)
                    tControl.GetType().GetProperty("tBooking").SetValue(tControl, tBooking, Nothing)
                    tControl.GetType().GetProperty("ServiceList").SetValue(tControl, tServiceList, Nothing)
                    tControl.GetType().GetProperty("AddonsList").SetValue(tControl, tAddonList, Nothing)
                    tControl.GetType().GetProperty("BookingPrice").SetValue(tControl, PriceString(tBooking.Price), Nothing)
                    tControl.GetType().GetProperty("TimeCancelMin").SetValue(tControl, tTimeCancelMin, Nothing)
                    tControl.GetType().GetProperty("MyWarning").SetValue(tControl, tWarning, Nothing)
                    tControl.GetType().GetProperty("MyHandler").SetValue(tControl, Me, Nothing)
                    ' OverrideStopError is passed through unchanged to the control.
                    tControl.GetType().GetProperty("OverrideStopError").SetValue(tControl, OverrideStopError, Nothing)


                    'Clear
                    tPerson = Nothing
                    tServiceList = Nothing
                    tAddonList = Nothing

                    Return tControl

                Catch ex As Exception
                    Throw New Exception("Unable to open cancellation (Handlers.Booking.Person.Person.Cancellation) [" & MyPoint & "] " & ex.Message, ex)
                End Try
            End Get
        End Property
        ''' <summary>
        ''' Default indexer, so handler(guid) returns the same control as Cancellation(guid, flag).
        ''' </summary>
        Default Protected Friend ReadOnly Property Item(ByVal BookingGUID As String, Optional ByVal OverrideStopError As Boolean = False) As Web.UI.Control
            Get
                Return Cancellation(BookingGUID, OverrideStopError)
            End Get
        End Property

        ''' <summary>
        ''' Deletes a booking by id and mails a cancellation notice. It returns False when the id is
        ''' unknown or the lookup or delete throws. It returns True once deleted, even when mailing
        ''' fails, because mail errors are swallowed.
        ''' </summary>
        Public Function CancelBooking(ByVal BookingId As Integer) As Boolean
            Dim MyPoint As Integer = 0
            Try
                MyPoint = 10
                Dim tBooking As New DataTypes.Booking.Person.Booking
                If Not tBooking(False).Exists(Function(n) n.BookingId = BookingId) Then Return False
                tBooking = tBooking(False).Find(Function(n) n.BookingId = BookingId)

                MyPoint = 20
                ' The delete runs first. The mail below is built from the in-memory booking object
                ' already loaded.
                tBooking.Delete()


                'Send mail
                MyPoint = 30
                Try
                    Dim tStandardText As New DataTypes.TextsStandard With {.LanguageId = _LanguageId}
                    Dim tMailBody As String = "<div id=""BookingCancelConfirm"">" & vbNewLine _
                                                        & "<h1>" & tStandardText.Text(Functions3DG.TextsStandardEnum.Standard.BookCancel_Header) & "</h1>" & vbNewLine
                    tMailBody &= "<div>" & tStandardText.Text(Functions3DG.TextsStandardEnum.Standard.BookCancel_Message) & "</div><br />" & vbNewLine

                    tMailBody &= "<div><strong>" & tStandardText.Text(Functions3DG.TextsStandardEnum.Standard.Booking) & ":</strong> " & tBooking.BookingId & "</div><br />" & vbNewLine
                    tMailBody &= "<div>" & vbNewLine
                    tMailBody &= "<table>" & vbNewLine

                    tMailBody &= "<tr><th align=""left"">" & tStandardText.Text(Functions3DG.TextsStandardEnum.Standard.Service) & "</th><td>"
                    Dim tServiceString As String = ""
                    If tBooking.Services.Length > 0 Then
                        Dim tService As New DataTypes.Booking.Person.Service
                        ' Service and addon names are read from the stored ";" lists, in the
                        ' current language.
                        For Each ServiceId As String In tBooking.ServicesList
                            Dim tServiceId As Integer = CInt(ServiceId)
                            If tServiceString.Length > 0 Then tServiceString &= ", "
                            tServiceString &= tService.ServiceList.Find(Function(n) n.ServiceId = tServiceId).TextsList.Find(Function(n) n.LanguageId = _LanguageId).Name
                        Next
                    End If
                    tMailBody &= tServiceString

                    Dim tAddonsString As String = ""
                    If tBooking.Addons.Length > 0 Then
                        Dim tAddons As New DataTypes.Booking.Addon
                        For Each AddonId As String In tBooking.AddonsList
                            Dim tAddonId As Integer = CInt(AddonId)
                            If tAddonsString.Length > 0 Then tAddonsString &= ", "
                            tAddonsString &= tAddons.AddonList.Find(Function(n) n.AddonId = tAddonId).TextsList.Find(Function(n) n.LanguageId = _LanguageId).Name
                        Next
                    End If
                    If tAddonsString.Length > 0 Then tMailBody &= " (" & tAddonsString & ")"
                    tMailBody &= "</td></tr>" & vbNewLine

                    tMailBody &= "<tr><th align=""left"">" & tStandardText.Text(Functions3DG.TextsStandardEnum.Standard.Person) & "</th><td>" & tBooking.PersonData.Name & "</td></tr>" & vbNewLine
                    tMailBody &= "<tr><th align=""left"">" & tStandardText.Text(Functions3DG.TextsStandardEnum.Standard.Day) & "</th><td>" & tBooking.TimeFrom.ToShortDateString & " (" & New Functions3DG.Dates.DateNames().GetDayName(tBooking.TimeFrom.DayOfWeek) & ")</td></tr>" & vbNewLine
                    tMailBody &= "<tr><th align=""left"">" & tStandardText.Text(Functions3DG.TextsStandardEnum.Standard.Time) & "</th><td>" & Functions3DG.Dates.GetTimeString(tBooking.TimeFrom) & " - " & Functions3DG.Dates.GetTimeString(tBooking.TimeTo) & "</td></tr>" & vbNewLine
                    ' The price line uses PriceString, so it matches the display in the
                    ' confirmation mail.
                    tMailBody &= "<tr><th align=""left"">" & tStandardText.Text(0, 10) & "</th><td>" & PriceString(tBooking.Price) & "</td></tr>" & vbNewLine
                    tMailBody &= "<tr><th align=""left"">" & tStandardText.Text(Functions3DG.TextsStandardEnum.Standard.UserName) & "</th><td>" & HttpUtility.HtmlEncode(tBooking.FirstName) & " " & HttpUtility.HtmlEncode(tBooking.LastName) & "</td></tr>" & vbNewLine
                    tMailBody &= "<tr><th align=""left"">" & tStandardText.Text(Functions3DG.TextsStandardEnum.Standard.Phone) & "</th><td>" & HttpUtility.HtmlEncode(tBooking.PhoneNo) & "</td></tr>" & vbNewLine
                    tMailBody &= "<tr><th align=""left"">" & tStandardText.Text(Functions3DG.TextsStandardEnum.Standard.MobilePhone) & "</th><td>" & HttpUtility.HtmlEncode(tBooking.MobileNo) & "</td></tr>" & vbNewLine
                    tMailBody &= "<tr><th align=""left"">" & tStandardText.Text(Functions3DG.TextsStandardEnum.Standard.Mail) & "</th><td>" & HttpUtility.HtmlEncode(tBooking.Mail) & "</td></tr>" & vbNewLine
                    tMailBody &= "</table>" & vbNewLine
                    tMailBody &= "</div>" & vbNewLine

                    If tSettings.Mail.Length > 0 Or tSettings.Phone.Length > 0 Or tSettings.Homepage.Length > 0 Or tSettings.Company.Length > 0 Or tSettings.Address.Length > 0 Or tSettings.ZipCode.Length > 0 Or tSettings.City.Length > 0 Then
                        tMailBody &= "<br /><br />" & vbNewLine
                        tMailBody &= "<div id=""CompanyInfo"">" & vbNewLine
                        Dim tCompanyInfo As String = ""
                        If tSettings.Company.Length > 0 Then tCompanyInfo &= "<div><strong>" & tSettings.Company & "</strong></div>"
                        If tSettings.Address.Length > 0 Then tCompanyInfo &= "<div>" & tSettings.Address & "</div>"
                        If tSettings.ZipCode.Length > 0 Or tSettings.City.Length > 0 Then tCompanyInfo &= "<div>" & tSettings.ZipCode & " " & tSettings.City & "</div>"
                        If tCompanyInfo.Length > 0 And (tSettings.Phone.Length > 0 Or tSettings.Mail.Length > 0 Or tSettings.Homepage.Length) Then tCompanyInfo &= "<br />"
                        If tSettings.Phone.Length > 0 Then tCompanyInfo &= "<div>" & tSettings.Phone & "</div>"
                        If tSettings.Mail.Length > 0 Then tCompanyInfo &= "<div>" & tSettings.Mail & "</div>"
                        If tSettings.Homepage.Length > 0 Then tCompanyInfo &= "<div>" & tSettings.Homepage & "</div>"
                        If tCompanyInfo.Length > 0 Then tMailBody &= tCompanyInfo
                        tMailBody &= "</div>" & vbNewLine
                    End If

                    tMailBody &= "</div>"

                    Dim tMail As New Functions3DG.Mail.Sender
                    ' An invalid customer address throws and skips every mail, including the copy.
                    If Not tMail.IsEmail(tBooking.Mail) Then Throw New Exception(New ErrorHandler().MailInvalid(tBooking.Mail))
                    tMail.UseSystemAddress = False
                    tMail.IsHTML = True
                    tMail.Priority = System.Net.Mail.MailPriority.Normal
                    tMail.FromName = tSettings.Company
                    tMail.AddAddress(tBooking.Mail, Trim(tBooking.FirstName & " " & tBooking.LastName))
                    tMail.Subject = tStandardText.Text(Functions3DG.TextsStandardEnum.Standard.BookCancel_Header)
                    tMail.Message = tMailBody
                    Dim tTempMail As New QuasaDex.Functions.Mail
                    tMail.AddHTML = tTempMail.HasMailextras
                    tMail.Header = tTempMail.MailHeader
                    tMail.CSS = tTempMail.MailCSS
                    tMail.Footer = tTempMail.MailFooter
                    tMail.SMTP_Account = tTempMail.MailSettings
                    tTempMail = Nothing
                    If Not tMail.SendMail() Then Throw New Exception("An error occured when message was beeing sent.")

                    ' The copy goes to the site mail and to the booked person's mail when valid,
                    ' as in BookTime.
                    If tSettings.Mail.Length > 0 Or tBooking.PersonData.Mail.Length > 0 Then
                        tMail.ToMail.Clear()
                        If tSettings.Mail.Length > 0 AndAlso tMail.IsEmail(tSettings.Mail) Then tMail.AddAddress(tSettings.Mail)
                        If tBooking.PersonData.Mail.Length > 0 AndAlso tMail.IsEmail(tBooking.PersonData.Mail) Then tMail.AddAddress(tBooking.PersonData.Mail)
                        If tMail.ToMail.Count > 0 Then tMail.SendMail()
                    End If
                Catch ex As Exception

                End Try


                Return True

            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Create the result for the calendar feed (function "calendarfeed.ashx")
        ''' </summary>
        ''' <param name="context">Context of XML container</param>
        Protected Friend Sub CalendarFeed(ByRef context As System.Web.HttpContext)

            ' Writes an XML list of bookable slots for the week containing the date in "d",
            ' defaulting to now. "p" limits the feed to one person, and "s" holds ";" separated
            ' service ids. "hidedup" is parsed with CBool only when longer than two characters, so
            ' "true" or "false" count and "1" is ignored.
            Dim tDate As Date = Date.Now
            Dim tPersonId As Integer = 0
            Dim tServiceList As String = ""
            If context.Request.QueryString("d") IsNot Nothing AndAlso IsDate(context.Request.QueryString("d").ToString) Then tDate = CDate(context.Request.QueryString("d"))
            If context.Request.QueryString("p") IsNot Nothing AndAlso IsNumeric(context.Request.QueryString("p").ToString) Then tPersonId = CInt(context.Request.QueryString("p"))
            If context.Request.QueryString("s") IsNot Nothing AndAlso context.Request.QueryString("s").ToString.Length > 0 Then tServiceList = HttpContext.Current.Server.UrlDecode(context.Request.QueryString("s"))
            If context.Request.QueryString("hidedup") IsNot Nothing AndAlso context.Request.QueryString("hidedup").ToString.Length > 2 Then
                _HideDuplicateTimes = CBool(context.Request.QueryString("hidedup"))
            End If

            'Force monday
            Do Until tDate.DayOfWeek = DayOfWeek.Monday
                ' Steps back day by day until Monday. A Wednesday moves back two days, and a
                ' Monday stays as is.
                tDate = tDate.AddDays(-1)
            Loop

            'Global settings
            Dim tPerson As New DataTypes.Booking.Person.Person
            Dim tPersonList As New List(Of DataTypes.Booking.Person.Person)
            ' Only active persons with at least one service and one schema can have slots.
            If tPersonId = 0 Then
                tPersonList.AddRange(tPerson.PersonList.FindAll(Function(n) n.Active And n.ServiceId.Length > 0 And n.SchemaId.Length > 0))
            Else
                tPersonList.AddRange(tPerson.PersonList.FindAll(Function(n) n.PersonId = tPersonId And n.Active And n.ServiceId.Length > 0 And n.SchemaId.Length > 0))
            End If

            Dim tServiceTime As Integer = 0
            Dim tBookMin As Long = 0
            Dim tBookMax As Long = 0
            Dim tReservationBefore As Integer = 0
            Dim tReservationAfter As Integer = 0
            Dim tStartInterval As DataTypes.Booking.Person.Service.tStartInterval = DataTypes.Booking.Person.Service.tStartInterval.None
            'Analyze services
            If tServiceList.Length > 0 Then
                Dim tService As New DataTypes.Booking.Person.Service
                ' Each requested service removes persons who do not offer it, so the remaining
                ' persons offer all of them. Time and buffers are summed, BookMin takes the
                ' largest value, and BookMax the smallest positive value. StartInterval takes the
                ' lowest non-None value among the services.
                For Each ServiceId As String In tServiceList.Split(";").ToList
                    Dim tServiceId As Integer = CInt(ServiceId)
                    'Delete persons not connected to service
                    tPersonList.RemoveAll(Function(n) Not n.ServiceList.Exists(Function(y) CInt(y) = tServiceId))

                    If tService.ServiceList.Exists(Function(n) n.Active And n.ServiceId = tServiceId) Then
                        With tService.ServiceList.Find(Function(n) n.Active And n.ServiceId = tServiceId)
                            tServiceTime += .Time
                            tReservationBefore += .ReservationBefore
                            tReservationAfter += .ReservationAfter
                            If .BookMin > tBookMin Then tBookMin = .BookMin
                            If .BookMax > 0 And (tBookMax = 0 Or tBookMax > .BookMax) Then tBookMax = .BookMax
                            If .StartInterval <> DataTypes.Booking.Person.Service.tStartInterval.None _
                                AndAlso (tStartInterval = DataTypes.Booking.Person.Service.tStartInterval.None _
                                         Or tStartInterval > .StartInterval) _
                            Then tStartInterval = .StartInterval
                        End With
                    End If
                Next
            End If

            Dim tBooking As New DataTypes.Booking.Person.Booking

            Dim tAvailableTimeList As New List(Of AvailableTime)
            Dim tWorktime As New DataTypes.Booking.Person.Schema.Worktime
            Dim tException As New DataTypes.Booking.Person.Schema.Exceptions
            Dim tAvailableTime As New AvailableTime

            ' Seven days starting on the Monday. Days outside the booking window get no intervals.
            For Dag As Integer = 0 To 6 'Continue for the whole week
                Dim tActualDate As Date = tDate.AddDays(Dag)


                ' The window is checked on dates only. A day passes if it is on or after the date
                ' of now plus BookMin, and on or before the date of now plus BookMax when BookMax
                ' is positive.
                If CDate(tActualDate.ToShortDateString) >= CDate(Date.Now.AddMinutes(tBookMin).ToShortDateString) And (tBookMax = 0 OrElse CDate(tActualDate.ToShortDateString) <= CDate(Date.Now.AddMinutes(tBookMax).ToShortDateString)) Then

                    For Each tListPerson As DataTypes.Booking.Person.Person In tPersonList
                        For Each SchemaId As String In tListPerson.SchemaList
                            Dim tSchemaId As Integer = CInt(SchemaId)
                            'Create a list of available times based on worktime and exceptions
                            '---------------------------------------------------------------------------------------------
                            'Add worktime to listbox
                            '---------------------------------------------------------------------------------------------
                            For Each tWorktimeItem As DataTypes.Booking.Person.Schema.Worktime In tWorktime.WorktimeList.FindAll(Function(n) n.SchemaId = tSchemaId And (n.WeekDay = tActualDate.DayOfWeek Or n.WeekDay = -1 And n.TimeFrom.ToShortDateString = tActualDate.ToShortDateString))

                                ' Each worktime entry for this weekday, or a dated entry (-1) on
                                ' this date, is moved onto the actual date as an interval for this
                                ' person.
                                tAvailableTime.PersonId = tListPerson.PersonId
                                tAvailableTime.TimeFrom = CDate(tActualDate.ToShortDateString & " " & tWorktimeItem.TimeFrom.ToShortTimeString)
                                tAvailableTime.TimeTo = CDate(tActualDate.ToShortDateString & " " & tWorktimeItem.TimeTo.ToShortTimeString)

                                ' If an interval of the same person overlaps, it is removed and
                                ' the new one widened to cover both. For example, an existing
                                ' 08:00 to 12:00 and a new 11:00 to 16:00 become 08:00 to 16:00.
                                ' Only the first overlapping interval is merged per entry.
                                If tAvailableTimeList.Exists(Function(n) n.PersonId = tAvailableTime.PersonId And (tAvailableTime.TimeFrom >= n.TimeFrom AndAlso tAvailableTime.TimeFrom < n.TimeTo _
                                                                                                                  OrElse tAvailableTime.TimeTo > n.TimeFrom AndAlso tAvailableTime.TimeTo <= n.TimeTo _
                                                                                                                  OrElse tAvailableTime.TimeFrom <= n.TimeFrom AndAlso tAvailableTime.TimeTo > n.TimeFrom) _
                                                         ) Then
                                    Dim tExistingTime = tAvailableTimeList.Find(Function(n) n.PersonId = tAvailableTime.PersonId And (tAvailableTime.TimeFrom >= n.TimeFrom AndAlso tAvailableTime.TimeFrom < n.TimeTo _
                                                                                                                          OrElse tAvailableTime.TimeTo > n.TimeFrom AndAlso tAvailableTime.TimeTo <= n.TimeTo _
                                                                                                                          OrElse tAvailableTime.TimeFrom <= n.TimeFrom AndAlso tAvailableTime.TimeTo > n.TimeFrom) _
                                                                                                                  )
                                    tAvailableTimeList.Remove(tExistingTime)
                                    If tAvailableTime.TimeFrom > tExistingTime.TimeFrom Then tAvailableTime.TimeFrom = tExistingTime.TimeFrom
                                    If tAvailableTime.TimeTo < tExistingTime.TimeTo Then tAvailableTime.TimeTo = tExistingTime.TimeTo
                                End If
                                tAvailableTimeList.Add(tAvailableTime)
                            Next

                            '---------------------------------------------------------------------------------------------
                            'Remove non-available time based on exceptions
                            '---------------------------------------------------------------------------------------------
                            For Each tExceptionItem As DataTypes.Booking.Person.Schema.Exceptions In tException.ExceptionsList.FindAll(Function(n)
                                                                                                                                          ' Exceptions from this schema that apply to every
                                                                                                                                          ' person (PersonId 0) or to this person, and that
                                                                                                                                          ' fall on this weekday or on a dated range covering
                                                                                                                                          ' this date.
                                                                                                                                          Return n.SchemaId = tSchemaId _
                                                                                                                                              AndAlso (n.PersonId = 0 Or n.PersonId = tListPerson.PersonId) _
                                                                                                                                              AndAlso (n.WeekDay = tActualDate.DayOfWeek _
                                                                                                                                                       OrElse (n.WeekDay = -1 AndAlso (CDate(n.TimeFrom.ToShortDateString) <= CDate(tActualDate.ToShortDateString) And CDate(n.TimeTo.ToShortDateString) >= CDate(tActualDate.ToShortDateString))))
                                                                                                                                      End Function)
                                tAvailableTime.PersonId = tListPerson.PersonId
                                ' For a dated exception that spans several days, days after its
                                ' start date begin at 00:00:00 and days before its end date end at
                                ' 23:59:59. For example, Mon 14:00 to Wed 10:00 blocks all of
                                ' Tuesday.
                                tAvailableTime.TimeFrom = CDate(tActualDate.ToShortDateString() & " " & If(tExceptionItem.WeekDay = -1 And tActualDate.ToShortDateString <> tExceptionItem.TimeFrom.ToShortDateString(), "00:00:00", tExceptionItem.TimeFrom.ToShortTimeString))
                                tAvailableTime.TimeTo = CDate(tActualDate.ToShortDateString() & " " & If(tExceptionItem.WeekDay = -1 And tActualDate.ToShortDateString <> tExceptionItem.TimeTo.ToShortDateString(), "23:59:59", tExceptionItem.TimeTo.ToShortTimeString))

                                ' Each overlapping interval is removed and re-added minus the
                                ' exception. For example, 08:00 to 16:00 with an exception from
                                ' 12:00 to 13:00 gives 08:00 to 12:00 and 13:00 to 16:00. An
                                ' interval that lies fully inside the exception matches none of
                                ' the branches, so it stays removed.
                                For Each tExisting In tAvailableTimeList.FindAll(Function(n) n.PersonId = tAvailableTime.PersonId And (tAvailableTime.TimeFrom >= n.TimeFrom AndAlso tAvailableTime.TimeFrom < n.TimeTo _
                                                                                                OrElse tAvailableTime.TimeTo > n.TimeFrom AndAlso tAvailableTime.TimeTo <= n.TimeTo _
                                                                                                OrElse tAvailableTime.TimeFrom <= n.TimeFrom AndAlso tAvailableTime.TimeTo > n.TimeFrom) _
                                            )
                                    Dim tAvailable As New AvailableTime()
                                    tAvailable.PersonId = tExisting.PersonId
                                    tAvailable.TimeFrom = tExisting.TimeFrom
                                    tAvailable.TimeTo = tExisting.TimeTo

                                    ' Remove finds the entry by equal field values, so the copied
                                    ' fields must match the stored interval exactly.
                                    tAvailableTimeList.Remove(tAvailable)

                                    If tAvailable.TimeFrom < tAvailableTime.TimeFrom And tAvailable.TimeTo > tAvailableTime.TimeTo Then
                                        Dim tAvailable2 As New AvailableTime()
                                        tAvailable2.PersonId = tAvailable.PersonId
                                        tAvailable2.TimeFrom = tAvailableTime.TimeTo
                                        tAvailable2.TimeTo = tAvailable.TimeTo

                                        tAvailable.TimeTo = tAvailableTime.TimeFrom

                                        tAvailableTimeList.Add(tAvailable)
                                        tAvailableTimeList.Add(tAvailable2)
                                    ElseIf tAvailableTime.TimeFrom <= tAvailable.TimeFrom And tAvailableTime.TimeTo > tAvailable.TimeFrom And tAvailableTime.TimeTo < tAvailable.TimeTo Then
                                        tAvailable.TimeFrom = tAvailableTime.TimeTo

                                        tAvailableTimeList.Add(tAvailable)
                                    ElseIf tAvailableTime.TimeFrom > tAvailable.TimeFrom And tAvailableTime.TimeFrom < tAvailable.TimeTo And tAvailableTime.TimeTo >= tAvailable.TimeTo Then
                                        tAvailable.TimeTo = tAvailableTime.TimeFrom

                                        tAvailableTimeList.Add(tAvailable)
                                    End If
                                Next
                            Next
                        Next

                        '---------------------------------------------------------------------------------------------
                        'Add booked times
                        '---------------------------------------------------------------------------------------------
                        For Each tBookingItem As DataTypes.Booking.Person.Booking In tBooking(False).FindAll(Function(n) n.PersonId = tListPerson.PersonId And n.TimeFrom.ToShortDateString = tActualDate.ToShortDateString)
                            ' Bookings of this person on this day are cut out the same way, using
                            ' each booking's reserved times rebased onto the actual date.
                            tAvailableTime.PersonId = tListPerson.PersonId
                            tAvailableTime.TimeFrom = CDate(tActualDate.ToShortDateString & " " & tBookingItem.ReservedTimeFrom.ToShortTimeString)
                            tAvailableTime.TimeTo = CDate(tActualDate.ToShortDateString & " " & tBookingItem.ReservedTimeTo.ToShortTimeString)

                            For Each tAvailable In tAvailableTimeList.FindAll(Function(n) n.PersonId = tAvailableTime.PersonId And (tAvailableTime.TimeFrom >= n.TimeFrom AndAlso tAvailableTime.TimeFrom < n.TimeTo _
                                                                                OrElse tAvailableTime.TimeTo > n.TimeFrom AndAlso tAvailableTime.TimeTo <= n.TimeTo _
                                                                                OrElse tAvailableTime.TimeFrom <= n.TimeFrom AndAlso tAvailableTime.TimeTo > n.TimeFrom) _
                                            )
                                Dim tNewAvailable As New AvailableTime()
                                tNewAvailable.PersonId = tAvailable.PersonId
                                tNewAvailable.TimeFrom = tAvailable.TimeFrom
                                tNewAvailable.TimeTo = tAvailable.TimeTo

                                tAvailableTimeList.Remove(tNewAvailable)

                                If tNewAvailable.TimeFrom < tAvailableTime.TimeFrom And tNewAvailable.TimeTo > tAvailableTime.TimeTo Then
                                    Dim tNewAvailable2 As New AvailableTime()
                                    tNewAvailable2.PersonId = tNewAvailable.PersonId
                                    tNewAvailable2.TimeFrom = tAvailableTime.TimeTo
                                    tNewAvailable2.TimeTo = tNewAvailable.TimeTo

                                    tNewAvailable.TimeTo = tAvailableTime.TimeFrom

                                    tAvailableTimeList.Add(tNewAvailable)
                                    tAvailableTimeList.Add(tNewAvailable2)
                                ElseIf tAvailableTime.TimeFrom <= tNewAvailable.TimeFrom And tAvailableTime.TimeTo > tNewAvailable.TimeFrom And tAvailableTime.TimeTo < tNewAvailable.TimeTo Then
                                    tNewAvailable.TimeFrom = tAvailableTime.TimeTo

                                    tAvailableTimeList.Add(tNewAvailable)
                                ElseIf tAvailableTime.TimeFrom > tNewAvailable.TimeFrom And tAvailableTime.TimeFrom < tNewAvailable.TimeTo And tAvailableTime.TimeTo >= tNewAvailable.TimeTo Then
                                    tNewAvailable.TimeTo = tAvailableTime.TimeFrom

                                    tAvailableTimeList.Add(tNewAvailable)
                                End If
                            Next
                        Next
                    Next
                End If
            Next

            ' Sorting by start time gives the slot loop a chronological order across persons.
            tAvailableTimeList.Sort(Function(a, b) a.TimeFrom.CompareTo(b.TimeFrom))

            Dim tAvailableTimeList2 As New List(Of AvailableTime)
            ' Intervals must end after now plus BookMin plus 5 minutes. Starts before that point
            ' are moved up to it, matching the FirstBooking value written below.
            For Each tAvailableTime1 In tAvailableTimeList.FindAll(Function(n) n.TimeTo > Date.Now.AddMinutes(tBookMin + 5))

                If tAvailableTime1.TimeFrom < Date.Now.AddMinutes(tBookMin + 5) Then tAvailableTime1.TimeFrom = Date.Now.AddMinutes(tBookMin + 5)

                ' Produces slots while a full block of buffer before, service time and buffer
                ' after fits. A total of 0 would never advance, so the loop is skipped then.
                Do While tServiceTime + tReservationBefore + tReservationAfter > 0 AndAlso tAvailableTime1.TimeFrom.AddMinutes(tServiceTime + tReservationBefore + tReservationAfter) <= tAvailableTime1.TimeTo

                    'Do fitting
                    Select Case tStartInterval
                        Case DataTypes.Booking.Person.Service.tStartInterval.Hour
                            ' Hour alignment moves to the next full hour. For example, 09:20 plus
                            ' 40 gives 10:00.
                            If tAvailableTime1.TimeFrom.ToString("mm") <> "00" Then tAvailableTime1.TimeFrom = tAvailableTime1.TimeFrom.AddMinutes(60 - CInt(tAvailableTime1.TimeFrom.ToString("mm")))

                        Case DataTypes.Booking.Person.Service.tStartInterval.HalfHour
                            ' Half-hour alignment moves to :30 or to the next full hour. For
                            ' example, 09:10 becomes 09:30 and 09:40 becomes 10:00.
                            If tAvailableTime1.TimeFrom.ToString("mm") <> "00" AndAlso tAvailableTime1.TimeFrom.ToString("mm") <> "30" Then tAvailableTime1.TimeFrom = tAvailableTime1.TimeFrom.AddMinutes(If(CInt(tAvailableTime1.TimeFrom.ToString("mm")) > 30, 60, 30) - CInt(tAvailableTime1.TimeFrom.ToString("mm")))

                        Case DataTypes.Booking.Person.Service.tStartInterval.Fifteenmin
                            If tAvailableTime1.TimeFrom.ToString("mm") <> "00" AndAlso tAvailableTime1.TimeFrom.ToString("mm") <> "15" AndAlso tAvailableTime1.TimeFrom.ToString("mm") <> "30" AndAlso tAvailableTime1.TimeFrom.ToString("mm") <> "45" Then
                                Dim tMin As Integer = 0
                                ' Quarter alignment maps minutes to the next mark. For example, 07
                                ' goes to 15, 22 to 30, 38 to 45, and 50 to the next hour.
                                Select Case CInt(tAvailableTime1.TimeFrom.ToString("mm"))
                                    Case Is < 15 : tMin = 15
                                    Case 15 To 29 : tMin = 30
                                    Case 30 To 45 : tMin = 45
                                    Case Else : tMin = 60
                                End Select
                                tAvailableTime1.TimeFrom = tAvailableTime1.TimeFrom.AddMinutes(tMin - CInt(tAvailableTime1.TimeFrom.ToString("mm")))
                            End If

                        Case Else
                            ' Without an interval, the start moves minute by minute until its last
                            ' minute digit is 0 or 5. For example, 09:12 becomes 09:15.
                            Do Until tAvailableTime1.TimeFrom.ToString("mm").Substring(1) = "0" OrElse tAvailableTime1.TimeFrom.ToString("mm").Substring(1) = "5"
                                tAvailableTime1.TimeFrom = tAvailableTime1.TimeFrom.AddMinutes(1)
                            Loop

                    End Select

                    ' Alignment can push the block past the end, so the fit is checked again. For
                    ' example, a block from 09:00 with buffer 10, time 30 and after 5 gives a slot
                    ' of 09:10 to 09:40, and the next block starts at 09:45.
                    If tAvailableTime1.TimeFrom.AddMinutes(tServiceTime + tReservationBefore + tReservationAfter) <= tAvailableTime1.TimeTo Then
                        'Add to list
                        tAvailableTime.PersonId = tAvailableTime1.PersonId
                        tAvailableTime.TimeFrom = tAvailableTime1.TimeFrom.AddMinutes(tReservationBefore)
                        tAvailableTime.TimeTo = tAvailableTime.TimeFrom.AddMinutes(tServiceTime)
                        tAvailableTimeList2.Add(tAvailableTime)

                        tAvailableTime1.TimeFrom = tAvailableTime.TimeTo.AddMinutes(tReservationAfter)
                    End If
                Loop

            Next
            ' Orders the slots by start time and then by person id.
            tAvailableTimeList2.Sort(AddressOf BookableTimesSort)

            'DuplicateGroup
            If _HideDuplicateTimes Then
                ' Groups slots that share a start and end time. In each group with more than one
                ' slot, only slots of the group's first person are kept, which after the sort is
                ' the lowest person id.
                Dim tDuplicateGroup = From DupTimes In tAvailableTimeList2
                                      Group By TimeFrom = DupTimes.TimeFrom, TimeTo = DupTimes.TimeTo Into MyTimes = Group, Count()
                                      Where MyTimes.Count() > 1

                For Each tDupTime In tDuplicateGroup
                    tAvailableTimeList2.RemoveAll(Function(n) n.TimeTo = tDupTime.MyTimes.First.TimeTo And n.TimeFrom = tDupTime.MyTimes.First.TimeFrom And n.PersonId <> tDupTime.MyTimes.First.PersonId)
                Next
                tDuplicateGroup = Nothing
            End If

            '=============================================================================================================================================================================
            context.Response.Clear()
            ' The cache headers and the no-store policy keep browsers and proxies from reusing an
            ' old slot list.
            context.Response.AddHeader("Cache-Control", "no-cache")
            context.Response.Expires = 0
            context.Response.Cache.SetNoStore()
            context.Response.AddHeader("Pragma", "no-cache")
            context.Response.ContentType = "application/xml"
            ' The XML is written straight to the response stream in UTF-8. The root element is
            ' "times", holding one "base" element and then one "time" element per slot.
            Dim objXTWriter = New System.Xml.XmlTextWriter(context.Response.OutputStream, System.Text.Encoding.UTF8)
            objXTWriter.WriteStartDocument()
            objXTWriter.WriteStartElement("times")

            objXTWriter.WriteStartElement("base")
            objXTWriter.WriteElementString("Now", Date.Now.ToString("yyyy-MM-dd HH:mm:ss"))
            Dim cultInfo = System.Threading.Thread.CurrentThread.CurrentCulture
            ' The week number comes from the current culture's calendar rule and first weekday. A
            ' result of 53 is written as 1.
            Dim WeekNo As Integer = cultInfo.Calendar.GetWeekOfYear(tDate, cultInfo.DateTimeFormat.CalendarWeekRule, cultInfo.DateTimeFormat.FirstDayOfWeek)
            If WeekNo = 53 Then WeekNo = 1
            objXTWriter.WriteElementString("Week", WeekNo)
            objXTWriter.WriteElementString("ListStart", tDate.ToShortDateString)
            objXTWriter.WriteElementString("ListEnd", tDate.AddDays(6).ToShortDateString)
            objXTWriter.WriteElementString("ServiceTime", tServiceTime)
            ' CountFrom is now plus 5 minutes and FirstBooking is now plus BookMin plus 5, the
            ' same cut-off used when clipping the slots above.
            objXTWriter.WriteElementString("CountFrom", Date.Now.AddMinutes(5).ToString("yyyy-MM-dd HH:mm:00"))
            objXTWriter.WriteElementString("FirstBooking", Date.Now.AddMinutes(tBookMin + 5).ToString("yyyy-MM-dd HH:mm:00"))
            objXTWriter.WriteElementString("StartInterval", tStartInterval.ToString)
            ' LastBooking is written only when a positive BookMax exists.
            If tBookMax > 0 Then objXTWriter.WriteElementString("LastBooking", Date.Now.AddMinutes(tBookMax).ToString("yyyy-MM-dd HH:mm:00"))
            objXTWriter.WriteEndElement()

            For Each tAvailableTime1 In tAvailableTimeList2
                objXTWriter.WriteStartElement("time")
                ' Each slot gives its person and minute-precision start and end, with seconds
                ' written as 00.
                objXTWriter.WriteElementString("PersonId", tAvailableTime1.PersonId)
                objXTWriter.WriteElementString("TimeFrom", tAvailableTime1.TimeFrom.ToString("yyyy-MM-dd HH:mm:00"))
                objXTWriter.WriteElementString("TimeTo", tAvailableTime1.TimeTo.ToString("yyyy-MM-dd HH:mm:00"))
                objXTWriter.WriteEndElement()
            Next

            objXTWriter.WriteEndElement()
            objXTWriter.WriteEndDocument()
            ' Closing the writer flushes the XML to the response.
            objXTWriter.Close()


            'Clear
            tPerson = Nothing
            tPersonList = Nothing
            tBooking = Nothing
            tAvailableTimeList = Nothing
            tWorktime = Nothing
            tAvailableTime = Nothing


        End Sub

        ''' <summary>
        ''' Sort comparison that returns its result through the function name. It orders by start
        ''' time, and by person id when the starts are equal.
        ''' </summary>
        Private Function BookableTimesSort(ByVal a As AvailableTime, ByVal b As AvailableTime) As Integer
            BookableTimesSort = a.TimeFrom.CompareTo(b.TimeFrom)
            If BookableTimesSort = 0 Then BookableTimesSort = a.PersonId.CompareTo(b.PersonId)
        End Function
    End Class
End Namespace
